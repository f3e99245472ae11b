' Builds the nutrient lists of a calculation step and drives the full ration recalculation.
' ChargerListeNutrimentsEtape weights each cumulated product's dry-matter nutrient values by that
' product's share of total dry matter. It then fills two lists: the step list, and a complete list
' that adds every nutrient relevant to the products' categories. RecalculeTout chains the
' catalogue rebuild, protein system, supplies, requirements, corrections, indicators and display
' lists, then raises RationChanged. CalculeApports rebuilds the cumulated product list from the
' previous step when explicit data is passed. The methods share EtapeEnCours,
' ListeNutrimentsEnCours, Code_calcul and the view models through the class.
Imports System.Reflection

Partial Public Class Ration
    Inherits Calcul
    Implements IDisposable

    ''' <summary>
    ''' Results go to ListeNutrimentsEtapeEnCours (step list) and
    ''' ListeNutrimentsCompleteEtapeEnCours (complete list) of donneesencours. Both are replaced on
    ''' every call.
    ''' </summary>
    Public Sub ChargerListeNutrimentsEtape(donneesencours As DonneesCalcul)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim Quantite_Ms_Total As Single = 0.0
        Dim Quantite_Mb_Total As Single = 0.0
        Dim Quantite_MS_X As Single = 0.0
        Dim Quantite_MB_X As Single = 0.0

        Dim NutrimentsRationEtape As New List(Of NutrimentCalcul)
        ' Cumulated products get their nutrient rows by product code but keep their own
        ' Code_calcul; only the step's own products below are stamped with the current
        ' Code_calcul.
        For Each produit In donneesencours.ListeProduitCumulee
            Dim Codeproduit = produit.Code_produit
            produit.ListeNutrimentsProduit = (From nutr In ListeNutrimentsEnCours.Where(Function(nutr) nutr.Code_produit = Codeproduit) Select nutr).ToList
        Next
        For Each produit In donneesencours.ListeProduitCalcul
            Dim Codeproduit = produit.Code_produit
            produit.Code_calcul = Code_calcul
            produit.ListeNutrimentsProduit = (From nutr In ListeNutrimentsEnCours.Where(Function(nutr) nutr.Code_produit = Codeproduit) Select nutr).ToList
            produit.RafraichitQuantiteMSMB()
        Next

        ' Totals include only products whose MS and MB quantities are both set, after a refresh
        ' from their current data.
        For Each PROD In donneesencours.ListeProduitCumulee
            PROD.RafraichitQuantiteMSMB()
            If Not IsNothing(PROD.Quantite_MS) And Not IsNothing(PROD.Quantite_MB) Then
                Quantite_Ms_Total += PROD.Quantite_MS
                Quantite_Mb_Total += PROD.Quantite_MB
            End If
        Next
        For Each produit In donneesencours.ListeProduitCumulee
            ' The product catalogue entry is looked up once and cached on the product, so later
            ' loops can read its category.
            If IsNothing(produit.ProduitX) Then
                Dim id = produit.Code_produit
                produit.ProduitX = ProduitViewModel.GetElementByCode(id, -1, -1)
            End If
            If Not IsNothing(produit.ProduitX) Then
                If produit.ProduitX.Code_categorie <> 8 And Not IsNothing(produit.Quantite_MS) And Not IsNothing(produit.Quantite_MB) Then
                    Quantite_MS_X += produit.Quantite_MS
                    Quantite_MB_X += produit.Quantite_MB
                End If
            End If
        Next

        ' With no dry or fresh matter, both lists become empty. This also keeps the weighting and
        ' water ratio below from dividing by zero.
        If Quantite_Ms_Total = 0 Or Quantite_Mb_Total = 0 Then
            donneesencours.ListeNutrimentsEtapeEnCours = New List(Of NutrimentCalcul)
            donneesencours.ListeNutrimentsCompleteEtapeEnCours = New List(Of NutrimentCalcul)
            Exit Sub
        End If
        ' One zero-valued entry per known nutrient; weighted contributions are added to these
        ' entries.
        For Each nutr In nutrimentCategorieModel.ListeNutriements
            If Not IsNothing(nutr) Then
                Dim nutrimentcalcul = New NutrimentCalcul With {.Code_calcul = Code_calcul, .Code_nutriment = nutr.Code_nutriment, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, .Valeur = 0, .NutrimentX = nutr}
                NutrimentsRationEtape.Add(nutrimentcalcul)
            End If
        Next

        ' ListeNutrimentsApportes collects nutrients a product lacks a value for;
        ' ListeNutrimentsApproduitsEnTrop keeps only those that the product's category expects.
        Dim ListeNutrimentsApproduitsEnTrop = New List(Of NutrimentCalcul)
        Dim ListeNutrimentsApportes = New List(Of NutrimentCalcul)
        Dim listecategorie = New List(Of Integer)
        ' Distinct product categories, used later to pick the nutrients shown in the complete
        ' list.
        For Each Produit In donneesencours.ListeProduitCumulee
            If Not IsNothing(Produit.ProduitX) Then
                If Not listecategorie.Contains(Produit.ProduitX.Code_categorie) Then
                    listecategorie.Add(Produit.ProduitX.Code_categorie)
                End If
            End If
        Next

        ' Each nutrient value is a dry-matter weighted mean. Example: product A has MS 6 and value
        ' 200, product B has MS 4 and value 100, total MS 10, giving 200*6/10 + 100*4/10 = 160.
        For Each PROD In donneesencours.ListeProduitCumulee
            If Not IsNothing(PROD.Quantite_MB) AndAlso Not IsNothing(PROD.Quantite_MS) Then
                Dim prodx = PROD.Code_produit
                Dim ListeCodeNutriments As List(Of Integer) = Nothing
                If Not IsNothing(PROD.ProduitX) Then
                    Dim codecategorie = PROD.ProduitX.Code_categorie
                    ListeCodeNutriments = nutrimentCategorieModel.GetListeNutrimentsByCodeCategorie(codecategorie)
                End If
                For Each Nutr In NutrimentsRationEtape
                    Dim Codenutr = Nutr.Code_nutriment
                    Dim Trouve As Boolean = False
                    Dim NutrimentX As NutrimentCalcul = Nothing
                    ' Only the first row matching both product and nutrient is used. The loop
                    ' exits on it even when its ValeurMS is Nothing, which leaves Trouve False.
                    For x As Integer = 0 To ListeNutrimentsEnCours.Count - 1
                        If ListeNutrimentsEnCours(x).Code_produit = prodx And ListeNutrimentsEnCours(x).Code_nutriment = Codenutr Then
                            If Not IsNothing(ListeNutrimentsEnCours(x).ValeurMS) Then
                                Dim Quantite_MS As Single = Val(PROD.Quantite_MS)
                                ListeNutrimentsEnCours(x).RafraichitQuantiteMSMB()
                                Nutr.Valeur = Nutr.Valeur + ListeNutrimentsEnCours(x).ValeurMS * Quantite_MS / Quantite_Ms_Total
                                If Not IsNothing(NutrimentX) Then
                                    NutrimentX.Valeur = NutrimentX.Valeur + ListeNutrimentsEnCours(x).ValeurMS * Quantite_MS / Quantite_Ms_Total
                                End If
                                Trouve = True ' peut avoir qq nutriments qui sont à IsNull 
                            End If
                            Exit For
                        End If
                    Next
                    ' Missing values are ignored for category 8 products. For other products with
                    ' a known category list, only nutrients in that list are recorded, in both
                    ' lists. A product without a catalogue entry records every missing nutrient,
                    ' in ListeNutrimentsApportes only. The same entry can be added once per
                    ' product.
                    If Not Trouve Then
                        If IsNothing(PROD.ProduitX) OrElse PROD.ProduitX.Code_categorie <> 8 Then
                            If Not IsNothing(ListeCodeNutriments) Then
                                If ListeCodeNutriments.Contains(Codenutr) Then
                                    ListeNutrimentsApportes.Add(Nutr)
                                    ListeNutrimentsApproduitsEnTrop.Add(Nutr)
                                End If
                            Else
                                ListeNutrimentsApportes.Add(Nutr)
                            End If
                        End If
                    End If
                Next
            End If
        Next
        ' The complete list starts from the step entries and is then extended with the nutrients
        ' of every category found above.
        Dim NutrimentsRationApported As List(Of NutrimentCalcul) = CloneListe(Of NutrimentCalcul)(NutrimentsRationEtape)
        Dim ListeCodeNutrimentsCorrection = nutrimentCategorieModel.GetListeNutrimentsByCodesCategories(listecategorie)
        Dim ListeNutrimentCorrection = NutrimentRepository.GetListeElementsByCodes(ListeCodeNutrimentsCorrection)
        For Each elt In ListeNutrimentCorrection
            Dim Codenutr = elt.Code_nutriment
            ' Nutrients already present get ValeurAffichage set to their computed value. Absent
            ' ones are added at zero with ValeurAffichage Nothing and Correct False.
            Dim NutrimentX = (From nutrim In NutrimentsRationApported Where nutrim.Code_nutriment = Codenutr).FirstOrDefault
            If IsNothing(NutrimentX) Then
                Dim newnutriment = New NutrimentCalcul With {.Code_nutriment = elt.Code_nutriment, .NutrimentX = elt, .Code_user = CODE_TECHNICIEN_BASE, .Code_region_user = CODE_REGION_BASE, .Correct = False, .Valeur = 0.0, .ValeurMB = 0.0, .ValeurAffichage = Nothing, .Code_calcul = Code_calcul}
                NutrimentsRationApported.Add(newnutriment)
            Else
                NutrimentX.ValeurAffichage = NutrimentX.Valeur
            End If
        Next
        ' The complete list is ordered for display by each nutrient's Ordre_affichage.
        NutrimentsRationApported = (From nutr In NutrimentsRationApported Order By nutr.NutrimentX.Ordre_affichage).ToList

        ' A nutrient that a product's category expects but the product lacks is dropped from the
        ' step list; the Contains check makes repeated entries harmless.
        For Each nutr In ListeNutrimentsApproduitsEnTrop
            If NutrimentsRationEtape.Contains(nutr) Then
                NutrimentsRationEtape.Remove(nutr)
            End If
        Next

        ' Nutrients missing for any product are flagged Correct False in the complete list,
        ' matched by nutrient code.
        For Each nutr In ListeNutrimentsApportes
            Dim codenutr = nutr.Code_nutriment
            Dim myNutriment = (From nutrim In NutrimentsRationApported Where nutrim.Code_nutriment = codenutr Select nutrim).SingleOrDefault
            If Not IsNothing(myNutriment) Then
                myNutriment.Correct = False
            End If
        Next

        ' Nutrient code 1 receives the dry-to-fresh matter ratio in percent. Example: MS 30 over
        ' MB 100 gives 30. Valeur, ValeurMB and ValeurAffichage all get it.
        Dim eaurationEtape As NutrimentCalcul = (From nutr In NutrimentsRationEtape Where nutr.Code_nutriment = 1 Select nutr).SingleOrDefault
        If Not IsNothing(eaurationEtape) Then
            If Quantite_Mb_Total <> 0 Then
                eaurationEtape.Valeur = ((Quantite_Ms_Total / Quantite_Mb_Total) * 100)
                eaurationEtape.ValeurMB = eaurationEtape.Valeur
                eaurationEtape.ValeurAffichage = eaurationEtape.Valeur
            Else
                eaurationEtape.Valeur = 0.0
            End If
        End If

        ' The same ratio is applied separately to the complete list's code 1 entry.
        Dim eaurationX As NutrimentCalcul = (From nutr In NutrimentsRationApported Where nutr.Code_nutriment = 1 Select nutr).SingleOrDefault
        If Not IsNothing(eaurationX) Then
            If Quantite_Mb_Total <> 0 Then
                eaurationX.Valeur = ((Quantite_Ms_Total / Quantite_Mb_Total) * 100)
                eaurationX.ValeurMB = eaurationX.Valeur
                eaurationX.ValeurAffichage = eaurationX.Valeur
            Else
                eaurationX.Valeur = 0.0
            End If
        End If
        ' For each list, a nutrient with an associated nutrient (codes 31 and 33 excepted) adds
        ' the associate's value times the coefficient. Example: 10 + 20*0.5 = 20. Entries are
        ' processed in list order, so an associate already increased earlier in the pass
        ' contributes its increased value.
        For Each ListeNutriments In {NutrimentsRationEtape, NutrimentsRationApported}
            For Each nutriment_maitre In ListeNutriments
                If Not IsNothing(nutriment_maitre.NutrimentX.Code_nutriment_org_associe) Then
                    If Not nutriment_maitre.Code_nutriment = 31 And Not nutriment_maitre.Code_nutriment = 33 Then
                        Dim apportnutriment = (From nutr In ListeNutriments Where nutr.Code_nutriment = nutriment_maitre.NutrimentX.Code_nutriment_org_associe Select nutr).SingleOrDefault
                        If Not IsNothing(apportnutriment) Then
                            nutriment_maitre.Valeur = nutriment_maitre.Valeur + apportnutriment.Valeur * nutriment_maitre.NutrimentX.Coeff_nutriment_org_associe
                            nutriment_maitre.ValeurAffichage = nutriment_maitre.Valeur
                        End If
                    End If
                End If
            Next
        Next
        donneesencours.ListeNutrimentsEtapeEnCours = NutrimentsRationEtape
        donneesencours.ListeNutrimentsCompleteEtapeEnCours = NutrimentsRationApported
    End Sub

    ''' <summary>
    ''' Rebuilds the production criteria and derives RationBiPhase from the ration type criterion.
    ''' </summary>
    Friend Sub InitialiserCriteres()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Without conduct criteria, the fattening periods are cleared before InitCriteres so they
        ' are not carried into the new criteria.
        If Not CorrectionViewModel.IsCriteresConduites() Then
            PeriodeEngraissementViewModel.ListePeriodesEngraissement = Nothing
        End If
        CriteresViewModel.InitCriteres(PeriodeEngraissementViewModel)
        Dim critere = CriteresViewModel.criteresProduction.CritereTypeRation
        If Not IsNothing(critere) Then
            ' critereTypeRation:= ration multiphase ?
            Select Case critere
                Case 0 ' fichier vide ou 0

                    RationBiPhase = False
                Case 1
                    RationBiPhase = False
                Case 2
                    RationBiPhase = True
            End Select
        Else
            RationBiPhase = False
        End If
    End Sub

    ''' <summary>
    ''' Full recalculation of the current step. Any exception is logged and sent, and listeners are
    ''' still notified.
    ''' </summary>
    Public Sub RecalculeTout()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Try

            ' Nothing is computed until both production and race are set.
            If IsNothing(Code_production) Or IsNothing(Code_race) Then
                Exit Sub
            End If

            EcritLog(DateTime.Now.ToLongTimeString)
            ' The product catalogue is rebuilt before the step check, so it is refreshed even when
            ' no step is current.
            RemplitListeAllProduits()
            If IsNothing(EtapeEnCours) Then
                Exit Sub
            End If
            EtapeEnCours.Donnees.ApresAjustement = False
            ' The protein system must be set before supplies are computed from it.
            InitSystemeProteique(EtapeEnCours.Donnees)
            CalculeApports(Nothing)
            ' The ML requirements pass is corrected and its MSTI is saved as MSTI_ML before the
            ' regular requirements pass runs. ApresAjustement is reset again after the correction.
            If CorrectionViewModel.RecalculBesoinsML() Then
                CalculeBesoins(EtapeEnCours.Donnees, True, 0, False)
                CorrigerBesoins(EtapeEnCours.Donnees, 0, False)
                EtapeEnCours.Donnees.Besoins.MSTI_ML = EtapeEnCours.Donnees.Besoins.MSTI
                EtapeEnCours.Donnees.ApresAjustement = False
            End If

            ' The regular requirements, then the corrections, indicators and equation variables
            ' must run in this order because each reads the previous results.
            CalculeBesoins(Nothing, False, 0, False)
            CorrigerApportsBesoins()
            CalculeIndicateurs()
            CalculeIndicateursEconomiques(Nothing, Nothing)
            RemplitListeVariablesEquation(Nothing, 0)

            RemplitBilanContenuRation()
            RemplitListeIndicateurs()
            RemplitListeIndicateursEconomiques(Nothing)
            RaiseEvent RationChanged(Me, New System.Windows.RoutedEventArgs)

            Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
            EcritLog(DateTime.Now.ToLongTimeString)

        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)

            ' RationChanged is raised on failure too, so the display refreshes with whatever state
            ' was reached.
            RaiseEvent RationChanged(Me, New System.Windows.RoutedEventArgs)
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
            EcritLog(DateTime.Now.ToLongTimeString)
        End Try
    End Sub

    ''' <summary>
    ''' Requirements and supplies always get the same protein system type, and an unrecognised
    ''' setting falls back to MAT. Both Besoins and Apports must already exist.
    ''' </summary>
    Public Sub InitSystemeProteique(donneesEnCours As DonneesCalcul)
        Select Case CorrectionViewModel.CorrectionsCalcul.SystemeProteique
            Case SystemeProteique.MAEff
                donneesEnCours.Besoins.SystemeProteique = New SystemeProteiqueMAEff
                donneesEnCours.Apports.SystemeProteique = New SystemeProteiqueMAEff
            Case SystemeProteique.MAT
                donneesEnCours.Besoins.SystemeProteique = New SystemeProteiqueMAT
                donneesEnCours.Apports.SystemeProteique = New SystemeProteiqueMAT
            Case SystemeProteique.PMS

                donneesEnCours.Besoins.SystemeProteique = New SystemeProteiquePMS
                donneesEnCours.Apports.SystemeProteique = New SystemeProteiquePMS
            Case SystemeProteique.PDINPDIE
                donneesEnCours.Besoins.SystemeProteique = New SystemeProteiquePDINPDIE
                donneesEnCours.Apports.SystemeProteique = New SystemeProteiquePDINPDIE
            Case Else
                donneesEnCours.Besoins.SystemeProteique = New SystemeProteiqueMAT
                donneesEnCours.Apports.SystemeProteique = New SystemeProteiqueMAT
        End Select
    End Sub

    ''' <summary>
    ''' Supplies and requirements only, without indicators or display lists. EtapeEnCours must be
    ''' set.
    ''' </summary>
    Public Sub RecalculApportsBesoins()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        EtapeEnCours.Donnees.ApresAjustement = False
        CalculeApports(Nothing)

        If CorrectionViewModel.RecalculBesoinsML() Then
            CalculeBesoins(EtapeEnCours.Donnees, True, 0, False)
        End If
        CalculeBesoins(Nothing, False, 0, False)
        CorrigerApportsBesoins()
    End Sub

    ''' <summary>
    ''' Without an argument, the current step's data is used as is. With one, its cumulated product
    ''' list is rebuilt from copies of the previous step's cumulated products, followed by copies of
    ''' its own products.
    ''' </summary>
    Public Sub CalculeApports(Optional donneesEnCours As DonneesCalcul = Nothing)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim etapeprecedent As EtapeCalcul
        If IsNothing(donneesEnCours) Then
            donneesEnCours = EtapeEnCours.Donnees
        Else
            donneesEnCours.ListeProduitCumulee = New List(Of ProduitCalcul)
            etapeprecedent = GetEtapePrecedent()
            For Each Produit In etapeprecedent.Donnees.ListeProduitCumulee
                Dim ProduitCumule As New ProduitCalcul
                ProduitCumule.CopyFrom(Produit)
                donneesEnCours.ListeProduitCumulee.Add(ProduitCumule)
            Next
            For Each Produit In donneesEnCours.ListeProduitCalcul
                Dim SommeProduit As New ProduitCalcul
                SommeProduit.CopyFrom(Produit)
                donneesEnCours.ListeProduitCumulee.Add(SommeProduit)
            Next
        End If
        ' il faut que les produits dans la liste produit de calcul aient un code calcul 

        ChargerListeNutriments(donneesEnCours)
        ' Apports is recreated before InitSystemeProteique sets its protein system, then replaced
        ' by the result of CalculeApportsRation.CalculeApports.
        donneesEnCours.Apports = New ApportsCalcul
        InitSystemeProteique(donneesEnCours)


        donneesEnCours.Apports = CalculeApportsRation.CalculeApports(donneesEnCours, CorrectionViewModel.CorrectionsCalcul, CriteresViewModel.criteresProduction, ProductionX)
    End Sub

    ''' <summary>
    ''' Collects the catalogue entries of the products used in all steps into ListeAllProduits,
    ''' keeping the first entry per product code.
    ''' </summary>
    Public Sub RemplitListeAllProduits()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim ListeProduits = New List(Of Produit)
        Dim ListeCodeProduits = New List(Of Integer)
        ' ListeAllProduits is emptied first, so it stays empty when there are no steps.
        ListeAllProduits = New List(Of Produit)
        If IsNothing(ListeEtapesCalcul) Then
            Exit Sub
        End If
        For Each etape In ListeEtapesCalcul
            If Not IsNothing(etape) Then
                If Not IsNothing(etape.Donnees) Then
                    If Not IsNothing(etape.Donnees.ListeProduitCalcul) Then
                        Dim myListeProduit = (From et In etape.Donnees.ListeProduitCalcul Select et).ToList
                        If Not IsNothing(myListeProduit) Then
                            For Each produit In myListeProduit
                                Dim Code_produit = produit.Code_produit
                                If IsNothing(produit.ProduitX) Then
                                    ' Missing catalogue entries are looked up and cached on the
                                    ' product; products still without one are skipped.
                                    produit.ProduitX = ProduitViewModel.GetElementByCode(Code_produit, -1, -1)
                                End If
                                If Not IsNothing(produit.ProduitX) Then
                                    ListeProduits.Add(produit.ProduitX)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next
        If IsNothing(ListeProduits) Then
            Exit Sub
        End If
        ' Duplicates across steps are removed by Code_produit, in step order.
        For Each produit In ListeProduits
            If Not IsNothing(produit) Then
                If Not ListeCodeProduits.Contains(produit.Code_produit) Then
                    ListeAllProduits.Add(produit)
                    ListeCodeProduits.Add(produit.Code_produit)
                End If
            End If
        Next
    End Sub
End Class
