''' <summary>
''' Persists and reads world-level products and their linked nutrient, mineral-objective and
''' forage-type rows in the produit_mondial tables. Create and Save hand typed column-name lists to
''' a RepositoryBuilder and let the resulting Repository write the source object. Create receives
''' every integer column in one merged list, while Save receives key and non-key integer columns
''' separately. Reads build SQL text, fetch rows through the shared myBaseConnector and copy each
''' column onto the same-named property by reflection, logging any failure and moving on. The
''' Supprimer methods delete child rows keyed only on the product code.
''' </summary>
Public Class RepositoryProduitMondial
    Implements IRepositoryProduit

    ''' <summary>
    ''' Table name passed to Repository.Create and Repository.Save; the read and delete queries
    ''' below name their tables directly instead.
    ''' </summary>
    Private nomTable As String = "produit_mondial"

    Public Sub Create(source As Object) Implements IRepositoryProduit.Create
        Dim myRespositoryBuilder As New RepositoryBuilder()
        ' Integer columns arrive merged through GetListeInt, so the key column
        ' Code_produit_mondial is given as an ordinary integer value alongside the others.
        Dim myRepository As Repository = myRespositoryBuilder.SetListeInt(GetListeInt).SetListeBool(GetListeBool).SetListeByte(GetListeByte).SetListeDate(GetListeDate).SetListeFloat(GetListeFloat).SetListeString(GetListeString)
        myRepository.Create(nomTable, source)
    End Sub

    Public Sub Save(source As Object) Implements IRepositoryProduit.Save
        Dim myRespositoryBuilder As New RepositoryBuilder()
        ' Unlike Create, the key and non-key integer columns are passed as two separate lists
        ' rather than merged.
        Dim myRepository As Repository = myRespositoryBuilder.SetListeIntKey(GetListeIntKey).SetListeIntNonKey(GetListeIntNonKey).SetListeBool(GetListeBool).SetListeByte(GetListeByte).SetListeDate(GetListeDate).SetListeFloat(GetListeFloat).SetListeString(GetListeString)
        myRepository.Save(nomTable, source)
    End Sub

    Private Function GetListeString() As String() Implements IRepositoryProduit.GetListeString
        Return {"Nom"}
    End Function

    Private Function GetListeInt() As String()
        ' Union keeps the key names first and drops duplicates: Code_produit_mondial followed by
        ' the five non-key codes gives six names.
        Dim x = GetListeIntKey.Union(GetListeIntNonKey)
        Return x.ToArray
    End Function

    Private Function GetListeByte() As String()
        Return {"Statut"}
    End Function

    Private Function GetListeBool() As String()
        Return {"Ingestibilite", "Obsolete", "Cultivable"}
    End Function

    Private Function GetListeDate() As String()
        Return {"Date_creation", "Date_modif"}
    End Function

    Private Function GetListeFloat() As String()
        Return {"Mini_incorporation"}
    End Function

    Private Function GetListeIntKey() As String()
        Return {"Code_produit_mondial"}
    End Function

    Private Function GetListeIntNonKey() As String()
        Return {"Code_categorie", "Code_ingestibilite", "Code_marque", "Code_gamme", "Code_gamme_mineral"}
    End Function

    Public Function GetById(id As Integer) As ProduitCommun Implements IRepositoryProduit.GetById
        Dim myProduitMondial As New ProduitMondial
        Dim mySqlQuery As String
        Dim i As Integer
        i = 0
        ' With no matching row the loop never runs and a new ProduitMondial with default property
        ' values is returned; with several rows, later rows overwrite earlier ones.
        mySqlQuery = "Select * from PRODUIT_MONDIAL where Code_produit_mondial = " & id

        Dim myListeRows As IList = myBaseConnector.GetAllLignes(mySqlQuery)
        For Each myRow In myListeRows
            For j = 0 To myRow.FieldCount - 1
                ' AjustCase turns the database column name into the property name; if
                ' ProduitMondial has no such property, GetProperty returns Nothing and the
                ' SetValue call below throws into the Catch.
                Dim NomColonne As String = AjustCase(myRow.GetName(j))
                Dim myProperty As Reflection.PropertyInfo = myProduitMondial.GetType.GetProperty(NomColonne)

                Try
                    ' DBNull is replaced by Nothing, so the property ends up empty or at its
                    ' default rather than receiving a DBNull instance.
                    If IsDBNull(myRow.Item(j)) Then
                        myProperty.SetValue(myProduitMondial, Nothing, Nothing)
                    Else
                        myProperty.SetValue(myProduitMondial, CType(myRow.Item(j), Object), Nothing)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                    EcritLog(ex.Message)
                End Try
            Next
        Next
        Return myProduitMondial
    End Function

    Public Function GetCodeByName(nom As String) As Integer Implements IRepositoryProduit.GetCodeByName
        Dim sqlQuery As String
        Dim myCode As Integer = 0

        ' Single quotes are doubled so a name such as l'orge stays inside the SQL literal; if
        ' several products share the name the last row read wins, and with none the result is 0.
        sqlQuery = "Select Code_produit_mondial from PRODUIT_MONDIAL where Nom = '" & Replace(nom, "'", "''") & "'"
        Dim myListeRows As IList = myBaseConnector.GetAllLignes(sqlQuery)
        For Each myRow In myListeRows
            myCode = CType(myRow.Item(0), Integer)
        Next

        Return myCode
    End Function

    Public Sub SupprimerNutriments(id As Integer, origine As Boolean) Implements IRepositoryProduit.SupprimerNutriments
        Dim mySqlQuerySuppr As String
        ' Removes every nutrient row of the product; the origine flag is not consulted for world
        ' products, unlike the national repository.
        mySqlQuerySuppr = "Delete from NUTRIMENT_PRODUIT_MONDIAL where Code_produit_mondial = " & id
        myBaseConnector.LanceRequete(mySqlQuerySuppr)
    End Sub

    Public Function GetListeNutriments(codeProduit As Integer, Optional codeEntite As Integer = 0, Optional codeEntite2 As Integer = 0) As Generic.List(Of NutrimentProduitCommun) Implements IRepositoryProduit.GetListeNutriments
        Dim mySqlQuery As String
        ' Only codeProduit filters the query; the two optional codes are not part of it.
        mySqlQuery = "Select * from NUTRIMENT_PRODUIT_MONDIAL where Code_produit_mondial = " & codeProduit

        Dim myListeNutriments As New List(Of NutrimentProduitCommun)

        Dim maListeRows As IList = myBaseConnector.GetAllLignes(mySqlQuery)

        For Each row In maListeRows
            ' Each row gets a fresh NutrimentProduitMondial, filled by the same reflection mapping
            ' as GetById.
            Dim monNutrimentProduitMondial As New NutrimentProduitMondial

            For i = 0 To row.FieldCount - 1
                Dim NomColonne As String = AjustCase(row.GetName(i))
                Dim myProperty As Reflection.PropertyInfo = monNutrimentProduitMondial.GetType.GetProperty(NomColonne)

                Try
                    If IsDBNull(row.Item(i)) Then
                        myProperty.SetValue(monNutrimentProduitMondial, Nothing, Nothing)
                    Else
                        myProperty.SetValue(monNutrimentProduitMondial, CType(row.Item(i), Object), Nothing)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                    EcritLog(ex.Message)
                End Try
            Next
            ' The object is added even if some of its columns failed in the Catch, so entries may
            ' be partly filled.
            myListeNutriments.Add(monNutrimentProduitMondial)
        Next
        Return myListeNutriments

    End Function

    ''' <summary>
    ''' Removes every mineral-objective link of the product in a single statement.
    ''' </summary>
    Sub SupprimerObjectifs(id As Integer) Implements IRepositoryProduit.SupprimerObjectifs
        Dim mySqlQuery As String
        mySqlQuery = "Delete from PRODUIT_MONDIAL_OBJECTIF_MINERAL where Code_produit_mondial = " & id
        myBaseConnector.LanceRequete(mySqlQuery)
    End Sub

    Sub SupprimerTypesFourrage(id As Integer) Implements IRepositoryProduit.SupprimerTypesFourrage
        Dim mySqlQuery As String
        mySqlQuery = "Delete from PRODUIT_MONDIAL_TYPE_FOURRAGE where Code_produit_mondial = " & id
        myBaseConnector.LanceRequete(mySqlQuery)
    End Sub

    Public Function GetListeObjectifs(codeProduit As Integer, Optional codeEntite1 As Integer = 0, Optional codeEntite2 As Integer = 0) As Generic.List(Of Integer) Implements IRepositoryProduit.GetListeObjectifs
        Dim mySqlQuery As String
        mySqlQuery = "Select * from PRODUIT_MONDIAL_OBJECTIF_MINERAL where Code_produit_MONDIAL = " & codeProduit

        Dim myListeObjectifs As New List(Of Integer)
        Dim maListeRows As IList = myBaseConnector.GetAllLignes(mySqlQuery)

        For Each myRow In maListeRows
            ' Each row contributes its CODE_OBJECTIF_MINERAL value, converted to Integer on Add;
            ' no rows gives an empty list.
            myListeObjectifs.Add(myRow("CODE_OBJECTIF_MINERAL"))
        Next

        Return myListeObjectifs
    End Function

    Public Function GetListeTypesFourrage(codeProduit As Integer, Optional codeRecodeEntite1gion As Integer = 0, Optional codeEntite2 As Integer = 0) As Generic.List(Of Integer) Implements IRepositoryProduit.GetListeTypesFourrage
        Dim mySqlQuery As String
        mySqlQuery = "Select * from PRODUIT_MONDIAL_TYPE_FOURRAGE where Code_produit_MONDIAL = " & codeProduit

        Dim myListeTypes As New List(Of Integer)
        Dim maListeRows As IList = myBaseConnector.GetAllLignes(mySqlQuery)

        For Each myRow In maListeRows
            ' Same pattern as GetListeObjectifs, collecting CODE_TYPE_FOURRAGE from each row.
            myListeTypes.Add(myRow("CODE_TYPE_FOURRAGE"))
        Next

        Return myListeTypes
    End Function

End Class
