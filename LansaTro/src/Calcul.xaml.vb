' Drives the multi-step ration calculation page. The constructor points a set of shared control
' fields at either the Icownic or the Sandifeed controls. The Init overloads then enter the
' workflow from an existing calculation, a workshop, a breeder, a finishing ration or an
' alternative ration. Each entry point prepares RationEnCours, then either replays the Next button
' through BtnSuivantClick or selects the tab given by EtapeEnCours.Numero_tab. The
' InitialiserEtape methods load what a step needs into the ration and push it into that step's
' controls. The ration's ChargementCalcul and CreationCalcul flags decide whether products are
' reloaded or created, and the finishing and alternative entry points reset ChargementCalcul to
' False once loading is done.
#Region "Imports"
Imports iTextSharp.text.pdf
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
#End Region ' Imports

Partial Public Class CalculRation
    Inherits Page
#Region "Constantes"
    ''' <summary>
    ''' Shared empty action, a no-op usable wherever an Action argument is required.
    ''' </summary>
    Private Shared EmptyDelegate As Action = Sub()
                                             End Sub
#End Region ' Constantes

#Region "Properties"
    ''' <summary>
    ''' Calculation passed to Init(Calcul, Boolean). When ChargementCalcul is set, InitialiserCalcul
    ''' writes its breeder, its workshop and the calculation itself back into the first-step combo
    ''' boxes.
    ''' </summary>
    Dim chargeCalcul As Calcul
    Public WithEvents parentWindow As WindowVide
    ''' <summary>
    ''' Ration being edited. It is replaced by InitialiserCalcul, InitRationFinEngraissement and
    ''' InitRationAlternative, and is declared WithEvents so its events reach this page's handlers.
    ''' </summary>
    Private WithEvents RationEnCours As Ration

    'Variables Ration
    Private RationSource As Ration
    ''' <summary>
    ''' Set by Init(Calcul, Boolean) to mark that an existing calculation is being reopened;
    ''' InitialiserCalcul tests it.
    ''' </summary>
    Private ChargementCalcul As Boolean = False
    ''' <summary>
    ''' Set by both Init overloads, whether the page is opened from a breeder or from an existing
    ''' calculation.
    ''' </summary>
    Private ChargementDepuisEleveur As Boolean = False
    Private ChangementParametreEtape2 As Boolean = False
    Private NiveauVide As Boolean = False
    Private RaceVide As Boolean = False
    Private TypeRationVide As Boolean = False
    Private PhaseVide As Boolean = False

    'Gestion des fichiers temporaires
    Dim fileNameImpressionEtapeIcownic As String = Declarations.REP_TEMP + "/impressionEtape.png"
    ''' <summary>
    ''' Temporary image paths under Declarations.REP_TEMP, one per printed step view.
    ''' </summary>
    Dim fileNameImpressionEtape45 As String = Declarations.REP_TEMP + "/impressionEtape45.png"
    Dim fileNameImpressionEtape78 As String = Declarations.REP_TEMP + "/impressionEtape78.png"

    'Gestion des vues
    Friend parentPage As Object
    ''' <summary>
    ''' Used as DataContext of the level and breed choice group, bound in the constructor.
    ''' </summary>
    Dim menuProductionView As New MenuProductionView()

    'Delegue de controleFocus
    Dim fermeture As Boolean = False    'Permet de savoir si l'onglet est en train d'etre fermé
    ''' <summary>
    ''' These WithEvents fields are not tied to one XAML control. The constructor assigns each one
    ''' to either the Icownic or the Sandifeed control, so code and handlers work through them
    ''' whatever interface is active.
    ''' </summary>
    Private WithEvents ucProduitRation As ProduitRation1

    Private WithEvents cboActionCalcul As ComboBox

    Private WithEvents grdActionCalcul As Grid

    Private WithEvents btnSupprimerAction As Button

    ''' <summary>
    ''' Unlike the four fields above, this one is not assigned in the constructor.
    ''' </summary>
    Private WithEvents ucComplementationVL As ComplementationVL

