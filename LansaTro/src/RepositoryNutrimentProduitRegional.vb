' Runs Create for nutriment_produit_regional: its column names are grouped into one list per data
' type, loaded into a RepositoryBuilder, and the resulting Repository is given the table name and
' the source object.
Imports System.Data.SqlServerCe

Public Class RepositoryNutrimentProduitRegional
    Implements IRepositoryNutrimentProduit

    Private nomTable As String = "nutriment_produit_regional"

    Sub Create(ByVal source As Object) Implements IRepositoryNutrimentProduit.Create
        Dim builder As New RepositoryBuilder
        ' The chained setters load all five typed lists before the chain's result is used as the
        ' Repository for Create.
        Dim repository As Repository = builder.SetListeInt(GetListeInt()).SetListeBool(GetListeBool()).SetListeByte(GetListeByte()).SetListeFloat(GetListeFloat()).SetListeString(GetListeString())
        repository.Create(nomTable, source)

    End Sub

#Region "Liste colonnes par type"
    Private Function GetListeInt() As String()
        ' Union keeps the key columns first and drops duplicates. The non-key list is empty, so
        ' this returns the three key names.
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
        ' Here the key pairs the nutriment and regional product codes with Code_region rather than
        ' a country or user code.
        Return {"Code_nutriment", "Code_produit_regional", "Code_region"}
    End Function
    Private Function GetListeIntNonKey() As String()
        Return {}
    End Function
#End Region
End Class
