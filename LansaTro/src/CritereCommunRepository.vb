''' <summary>
''' Contract for loading common criteria by production and ration type.
''' </summary>
Public MustInherit Class CritereCommunRepository

    Public MustOverride Function ChargerListeCriteresByProduction(production As Production, typeRation As TypeRation) As List(Of CritereCommunEleveur)

End Class
