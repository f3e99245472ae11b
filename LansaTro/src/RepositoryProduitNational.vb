''' <summary>
''' Persists and reads country-level products, identified by the pair of product code and country
''' code. Create and Save hand typed column-name lists to a RepositoryBuilder: Create merges all
''' integer columns, while Save passes the two-column key apart from the non-key integers. GetById,
''' GetCodeByName and the Supprimer methods filter on the fixed CODE_PAYS_BASE. GetListeNutriments,
''' GetListeObjectifs and GetListeTypesFourrage instead filter on their codePays argument, which
''' defaults to 0. Rows are copied onto same-named properties by reflection, with failures shown,
''' logged and skipped.
''' </summary>
Public Class RepositoryProduitNational
    Implements IRepositoryProduit

    ''' <summary>
    ''' Table name given to Repository.Create and Repository.Save; the hand-written queries below
    ''' name PRODUIT_NATIONAL and its child tables directly.
    ''' </summary>
    Private nomTable As String = "produit_national"

    Public Sub Create(source As Object) Implements IRepositoryProduit.Create
        Dim myRespositoryBuilder As New RepositoryBuilder()
        ' Integer columns come merged from GetListeInt, so both key columns are passed as ordinary
        ' integer values.
        Dim myRepository As Repository = myRespositoryBuilder.SetListeInt(GetListeInt).SetListeBool(GetListeBool).SetListeByte(GetListeByte).SetListeDate(GetListeDate).SetListeFloat(GetListeFloat).SetListeString(GetListeString)
        myRepository.Create(nomTable, source)
    End Sub

    Public Sub Save(source As Object) Implements IRepositoryProduit.Save
        Dim myRespositoryBuilder As New RepositoryBuilder()
        ' The key columns Code_produit_national and Code_pays go in their own list, separate from
        ' the seven non-key integers.
        Dim myRepository As Repository = myRespositoryBuilder.SetListeIntKey(GetListeIntKey).SetListeIntNonKey(GetListeIntNonKey).SetListeBool(GetListeBool).SetListeByte(GetListeByte).SetListeDate(GetListeDate).SetListeFloat(GetListeFloat).SetListeString(GetListeString)
        myRepository.Save(nomTable, source)
    End Sub

    Private Function GetListeString() As String() Implements IRepositoryProduit.GetListeString
        ' Five text columns, compared with only Nom for world products.
        Return {"Nom", "Conseil_incorporation", "Code_gescom", "Code_formulation", "Origine"}
    End Function

    Private Function GetListeInt() As String()
        ' Key names come first and duplicates are dropped: the two key columns plus the seven
        ' non-key codes give nine names.
        Dim x = GetListeIntKey.Union(GetListeIntNonKey)
        Return x.ToArray
    End Function

    Private Function GetListeByte() As String()
        Return {"Statut"}
    End Function

    Private Function GetListeBool() As String()
        ' Prix_ms is stored as a boolean column, next to the three flags shared with world
        ' products.
        Return {"Prix_ms", "Ingestibilite", "Obsolete", "Cultivable"}
    End Function

    Private Function GetListeDate() As String()
        Return {"Date_creation", "Date_modif"}
    End Function

    Private Function GetListeFloat() As String()
        ' Prix_kg and Surtaxe exist only for national products; Mini_incorporation is shared with
        ' world products.
        Return {"Prix_kg", "Surtaxe", "Mini_incorporation"}
    End Function

    Private Function GetListeIntKey() As String()
        ' Two-column key: a product code is unique only within a country.
        Return {"Code_produit_national", "Code_pays"}
    End Function

    Private Function GetListeIntNonKey() As String()
        Return {"Code_categorie", "Code_ingestibilite", "Code_marque", "Code_gamme", "Code_produit_orig", "Code_entite_orig", "Code_gamme_mineral"}
    End Function

    Public Function GetById(id As Integer) As ProduitCommun Implements IRepositoryProduit.GetById
        Dim myProduitNational As New ProduitNational
        Dim mySqlQuery As String
        Dim i As Integer
        i = 0
        ' The country is always CODE_PAYS_BASE, not a caller value; with no match the loop never
        ' runs and an empty ProduitNational is returned.
        mySqlQuery = "Select * from PRODUIT_NATIONAL where Code_produit_national = " & id & " and Code_pays = " & CODE_PAYS_BASE

        Dim myListeRows As IList = myBaseConnector.GetAllLignes(mySqlQuery)
        For Each myRow In myListeRows
            For j = 0 To myRow.FieldCount - 1
                ' Column names pass through AjustCase before lookup; a column with no matching
                ' property makes GetProperty return Nothing, and the SetValue call then fails into
                ' the Catch.
                Dim NomColonne As String = AjustCase(myRow.GetName(j))
                Dim myProperty As Reflection.PropertyInfo = myProduitNational.GetType.GetProperty(NomColonne)

                Try
                    If IsDBNull(myRow.Item(j)) Then
                        myProperty.SetValue(myProduitNational, Nothing, Nothing)
                    Else
                        myProperty.SetValue(myProduitNational, CType(myRow.Item(j), Object), Nothing)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                    EcritLog(ex.Message)
                End Try
            Next
        Next
        Return myProduitNational
    End Function

    Public Function GetCodeByName(nom As String) As Integer Implements IRepositoryProduit.GetCodeByName
        Dim sqlQuery As String
        Dim myCode As Integer = 0

        ' Quotes in nom are doubled to keep it inside the literal; if several rows match, the last
        ' one read wins, and with none the result is 0.
        sqlQuery = "Select Code_produit_national from PRODUIT_NATIONAL where Nom = '" & Replace(nom, "'", "''") & "' and Code_pays = " & CODE_PAYS_BASE
        Dim myListeRows As IList = myBaseConnector.GetAllLignes(sqlQuery)
        For Each myRow In myListeRows
            myCode = CType(myRow.Item(0), Integer)
        Next

        Return myCode
    End Function

    Public Sub SupprimerNutriments(id As Integer, origine As Boolean) Implements IRepositoryProduit.SupprimerNutriments
        Dim mySqlQuerySuppr As String
        mySqlQuerySuppr = "Delete from NUTRIMENT_PRODUIT_NATIONAL where Code_produit_national = " & id & " and Code_pays = " & CODE_PAYS_BASE
        ' With origine True, rows whose Gere_par is 'N' survive; for example, of rows with
        ' Gere_par 'N' and 'X' only the 'X' row is deleted. Under SQL comparison rules, rows with
        ' a null Gere_par also fail the <> test and are kept.
        If origine Then
            mySqlQuerySuppr = mySqlQuerySuppr + " and Gere_par <> 'N'"
        End If
        myBaseConnector.LanceRequete(mySqlQuerySuppr)
    End Sub

    Public Function GetListeNutriments(codeProduit As Integer, Optional codePays As Integer = 0, Optional codeEntite2 As Integer = 0) As Generic.List(Of NutrimentProduitCommun) Implements IRepositoryProduit.GetListeNutriments
        Dim mySqlQuery As String
        ' Filters on codePays as given; a call passing only codeProduit queries country 0, not
        ' CODE_PAYS_BASE.
        mySqlQuery = "Select * from NUTRIMENT_PRODUIT_NATIONAL where Code_produit_national = " & codeProduit & " and Code_pays = " & codePays

        Dim myListeNutriments As New List(Of NutrimentProduitCommun)

        Dim maListeRows As IList = myBaseConnector.GetAllLignes(mySqlQuery)

        For Each row In maListeRows
            ' A fresh NutrimentProduitNational per row, filled by the same reflection mapping as
            ' GetById.
            Dim monNutrimentProduitNational As New NutrimentProduitNational

            For i = 0 To row.FieldCount - 1
                Dim NomColonne As String = AjustCase(row.GetName(i))
                Dim myProperty As Reflection.PropertyInfo = monNutrimentProduitNational.GetType.GetProperty(NomColonne)

                Try
                    If IsDBNull(row.Item(i)) Then
                        myProperty.SetValue(monNutrimentProduitNational, Nothing, Nothing)
                    Else
                        myProperty.SetValue(monNutrimentProduitNational, CType(row.Item(i), Object), Nothing)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                    EcritLog(ex.Message)
                End Try
            Next

            ' Added even if some of its columns failed in the Catch, so entries may be partly
            ' filled.
            myListeNutriments.Add(monNutrimentProduitNational)
        Next
        Return myListeNutriments
    End Function

    Sub SupprimerObjectifs(id As Integer) Implements IRepositoryProduit.SupprimerObjectifs
        Dim mySqlQuery As String
        ' Deletes every mineral-objective link of the product within the base country only.
        mySqlQuery = "Delete from PRODUIT_NATIONAL_OBJECTIF_MINERAL where Code_produit_national = " & id & " and Code_pays = " & CODE_PAYS_BASE
        myBaseConnector.LanceRequete(mySqlQuery)
    End Sub

    Sub SupprimerTypesFourrage(id As Integer) Implements IRepositoryProduit.SupprimerTypesFourrage
        Dim mySqlQuery As String
        ' Deletes every forage-type link of the product within the base country only.
        mySqlQuery = "Delete from PRODUIT_NATIONAL_TYPE_FOURRAGE where Code_produit_national = " & id & " and Code_pays = " & CODE_PAYS_BASE
        myBaseConnector.LanceRequete(mySqlQuery)
    End Sub

    Public Function GetListeObjectifs(codeProduit As Integer, Optional codePays As Integer = 0, Optional codeEntite2 As Integer = 0) As Generic.List(Of Integer) Implements IRepositoryProduit.GetListeObjectifs
        Dim mySqlQuery As String
        ' Uses the codePays argument, like GetListeNutriments, so the default 0 selects a
        ' different country than the delete methods.
        mySqlQuery = "Select * from PRODUIT_NATIONAL_OBJECTIF_MINERAL where Code_produit_national = " & codeProduit & " and Code_pays = " & codePays

        Dim myListeObjectifs As New List(Of Integer)
        Dim maListeRows As IList = myBaseConnector.GetAllLignes(mySqlQuery)

        For Each myRow In maListeRows
            ' Each row contributes its CODE_OBJECTIF_MINERAL value, converted to Integer on Add;
            ' no rows gives an empty list.
            myListeObjectifs.Add(myRow("CODE_OBJECTIF_MINERAL"))
        Next

        Return myListeObjectifs
    End Function

    Public Function GetListeTypesFourrage(codeProduit As Integer, Optional codePays As Integer = 0, Optional codeEntite2 As Integer = 0) As Generic.List(Of Integer) Implements IRepositoryProduit.GetListeTypesFourrage
        Dim mySqlQuery As String
        mySqlQuery = "Select * from PRODUIT_NATIONAL_TYPE_FOURRAGE where Code_produit_national = " & codeProduit & " and Code_pays = " & codePays

        Dim myListeTypes As New List(Of Integer)
        Dim maListeRows As IList = myBaseConnector.GetAllLignes(mySqlQuery)

        For Each myRow In maListeRows
            ' Collects CODE_TYPE_FOURRAGE from each row in the same way as GetListeObjectifs.
            myListeTypes.Add(myRow("CODE_TYPE_FOURRAGE"))
        Next

        Return myListeTypes
    End Function

End Class
