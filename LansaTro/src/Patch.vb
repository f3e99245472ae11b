' Two numbered database patches built on PatchCommun. Each reports its number and label, and does
' its work in AppliquerPatch, which logs entry, returns True on success, and on an exception logs
' it and returns False. Patch22 fills the origin marker on products and the managing marker on
' their nutrient rows with SQL statements. It first stamps every row as 'T' or 'R', then marks 'N'
' on rows whose name matches a national product, then 'R' on user products matching a base-region
' product. Patch23 loads calculations, ITK records and their link tables into memory, gives each
' product the latest date found through those links, and saves with one SubmitChanges call.
Imports System.Reflection
Imports System.Resources

Public Class Patch22
    Inherits PatchCommun
    Public Sub New()
    End Sub
    Public Overrides Function GetNumeroPatch() As Integer
        Return 22
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Remplissage du champ Origine de la table PRODUIT"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim myquery As String
            ' The integer is concatenated, giving "statut =2". With no WHERE clause, these four
            ' statements reset every row of each table before the name-based passes refine them.
            myquery = "update Produit set Origine = 'T', statut =" & 2
            myBaseConnector.LanceRequete(myquery)
            myquery = "update Nutriment_produit set Gere_par = 'T', statut =" & 2
            myBaseConnector.LanceRequete(myquery)

            myquery = "update Produit_regional set Origine = 'R', statut =" & 2
            myBaseConnector.LanceRequete(myquery)
            myquery = "update Nutriment_produit_regional set Gere_par = 'R', statut =" & 2
            myBaseConnector.LanceRequete(myquery)

            ' Each entry pairs a national product name with its code and country, which become
            ' Code_produit_orig and Code_entite_orig below.
            Dim listeProduitNational = (From l In db.ProduitNational Select New With {.nomProduit = l.Nom, .codeProduit = l.Code_produit_national, .codePays = l.Code_pays}).Distinct.ToList
            Dim listeProduitTrans = (From l In db.Produit Select l).ToList
            Dim listeProduitRegionaux = ProduitRegionalRepository.GetListeAllProduitsRegionaux
            ' Matching is by Nom alone. If two national entries share a name, the same rows are
            ' updated twice, and the entry processed last decides Code_produit_orig.
            For Each produitNational In listeProduitNational
                Dim nomProduitSearch = produitNational.nomProduit
                ' Matching uses the snapshot loaded before the loop, so the earlier SQL updates do
                ' not change which rows match.
                Dim listProduitTransToProcees = (From p In listeProduitTrans Where p.Nom = nomProduitSearch).ToList
                If (listProduitTransToProcees.Count <> 0) Then
                    For Each produitTrans As Produit In listProduitTransToProcees
                        ' A Produit row is identified by the triple Code_produit, Code_user,
                        ' Code_region_user. The same triple then selects its nutrient rows, so
                        ' both tables stay consistent.
                        myquery = "update Produit set Origine = 'N', Code_produit_orig = " & produitNational.codeProduit & ", Code_entite_orig = " & produitNational.codePays & " where Code_produit = " & produitTrans.Code_produit & " and Code_user = " & produitTrans.Code_user & " and Code_region_user = " & produitTrans.Code_region_user
                        myBaseConnector.LanceRequete(myquery)
                        myquery = "update Nutriment_produit set Gere_par = 'N' where Code_produit = " & produitTrans.Code_produit & " and Code_user = " & produitTrans.Code_user & " and Code_region_user = " & produitTrans.Code_region_user
                        myBaseConnector.LanceRequete(myquery)
                    Next
                End If
                Dim listProduitRegionalToProcees = (From p In listeProduitRegionaux Where p.Nom = nomProduitSearch).ToList
                If (listProduitRegionalToProcees.Count <> 0) Then
                    For Each produitRegional As ProduitRegional In listProduitRegionalToProcees
                        ' Regional products are keyed by Code_produit_regional and Code_region,
                        ' and get the same 'N' marking and origin codes as user products.
                        myquery = "update Produit_regional set Origine = 'N', Code_produit_orig = " & produitNational.codeProduit & ", Code_entite_orig = " & produitNational.codePays & " where Code_produit_regional = " & produitRegional.Code_produit_regional & " and Code_region = " & produitRegional.Code_region
                        myBaseConnector.LanceRequete(myquery)
                        myquery = "update Nutriment_produit_regional set Gere_par = 'N' where Code_produit_regional = " & produitRegional.Code_produit_regional & " and Code_region = " & produitRegional.Code_region
                        myBaseConnector.LanceRequete(myquery)
                    Next
                End If

            Next
            ' Only regional products of CODE_REGION_BASE are reference sources here. This pass
            ' touches only Produit and Nutriment_produit.
            Dim listeProduitRegionauxdeBase = (From l In db.ProduitRegional Where l.Code_region = CODE_REGION_BASE Select New With {.nomProduit = l.Nom, .codeProduit = l.Code_produit_regional, .codeRegion = l.Code_region}).Distinct.ToList
            For Each produitRegionalbase In listeProduitRegionauxdeBase
                Dim nomProduitSearch = produitRegionalbase.nomProduit
                ' This pass runs after the national one. A user product whose name matches both a
                ' national and a base-regional product ends as 'R', pointing at the regional code
                ' and region.
                Dim listProduitTransToProcees = (From p In listeProduitTrans Where p.Nom = nomProduitSearch).ToList
                If (listProduitTransToProcees.Count <> 0) Then
                    For Each produitTrans As Produit In listProduitTransToProcees
                        myquery = "update Produit set Origine = 'R', Code_produit_orig = " & produitRegionalbase.codeProduit & ", Code_entite_orig = " & produitRegionalbase.codeRegion & " where Code_produit = " & produitTrans.Code_produit & " and Code_user = " & produitTrans.Code_user & " and Code_region_user = " & produitTrans.Code_region_user
                        myBaseConnector.LanceRequete(myquery)
                        myquery = "update Nutriment_produit set Gere_par = 'R' where Code_produit = " & produitTrans.Code_produit & " and Code_user = " & produitTrans.Code_user & " and Code_region_user = " & produitTrans.Code_region_user
                        myBaseConnector.LanceRequete(myquery)
                    Next
                End If
            Next
            GestionBase.OpenBaseSandifeed(False)
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' On failure, if PRODUIT has no Origine column, VerifierSchema(True) is called. The
            ' patch still returns False.
            If (Not GestionBase.ExisteChampDansTable("PRODUIT", "Origine")) Then
                GestionBase.VerifierSchema(True)
            End If
            Return False
        End Try
    End Function
