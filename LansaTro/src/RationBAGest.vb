''' <summary>
''' Supplies a CalculBesoinsBAGestBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationBAGest
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsBAGestBuilder()
   End Function

End Class
