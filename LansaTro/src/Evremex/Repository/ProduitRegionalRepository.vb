' Keeps regional product records for the region in CODE_REGION_BASE in step with Evremex formula
' data. CreerProduitsEvremex inserts missing products, AppliquerFormuleEvremex re-flags and
' renames existing ones, TransfererCodesGescom copies management codes and obsolescence, and
' TransfererNutriments aligns each product's nutrient rows with the formula values. Records are
' paired in memory by base code and formula code, and every method that touches the database opens
' its own context. ChargerListeProduits reads the flagged products back as ProduitSnapshot objects
' through the private conversion functions. Errors are shown in a message box, except in
' ChargerListeProduits, which logs them.
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.Repository
Imports LansaTro.Evremex.DAO
Namespace Evremex.Repository
Public Class ProduitRegionalRepository
    Implements IProduitRepository
    ''' <summary>
    ''' Only logs the call; no product record is read or changed.
    ''' </summary>
    Public Sub MarqueProduitsCommeEvremex() Implements IProduitRepository.MarqueProduitsCommeEvremex
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    End Sub

    ''' <summary>
    ''' For each formula and mode sharing both base and formula codes, where the mode has a value,
    ''' the region's matching product is flagged Mineral_carte, set not obsolete and given the
    ''' formula's name. For example, mode (base 3, formula 5) pairs with formula (3, 5), while mode
    ''' (3, 6) does not.
    ''' </summary>
    Public Sub AppliquerFormuleEvremex(ByVal listeModes As List(Of ModeEmploi), ByVal listeFormules As List(Of Formule)) Implements IProduitRepository.AppliquerFormuleEvremex
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using contexte As New Basesandeasy
                ' Nothing is changed unless CODE_PAYS_BASE equals 1; leaving the Sub here still
                ' disposes the context because the exit is inside Using.
                If Not CODE_PAYS_BASE = 1 Then Exit Sub
                For Each formule In listeFormules
                    For Each mode In listeModes
                        If mode.CodeBase = formule.CodeBase And mode.CodeFormule = formule.CodeFormule Then
                            If Not IsNothing(mode.Valeur) Then
                                ' SingleOrDefault gives Nothing when no product matches and throws
                                ' when several do; the throw reaches the outer Catch, which shows
                                ' the message and stops the remaining pairs.
                                Dim produit = (From source In contexte.ProduitRegional Where source.Code_evremex_base = mode.CodeBase And source.Code_evremex_formule = mode.CodeFormule And source.Code_region = CODE_REGION_BASE).SingleOrDefault
                                If Not IsNothing(produit) Then
                                    produit.Mineral_carte = True
                                    produit.Obsolete = False
                                    produit.Nom = formule.Nom
                                End If
                                ' Committing per pair keeps products already updated saved if a
                                ' later pair fails; when no product was found, there is nothing
                                ' pending and the call has no effect.
                                contexte.SubmitChanges()
                            End If
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a product for each valued formula/mode pair that has no product yet in the region
    ''' for those codes; existing products are left as they are, name included.
    ''' </summary>
    Public Sub CreerProduitsEvremex(ByVal listeModes As List(Of ModeEmploi), ByVal listeFormules As List(Of Formule)) Implements IProduitRepository.CreerProduitsEvremex
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using contexte As New Basesandeasy
                For Each formule In listeFormules
                    For Each mode In listeModes
                        If mode.CodeBase = formule.CodeBase And mode.CodeFormule = formule.CodeFormule Then
                            If Not IsNothing(mode.Valeur) Then
                                ' The query is only built here and runs against the database when
                                ' SingleOrDefault is evaluated on the next line.
                                Dim produit = (From source In contexte.ProduitRegional Where source.Code_evremex_base = formule.CodeBase And source.Code_evremex_formule = formule.CodeFormule And source.Code_region = CODE_REGION_BASE)
                                If IsNothing(produit.SingleOrDefault) Then
                                    Dim nouveauproduit As New ProduitRegional
                                    ' The key comes from NewCode; region, Evremex codes and name
                                    ' come from the formula, and the remaining fields take fixed
                                    ' values.
                                    nouveauproduit.Code_produit_regional = NewCode("PRODUIT_REGIONAL")
                                    nouveauproduit.Code_region = CODE_REGION_BASE
                                    nouveauproduit.Code_marque = 0
                                    ' Category 8 is also the category whose nutrients
                                    ' TransfererNutriments creates for each product.
                                    nouveauproduit.Code_categorie = 8
                                    nouveauproduit.Code_evremex_formule = formule.CodeFormule
                                    nouveauproduit.Code_evremex_base = formule.CodeBase
                                    nouveauproduit.Code_ingestibilite = 0
                                    nouveauproduit.Obsolete = False
                                    nouveauproduit.Nom = formule.Nom
                                    nouveauproduit.Date_creation = Now
                                    nouveauproduit.Mineral_carte = True
                                    nouveauproduit.CategorieX = Nothing
                                    nouveauproduit.IngestibiliteX = Nothing
                                    nouveauproduit.GammeMineralX = Nothing
                                    nouveauproduit.MarqueX = Nothing
                                    nouveauproduit.Statut = 1
                                    nouveauproduit.Origine = "R"
                                    contexte.ProduitRegional.InsertOnSubmit(nouveauproduit)
                                    ' Submitting after each insert puts the row in the database
                                    ' before the next pair's query runs, so two pairs with the
                                    ' same codes do not insert the product twice.
                                    contexte.SubmitChanges()
                                End If
                            End If
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the management code and the formula's obsolete flag onto each loaded product that
    ''' matches a line. The base code is taken from ligne.Base.Code here, not from the formula. When
    ''' several lines match the same product, the last one's values are the ones saved.
    ''' </summary>
    Public Sub TransfererCodesGescom(ByVal listeLignes As List(Of EvremexLigne)) Implements IProduitRepository.TransfererCodesGescom
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using contexte As New Basesandeasy
                ' Loaded once before the loops; only Mineral_carte products with both Evremex
                ' codes are considered, the same set ChargerListeProduits returns.
                Dim listeProduits = (From source In contexte.ProduitRegional Where source.Mineral_carte And source.Code_evremex_formule.HasValue And source.Code_evremex_base.HasValue And source.Code_region = CODE_REGION_BASE).ToList

                For Each ligne In listeLignes
                    For Each produit In listeProduits
                        If produit.Code_evremex_formule = ligne.Formule.CodeFormule And produit.Code_evremex_base = ligne.Base.Code Then
                            ' The code comes from the line's product when it has one, otherwise
                            ' from the line itself; obsolescence comes from the formula in both
                            ' cases.
                            If Not IsNothing(ligne.Produit) Then
                                produit.Code_gescom = ligne.Produit.CodeGescom
                                produit.Obsolete = ligne.Formule.Obsolete
                            Else
                                produit.Code_gescom = ligne.Code_gescom
                                produit.Obsolete = ligne.Formule.Obsolete
                            End If
                        End If
                    Next
                Next
                ' A single commit sends every update together after all lines are processed.
                contexte.SubmitChanges()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Everything is loaded into memory first. Then, for each line whose formula has a product,
    ''' each category-8 nutrient gets a product row, created if absent. Its value is replaced by the
    ''' formula value, scaled by a coefficient or a fixed factor, whenever the two differ.
    ''' </summary>
    Public Sub TransfererNutriments(ByVal listeLignes As List(Of EvremexLigne)) Implements IProduitRepository.TransfererNutriments
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Using contexte As New EvremexDataContext
                ' Coefficient rows of regional module 8; for a nutrient, the first row carrying it
                ' supplies the coefficient.
                Dim listeDonneesModules As List(Of NutrimentModuleRegional) = (From source In contexte.NutrimentModuleRegional Where source.Code_module_regional = 8 Select source).ToList
                Dim listeProduitsEvremex As List(Of ProduitRegional) = (From source In contexte.ProduitRegional Where source.Code_evremex_base.HasValue And source.Code_evremex_formule.HasValue And source.Code_region = CODE_REGION_BASE Select source).ToList
                ' Formula nutrient values, limited to the current application and the current
                ' region.
                Dim listeElementsFormuleEvremex As List(Of EvremexFormuleRegionalNutriment) = (From source In contexte.EvremexFormuleRegionalNutriment Where source.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And source.Code_region = CODE_REGION_BASE Select source).ToList
                ' The join keeps only nutrient rows whose product exists in the same region.
                Dim listeNutrimentsProduitsBase As List(Of NutrimentProduitRegional) = (From source In contexte.NutrimentProduitRegional From sourcePr In contexte.ProduitRegional Where source.Code_region = CODE_REGION_BASE And source.Code_produit_regional = sourcePr.Code_produit_regional And source.Code_region = sourcePr.Code_region Select source).ToList
                Dim listeNutriments As List(Of Integer) = (From source In contexte.NutrimentCategorie Where source.Code_categorie = 8 Select source.Code_nutriment).ToList


                For Each ligne In listeLignes
                    ' Lines whose base and formula codes have no product are skipped entirely.
                    Dim produitBase = (From source In listeProduitsEvremex Where source.Code_evremex_base = ligne.Formule.CodeBase And source.Code_evremex_formule = ligne.Formule.CodeFormule).SingleOrDefault
                    If Not IsNothing(produitBase) Then
                        Dim listeNutrimentsFormuleEvremex = (From source In listeElementsFormuleEvremex Where source.Code_evremex_formule_regional = ligne.Formule.CodeFormule And source.Code_evremex_base_regional = ligne.Formule.CodeBase).ToList
                        Dim listeNutrimentsProduit = (From sourcenp In listeNutrimentsProduitsBase Where sourcenp.Code_produit_regional = produitBase.Code_produit_regional And sourcenp.Code_region = CODE_REGION_BASE).ToList

                        For Each nutriment In listeNutriments
                            Dim nutrimentPresent As Boolean = False

                            For Each nutrimentProduit In listeNutrimentsProduit
                                If nutrimentProduit.Code_nutriment = nutriment Then nutrimentPresent = True : Exit For
                            Next
                            Dim nutrimentProduitEnCours As NutrimentProduitRegional
                            If Not nutrimentPresent Then 'SI LE PRODUIT N'A PAS LE NUTRIMENT CALCULé DANS SA LISTE, ON LE CREE
                                Dim valeurNutrimentProduit As Single = 0
                                If nutriment = 1 Then valeurNutrimentProduit = 95 'la matière sèche doit avoir une valeur par défaut à 95 pour les produits
                                Dim nouveauNutrimentProduit As New NutrimentProduitRegional
                                nouveauNutrimentProduit.Code_nutriment = nutriment
                                nouveauNutrimentProduit.Code_produit_regional = produitBase.Code_produit_regional
                                nouveauNutrimentProduit.Code_region = produitBase.Code_region
                                nouveauNutrimentProduit.Valeur = valeurNutrimentProduit
                                nouveauNutrimentProduit.Ms = False
                                nouveauNutrimentProduit.NutrimentX = Nothing
                                nouveauNutrimentProduit.RegionX = Nothing
                                nouveauNutrimentProduit.Statut = 1
                                nouveauNutrimentProduit.Gere_par = "R"
                                contexte.NutrimentProduitRegional.InsertOnSubmit(nouveauNutrimentProduit)
                                ' Adding the new row to the in-memory list lets the lookup below
                                ' find it, and submitting now puts it in the database before the
                                ' UPDATE or DELETE statement below targets it.
                                listeNutrimentsProduit.Add(nouveauNutrimentProduit)
                                contexte.SubmitChanges()
                            End If
                            ' After the creation step, a row exists for this nutrient;
                            ' SingleOrDefault throws only if the list holds it twice.
                            nutrimentProduitEnCours = (From source In listeNutrimentsProduit Where source.Code_nutriment = nutriment And source.Code_produit_regional = produitBase.Code_produit_regional And source.Code_region = produitBase.Code_region Select source).SingleOrDefault
                            'SI LE NUTRIMENT EST PRESENT DANS LES 2 LISTES, ON CHECK SI LES VALEURS SONT IDENTIQUES
                            If Not IsNothing(nutrimentProduitEnCours) Then
                                ' Only the first formula element for this nutrient is used,
                                ' because of the Exit For below. A nutrient absent from the
                                ' formula keeps its stored value.
                                For Each elementFormule In listeNutrimentsFormuleEvremex
                                    'SI LE NUTRIMENT EST CALCULé
                                    If nutriment = elementFormule.Code_nutriment AndAlso elementFormule.Code_nutriment = nutriment Then
                                        'ON STOCKE LA VALEUR DU COEFF
                                        Dim coeffCalcule As Single? = Nothing
                                        For Each ligneModuleRegional In listeDonneesModules
                                            If ligneModuleRegional.Code_nutriment = nutriment Then
                                                coeffCalcule = ligneModuleRegional.Coeff_correspondance
                                                Exit For
                                            End If
                                        Next
                                        'ON CALCULE LA VALEUR DU NUTRIMENT EN FONCTION DU COEFF ET DE LA VALEUR DE LA FORMULE
                                        Dim valeurACalculer As Single?

                                        ' Without a coefficient, fixed factors apply. For example,
                                        ' nutrient 31 with formula value 2.5 gives 25, nutrient 97
                                        ' with 1500 gives 1.5, and other codes copy the value
                                        ' unchanged.
                                        If IsNothing(coeffCalcule) Then
                                            Select Case nutriment
                                                Case 31, 33, 41
                                                    valeurACalculer = elementFormule.Valeur * 10
                                                Case 57
                                                    valeurACalculer = elementFormule.Valeur * 10
                                                Case 97, 101
                                                    valeurACalculer = elementFormule.Valeur / 1000
                                                Case Else
                                                    valeurACalculer = elementFormule.Valeur
                                            End Select
                                        Else

                                            ' Example: coefficient 0.5 and formula value 20 give
                                            ' 10. Nullable arithmetic yields Nothing if either
                                            ' operand is Nothing, and that leads to the delete
                                            ' below.
                                            valeurACalculer = elementFormule.Valeur * coeffCalcule
                                        End If
                                        ' Values that IsEquals treats as equal cause no write.
                                        If Not FunctionsApplication.IsEquals(nutrimentProduitEnCours.Valeur, valeurACalculer) Then
                                            'SI LA VALEUR CALCULEE EST DIFFERENTE DE CELLE DU NUTRIMENT QU'ON VIENT DE CREER OU DEJA PRESENTE
                                            'ON CHECK S'IL FAUT LA METTRE A JOUR OU LA SUPPRIMER
                                            Try
                                                If IsNothing(valeurACalculer) Then
                                                    ' These statements go through myBaseConnector, not
                                                    ' the context, so the loaded nutrimentProduitEnCours
                                                    ' keeps its old value and the final SubmitChanges
                                                    ' does not send it.
                                                    myBaseConnector.LanceRequete("delete from nutriment_produit_regional where code_produit_regional = " & produitBase.Code_produit_regional & _
                                                                      " and code_region = " & CODE_REGION_BASE & _
                                                                      " and code_nutriment = " & nutriment)
                                                Else
                                                    ' InvariantCulture writes the decimal separator as a
                                                    ' dot whatever the machine's locale, e.g. 1.5 rather
                                                    ' than 1,5.
                                                    myBaseConnector.LanceRequete("UPDATE nutriment_produit_regional set valeur = " & valeurACalculer.Value.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where code_produit_regional = " & produitBase.Code_produit_regional & _
                                                                      " and code_region = " & CODE_REGION_BASE & _
                                                                      " and code_nutriment = " & nutriment)
                                                End If
                                            Catch exp As Exception
                                                ' A failing statement is reported and processing
                                                ' continues with the next nutrient.
                                                MsgBox(exp.Message)
                                            End Try


                                        End If
                                        'LE NUTRIMENT A ETE TROUVE, ON SORT DE LA PASSE
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' Commits whatever is still pending in the context; created rows were already
                ' submitted inside the loop.
                contexte.SubmitChanges()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one snapshot per flagged product of the region, or an empty list if there are none.
    ''' On any error, the error is logged and Nothing is returned instead.
    ''' </summary>
    Friend Function ChargerListeProduits() As List(Of ProduitSnapshot) Implements IProduitRepository.ChargerListeProduits
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim liste As New List(Of ProduitRegional)
            Using contexte As New Basesandeasy
                ' ToList loads the entities before the context is disposed, so the conversion
                ' below works only on data already in memory.
                liste = (From source In contexte.ProduitRegional Where source.Mineral_carte And source.Code_evremex_formule.HasValue And source.Code_evremex_base.HasValue And source.Code_region = CODE_REGION_BASE).ToList
            End Using
            Return DbContextToModel(liste)

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return Nothing
    End Function

''' <summary>
    ''' Regional products carry no recipe of their own, so only the call is logged.
    ''' </summary>
    Public Sub SauvegarderProduit(mineralEvremex As MineralEvremex) Implements IProduitRepository.SauvegarderProduit
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
    End Sub

#Region "Conversion"
    Private Function DbContextToModel(ByVal dbContext As ProduitRegional) As ProduitSnapshot
        If Not IsNothing(dbContext) Then
            ' The .Value reads rely on the HasValue filter in the loading query; a product lacking
            ' either code would throw here.
            Dim snapShot As New ProduitSnapshot With {.CodeProduit = dbContext.Code_produit_regional,
                                            .Nom = dbContext.Nom,
                                            .CodeGescom = dbContext.Code_gescom,
                                            .CodeBase = dbContext.Code_evremex_base.Value,
                                            .CodeFormule = dbContext.Code_evremex_formule.Value}
            Return snapShot
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing in gives Nothing out; otherwise each entity is converted in order, so the output has
    ''' as many elements as the input.
    ''' </summary>
    Private Function DbContextToModel(ByVal dbcontext As List(Of ProduitRegional)) As List(Of ProduitSnapshot)
        If Not IsNothing(dbcontext) Then
            Dim liste As New List(Of ProduitSnapshot)
            For Each item In dbcontext
                liste.Add(DbContextToModel(item))
            Next
            Return liste
        End If
        Return Nothing
    End Function
#End Region

End Class
End Namespace
