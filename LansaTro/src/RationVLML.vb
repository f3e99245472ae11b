''' <summary>
''' Supplies a CalculBesoinsVLMLBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationVLML
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsVLMLBuilder()
   End Function


End Class
