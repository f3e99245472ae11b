''' <summary>
''' Passes the source object to Repository.Create for PRODUIT_MONDIAL_TYPE_FOURRAGE, building a new
''' Repository each time. The integer columns are Code_type_fourrage and Code_produit_mondial, and
''' Statut is the byte column. The non-key list is empty, so the union holds only these two key
''' names.
''' </summary>
Public Class RepositoryProduitMondialTypeFourrage
    Implements IRepositoryTypesFourrage
    Private nomTable As String = "PRODUIT_MONDIAL_TYPE_FOURRAGE"

    Public Sub Create(source As Object) Implements IRepositoryTypesFourrage.Create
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
        Return {"Code_type_fourrage",
        "Code_produit_mondial"}
    End Function

    Private Function GetListeIntNonKey() As String()
        Return {}
    End Function
End Class
