' Persists and reads product data for the produit table and three related link tables. Create and
' Save assemble a Repository from the fixed column lists below, grouped by value type, and let it
' generate the INSERT or UPDATE. The read methods select rows by product code plus user and region
' codes. They then either copy each column into the property of the matching adjusted name by
' reflection, or collect one integer column into a list. The delete methods remove link rows
' scoped by the same three codes.
Imports System.Data.OleDb
Imports System.Reflection

Public Class RepositoryProduit
    Implements IRepositoryProduit

    Private ReadOnly nomTable As String = "produit"
    ''' <summary>
    ''' Inserts every listed column, keys included, since GetListeInt joins the key and non-key
    ''' names.
    ''' </summary>
    Public Sub Create(source As Object) Implements IRepositoryProduit.Create
        Dim builder As New RepositoryBuilder
        Dim repo As Repository = builder.SetListeInt(GetListeInt).
            SetListeBool(GetListeBool).
            SetListeByte(GetListeByte).
            SetListeDate(GetListeDate).
            SetListeFloat(GetListeFloat).
            SetListeString(GetListeString)

        repo.Create(nomTable, source)
    End Sub

    ''' <summary>
    ''' Key names go only to the WHERE clause and non-key integers to the SET clause, so the three
    ''' key codes of an existing row stay unchanged.
    ''' </summary>
    Public Sub Save(source As Object) Implements IRepositoryProduit.Save
        Dim builder As New RepositoryBuilder
        Dim repo As Repository = builder.SetListeIntKey(GetListeIntKey).
            SetListeIntNonKey(GetListeIntNonKey).
            SetListeBool(GetListeBool).
            SetListeByte(GetListeByte).
            SetListeDate(GetListeDate).
            SetListeFloat(GetListeFloat).
            SetListeString(GetListeString)

        repo.Save(nomTable, source)
    End Sub

    ''' <summary>
    ''' Every name in these lists must be both a column of produit and a public property of the
    ''' object passed to Create or Save. Its type must also suit the converter chosen for its group.
    ''' </summary>
    Private Function GetListeString() As String() Implements IRepositoryProduit.GetListeString
        Return {"Nom",
                "Conseil_incorporation",
                "Code_formulation",
                "Origine"}
    End Function
    ''' <summary>
    ''' Union keeps the key names first and drops any repeated name, so a name present in both lists
    ''' is inserted only once.
    ''' </summary>
    Private Function GetListeInt() As String()
        Dim resultat = GetListeIntKey.Union(GetListeIntNonKey)
        Return resultat.ToArray
    End Function
    Private Function GetListeByte() As String()
        Return {"Statut"}
    End Function
    Private Function GetListeBool() As String()
        Return {"Prix_ms",
                "Ingestibilite",
                "Obsolete",
                "Cultivable",
                "Regional",
                "Compose",
                "Myriade",
                "Transfert_manuel"}
    End Function
    Private Function GetListeDate() As String()
        Return {"Date_creation",
                "Date_modif",
                "Date_derniere_utilisation",
                "Date_archivage"}
    End Function
    Private Function GetListeFloat() As String()
        Return {"Prix_kg",
                "Surtaxe",
                "Mini_incorporation"}
    End Function
    Private Function GetListeIntKey() As String()
        Return {"Code_produit",
                "Code_user",
                "Code_region_user"}
    End Function
    Private Function GetListeIntNonKey() As String()
        Return {"Code_eleveur",
                "Code_technicien",
                "Code_categorie",
                "Code_ingestibilite",
                "Code_marque",
                "Code_gamme",
                "Code_produit_orig",
                "Code_entite_orig",
                "Code_lettre_carte",
                "Code_calcul",
                "Code_region",
                "Code_gamme_mineral"}
    End Function
    ''' <summary>
    ''' Builds a Produit whose properties mirror the columns of the matching row. If no row matches,
    ''' the fresh Produit with its default values is returned; if several match, later rows
    ''' overwrite earlier ones. The user and region codes come from CODE_TECHNICIEN_BASE and
    ''' CODE_REGION_BASE rather than from parameters.
    ''' </summary>
    Public Function GetById(id As Integer) As ProduitCommun Implements IRepositoryProduit.GetById
        Dim requete, nomColonne, nomPropriete As String
        Dim value As Object
        Dim prop As PropertyInfo
        Dim produit As New Produit

        requete = "Select * from PRODUIT where Code_produit = " & id & " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE


        Dim liste = myBaseConnector.GetAllLignes(requete)

        For Each ligne In liste
            For i As Integer = 0 To CInt(ligne.FieldCount - 1)
                nomColonne = ligne.GetName(i)
                ' The property looked up is whatever name AjustCase returns for the column.
                nomPropriete = AjustCase(nomColonne)
                prop = produit.GetType.GetProperty(nomPropriete)
                ' A failure on one column, including a column with no matching property (prop is
                ' Nothing), is shown in a message box and logged. The loop then moves on, so the
                ' object can come back partly filled.
                Try
                    value = ligne.Item(i)
                    ' DBNull cannot be stored in a typed property, so database nulls are written
                    ' as Nothing.
                    If IsDBNull(value) Then
                        prop.SetValue(produit, Nothing, Nothing)
                    Else
                        prop.SetValue(produit, ligne.Item(i), Nothing)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                    EcritLog(ex.Message)
                End Try
            Next
        Next
        Return produit
    End Function
    ''' <summary>
    ''' Returns 0 when no product has this name for the base user and region codes. If several do,
    ''' the code of the last row read wins.
    ''' </summary>
    Public Function GetCodeByName(nom As String) As Integer Implements IRepositoryProduit.GetCodeByName
        Dim requete As String
        Dim id As Integer = 0
        requete = "Select Code_produit from PRODUIT where Nom = '" & Replace(nom, "'", "''") & "' and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
        Dim liste = myBaseConnector.GetAllLignes(requete)

        For Each ligne In liste
            id = ligne.Item(0)
        Next

        Return id
    End Function
    ''' <summary>
    ''' When origine is True, rows whose Gere_par equals 'T' are kept. Rows with a null Gere_par are
    ''' kept too, because under SQL comparison rules null &lt;&gt; 'T' is not true.
    ''' </summary>
    Public Sub SupprimerNutriments(id As Integer, origine As Boolean) Implements IRepositoryProduit.SupprimerNutriments
        Dim requete As String
        requete = "Delete from NUTRIMENT_PRODUIT where Code_produit = " & id & " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
        If origine Then
            requete &= " and Gere_par <> 'T'"
        End If
        myBaseConnector.LanceRequete(requete)
    End Sub
    ''' <summary>
    ''' Unlike GetById, the user and region codes are parameters defaulting to 0 rather than the
    ''' base constants. Each row becomes its own NutrimentProduit, filled column by column as in
    ''' GetById, and is added even if some columns failed.
    ''' </summary>
    Public Function GetListeNutriments(codeProduit As Integer, Optional codeUser As Integer = 0, Optional ByVal codeRegionUser As Integer = 0) As List(Of NutrimentProduitCommun) Implements IRepositoryProduit.GetListeNutriments
        Dim requete, nomColonne, nomPropriete As String
        Dim listeNutriments As New List(Of NutrimentProduitCommun)
        Dim value As Object
        Dim prop As PropertyInfo
        Dim nutriment As NutrimentProduit

        requete = "Select * from NUTRIMENT_PRODUIT where " & "Code_produit = " & codeProduit & " and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser
        Dim liste = myBaseConnector.GetAllLignes(requete)

        For Each ligne In liste
            nutriment = New NutrimentProduit
            For i As Integer = 0 To CInt(ligne.FieldCount - 1)
                nomColonne = ligne.GetName(i)
                nomPropriete = AjustCase(nomColonne)
                prop = nutriment.GetType.GetProperty(nomPropriete)
                Try
                    value = ligne.Item(i)
                    If IsDBNull(value) Then
                        prop.SetValue(nutriment, Nothing, Nothing)
                    Else
                        prop.SetValue(nutriment, ligne.Item(i), Nothing)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                    EcritLog(ex.Message)
                End Try
            Next
            listeNutriments.Add(nutriment)
        Next

        Return listeNutriments
    End Function
    ''' <summary>
    ''' Removes every PRODUIT_OBJECTIF_MINERAL row of the product for the base user and region
    ''' codes; the produit row itself is left as is.
    ''' </summary>
    Public Sub SupprimerObjectifs(id As Integer) Implements IRepositoryProduit.SupprimerObjectifs
        Dim requete As String
        requete = "Delete from PRODUIT_OBJECTIF_MINERAL where Code_produit = " & id & " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
        myBaseConnector.LanceRequete(requete)
    End Sub
    Public Sub SupprimerTypesFourrage(id As Integer) Implements IRepositoryProduit.SupprimerTypesFourrage
        Dim requete As String
        requete = "Delete from PRODUIT_TYPE_FOURRAGE where Code_produit = " & id & " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
        myBaseConnector.LanceRequete(requete)
    End Sub
    ''' <summary>
    ''' Collects the CODE_OBJECTIF_MINERAL column of each matching row. An empty list means no row
    ''' exists for these three codes.
    ''' </summary>
    Public Function GetListeObjectifs(codeProduit As Integer, Optional codeUser As Integer = 0, Optional ByVal codeRegionUser As Integer = 0) As List(Of Integer) Implements IRepositoryProduit.GetListeObjectifs
        Dim requete As String

        requete = "Select * from PRODUIT_OBJECTIF_MINERAL where " & "Code_produit = " & codeProduit & " and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser
        Dim listeObjectifs As New List(Of Integer)

        Dim liste = myBaseConnector.GetAllLignes(requete)

        For Each ligne In liste
            listeObjectifs.Add(ligne("CODE_OBJECTIF_MINERAL"))
        Next
        Return listeObjectifs
    End Function
    ''' <summary>
    ''' Same pattern as GetListeObjectifs, reading CODE_TYPE_FOURRAGE from PRODUIT_TYPE_FOURRAGE.
    ''' </summary>
    Public Function GetListeTypesFourrage(codeProduit As Integer, Optional codeUser As Integer = 0, Optional ByVal codeRegionUser As Integer = 0) As List(Of Integer) Implements IRepositoryProduit.GetListeTypesFourrage
        Dim requete As String

        requete = "Select * from PRODUIT_TYPE_FOURRAGE where " & "Code_produit = " & codeProduit & " and Code_user = " & codeUser & " and Code_region_user = " & codeRegionUser
        Dim listeTypes As New List(Of Integer)

        Dim liste = myBaseConnector.GetAllLignes(requete)

        For Each ligne In liste
            listeTypes.Add(ligne("CODE_TYPE_FOURRAGE"))
        Next
        Return listeTypes
    End Function
End Class
