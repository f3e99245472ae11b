''' <summary>
''' Sets a TransfertProduit to write into the world level. It pairs the mondial repositories chosen
''' in the constructor with factories that build the matching mondial entity types for the product,
''' nutrients, mineral objectives and forage types.
''' </summary>
Public Class TransfertVersProduitMondial
    Inherits TransfertProduit

    Public Sub New()
        Me._repositoryDestination = New RepositoryProduitMondial()
        Me._repositoryNutrimentDestination = New RepositoryNutrimentProduitMondial()
        Me._repositoryObjectifsDestination = New RepositoryProduitMondialObjectifMineral()
        Me._repositoryTypesFourrageDestination = New RepositoryProduitMondialTypeFourrage()
    End Sub

    Public Overrides Function NewDestination() As ProduitCommun
        Return New ProduitMondial
    End Function

    Public Overrides Function NewNutrimentDestination() As NutrimentProduitCommun
        Return New NutrimentProduitMondial
    End Function

    Public Overrides Function NewObjectifDestination() As ProduitCommunObjectifMineral
        Return New ProduitMondialObjectifMineral
    End Function

    Public Overrides Function NewTypeFourrageDestination() As ProduitCommunTypeFourrage
        Return New ProduitmondialTypeFourrage
    End Function

    Public Overrides Function GetListeNutrimentsExistants() As List(Of NutrimentProduitCommun)
        ' Existing nutrients for the destination code are read under CODE_PAYS_BASE with 0 as
        ' third argument, the same call the national level makes.
        Return _repositoryDestination.GetListeNutriments(destination.GetCode(), CODE_PAYS_BASE, 0)
    End Function

    Public Overrides Function GerePar(ByVal change As Boolean) As String
        ' Ignores change and the source type: results at this level are always marked "M".
        Return "M"
    End Function
End Class
