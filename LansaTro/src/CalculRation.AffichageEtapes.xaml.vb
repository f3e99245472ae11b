' Prepares the page for each calculation step and keeps its indicators and action buttons in line
' with the current ration. Each InitialiserEtape routine reads RationEnCours and its current step,
' recalculates or loads data, then hands product or ration objects to the matching user control.
' Steps 7 and 8 may skip themselves when step 7 holds no products, and step 8.5 either reuses a
' coherent TableauRationnement or rebuilds one and runs the rationing calculation. The indicator
' and button routines first collapse everything, then show only what the current step number and
' the Icownic interface mode allow.
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient

Partial Public Class CalculRation
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Shows up to the first two calculated products of the current step in two read-only controls.
    ''' Each is paired with the cumulated product that has the same Code_produit. An empty slot is
    ''' initialised with Nothing so the control is cleared.
    ''' </summary>
    Private Sub InitialiserEtape55()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Recalculates first so that both the calculated and cumulated lists read below are
        ' current.
        RationEnCours.RecalculeTout()

        If Not (RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Count < 1) Then
            Dim produit1 = RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Item(0)
            Dim listeProduitsCumulee1 = From prod In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
    Where prod.Code_produit = produit1.Code_produit Select prod
            ' SingleOrDefault gives Nothing when no cumulated product matches and throws if two
            ' share the code, so codes in ListeProduitCumulee must be unique.
            Dim produitCumule1 = listeProduitsCumulee1.SingleOrDefault
            ucProduit1.Init(produitCumule1, produit1)

        Else
            ucProduit1.Init(Nothing, Nothing)

        End If


        If Not (RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Count < 2) Then
            Dim produit2 = RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Item(1)
            Dim listeProduitsCumulee2 = From prod In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
    Where prod.Code_produit = produit2.Code_produit Select prod
            Dim produitCumule2 = listeProduitsCumulee2.SingleOrDefault
            ucProduit2.Init(produitCumule2, produit2)
        Else
            ucProduit2.Init(Nothing, Nothing)

        End If
        ' Both controls are disabled because this step only displays the products and does not
        ' edit them.
        ucProduit1.IsEnabled = False
        ucProduit2.IsEnabled = False


    End Sub

    ''' <summary>
    ''' Loads the step's products and recalculates before showing the first calculated product in
    ''' the mineral control. Unlike step 5.5, an empty list leaves ucMineral untouched rather than
    ''' clearing it.
    ''' </summary>
    Private Sub InitialiserEtape6()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        RationEnCours.ChargerProduitsEtapeCalcul()
        RationEnCours.RecalculeTout()
        If Not (RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Count < 1) Then

            Dim produit = RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Item(0)
            Dim listeProduitsCumulee = From prod In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
    Where prod.Code_produit = produit.Code_produit Select prod
            Dim produitCumule = listeProduitsCumulee.SingleOrDefault
            ucMineral.Init(produitCumule, produit)

        End If
    End Sub
    ''' <summary>
    ''' Serves both step 7 and step 8: production codes 2, 3, 4 and 51 use the multiparous control
    ''' on step 7 and the primiparous one otherwise. On step 8 the step is skipped when step 7 has
    ''' no products, and precedent says which way to move.
    ''' </summary>
    Private Sub InitialiserEtape7(Optional ByVal precedent As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucComplementationBE.Visibility = Windows.Visibility.Collapsed
        If RationEnCours.Code_production = 2 Or RationEnCours.Code_production = 4 Or RationEnCours.Code_production = 3 Or RationEnCours.Code_production = 51 Then
            If RationEnCours.EtapeEnCours.Numero = 7 Then
                ucComplementationVLMultipares.Visibility = Windows.Visibility.Visible
                ucComplementationVLPremipares.Visibility = Windows.Visibility.Collapsed
                ' ucComplementationVL is pointed at whichever control is visible, so later code
                ' that uses it works on the shown one.
                ucComplementationVL = ucComplementationVLMultipares
            Else
                ucComplementationVL = ucComplementationVLPremipares
                ucComplementationVLMultipares.Visibility = Windows.Visibility.Collapsed
                ucComplementationVLPremipares.Visibility = Windows.Visibility.Visible
            End If
            ucComplementationVL.InitialiserEtape7(RationEnCours, Me)
        End If

        If RationEnCours.EtapeEnCours.Numero = 8 Then
            Dim etape7 = RationEnCours.GetEtapeByNumero(7)
            If etape7.Donnees.ListeProduitCalcul.Count = 0 Then
                ' Moving forward calls the next-step handler and moving back calls the
                ' previous-step handler, so navigating backwards does not bounce the user forward
                ' again over an empty step.
                If (precedent = False) Then
                    BtnSuivantClick(ucBandeauButtons.btnValider, New RoutedEventArgs)
                Else
                    BtnPrecedentClick(ucBandeauButtons.btnValider, New RoutedEventArgs)
                End If

            End If

        End If

    End Sub


    ''' <summary>
    ''' Sets up the supplementation plan step. An existing TableauRationnement that passes
    ''' VerifierCoherence is reused and only redisplayed. Otherwise a new one is built and
    ''' CalculerRationnement runs on it.
    ''' </summary>
    Private Sub InitialiserEtape85()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ucComplementationBE.Visibility = Windows.Visibility.Visible
        ucComplementationVLMultipares.Visibility = Windows.Visibility.Collapsed
        ucComplementationVLPremipares.Visibility = Windows.Visibility.Collapsed
        graphCI.RafraichitMSTI(RationEnCours.EtapeEnCours)
        ' CInt rounds the live weight to the nearest integer, so a PV of 652.6 gives a
        ' Poids_reference of 653.
        RationEnCours.Poids_reference = CInt(RationEnCours.CriteresViewModel.criteresProduction.PV)
        ' A missing or zero mix quantity defaults to 1000, which sits inside the 1 to 5000 range
        ' that BtnOKClick enforces.
        If IsNothing(RationEnCours.Quantite_melange) OrElse RationEnCours.Quantite_melange = 0 Then RationEnCours.Quantite_melange = 1000

        ' The page is bound to the ration before the controls are filled so that their bindings
        ' resolve against RationEnCours.
        Me.DataContext = RationEnCours
        ucComplementationBE.InitGraphes()
        If Not IsNothing(RationEnCours.TableauRationnement) AndAlso RationEnCours.TableauRationnement.VerifierCoherence(RationEnCours) = True Then
            ' Pas besoin de charger la liste des CIs car déjà fait lors du chargement de la rationnaliste
            ViewModel = New RationnementViewModel(RationEnCours)
            RationEnCours.TableauRationnement.RecopierDonneesCalcul(RationEnCours)
            RationEnCours.TableauRationnement.ConvertirRationToTable()
            ucComplementationBE.AfficherBilanRationnement2019(RationEnCours)
        Else
            Try

                ' The CI level list is loaded only when no view model exists yet, meaning on the
                ' first build. Later rebuilds reuse the list already loaded.
                Dim chargerNiveauxCi As Boolean = False
                If IsNothing(ViewModel) Then
                    chargerNiveauxCi = True
                End If
                ViewModel = New RationnementViewModel(RationEnCours)
                ViewModel.ChargerListeNiveauxCI(chargerNiveauxCi)
                RationEnCours.TableauRationnement = New TableauRationnement(RationEnCours)
                RationEnCours.TableauRationnement.InitialiserRationnement(False)
                ucComplementationBE.AfficherBilanRationnement2019(RationEnCours)
                ucBandeauButtons.AfficherBtnImprimer()
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                ' On failure the method leaves right away, so the calculation, the plan and graph
                ' refresh, and the fattening-plan warning are all skipped.
                Exit Sub
            End Try

            ' This runs only when the Try succeeded, so it uses the TableauRationnement built
            ' above.
            RationEnCours.TableauRationnement.CalculerRationnement()
            ucComplementationBE.RafraichitPlanRationnement()
            ucComplementationBE.RafraichiGraphes()
        End If

        ' Reached by both the reuse path and the successful rebuild path.
        ucComplementationBE.AfficheAvertissementPlanEngraissement()

    End Sub

    ''' <summary>
    ''' Selects the print model stored on the ration and shows the step-9 buttons for it. It then
    ''' clears ChargementCalcul, which BtnOKClick passes as its CI-loading flag.
    ''' </summary>
    Private Sub InitialiserEtape9()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        cboChoixImpression.SelectedItem = RationEnCours.ModeleX
        ucBandeauButtons.AfficherEtape9(CType(cboChoixImpression.SelectedItem, Modele))
        RationEnCours.ChargementCalcul = False
    End Sub

    ''' <summary>
    ''' Validates the step size and the mix quantity, then rebuilds the view model and
    ''' TableauRationnement as step 8.5 does. It does not call CalculerRationnement or refresh the
    ''' plan and graphs.
    ''' </summary>
    Private Sub BtnOKClick(sender As Object, e As RoutedEventArgs) Handles ucComplementationBE.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Val reads the leading number of the text and gives 0 when there is none, so "abc" fails
        ' this check while "12kg" passes as 12.
        If Val(ucComplementationBE.txtPas.Text) < 5 Or Val(ucComplementationBE.txtPas.Text) > 100 Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Le pas doit être compris entre 5 et 100 !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        ElseIf Val(ucComplementationBE.txtQuantiteMelange.Text) < 1 Or Val(ucComplementationBE.txtQuantiteMelange.Text) > 5000 Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("La quantité par mélange doit être comprise entre 1 et 5000 !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else

            ucComplementationBE.InitGraphes()
            Try

                ViewModel = New RationnementViewModel(RationEnCours)
                ' CI levels are reloaded only while the ration is still in its loading phase,
                ' because step 9 sets ChargementCalcul to False.
                ViewModel.ChargerListeNiveauxCI(RationEnCours.ChargementCalcul)
                RationEnCours.TableauRationnement = New TableauRationnement(RationEnCours)
                RationEnCours.TableauRationnement.InitialiserRationnement(False)
                ucComplementationBE.AfficherBilanRationnement2019(RationEnCours)
                ucBandeauButtons.AfficherBtnImprimer()
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If


    End Sub


    ''' <summary>
    ''' Opens the product list over the calculation grid and disables the grid while the list is
    ''' shown. The list gets the current step's calculated products and the product codes already
    ''' cumulated in the concentrate step (etape6).
    ''' </summary>
    Private Sub BtnAjouteProduitPEClick(sender As Object, e As RoutedEventArgs) Handles ucComplementationBE.AjouerProduitPE
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        grdListeProduits.Visibility = Windows.Visibility.Visible
        grdCalcul.IsEnabled = False
        Dim listeCodeProduitEtapeCalcul As List(Of Integer)
        ' Assumes exactly one calculation step carries the etape6 code, because its cumulated
        ' products are read on the next line.
        Dim etapeCalculConcentre = (From etapeCalcul In RationEnCours.ListeEtapesCalcul
    Where etapeCalcul.Code_etape_calcul = Declarations.CodesEtapesCalcul.etape6
    Select etapeCalcul).SingleOrDefault
        listeCodeProduitEtapeCalcul = (From p In etapeCalculConcentre.Donnees.ListeProduitCumulee Select p.Code_produit).ToList

        ucListeProduitsEleveur.Init(RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul,
                                    Declarations.ChoixFiltresCompositionBE.GeneriqueEleveurIngredient, RationEnCours,
                                    listeCodeProduitEtapeCalcul)

    End Sub

