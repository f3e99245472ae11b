''' <summary>
''' Supplies a CalculBesoinsAEBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationAE
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsAEBuilder()
   End Function

End Class
