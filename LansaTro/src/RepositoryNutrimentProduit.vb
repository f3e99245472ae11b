' Runs Create for the nutriment_produit table: it sorts the table's column names into one list per
' data type, loads those lists into a RepositoryBuilder, and passes the resulting Repository the
' table name and the source object.
Imports System.Data.SqlServerCe

Public Class RepositoryNutrimentProduit
    Implements IRepositoryNutrimentProduit

    Private nomTable As String = "nutriment_produit"

    Sub Create(ByVal source As Object) Implements IRepositoryNutrimentProduit.Create
        Dim builder As New RepositoryBuilder
        ' The chained setters load every typed column list before the chain's result is used as
        ' the Repository, so Create sees all five lists.
        Dim repository As Repository = builder.SetListeInt(GetListeInt()).SetListeBool(GetListeBool()).SetListeByte(GetListeByte()).SetListeFloat(GetListeFloat()).SetListeString(GetListeString())
        repository.Create(nomTable, source)

    End Sub

#Region "Liste colonnes par type"
    Private Function GetListeInt() As String()
        ' Union yields the key columns first and drops duplicates. The non-key list is empty, so
        ' this returns the four key names unchanged.
        Return GetListeIntKey().Union(GetListeIntNonKey()).ToArray()
    End Function
    Private Function GetListeString() As String()
        Return {"Gere_par"}
    End Function
    Private Function GetListeByte() As String()
        Return {"Statut"}
    End Function
    Private Function GetListeBool() As String()
        Return {"Ms"}
    End Function
    Private Function GetListeFloat() As String()
        Return {"Valeur", "Valeur_precedente"}
    End Function
#End Region

#Region "Liste clé - non clé"
    Private Function GetListeIntKey() As String()
        Return {"Code_nutriment", "Code_produit", "Code_user", "Code_region_user"}
    End Function
    Private Function GetListeIntNonKey() As String()
        Return {}
    End Function
#End Region
End Class