#Region "Affichage des indicateurs"
    ''' <summary>
    ''' Hides every indicator, then shows only those allowed for the current step number. Numero
    ''' takes half-step values such as 4.5, so cases match both whole and fractional steps.
    ''' </summary>
    Private Sub MiseAJoursAffichageIndicateurs()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            CacherTousLesIndicateurs()
            grdIndicateurs.Visibility = Visibility.Collapsed
            ' In Icownic mode the indicator grid stays collapsed and only the Icownic indicators
            ' are refreshed, and only on steps 4 and 4.5 once the ration is initialised.
            If RationInitialise(RationEnCours) Then
                Select Case RationEnCours.EtapeEnCours.Numero
                    Case 4, 4.5
                        RafraichitIndicateursIcownic()

                End Select
            End If
        Else
            CacherTousLesIndicateurs()
            grdIndicateurs.Visibility = Visibility.Visible
            Select Case RationEnCours.EtapeEnCours.Numero
                Case 2
                    ' Step 2 hides the whole indicator grid even though it was just made visible.
                    grdIndicateurs.Visibility = Visibility.Collapsed


                Case 4, 4.5, 5, 5.5, 6
                    Me.btnDetailRation.Visibility = Windows.Visibility.Visible
                    ' The Cristal System button appears only when the ration's corrections enable
                    ' it, and otherwise stays collapsed from CacherTousLesIndicateurs.
                    If RationEnCours.CorrectionViewModel.CorrectionsCalcul.CristalSystem = True Then
                        Me.btnCristalSystem.Visibility = Windows.Visibility.Visible
                    End If
                    Select Case RationEnCours.Code_production
                        Case 40, 41, 9, 10, 11, 12, 56, 30, 31
                            btnOptipHibre.Visibility = Windows.Visibility.Collapsed
                        Case Else
                            btnOptipHibre.Visibility = Windows.Visibility.Collapsed
                    End Select
                    imgAnimal.Visibility = Windows.Visibility.Visible
                    grpApportsBesoins.Visibility = Visibility.Visible
                    indiBilletBanque.Visibility = Visibility.Visible
                    ' Called after the visible set is decided so that positioning can use the
                    ' final visibility.
                    PositionnerIndicateurs()
                ' Steps 7, 8 and 9 keep the grid visible but show no indicator, since everything
                ' was collapsed above.
                Case 7, 8
                Case 9


            End Select
        End If
    End Sub

    ''' <summary>
    ''' Collapses every indicator, indicator button and Icownic gauge so that callers can show only
    ''' the subset for the current step.
    ''' </summary>
    Private Sub CacherTousLesIndicateurs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        imgAnimal.Visibility = Windows.Visibility.Collapsed
        grpApportsBesoins.Visibility = Visibility.Collapsed
        indiBilletBanque.Visibility = Windows.Visibility.Collapsed
        indiECMMSI.Visibility = Windows.Visibility.Collapsed
        indiGpH.Visibility = Windows.Visibility.Collapsed
        indiProductionPermise.Visibility = Windows.Visibility.Collapsed
        indiTenor.Visibility = Windows.Visibility.Collapsed
        indiToni.Visibility = Windows.Visibility.Collapsed
        Me.btnDetailRation.Visibility = Windows.Visibility.Collapsed
        Me.btnCristalSystem.Visibility = Windows.Visibility.Collapsed
        btnOptipHibre.Visibility = Windows.Visibility.Collapsed
        indiVerilait.Visibility = Windows.Visibility.Collapsed
        indiGMQvache.Visibility = Windows.Visibility.Collapsed
        indiGLUF4.Visibility = Windows.Visibility.Collapsed
        indiMAF4.Visibility = Windows.Visibility.Collapsed
        indiMGR.Visibility = Windows.Visibility.Collapsed
        indiMGP.Visibility = Windows.Visibility.Collapsed
        indiMPR.Visibility = Windows.Visibility.Collapsed
        indiMPI.Visibility = Windows.Visibility.Collapsed
        indiGR.Visibility = Windows.Visibility.Collapsed
        indiIdealPro.Visibility = Windows.Visibility.Collapsed
        indiEffiMat.Visibility = Windows.Visibility.Collapsed
        indiEFFI4.Visibility = Windows.Visibility.Collapsed
        indiBaca.Visibility = Windows.Visibility.Collapsed
        indiPotentielColostral.Visibility = Windows.Visibility.Collapsed
        indiAppetit.Visibility = Windows.Visibility.Collapsed

        imgRoboPratik.Visibility = Windows.Visibility.Collapsed
        txtJBBiPhase.Visibility = Windows.Visibility.Collapsed


        ucGLFlashIcownic.Visibility = Visibility.Collapsed
        ucGLRumIcownic.Visibility = Visibility.Collapsed
        ucGLPassIcownic.Visibility = Visibility.Collapsed
        ucLysDiIcownic.Visibility = Visibility.Collapsed
        ucMetDiIcownic.Visibility = Visibility.Collapsed

        ucMAFlashIcownic.Visibility = Visibility.Collapsed
        ucMAPassIcownic.Visibility = Visibility.Collapsed
        ucMARumIcownic.Visibility = Visibility.Collapsed

        ucMGPassIcownic.Visibility = Visibility.Collapsed
        ucMGRumIcownic.Visibility = Visibility.Collapsed
        ucBACAIcownic.Visibility = Visibility.Collapsed
        ucRisqueAcidogeneIcownic.Visibility = Visibility.Collapsed
        ucSynchroRuminaleIcownic.Visibility = Visibility.Collapsed


    End Sub

    ''' <summary>
    ''' Collapses all action buttons and lets the button banner show those for the current step. The
    ''' comments option is on only while the composition grid is visible, and in Icownic mode the
    ''' Icownic buttons are then updated too.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        CacherTousLesBoutonsAction()
        Dim commentairesVisible As Boolean = False
        Dim choixImpressionActive As Boolean = False
        If ucComplementationBE.grdComposition.Visibility = Windows.Visibility.Visible Then
            commentairesVisible = True
        End If
        If Not IsNothing(cboChoixImpression.SelectedItem) Then
            choixImpressionActive = True
        End If
        ucBandeauButtons.MiseAJourAffichageBoutonAction(RationEnCours.EtapeEnCours.Numero, RationEnCours,
                                                         commentairesVisible)

        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            MettreAJoursBoutonsIcownic()
        End If
    End Sub
    ''' <summary>
    ''' Collapses all Icownic panels and buttons, and shows them again only once the ration is
    ''' initialised. Activation then depends on the current step's calculation code: on code 5 only
    ''' validation is active, and on code 6 only modification, extraction and the alternative ration
    ''' are.
    ''' </summary>
    Public Sub MettreAJoursBoutonsIcownic()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucApportsBesoinsIcownic.Visibility = Windows.Visibility.Collapsed
        ucRappelObjectifs.Visibility = Windows.Visibility.Collapsed
        btnExtractionMelange.Visibility = Windows.Visibility.Collapsed
        Me.btnValider.Visibility = Windows.Visibility.Collapsed
        Me.btnModifier.Visibility = Windows.Visibility.Collapsed
        btnRationAlternativeIcownic.Visibility = Windows.Visibility.Collapsed
        btnCristalSystemIcownic.Visibility = Windows.Visibility.Collapsed
        btnDetailRationIcownic.Visibility = Windows.Visibility.Collapsed
        ucNutrimentsIcownic.Visibility = Windows.Visibility.Collapsed
        ucProductionPermise.Visibility = Windows.Visibility.Collapsed
        grdBilanEconomique.Visibility = Windows.Visibility.Collapsed
        btnPlanDeComplementation.Visibility = Windows.Visibility.Collapsed
        grdActionCalcul.Visibility = Windows.Visibility.Collapsed
        ' Parametrage is activated before the ration check, so it stays available on an
        ' uninitialised ration.
        btnParametrage.IsActiv = True
        MettreAJourAfficheageEffetZootechnique()
        If RationInitialise(RationEnCours) Then

            ucApportsBesoinsIcownic.Visibility = Windows.Visibility.Visible
            ucRappelObjectifs.Visibility = Windows.Visibility.Visible
            Me.btnValider.Visibility = Windows.Visibility.Visible
            Me.btnModifier.Visibility = Windows.Visibility.Visible
            btnRationAlternativeIcownic.Visibility = Windows.Visibility.Visible
            btnDetailRationIcownic.Visibility = Windows.Visibility.Visible
            ucNutrimentsIcownic.Visibility = Windows.Visibility.Visible
            ucProductionPermise.Visibility = Windows.Visibility.Visible
            grdBilanEconomique.Visibility = Windows.Visibility.Visible
            btnExtractionMelange.Visibility = Windows.Visibility.Visible
            btnDetailRationIcownic.IsActiv = True
            If RationEnCours.CorrectionViewModel.CorrectionsCalcul.CristalSystem = True Then
                btnCristalSystemIcownic.IsActiv = True
                btnCristalSystemIcownic.Visibility = Windows.Visibility.Visible
            Else
                btnCristalSystemIcownic.Visibility = Windows.Visibility.Collapsed
                btnCristalSystemIcownic.IsActiv = False
            End If
            btnPlanDeComplementation.Visibility = Windows.Visibility.Collapsed
            ' The plan button becomes visible if any calculation step of the ration is a
            ' supplementation step (etape7, etape8 or etape85).
            For Each etapeCalcul As EtapeCalcul In RationEnCours.ListeEtapesCalcul
                If {Declarations.CodesEtapesCalcul.etape7, Declarations.CodesEtapesCalcul.etape8, Declarations.CodesEtapesCalcul.etape85}.Contains(etapeCalcul.Code_etape_calcul) Then
                    btnPlanDeComplementation.Visibility = Windows.Visibility.Visible

                End If
            Next


            ' This switch uses Code_etape_calcul rather than Numero, and any code other than 5 or
            ' 6 leaves the IsActiv states as they were last set.
            Select Case RationEnCours.EtapeEnCours.Code_etape_calcul
                Case 5
                    btnPlanDeComplementation.IsEnabled = False
                    btnExtractionMelange.IsActiv = False
                    Me.btnModifier.IsActiv = False
                    Me.btnValider.IsActiv = True
                    btnParametrage.IsActiv = True
                    btnRationAlternativeIcownic.IsActiv = False
                Case 6
                    btnExtractionMelange.IsActiv = True
                    btnPlanDeComplementation.IsEnabled = True
                    Me.btnModifier.IsActiv = True
                    Me.btnValider.IsActiv = False
                    btnParametrage.IsActiv = False
                    btnRationAlternativeIcownic.IsActiv = True
            End Select


        End If
    End Sub


#End Region
End Class
