''' <summary>
''' Contract for loading reference common criteria for a given production.
''' </summary>
Public MustInherit Class CritereCommunReferenceRepository

    Public MustOverride Function ChargerListeCriteres(productionConcret As ProductionConcret) As List(Of CritereCommunEleveur)

End Class