#End Region ' Properties

#Region "Initialisation"
    ''' <summary>
    ''' InitialiserCalcul runs here, before any Init overload can set ChargementCalcul. Its reload
    ''' branch is therefore skipped during construction.
    ''' </summary>
    Public Sub New()
        ' Logs seconds and milliseconds at the start and end of construction, which gives the time
        ' it took.
        GestionApplication.EcritLog(CStr(Now.Second) & ":" & CStr(Now.Millisecond))
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        ' Label combines the translated word with the shared breeder name.
        chkRationData.Content = TraitementChaines.Traduire("Ration") + " " + Eleveur.NomCanope
        grpChoixNiveauRace.DataContext = menuProductionView
        ' The variant fields must be assigned before InitialiserCalcul and the later Init calls
        ' use them.
        If (GestionInterfaces.ApplicationJalveLio.Icownic) Then
            ucProduitRation = ucProduitRationIcownic
            cboActionCalcul = cboActionCalculIcownic
            grdActionCalcul = grdActionCalculIcownic
            btnSupprimerAction = btnSupprimerActionIcownic
            imgBandeauBasIcownic.Visibility = Windows.Visibility.Visible
            lblRoadbook.Visibility = Windows.Visibility.Collapsed
            ' Only the English abbreviation gets the English info image; any other language shows
            ' the default one.
            If (Declarations.LANGUE_ABBR = "EN") Then
                imgInfoCIIcownic.Visibility = Windows.Visibility.Collapsed
                imgInfoCIIcownicEn.Visibility = Windows.Visibility.Visible
            Else
                imgInfoCIIcownicEn.Visibility = Windows.Visibility.Collapsed
                imgInfoCIIcownic.Visibility = Windows.Visibility.Visible
            End If
        Else
            ucProduitRation = ucProduitRationSandifeed
            cboActionCalcul = cboActionCalculSandifeed
            grdActionCalcul = grdActionCalculSandifeed
            btnSupprimerAction = btnSupprimerActionSandifeed
            imgBandeauBasIcownic.Visibility = Windows.Visibility.Collapsed
            lblRoadbook.Visibility = Windows.Visibility.Visible
        End If

        ucBandeauButtons.InitCalcul()

        InitialiserCalcul()

        ' Secondary panels start hidden in both variants.
        borderAlternative.Visibility = Windows.Visibility.Collapsed
        grdListeProduitsEquilibre.Visibility = Windows.Visibility.Collapsed
        grdSaisieEnvironnement.Visibility = Windows.Visibility.Collapsed
        grdSauvegarde.Visibility = Windows.Visibility.Collapsed
        grdListeProduits.Visibility = Windows.Visibility.Collapsed
        grdCriteresInfo.Visibility = Windows.Visibility.Collapsed
        stpDateApplication.Visibility = Windows.Visibility.Collapsed
        GestionApplication.EcritLog(CStr(Now.Second) & ":" & CStr(Now.Millisecond))

        ' Tab 7 starts hidden.
        tbEtape7.Visibility = Windows.Visibility.Collapsed

        ValiderDisponibiliteCommentaire()
    End Sub
    Public Sub InitParent(ByVal window As WindowVide)
    End Sub
    ''' <summary>
    ''' Reopens an existing calculation. The first step loads it, then the Next click is replayed so
    ''' the page advances as if the user had pressed the button.
    ''' </summary>
    Public Sub Init(ByVal newCalcul As Calcul, ByVal conserverNutriments As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ChargementDepuisEleveur = True
        ChargementCalcul = True
        chargeCalcul = newCalcul
        ucPremiereEtape.InitCalculExistant(newCalcul, conserverNutriments)
        BtnSuivantClick(ucBandeauButtons, New RoutedEventArgs())
    End Sub
    ''' <summary>
    ''' Starts from a workshop view. Step 1 is validated before the simulated Next, so the advance
    ''' works on checked input.
    ''' </summary>
    Public Sub InitAtelier(ByVal view As PremierePageView)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ucPremiereEtape.InitAtelier(view)
        ValiderEtape1()
        BtnSuivantClick(ucBandeauButtons, New RoutedEventArgs())
    End Sub
    ''' <summary>
    ''' Shows a finishing ration as a reduced workflow. It reuses the finishing ration already
    ''' attached, or else a clone of the given ration, under a wait cursor that is restored to Arrow
    ''' at the end.
    ''' </summary>
    Public Sub InitRationFinEngraissement(ByVal newCalcul As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        borderAlternative.Visibility = Windows.Visibility.Visible

        If Not IsNothing(newCalcul.RationFinEngraissement) Then
            RationEnCours = newCalcul.RationFinEngraissement
        Else
            RationEnCours = newCalcul.Clone()
        End If
        ' The action list is read from RationEnCours before InitRationFinEngraissement links it to
        ' the source ration.
        ChargerListeActionsCalcul()
        RationEnCours.InitRationFinEngraissement(newCalcul)
        If RationEnCours.ChargementCalcul Then
            RationEnCours.ChargerContenuRation()
        End If
        ' The tab to show comes from the ration's current step.
        tbEtapesCalcul.SelectedIndex = RationEnCours.EtapeEnCours.Numero_tab
        For Each tb As TabItem In {tbEtape1, tbEtape2, tbEtape4, tbEtape5, tbEtape6, tbEtape7, tbEtape8}
            tb.IsEnabled = False
        Next
        ' CacherEntetes disables all eight tabs, tbEtape3 included, and resets header heights. The
        ' selected tab therefore has to be re-enabled after it.
        CacherEntetes()
        tbEtapesCalcul.SelectedItem().IsEnabled = True
        ' Steps 1, 2 and 7 are removed from this workflow, and the four remaining tabs are given a
        ' fixed width of 289.
        For Each tb As TabItem In {tbEtape1, tbEtape2, tbEtape7}
            tb.Visibility = Windows.Visibility.Collapsed
        Next
        For Each tb As TabItem In {tbEtape4, tbEtape5, tbEtape6, tbEtape8}
            tb.Width = 289
        Next
        ChangerImageDeFond()
        ' Plan-rationing mode: InitialiserEtape4 skips product loading and the oligo flag, relying
        ' on the ChargerContenuRation call above.
        InitialiserEtape4(True)
        If RationEnCours.ChargementCalcul Then
            RationEnCours.ChargerListeNutrimentsRationFinEngraissement()
        End If

        ChargerListeImpression()

        MiseAJoursAffichageIndicateurs()
        grdListeProduits.Visibility = Windows.Visibility.Collapsed

        MiseAJourAffichageBoutonAction()
        ' Cleared last, so later InitialiserEtape4 calls no longer take the reload branch.
        RationEnCours.ChargementCalcul = False
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Locks every step tab. Icownic hides the headers entirely with height 0, while Sandifeed
    ''' keeps them at height 20.
    ''' </summary>
    Public Sub CacherEntetes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        For Each tb As TabItem In {tbEtape1, tbEtape2, tbEtape3, tbEtape4, tbEtape5, tbEtape6, tbEtape7, tbEtape8}
            tb.IsEnabled = False
            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                tb.Height = 0
            Else
                tb.Height = 20
            End If
        Next
    End Sub
    ''' <summary>
    ''' Follows the finishing-ration pattern, with three differences. The ration is copied through
    ''' CloneObjet, the caller is kept as parentPage, and all tabs stay visible at their default
    ''' widths.
    ''' </summary>
    Public Sub InitRationAlternative(ByVal newCalcul As Ration, ByVal page As CalculRation)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        borderAlternative.Visibility = Windows.Visibility.Visible
        parentPage = page

        If Not IsNothing(newCalcul.RationAlternative) Then
            RationEnCours = CloneObjet(newCalcul.RationAlternative)
        Else
            RationEnCours = CloneObjet(newCalcul.Clone())
        End If

        ChargerListeActionsCalcul()
        RationEnCours.InitRationAlternative(newCalcul)
        ' Set here because the later InitialiserEtape4 call runs in plan mode and skips the
        ' indicator's oligo update.
        indiPotentielColostral.SetApportsOligo(RationEnCours.Apport_oligo_elements)
        If RationEnCours.ChargementCalcul Then
            RationEnCours.ChargerContenuRation()
        End If

        tbEtapesCalcul.SelectedIndex = RationEnCours.EtapeEnCours.Numero_tab
        For Each tb As TabItem In {tbEtape1, tbEtape2, tbEtape4, tbEtape5, tbEtape6, tbEtape7, tbEtape8}
            tb.IsEnabled = False
        Next
        CacherEntetes()
        tbEtapesCalcul.SelectedItem().IsEnabled = True
        ChangerImageDeFond()
        InitialiserEtape4(True)

        MiseAJoursAffichageIndicateurs()
        grdListeProduits.Visibility = Windows.Visibility.Collapsed

        MiseAJourAffichageBoutonAction()
        RationEnCours.ChargementCalcul = False
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Reloads the alternative attached to RationEnCours. Passing it explicitly makes
    ''' InitialiserEtape4 flag it as alternative to the product control.
    ''' </summary>
    Public Sub InitRationAlternativeSauvegarde()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        RationEnCours.InitRationAlternativeSauvegarde()
        If RationEnCours.RationAlternative.ChargementCalcul Then
            RationEnCours.RationAlternative.ChargerContenuRation()
        End If
        InitialiserEtape4(True, RationEnCours.RationAlternative)
        RationEnCours.RationAlternative.ChargementCalcul = False
    End Sub
    ''' <summary>
    ''' Entry from a breeder page. Unlike Init(Calcul, Boolean), it does not replay Next, so the
    ''' page stays on the first step.
    ''' </summary>
    Public Sub Init(ByVal newEleveur As Eleveur, ByVal pageEleveur As Object, Optional ByVal newAtelier As Atelier = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ChargementDepuisEleveur = True
        parentPage = pageEleveur
        ucPremiereEtape.InitParEleveur(newEleveur, pageEleveur, newAtelier)
    End Sub
    ''' <summary>
    ''' Resets the page to a blank calculation with new current and source rations.
    ''' </summary>
    Public Sub InitialiserCalcul()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        RationEnCours = New Ration()
        RationSource = New Ration()
        RationEnCours.InitialiserPremiereEtape()
        InitialiserEtape(False)
        MiseAJourAffichageBoutonAction()
        MiseAJoursAffichageIndicateurs()
        ucSaisieEnvironnement.MiseAJoursEnvironnement()
        grdListeProduits.Visibility = Windows.Visibility.Collapsed
        ' True only when this runs after Init(Calcul, Boolean) has set the flag. The combos are
        ' filled in order (breeder, workshop, calculation) before Next is replayed.
        If ChargementCalcul Then
            RationEnCours.ChargementCalcul = False
            ucPremiereEtape.cboChoixEleveur.SelectedItem = chargeCalcul.EleveurX
            ucPremiereEtape.cboChoixAtelier.SelectedItem = chargeCalcul.ProductionX.AtelierX
            ucPremiereEtape.cboCalcul.SelectedItem = chargeCalcul
            BtnSuivantClick(ucBandeauButtons, New RoutedEventArgs())
        End If
    End Sub

    ''' <summary>
    ''' Binds the action combo to the ration's actions and reselects the stored action by
    ''' Code_action_calcul. Exceptions are logged and not rethrown, which can leave the combo partly
    ''' updated.
    ''' </summary>
    Public Sub ChargerListeActionsCalcul()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            cboActionCalcul.ItemsSource = RationEnCours.ChargerListeActionsCalcul()
            If Not IsNothing(RationEnCours.ActionCalculViewModel.ListeActionCalcul) Then
                ' The loop does not stop at a match, so if several items share the code, the last
                ' one stays selected.
                For Each ActionCalcul As ActionCalcul In cboActionCalcul.ItemsSource
                    If ActionCalcul.Code_action_calcul = RationEnCours.ActionCalculViewModel.ListeActionCalcul.Code_action_calcul Then
                        cboActionCalcul.SelectedItem = ActionCalcul
                    End If
                Next
            Else
                cboActionCalcul.SelectedItem = Nothing
            End If
            MettreAJourAfficheageEffetZootechnique()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
    ''' <summary>
    ''' Resets the global current calculation code to 0 before the first step reinitialises.
    ''' </summary>
    Private Sub InitialiserEtape1()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        CODE_CALCUL_EN_COURS = 0

        ucPremiereEtape.Init()

        tbEtapesCalcul.SelectedIndex = RationEnCours.EtapeEnCours.Numero_tab
        For Each tb As TabItem In {tbEtape1, tbEtape2, tbEtape4, tbEtape5, tbEtape6, tbEtape7, tbEtape8}
            tb.IsEnabled = False
        Next
        CacherEntetes()
        tbEtapesCalcul.SelectedItem().IsEnabled = True
    End Sub
    ''' <summary>
    ''' Loads step 2 data in sequence. The criteria snapshot is taken last, so it reflects the lists
    ''' after RafraichitListeCriteres.
    ''' </summary>
    Private Sub InitialiserEtape2()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ChargerListeProductions()

        RafraichitGMQ()

        ChargerEnvironnementEleveur(False)

        AfficheDispersionElevee()
        SetDispersionElevee()

        RafraichitListeCriteres(False)

        ChargerListeImpression()

        AfficheIdealSystem()

        AfficheProjetData()

        MisAJourAffichageImages()

        RationEnCours.CriteresViewModel.SauvegarderListesCriteresInitial()
    End Sub
    ''' <summary>
    ''' When ration is omitted, RationEnCours is used; a ration passed in is treated as alternative
    ''' by the product control. planRationnement skips the product branch.
    ''' </summary>
    Private Sub InitialiserEtape4(Optional ByVal planRationnement As Boolean = False, Optional ByVal ration As Ration = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Charger la grille FV

        grdEtape4Icownic.Visibility = Windows.Visibility.Collapsed
        grdEtape4Sandifeed.Visibility = Windows.Visibility.Collapsed

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            grdEtape4Icownic.Visibility = Windows.Visibility.Visible
        Else
            grdEtape4Sandifeed.Visibility = Windows.Visibility.Visible
        End If

        Dim estAlternatif As Boolean = False
        If IsNothing(ration) Then
            ration = RationEnCours
        Else
            estAlternatif = True
        End If

        'Chargement des donnees
        '----------------------
        ration.ChargerListeCorrections()  'A priori ya deux listes de correction mais une coolective

        ' Outside plan mode there are three outcomes. A reopened calculation reloads its products
        ' and recomputes the price per litre from the stored value. A new calculation creates its
        ' products and turns oligo supply on. A ration with neither flag loads no products.
        If Not planRationnement Then
            If ration.ChargementCalcul Then
                ration.InitialiserProduitsCalcul()
                ration.ChargerProduitsCalcul()
                ration.ChargerContenuRation()
                ration.PrixLitre = ration.IndicateurViewModel.GetPrixLitre(ration.PrixLitre)
            ElseIf ration.CreationCalcul Then
                ration.InitialiserProduitsCalcul()
                ration.ChargerContenuRation()
                ration.Apport_oligo_elements = True
            End If
            indiPotentielColostral.SetApportsOligo(ration.Apport_oligo_elements)
        End If

        ration.ChargerListeCorrections()

        ration.ChargerListeIndicateurs()
        ration.ChargerListeIndicateursEconomiques()

        ' optimisation
        ration.ChargerCDCOptimisation()

        ' Global flag marking step 4 as active; InitialiserEtape45 clears it.
        ETAPE4 = True


        ' The product grid is recalculated and shown only for a ration that passes
        ' RationInitialise; otherwise it stays collapsed.
        If RationInitialise(ration) Then
            ration.RecalculeTout()
            ucProduitRation.InitialiserEtape4(planRationnement, ration, estAlternatif)
            ucProduitRation.Visibility = Windows.Visibility.Visible
        Else
            ucProduitRation.Visibility = Windows.Visibility.Collapsed
        End If

        grdActionCalcul.IsEnabled = True
    End Sub

    ''' <summary>
    ''' True when a production code exists and, for production 13, a breed is also set. Examples:
    ''' production 13 without a breed gives False, production 5 without a breed gives True, and no
    ''' production gives False.
    ''' </summary>
    Private Function RationInitialise(ByVal ration As Ration) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If (Not IsNothing(ration.Code_production) AndAlso (ration.Code_production <> 13 OrElse
                                                       Not IsNothing(ration.Code_race))) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub InitialiserEtape45()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Charger la grille FV
        ucProduitRation.InitialiserEtape45(RationEnCours)
        RationEnCours.RecalculeTout()

        ' The alternative button is managed only from the main ration screen. It turns active when
        ' an alternative exists and its Code_calcul differs from Nothing.
        If Not RationEnCours.EcranRationAlternative Then
            If Not IsNothing(RationEnCours.RationAlternative) AndAlso RationEnCours.RationAlternative.Code_calcul <> Nothing Then
                ucBandeauButtons.RationAlternativeActive()
            Else
                ucBandeauButtons.RationAlternativeDesactive()
            End If
        End If

        ' Leaving step 4 locks the action grid and clears the global step 4 flag set by
        ' InitialiserEtape4.
        grdActionCalcul.IsEnabled = False
        ETAPE4 = False

    End Sub

    ''' <summary>
    ''' Prepares the two product slots of step 5 and the protein coverage options.
    ''' </summary>
    Private Sub InitialiserEtape5()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        '######################
        ' Elements utiles calcul
        '######################
        ucProduit1.IsEnabled = True
        ucProduit2.IsEnabled = True
        RationEnCours.ChargerProduitsEtapeCalcul()

        ' The coverage choice is hidden when the ideal or single protein system applies. Otherwise
        ' Quel_besoin 1, 2 or 3 selects UFL/PDIN, UFL/PDIE or PDIN/PDIE, a missing value defaults
        ' to the first, and any other value leaves the options unchanged.
        If (RationEnCours.CorrectionViewModel.IdealSystem Or RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteiqueUnique) Then
            grpOptionsCouverture.Visibility = Windows.Visibility.Collapsed
        Else
            grpOptionsCouverture.Visibility = Windows.Visibility.Visible

            If Not IsNothing(RationEnCours.Quel_besoin) Then
                Select Case RationEnCours.Quel_besoin
                    Case 1
                        optUFLPDIN.IsChecked = True
                    Case 2
                        optUFLPDIE.IsChecked = True
                    Case 3
                        optPDINPDIE.IsChecked = True
                End Select
            Else
                optUFLPDIN.IsChecked = True
            End If
        End If

        ' Each of the first two calculation products is paired with the first cumulative product
        ' of the same ingredient type. An empty slot passes Nothing for both arguments; a product
        ' with no match passes Nothing as the first argument.
        If RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Count >= 1 Then
            Dim prodCalcul As ProduitCalcul = RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Item(0)
            Dim produit As ProduitCalcul = (From prod As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee _
                                             Where prod.Code_type_ingredient.Value = prodCalcul.Code_type_ingredient _
                                             Select prod).FirstOrDefault()
            ucProduit1.Init(produit, prodCalcul)
        Else
            ucProduit1.Init(Nothing, Nothing)
        End If
        If RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Count >= 2 Then
            Dim prodCalcul As ProduitCalcul = RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Item(1)
            Dim produit As ProduitCalcul = (From prod As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee _
                                            Where prod.Code_type_ingredient.Value = prodCalcul.Code_type_ingredient _
                                            Select prod).FirstOrDefault()
            ucProduit2.Init(produit, prodCalcul)
        Else
            ucProduit2.Init(Nothing, Nothing)
        End If

        ' Recalculated once both slots are filled.
        RationEnCours.RecalculeTout()

    End Sub

#End Region ' Initialisation

End Class
