''' <summary>
''' Passes the source object to Repository.Create for PRODUIT_OBJECTIF_MINERAL through a newly built
''' Repository. Four integer key columns are declared: Code_objectif_mineral, Code_produit,
''' Code_user and Code_region_user. Statut is the byte column. The empty non-key list adds nothing
''' to the union.
''' </summary>
Public Class RepositoryProduitObjectifMineral
    Implements IRepositoryObjectifsMineral
    Private nomTable As String = "PRODUIT_OBJECTIF_MINERAL"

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
        "Code_produit",
        "Code_user",
        "Code_region_user"}
    End Function

    Private Function GetListeIntNonKey() As String()
        Return {}
    End Function



End Class
