''' <summary>
''' Sets a TransfertProduit to write into the base Produit level. The constructor picks the Produit
''' repositories. The New factories build the matching Produit entities for the product, its
''' nutrients, mineral objectives and forage types. GerePar chooses the management code stored with
''' the result.
''' </summary>
Public Class TransfertVersProduitEleveur
    Inherits TransfertProduit

    Public Sub New()
        Me._repositoryDestination = New RepositoryProduit()
        Me._repositoryNutrimentDestination = New RepositoryNutrimentProduit()
        Me._repositoryObjectifsDestination = New RepositoryProduitObjectifMineral()
        Me._repositoryTypesFourrageDestination = New RepositoryProduitTypeFourrage()
    End Sub

    Public Overrides Function NewDestination() As ProduitCommun
        Return New Produit
    End Function

    Public Overrides Function NewNutrimentDestination() As NutrimentProduitCommun
        Return New NutrimentProduit
    End Function

    Public Overrides Function NewObjectifDestination() As ProduitCommunObjectifMineral
        Return New ProduitObjectifMineral
    End Function

    Public Overrides Function NewTypeFourrageDestination() As ProduitCommunTypeFourrage
        Return New ProduitTypeFourrage
    End Function

    Public Overrides Function GetListeNutrimentsExistants() As List(Of NutrimentProduitCommun)
        ' Existing nutrients are looked up by destination code under both CODE_TECHNICIEN_BASE and
        ' CODE_REGION_BASE, whereas the other levels pass one base code and 0.
        Return _repositoryDestination.GetListeNutriments(destination.GetCode(), CODE_TECHNICIEN_BASE, CODE_REGION_BASE)
    End Function

    Public Overrides Function GerePar(ByVal change As Boolean) As String
        ' A changed product is marked "T". Otherwise the source level decides: a ProduitNational
        ' source gives "N", a ProduitRegional source gives "R", and any other source gives "T".
        If change Then
            Return "T"
        End If

        If TypeOf source Is ProduitNational Then
            Return "N"
        ElseIf TypeOf source Is ProduitRegional Then
            Return "R"
        End If
        Return "T"
    End Function

End Class
