''' <summary>
''' Supplies a CalculBesoinsGEViandeBuilder and uses RationGE's race and level parameters.
''' </summary>
Public Class RationGEViande
   Inherits RationGE


   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsGEViandeBuilder()
   End Function

End Class
