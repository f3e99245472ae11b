''' <summary>
''' Supplies a CalculBesoinsGELaitBuilder and uses RationGE's race and level parameters.
''' </summary>
Public Class RationGELait
   Inherits RationGE


   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsGELaitBuilder()
   End Function

End Class