End Class
Public Class Patch23
    Inherits PatchCommun
    Public Sub New()
    End Sub
    Public Overrides Function GetNumeroPatch() As Integer
        Return 23
    End Function

    Public Overrides Function GetNomPatch() As String
        Return "Remplissage du champ Date_derniere_utilisation de la table PRODUIT"
    End Function

    Public Overrides Function AppliquerPatch() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try

            ' All five tables are read fully into lists, so the per-product lookups below run in
            ' memory without further queries.
            Dim listeCalcul = (From c In db.Calcul Select c).ToList
            Dim listeProduitCalcul = (From c In db.ProduitCalcul Select c).ToList


            ' These products come from db, so the date assignments below are saved by the
            ' SubmitChanges call at the end.
            Dim listeProduits = (From c In db.Produit Select c).ToList

            Dim ListeQuantiteITK = (From c In db.QuantiteProduitITK Select c).ToList
            Dim ListeITK = (From c In db.ITK Select c).ToList

            For Each produit In listeProduits
                Dim codeProduitSearch = produit.Code_produit
                Dim codeUserSearch = produit.Code_user
                Dim codeRegionSearch = produit.Code_region_user
                ' A calculation counts only when its link row and the calculation itself both
                ' carry the product's Code_user and Code_region_user.
                Dim listeCodeCalcul = (From pc In listeProduitCalcul Where pc.Code_produit = codeProduitSearch And pc.Code_user = codeUserSearch And pc.Code_region_user = codeRegionSearch Select pc.Code_calcul).Distinct.ToList
                If (Not (IsNothing(listeCodeCalcul))) Then
                    If (listeCodeCalcul.Count > 0) Then
                        ' The dates are sorted descending, so FirstOrDefault yields the latest
                        ' one, or Nothing when no linked calculation exists. An existing product
                        ' date is then replaced outright.
                        Dim dateMaxCalcul = (From c In listeCalcul Where listeCodeCalcul.Contains(c.Code_calcul) And c.Code_user = codeUserSearch And c.Code_region_user = codeRegionSearch Select c.Date_derniere_utilisation Order By Date_derniere_utilisation Descending).FirstOrDefault
                        If (Not (IsNothing(dateMaxCalcul))) Then
                            produit.Date_derniere_utilisation = dateMaxCalcul
                        End If
                    End If
                End If

                Dim listeCodeITK = (From itkp In ListeQuantiteITK Where itkp.Code_produit = codeProduitSearch And itkp.Code_user = codeUserSearch And itkp.Code_region_user = codeRegionSearch Select itkp.Code_itk).Distinct.ToList
                If (Not (IsNothing(listeCodeITK))) Then
                    If (listeCodeITK.Count > 0) Then
                        ' The latest Date_creation among the product's linked ITK records competes
                        ' with the calculation date. For example, calculation day 10 and ITK day
                        ' 20 give day 20, while ITK day 5 keeps day 10.
                        Dim dateMaxItk As Date? = (From i In ListeITK Where listeCodeITK.Contains(i.Code_itk) And i.Code_user = codeUserSearch And i.Code_region_user = codeRegionSearch Select i.Date_creation Order By Date_creation Descending).FirstOrDefault
                        If (Not (IsNothing(dateMaxItk))) Then
                            If (Not (IsNothing(produit.Date_derniere_utilisation))) Then
                                If (dateMaxItk > produit.Date_derniere_utilisation) Then
                                    produit.Date_derniere_utilisation = dateMaxItk
                                End If
                            Else
                                ' With no calculation date, the ITK date is used directly.
                                produit.Date_derniere_utilisation = dateMaxItk
                            End If

                        End If
                    End If
                End If

            Next
            ' All product changes are written in one call. An exception earlier in the method
            ' leaves nothing saved.
            db.SubmitChanges()
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
End Class
