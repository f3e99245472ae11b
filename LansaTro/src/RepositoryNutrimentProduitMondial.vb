' Runs Create for nutriment_produit_mondial the same way as the other nutriment repositories: its
' column names are split into typed lists, given to a RepositoryBuilder, and the resulting
' Repository receives the table name and source object.
Imports System.Data.SqlServerCe

Public Class RepositoryNutrimentProduitMondial
    Implements IRepositoryNutrimentProduit

    Private nomTable As String = "nutriment_produit_mondial"

    Sub Create(ByVal source As Object) Implements IRepositoryNutrimentProduit.Create
        Dim builder As New RepositoryBuilder
        ' Every typed list, including the empty string list, is set on the builder before the
        ' result is used as the Repository.
        Dim repository As Repository = builder.SetListeInt(GetListeInt()).SetListeBool(GetListeBool()).SetListeByte(GetListeByte()).SetListeFloat(GetListeFloat()).SetListeString(GetListeString())
        repository.Create(nomTable, source)

    End Sub

#Region "Liste colonnes par type"
    Private Function GetListeInt() As String()
        ' Union puts the key columns first and removes duplicates. With no non-key columns, this
        ' yields Code_nutriment and Code_produit_mondial.
        Return GetListeIntKey().Union(GetListeIntNonKey()).ToArray()
    End Function
    Private Function GetListeString() As String()
        ' This table has no string columns, so the builder gets an empty list here.
        Return {}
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
        Return {"Code_nutriment", "Code_produit_mondial"}
    End Function
    Private Function GetListeIntNonKey() As String()
        Return {}
    End Function
#End Region
End Class
