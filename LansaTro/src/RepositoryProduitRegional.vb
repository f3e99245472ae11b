''' <summary>
''' Maps a regional product and the rows that depend on it to the database, limiting each operation
''' to a region code. Create and Save build a Repository through RepositoryBuilder from column-name
''' lists grouped by data type, then pass it the table name and the source object. The reading
''' methods build SQL text, fetch rows through myBaseConnector and copy each column into the
''' property of the same name by reflection, after AjustCase adjusts the name. The delete methods
''' remove the nutrient, mineral objective or forage type rows of one product in CODE_REGION_BASE.
''' </summary>
Public Class RepositoryProduitRegional
    Implements IRepositoryProduit

    ''' <summary>
    ''' Table name passed to Repository by Create and Save; the hand-written queries below name
    ''' their tables directly and do not use this field.
    ''' </summary>
    Private nomTable As String = "produit_regional"

    ''' <summary>
    ''' Créer le produit régional
    ''' </summary>
    Public Sub Create(source As Object) Implements IRepositoryProduit.Create
        Dim repositoryBase As New RepositoryBuilder()
        Dim rep As Repository
        ' Integer columns go in as one merged list here, while Save passes key and non-key
        ' integers separately; every list is rebuilt on each call.
        rep = repositoryBase.SetListeInt(GetListeInt). _
            SetListeBool(GetListeBool).SetListeByte(GetListeByte). _
            SetListeDate(GetListeDate).SetListeFloat(GetListeFloat). _
            SetListeString(GetListeString)
        rep.Create(nomTable, source)
    End Sub

    ''' <summary>
    ''' Sauvegarder le produit régional
    ''' </summary>
    Public Sub Save(source As Object) Implements IRepositoryProduit.Save
        Dim repositoryBase As New RepositoryBuilder()
        Dim rep As Repository
        ' The key list holds Code_produit_regional and Code_region, so the builder is told that
        ' the product code and the region code together form the key of the saved row.
        rep = repositoryBase.SetListeIntKey(GetListeIntKey).SetListeIntNonKey(GetListeIntNonKey). _
            SetListeBool(GetListeBool).SetListeByte(GetListeByte). _
            SetListeDate(GetListeDate).SetListeFloat(GetListeFloat). _
            SetListeString(GetListeString)
        rep.Save(nomTable, source)
    End Sub

    ''' <summary>
    ''' Retourne la liste des string du produit régional
    ''' </summary>
    Private Function GetListeString() As String() Implements IRepositoryProduit.GetListeString
        ' Create and Save both use this list and its siblings, so a column added to any list takes
        ' part in both operations.
        GetListeString = New String() {"Nom",
                                "Conseil_incorporation",
                                "Code_gescom",
                                "Code_formulation",
                                "Origine"}
    End Function

    ''' <summary>
    ''' Retourne la liste des int du produit régional
    ''' </summary>
    Private Function GetListeInt() As String()
        ' Union puts the key names first and drops duplicates, giving 9 names:
        ' Code_produit_regional, Code_region, then the 7 non-key codes in order. A name present in
        ' both lists would appear only once.
        Dim liste = GetListeIntKey().Union(GetListeIntNonKey)
        GetListeInt = liste.ToArray
    End Function

    ''' <summary>
    ''' Retourne la liste des byte du produit régional
    ''' </summary>
    Private Function GetListeByte() As String()
        GetListeByte = New String() {"Statut"}
    End Function

    ''' <summary>
    ''' Retourne la liste des bool du produit régional
    ''' </summary>
    Private Function GetListeBool() As String()
        GetListeBool = New String() {"Prix_ms",
                               "Ingestibilite",
                               "Obsolete",
                               "Cultivable",
                               "Compose",
                               "Myriade"}
    End Function

    ''' <summary>
    ''' Retourne la liste des date du produit régional
    ''' </summary>
    Private Function GetListeDate() As String()
        GetListeDate = New String() {"Date_creation",
                              "Date_modif"}
    End Function

    ''' <summary>
    ''' Retourne la liste des float du produit régional
    ''' </summary>
    Private Function GetListeFloat() As String()
        GetListeFloat = New String() {"Prix_kg",
                               "Surtaxe",
                               "Mini_incorporation"}
    End Function

    ''' <summary>
    ''' Retourne la liste des int qui constituent la clé du produit régional
    ''' </summary>
    Private Function GetListeIntKey() As String()
        GetListeIntKey = New String() {"Code_produit_regional",
                                       "Code_region"}
    End Function

    ''' <summary>
    ''' Retourne la liste des int qui ne sont pas dans la clé
    ''' </summary>
    Private Function GetListeIntNonKey() As String()
        GetListeIntNonKey = New String() {"Code_categorie",
                                          "Code_ingestibilite",
                                          "Code_marque",
                                          "Code_gamme",
                                          "Code_produit_orig",
                                          "Code_entite_orig",
                                          "Code_gamme_mineral"}
    End Function

    ''' <summary>
    ''' Lecture du produit à partir de la base
    ''' </summary>
    ''' <remarks>Uniquement le code produit</remarks>
    Function GetById(id As Integer) As ProduitCommun Implements IRepositoryProduit.GetById
        Dim produit As New ProduitRegional
        Dim Requete As String
        Dim Code As Integer = 0
        Dim propInfo As System.Reflection.PropertyInfo
        ' The region is fixed to CODE_REGION_BASE, so a product code that exists only in another
        ' region returns no row.
        Requete = "Select * from PRODUIT_REGIONAL where Code_produit_regional = " & CStr(id) & _
           " and Code_region = " & CODE_REGION_BASE
        Dim Lignes As IList = myBaseConnector.GetAllLignes(Requete)
        ' With no matching row the loop is skipped and a ProduitRegional with default property
        ' values is returned. With several rows, each later row overwrites the values set by
        ' earlier ones.
        For Each ligne In Lignes
            For k = 0 To ligne.FieldCount - 1
                ' AjustCase turns the database column name into the property name to look up.
                ' GetProperty returns Nothing when no property has that name, and the SetValue
                ' call that follows then fails inside the Try like any other error.
                Dim propName = TraitementChaines.AjustCase(ligne.GetName(k))
                propInfo = produit.GetType().GetProperty(propName)
                Try
                    ' A database null becomes Nothing, which reflection turns into the type's
                    ' default for a value-type property, for example 0 for an Integer.
                    If IsDBNull(ligne.Item(k)) Then
                        propInfo.SetValue(produit, Nothing, Nothing)
                    Else
                        propInfo.SetValue(produit, ligne.Item(k), Nothing)
                    End If
                Catch ex As Exception
                    ' A failing column is shown to the user and logged, then reading goes on with
                    ' the next column, so one bad field leaves only that property unset.
                    MsgBox(ex.Message)
                    EcritLog(ex.Message)
                End Try
            Next
        Next
        Return produit
    End Function

    ''' <summary>
    ''' Retourne le code du produit à partir du nom
    ''' </summary>
    Function GetCodeByName(nom As String) As Integer Implements IRepositoryProduit.GetCodeByName
        Dim Requete As String
        Dim Code As Integer = 0
        ' Doubling each apostrophe keeps the name inside the SQL literal, so L'orge becomes
        ' 'L''orge'.
        Requete = "Select Code_produit_regional from PRODUIT_REGIONAL where Nom = '" & Replace(nom, "'", "''") & _
           "' and Code_region = " & CODE_REGION_BASE
        Dim Lignes As IList = myBaseConnector.GetAllLignes(Requete)
        ' Each row overwrites Code, so the last matching row wins; if no row matches, 0 is
        ' returned.
        For Each ligne In Lignes
            Code = ligne.Item(0)
        Next
        Return Code
    End Function

    ''' <summary>
    ''' Supprimer les nutriments d'un produit régional
    ''' </summary>
    Sub SupprimerNutriments(id As Integer, origine As Boolean) Implements IRepositoryProduit.SupprimerNutriments
        Dim Requete As String
        Requete = "Delete from NUTRIMENT_PRODUIT_REGIONAL where Code_produit_regional = " & CStr(id) _
         & " and Code_region = " & CStr(CODE_REGION_BASE)
        ' With origine True, rows whose Gere_par is 'R' are kept and only the others are deleted.
        ' With False, every nutrient row of the product in that region is removed.
        If origine Then
            Requete = Requete & " and Gere_par <> 'R'"
        End If
        myBaseConnector.LanceRequete(Requete)
    End Sub

    ''' <summary>
    ''' Retourne la liste des nutriments du produit pour la région et la formule
    ''' </summary>
    Function GetListeNutriments(codeProduit As Integer, Optional codeRegion As Integer = 0, Optional codeEntite2 As Integer = 0) _
    As List(Of NutrimentProduitCommun) Implements IRepositoryProduit.GetListeNutriments
        Dim Requete As String
        ' Unlike GetById, the region comes from the codeRegion argument, which defaults to 0. For
        ' example, GetListeNutriments(12) looks for rows with Code_region = 0, so callers pass a
        ' region to match rows stored under CODE_REGION_BASE.
        Requete = "Select * from NUTRIMENT_PRODUIT_REGIONAL where" _
              _
      & " Code_produit_regional = " & CStr(codeProduit) _
              & " and Code_region = " & CStr(codeRegion)
        Dim liste As New List(Of NutrimentProduitCommun)
        Dim propInfo As System.Reflection.PropertyInfo
        Dim Lignes As IList = myBaseConnector.GetAllLignes(Requete)
        For Each ligne In Lignes
            ' Each row gets a new NutrimentProduitRegional, filled column by column with the same
            ' reflection and null handling as GetById. It is added to the list even if some of its
            ' columns failed.
            Dim nutrimentProduit = New NutrimentProduitRegional
            For k = 0 To ligne.FieldCount - 1
                Dim propName = TraitementChaines.AjustCase(ligne.GetName(k))
                propInfo = nutrimentProduit.GetType().GetProperty(propName)
                Try
                    If IsDBNull(ligne.Item(k)) Then
                        propInfo.SetValue(nutrimentProduit, Nothing, Nothing)
                    Else
                        propInfo.SetValue(nutrimentProduit, ligne.Item(k), Nothing)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                    EcritLog(ex.Message)
                End Try
            Next
            liste.Add(nutrimentProduit)
        Next
        Return liste
    End Function

    ''' <summary>
    ''' Supprimer la liste des objectifs minéraux du produit régional
    ''' </summary>
    Sub SupprimerObjectifs(id As Integer) Implements IRepositoryProduit.SupprimerObjectifs
        Dim Requete As String
        ' Like the nutrient delete, this is limited to CODE_REGION_BASE and takes no region
        ' argument.
        Requete = "Delete from PRODUIT_REGIONAL_OBJECTIF_MINERAL where Code_produit_regional = " & CStr(id) & _
               " and Code_region = " & CODE_REGION_BASE
        myBaseConnector.LanceRequete(Requete)
    End Sub

    ''' <summary>
    ''' Supprimer la liste des types fourrage du produit régional
    ''' </summary>
    Sub SupprimerTypesFourrage(id As Integer) Implements IRepositoryProduit.SupprimerTypesFourrage
        Dim Requete As String
        Requete = "Delete from PRODUIT_REGIONAL_TYPE_FOURRAGE where Code_produit_regional = " & CStr(id) & _
               " and Code_region = " & CODE_REGION_BASE
        myBaseConnector.LanceRequete(Requete)
    End Sub

    ''' <summary>
    ''' Retourne la liste des objectifs minéraux produit
    ''' </summary>
    Function GetListeObjectifs(codeProduit As Integer, Optional codeRegion As Integer = 0, Optional codeEntite2 As Integer = 0) As List(Of Integer) Implements IRepositoryProduit.GetListeObjectifs
        Dim Requete As String
        Requete = "Select * from PRODUIT_REGIONAL_OBJECTIF_MINERAL where" _
      & " Code_produit_REGIONAL = " & CStr(codeProduit) _
              & " and Code_region = " & CStr(codeRegion)
        Dim listeObjectifs As New List(Of Integer)
        Dim liste As IList = myBaseConnector.GetAllLignes(Requete)
        For Each ligne In liste
            ' Only the CODE_OBJECTIF_MINERAL column of each row is kept, giving one integer per
            ' linked objective, in row order.
            listeObjectifs.Add(ligne("CODE_OBJECTIF_MINERAL"))
        Next
        Return listeObjectifs
    End Function

    ''' <summary>
    ''' Retourne la liste des types fourrage du produit
    ''' </summary>
    Function GetListeTypesFourrage(codeProduit As Integer, Optional codeRegion As Integer = 0, Optional codeEntite2 As Integer = 0) As List(Of Integer) Implements IRepositoryProduit.GetListeTypesFourrage
        Dim Requete As String
        Requete = "Select * from PRODUIT_REGIONAL_TYPE_FOURRAGE where" _
      & " Code_produit_REGIONAL = " & CStr(codeProduit) _
              & " and Code_region = " & CStr(codeRegion)
        Dim listeTypeFourrage As New List(Of Integer)
        Dim liste As IList = myBaseConnector.GetAllLignes(Requete)
        For Each ligne In liste
            ' Works like GetListeObjectifs but collects CODE_TYPE_FOURRAGE values; an empty list
            ' means no forage type is linked to the product in that region.
            listeTypeFourrage.Add(ligne("CODE_TYPE_FOURRAGE"))
        Next
        Return listeTypeFourrage
    End Function
End Class
