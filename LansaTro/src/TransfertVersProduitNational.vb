''' <summary>
''' Sets a TransfertProduit to write into the national level. The constructor selects the national
''' repositories, and the factories build national entity types for the product, its mineral
''' objectives, forage types and nutrients.
''' </summary>
Public Class TransfertVersProduitNational
    Inherits TransfertProduit

    Public Sub New()
        Me._repositoryDestination = New RepositoryProduitNational()
        Me._repositoryNutrimentDestination = New RepositoryNutrimentProduitNational()
        Me._repositoryObjectifsDestination = New RepositoryProduitNationalObjectifMineral()
        Me._repositoryTypesFourrageDestination = New RepositoryProduitNationalTypeFourrage()
    End Sub

    Public Overrides Function NewDestination() As ProduitCommun
        Return New ProduitNational
    End Function

    Public Overrides Function NewObjectifDestination() As ProduitCommunObjectifMineral
        Return New ProduitNationalObjectifMineral
    End Function

    Public Overrides Function NewTypeFourrageDestination() As ProduitCommunTypeFourrage
        Return New ProduitNationalTypeFourrage
    End Function

    Public Overrides Function NewNutrimentDestination() As NutrimentProduitCommun
        Return New NutrimentProduitNational
    End Function

    Public Overrides Function GetListeNutrimentsExistants() As List(Of NutrimentProduitCommun)
        ' Existing nutrients for the destination code are read under CODE_PAYS_BASE with 0 as
        ' third argument, as at the world level.
        Return _repositoryDestination.GetListeNutriments(destination.GetCode(), CODE_PAYS_BASE, 0)
    End Function

    Public Overrides Function GerePar(ByVal change As Boolean) As String
        ' change forces "N". Otherwise a ProduitMondial source keeps the code "M", so a product
        ' copied unchanged from the world level stays marked as world-managed. Any other source
        ' gives "N".
        If change Then
            Return "N"
        End If

        If TypeOf source Is ProduitMondial Then
            Return "M"
        End If

        Return "N"
    End Function
End Class
