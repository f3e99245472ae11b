''' <summary>
''' Sets a TransfertProduit to write into the regional level. The constructor selects the regional
''' repositories, and the factories build regional entity types for the product, nutrients, mineral
''' objectives and forage types.
''' </summary>
Public Class TransfertVersProduitRegional
    Inherits TransfertProduit

    Public Sub New()
        Me._repositoryDestination = New RepositoryProduitRegional()
        Me._repositoryNutrimentDestination = New RepositoryNutrimentProduitRegional()
        Me._repositoryObjectifsDestination = New RepositoryProduitRegionalObjectifMineral()
        Me._repositoryTypesFourrageDestination = New RepositoryProduitRegionalTypeFourrage()
    End Sub

    Public Overrides Function NewDestination() As ProduitCommun
        Return New ProduitRegional
    End Function

    Public Overrides Function NewNutrimentDestination() As NutrimentProduitCommun
        Return New NutrimentProduitRegional
    End Function

    Public Overrides Function NewObjectifDestination() As ProduitCommunObjectifMineral
        Return New ProduitRegionalObjectifMineral
    End Function

    Public Overrides Function NewTypeFourrageDestination() As ProduitCommunTypeFourrage
        Return New ProduitRegionalTypeFourrage
    End Function

    Public Overrides Function GetListeNutrimentsExistants() As List(Of NutrimentProduitCommun)
        ' Existing nutrients for the destination code are read under CODE_REGION_BASE with 0 as
        ' third argument.
        Return _repositoryDestination.GetListeNutriments(destination.GetCode(), CODE_REGION_BASE, 0)
    End Function

    Public Overrides Function GerePar(ByVal change As Boolean) As String
        ' change forces "R". Otherwise a ProduitNational source keeps "N", so a national product
        ' copied unchanged stays marked as national. Any other source, a world one included, gives
        ' "R".
        If change Then
            Return "R"
        End If

        If TypeOf source Is ProduitNational Then
            Return "N"
        End If

        Return "R"
    End Function
End Class
