''' <summary>
''' Supplies a CalculBesoinsBALactBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationBALact
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsBALactBuilder()
   End Function

End Class
