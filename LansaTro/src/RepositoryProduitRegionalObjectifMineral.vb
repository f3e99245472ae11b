''' <summary>
''' Passes the source object to Repository.Create for PRODUIT_REGIONAL_OBJECTIF_MINERAL, building a
''' fresh Repository each call. The integer columns are Code_objectif_mineral, Code_produit_regional
''' and Code_region, and Statut is the byte column. The non-key list is empty, so Union returns only
''' these three keys.
''' </summary>
Public Class RepositoryProduitRegionalObjectifMineral
    Implements IRepositoryObjectifsMineral
    Private nomTable As String = "PRODUIT_REGIONAL_OBJECTIF_MINERAL"

    Public Sub Create(source As Object) Implements IRepositoryObjectifsMineral.Create
        Dim builder = New RepositoryBuilder()
        Dim repoPresentation As Repository = builder.SetListeInt(GetListeInt()).SetListeByte(GetListeByte())
        repoPresentation.Create(nomTable, source)
    End Sub

    Private Function GetListeInt() As String()
        Return GetListeIntKey().Union(GetListeIntNonKey).ToArray
    End Function

    Private Function GetListeByte() As String()
        Return {"Statut"}
    End Function

    Private Function GetListeIntKey() As String()
        Return {"Code_objectif_mineral",
        "Code_produit_regional",
        "Code_region"}
    End Function

    Private Function GetListeIntNonKey() As String()
        Return {}
    End Function

End Class
