''' <summary>
''' Supplies a CalculBesoinsVALactBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationVALact
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsVALactBuilder()
   End Function

End Class
