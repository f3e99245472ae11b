''' <summary>
''' Implementations supply the national common criteria of a ration's production.
''' </summary>
Public MustInherit Class CritereCommunNational


    ''' <summary>
    ''' Charge la liste des critères communs nationaux de la production d'une ration
    ''' </summary>
    Public MustOverride Function GetListeCriteres(productionConcret As ProductionConcret) As List(Of CritereCommunEleveur)


End Class
