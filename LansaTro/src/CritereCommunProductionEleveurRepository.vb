''' <summary>
''' Contract for loading and saving a breeder's common criteria for a workshop state and production;
''' the save reports its outcome as a Boolean.
''' </summary>
Public MustInherit Class CritereCommunProductionEleveurRepository

    Public MustOverride Function ChargerListeCriteresCommunEleveur(eleveurAtelierState As EleveurAtelierState, productionConcret As ProductionConcret) As List(Of CritereCommunEleveur)
    Friend MustOverride Function SauvegarderListeCriteresCommunEleveur(EleveurAtelierState As EleveurAtelierState, productionConcret As ProductionConcret, listeCriteresCommun As List(Of CritereCommunEleveur)) As Boolean

End Class
