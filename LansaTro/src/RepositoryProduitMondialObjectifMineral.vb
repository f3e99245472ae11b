''' <summary>
''' Hands the source object to Repository.Create for PRODUIT_MONDIAL_OBJECTIF_MINERAL through a
''' Repository built anew on each call. The builder is told that Code_objectif_mineral and
''' Code_produit_mondial are integer columns and Statut is a byte column. Union would drop duplicate
''' names, and the empty non-key list leaves just the two keys.
''' </summary>
Public Class RepositoryProduitMondialObjectifMineral
    Implements IRepositoryObjectifsMineral
    Private nomTable As String = "PRODUIT_MONDIAL_OBJECTIF_MINERAL"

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
        "Code_produit_mondial"}
    End Function

    Private Function GetListeIntNonKey() As String()
        Return {}
    End Function
End Class
