' Shows two rations side by side in a modal window so they can be compared, swapped and, once
' swapped, handed back to the calling CalculRation page. Init must run first: it sets the
' principal ration to its step numbered 4.5 and the alternative to its step numbered 4, fills
' their economic indicators and lays out both halves. Each half places indicator controls on a
' canvas at coordinates read from db.IndicateurProductionComparaison, X1/Y1 for the principal and
' X2/Y2 for the alternative. A swap flag shared by the button handlers decides what Fermer
' refreshes in the parent and whether Valider commits anything.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class Comparaison
    Inherits System.Windows.Controls.Page

    Dim RationPrincipal As Ration
    Dim RationAlternative As Ration
    Dim parentPage As CalculRation
    ''' <summary>
    ''' True after an odd number of swaps. Fermer, Valider and the visibility of the Valider button
    ''' all depend on it.
    ''' </summary>
    Dim PermutatuionEffectuee As Boolean = False

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        'Traduit les controles dynamiques de la 'form'.
        TraduireForm(Me)
        ' Puts the button band in comparison mode before its buttons are shown or hidden.
        ucBandeauButtons.InitComparaison()
        ucBandeauButtons.MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' Must be called before any button or indicator event fires, because every handler reads
    ''' parentPage and both rations. The permutation parameter is not read here.
    ''' </summary>
    Public Sub Init(ByVal newRationPrincipal As Ration, ByVal newRationAlternative As Ration, newParent As CalculRation, Optional ByVal permutation As Boolean = False)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        parentPage = newParent
        RationPrincipal = newRationPrincipal
        RationAlternative = newRationAlternative
        ' If a ration has no step with the requested number, FirstOrDefault returns Nothing and
        ' the .Donnees access in the next lines throws.
        RationPrincipal.EtapeEnCours = (From et In RationPrincipal.ListeEtapesCalcul Where et.Numero = 4.5 Select et).FirstOrDefault
        RationAlternative.EtapeEnCours = (From et In RationAlternative.ListeEtapesCalcul Where et.Numero = 4 Select et).FirstOrDefault
        newRationPrincipal.RemplitListeIndicateursEconomiques(newRationPrincipal.EtapeEnCours.Donnees)
        newRationAlternative.RemplitListeIndicateursEconomiques(newRationAlternative.EtapeEnCours.Donnees)
        lblEleveur.Text = RationPrincipal.EleveurX.Nom_exploitation

        ' Hides everything first, because the two positioning methods only ever make controls
        ' visible.
        CacherTousLesIndicateurs()
        PositionnerIndicateursPrincipaux()
        PositionnerIndicateursAlternatifs()


    End Sub

    ''' <summary>
    ''' Refreshes the parent's banknote indicator with the ration that entered as the alternative,
    ''' wherever it now sits. Without a swap that ration is RationAlternative; after one swap,
    ''' RationPrincipal holds its clone.
    ''' </summary>
    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


        'On remet la ration alternative dans l'état de celle de la tentative précédente
        If PermutatuionEffectuee = False Then
            parentPage.indiBilletBanque.Rafraichit(RationAlternative.EtapeEnCours.Donnees, RationAlternative.CriteresViewModel.ListeCalculCritereEconomique, RationAlternative.Code_production, RationAlternative, True)
        Else
            parentPage.indiBilletBanque.Rafraichit(RationPrincipal.EtapeEnCours.Donnees, RationPrincipal.CriteresViewModel.ListeCalculCritereEconomique, RationPrincipal.Code_production, RationPrincipal, True)
        End If
        'Ferme la fenetre modale
        DirectCast(Me.Parent, Window).Close()

    End Sub

    Private Sub BtnImprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


        ' Prints in the current order, so after a swap the former alternative prints as principal.
        ImprimerComparaison(RationPrincipal, RationAlternative)
    End Sub

    ''' <summary>
    ''' Swaps the two sides and lays them out again. Each ration keeps its own EtapeEnCours, so the
    ''' former alternative appears on the left with its step 4 data.
    ''' </summary>
    Private Sub BtnPermutationClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnPermutationClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


        'Sauvegarde de la ration principale
        Dim SauvegardeRation As Ration = CloneObjet(RationPrincipal)

        'On permute les rations
        RationPrincipal = CloneObjet(RationAlternative)
        ' Goes through SauvegardeRation, because RationPrincipal has already been overwritten on
        ' the line above.
        RationAlternative = CloneObjet(SauvegardeRation)

        ' Collapses all controls first so that indicators belonging only to the old ration on each
        ' side do not stay visible.
        CacherTousLesIndicateurs()
        PositionnerIndicateursPrincipaux()
        PositionnerIndicateursAlternatifs()

        ' A second swap restores the original order and hides Valider again, leaving nothing to
        ' commit.
        PermutatuionEffectuee = Not PermutatuionEffectuee

        'Affiche le bouton valider une fois que la permutation a été récalculée
        If PermutatuionEffectuee = True Then
            ucBandeauButtons.AfficherBtnValider()
        Else
            ucBandeauButtons.CacherBtnValider()
        End If


    End Sub

    ''' <summary>
    ''' Without a swap this only closes the window. With a swap it passes the new pair to the
    ''' parent's ValiderPermutation before closing.
    ''' </summary>
    Private Sub BtnValiderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


        If PermutatuionEffectuee = True Then

            'On sauvegarde la ration parmi la liste de rations
            parentPage.ValiderPermutation(RationPrincipal, RationAlternative)

            ' Runs only when the parent page has its own parent. That grand-parent is cast to
            ' CalculRation, and its banknote indicator and action list are reloaded with the new
            ' principal.
            If Not IsNothing(parentPage.parentPage) Then
                ' The last argument is True when the alternative ration is flagged as either an
                ' alternative-ration screen or a rationing-plan screen.
                DirectCast(parentPage.parentPage, CalculRation).indiBilletBanque.Rafraichit(RationPrincipal.EtapeEnCours.Donnees, RationPrincipal.CriteresViewModel.ListeCalculCritereEconomique, RationPrincipal.Code_production, RationPrincipal, _
                                                                                                                                                          RationAlternative.EcranRationAlternative _
                                                                                                                                                        Or RationAlternative.EcranPlanRationnement)
                DirectCast(parentPage.parentPage, CalculRation).ChargerListeActionsCalcul()
                ' Also closes the window hosting the parent page, so both the parent and this
                ' window close.
                DirectCast(parentPage.Parent, Window).Close()

            End If
            'Ferme la fenetre modale
            DirectCast(Me.Parent, Window).Close()
        Else
            'Ferme la fenetre modale
            DirectCast(Me.Parent, Window).Close()
        End If

    End Sub

    ''' <summary>
    ''' For each indicator the principal ration lists for comparison, looks up its position by
    ''' indicator code and production code. SingleOrDefault throws if several rows match. If no row
    ''' matches it yields Nothing, and the .X1 access in the placed cases then throws.
    ''' </summary>
    Private Sub PositionnerIndicateursPrincipaux()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Codes whose Case is empty, and codes not listed at all, place no control, so those
        ' indicators stay collapsed.
        For Each ind In RationPrincipal.IndicateurViewModel.ListeIndicateurComparaison

            'Récupère la position de l'indicateur
            Dim PositionIndicateur = (From indic In db.IndicateurProductionComparaison
                                          Where indic.Code_indicateur = ind.Code_indicateur _
                                              And indic.Code_production = RationPrincipal.Code_production).SingleOrDefault

            'Positionne l'indicateur
            Select Case ind.Code_indicateur
                Case TypeIndicateur.ProductionPermise

                    indiProductionPermise1.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiProductionPermise1, PositionIndicateur.X1)
                    Canvas.SetTop(indiProductionPermise1, PositionIndicateur.Y1)
                    indiProductionPermise1.Rafraichit(RationPrincipal, True)

                Case TypeIndicateur.PuissanceToni

                    indiToni1.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiToni1, PositionIndicateur.X1)
                    Canvas.SetTop(indiToni1, PositionIndicateur.Y1)
                    indiToni1.Rafraichit(RationPrincipal)

                ' One indicator code maps to two controls: the GMQ control for cow production and
                ' indiTenor otherwise. Both use the same coordinates.
                Case TypeIndicateur.PerformancePrevueGMQVoCVeau
                    If RationPrincipal.Code_production = typeProduction.vache Then

                        indiGMQvache1.Visibility = Windows.Visibility.Visible
                        Canvas.SetLeft(indiGMQvache1, PositionIndicateur.X1)
                        Canvas.SetTop(indiGMQvache1, PositionIndicateur.Y1)
                        indiGMQvache1.Rafraichit(RationPrincipal)

                    Else

                        indiTenor1.Visibility = Windows.Visibility.Visible
                        Canvas.SetLeft(indiTenor1, PositionIndicateur.X1)
                        Canvas.SetTop(indiTenor1, PositionIndicateur.Y1)
                        indiTenor1.Rafraichit(RationPrincipal)

                    End If

                Case TypeIndicateur.Verilait

                    indiVerilait1.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiVerilait1, PositionIndicateur.X1)
                    Canvas.SetTop(indiVerilait1, PositionIndicateur.Y1)
                    ' The principal's Verilait receives the current step data; the alternative
                    ' side passes Nothing instead.
                    indiVerilait1.Rafraichit(RationPrincipal, RationPrincipal.EtapeEnCours.Donnees)


                Case TypeIndicateur.ECMMSI

                    indiECMMSI1.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiECMMSI1, PositionIndicateur.X1)
                    Canvas.SetTop(indiECMMSI1, PositionIndicateur.Y1)
                    indiECMMSI1.Rafraichit(RationPrincipal)

                Case TypeIndicateur.VariationMasseOvocytes

                Case TypeIndicateur.PotentielColostraux

                    indiColostral1.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiColostral1, PositionIndicateur.X1)
                    Canvas.SetTop(indiColostral1, PositionIndicateur.Y1)
                    ' The oligo-element contributions are set before the refresh, and CacherChoix
                    ' is called after it.
                    indiColostral1.SetApportsOligo(RationPrincipal.Apport_oligo_elements)
                    indiColostral1.Rafraichit(RationPrincipal)
                    indiColostral1.CacherChoix()
                Case TypeIndicateur.BilletDeBanque

                    indiBilletBanque1.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiBilletBanque1, PositionIndicateur.X1)
                    Canvas.SetTop(indiBilletBanque1, PositionIndicateur.Y1)
                    ' Refreshes with True here and in the alternative half. The price-per-litre
                    ' handlers pass False.
                    indiBilletBanque1.Rafraichit(RationPrincipal.EtapeEnCours.Donnees, RationPrincipal.CriteresViewModel.ListeCalculCritereEconomique, RationPrincipal.Code_production, RationPrincipal, True)

                Case TypeIndicateur.VariationPoidsPoulardes
                Case TypeIndicateur.TubercColub
                Case TypeIndicateur.ComparatifPerformanceLapin
                Case TypeIndicateur.PerformancePrevuePorcVif
                Case TypeIndicateur.ReliquatDigestion
            End Select

        Next ind

        'Positionne les éléments du tableau de la ration
        ucProduitRation1.dgBilanRation.ItemsSource = Nothing
        ' The ItemsSource is cleared just before so the grid rebinds even when BilanRation is the
        ' same collection instance as before; assigning the same reference alone raises no
        ' property change.
        ucProduitRation1.dgBilanRation.ItemsSource = RationPrincipal.BilanRation
        ucProduitRation1.dgRation.ItemsSource = RationPrincipal.EtapeEnCours.Donnees.ListeProduitCumulee
        ' Called on both sides whatever step number each ration is on.
        ucProduitRation1.InitialiserEtape45(RationPrincipal)
        ' Apports/besoins view for the principal, built from its step data and its calculated
        ' corrections.
        ucApportsBesoins1.Rafraichit(RationPrincipal.EtapeEnCours.Donnees, RationPrincipal.CorrectionViewModel.CorrectionsCalcul, RationPrincipal.Code_production, RationPrincipal)

    End Sub

    ''' <summary>
    ''' Same as the principal layout, but for the alternative ration and its X2/Y2 coordinates. The
    ''' grid controls numbered 2 receive the results.
    ''' </summary>
    Private Sub PositionnerIndicateursAlternatifs()

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The alternative's own list decides which right-hand controls appear, so the two sides
        ' can show different indicators.
        For Each ind In RationAlternative.IndicateurViewModel.ListeIndicateurComparaison

            'Récupère la position de l'indicateur
            Dim PositionIndicateur = (From indic In db.IndicateurProductionComparaison
                                          Where indic.Code_indicateur = ind.Code_indicateur _
                                              And indic.Code_production = RationAlternative.Code_production).SingleOrDefault

            'Positionne l'indicateur
            Select Case ind.Code_indicateur
                Case TypeIndicateur.ProductionPermise

                    indiProductionPermise2.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiProductionPermise2, PositionIndicateur.X2)
                    Canvas.SetTop(indiProductionPermise2, PositionIndicateur.Y2)
                    indiProductionPermise2.Rafraichit(RationAlternative, True)

                Case TypeIndicateur.PuissanceToni

                    indiToni2.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiToni2, PositionIndicateur.X2)
                    Canvas.SetTop(indiToni2, PositionIndicateur.Y2)
                    indiToni2.Rafraichit(RationAlternative)

                Case TypeIndicateur.PerformancePrevueGMQVoCVeau
                    If RationAlternative.Code_production = typeProduction.vache Then

                        indiGMQvache2.Visibility = Windows.Visibility.Visible
                        Canvas.SetLeft(indiGMQvache2, PositionIndicateur.X2)
                        Canvas.SetTop(indiGMQvache2, PositionIndicateur.Y2)
                        indiGMQvache2.Rafraichit(RationAlternative)

                    Else

                        indiTenor2.Visibility = Windows.Visibility.Visible
                        Canvas.SetLeft(indiTenor2, PositionIndicateur.X2)
                        Canvas.SetTop(indiTenor2, PositionIndicateur.Y2)
                        indiTenor2.Rafraichit(RationAlternative)

                    End If

                Case TypeIndicateur.Verilait

                    indiVerilait2.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiVerilait2, PositionIndicateur.X2)
                    Canvas.SetTop(indiVerilait2, PositionIndicateur.Y2)
                    ' Passes Nothing where the principal side passes its step data.
                    indiVerilait2.Rafraichit(RationAlternative, Nothing)

                Case TypeIndicateur.ECMMSI

                    indiECMMSI2.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiECMMSI2, PositionIndicateur.X2)
                    Canvas.SetTop(indiECMMSI2, PositionIndicateur.Y2)
                    indiECMMSI2.Rafraichit(RationAlternative)

                Case TypeIndicateur.VariationMasseOvocytes

                Case TypeIndicateur.PotentielColostraux

                    indiColostral2.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiColostral2, PositionIndicateur.X2)
                    Canvas.SetTop(indiColostral2, PositionIndicateur.Y2)
                    indiColostral2.SetApportsOligo(RationAlternative.Apport_oligo_elements)
                    indiColostral2.Rafraichit(RationAlternative)
                    ' Same order as on the principal side: contributions, then refresh, then
                    ' CacherChoix.
                    indiColostral2.CacherChoix()

                Case TypeIndicateur.BilletDeBanque

                    indiBilletBanque2.Visibility = Windows.Visibility.Visible
                    Canvas.SetLeft(indiBilletBanque2, PositionIndicateur.X2)
                    Canvas.SetTop(indiBilletBanque2, PositionIndicateur.Y2)
                    indiBilletBanque2.Rafraichit(RationAlternative.EtapeEnCours.Donnees, RationAlternative.CriteresViewModel.ListeCalculCritereEconomique, RationAlternative.Code_production, RationAlternative, True)

                Case TypeIndicateur.VariationPoidsPoulardes
                Case TypeIndicateur.TubercColub
                Case TypeIndicateur.ComparatifPerformanceLapin
                Case TypeIndicateur.PerformancePrevuePorcVif
                Case TypeIndicateur.ReliquatDigestion
            End Select

        Next ind

        'Positionne les éléments du tableau de la ration
        ucProduitRation2.dgBilanRation.ItemsSource = Nothing
        ucProduitRation2.dgBilanRation.ItemsSource = RationAlternative.BilanRation
        ' Both grids are cleared before rebinding on this side, for the same rebind reason as the
        ' principal's bilan grid.
        ucProduitRation2.dgRation.ItemsSource = Nothing
        ucProduitRation2.dgRation.ItemsSource = RationAlternative.EtapeEnCours.Donnees.ListeProduitCumulee
        ucProduitRation2.InitialiserEtape45(RationAlternative)

        ' Fills the right-hand apports/besoins view from the alternative's step data and
        ' corrections.
        ucApportsBesoins2.Rafraichit(RationAlternative.EtapeEnCours.Donnees, RationAlternative.CorrectionViewModel.CorrectionsCalcul, RationAlternative.Code_production, RationAlternative)

    End Sub

    ''' <summary>
    ''' Collapses all sixteen indicator controls, eight per side. Any new indicator control added to
    ''' the positioning methods must be added here too, or a swap can leave it showing stale data.
    ''' </summary>
    Private Sub CacherTousLesIndicateurs()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        indiBilletBanque1.Visibility = Windows.Visibility.Collapsed
        indiBilletBanque2.Visibility = Windows.Visibility.Collapsed
        indiECMMSI1.Visibility = Windows.Visibility.Collapsed
        indiECMMSI2.Visibility = Windows.Visibility.Collapsed
        indiProductionPermise1.Visibility = Windows.Visibility.Collapsed
        indiProductionPermise2.Visibility = Windows.Visibility.Collapsed
        indiVerilait1.Visibility = Windows.Visibility.Collapsed
        indiVerilait2.Visibility = Windows.Visibility.Collapsed
        indiToni1.Visibility = Windows.Visibility.Collapsed
        indiToni2.Visibility = Windows.Visibility.Collapsed
        indiColostral1.Visibility = Windows.Visibility.Collapsed
        indiColostral2.Visibility = Windows.Visibility.Collapsed
        indiGMQvache1.Visibility = Windows.Visibility.Collapsed
        indiGMQvache2.Visibility = Windows.Visibility.Collapsed
        indiTenor1.Visibility = Windows.Visibility.Collapsed
        indiTenor2.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Stores the price typed into the left banknote indicator on the principal ration. It then
    ''' recomputes that ration's economic indicators before refreshing, so the refresh displays the
    ''' new figures.
    ''' </summary>
    Private Sub IndiBilletBanque1PrixLitreChanged(sender As Object, e As EventArgs) Handles indiBilletBanque1.PrixLitreChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


        RationPrincipal.PrixLitre = indiBilletBanque1.PrixLitre

        ' Only this side's ration is recomputed; the other half is left unchanged.
        RationPrincipal.CalculeIndicateursEconomiques(Nothing, Nothing)

        indiBilletBanque1.Rafraichit(RationPrincipal.EtapeEnCours.Donnees, RationPrincipal.CriteresViewModel.ListeCalculCritereEconomique, RationPrincipal.Code_production, RationPrincipal, False)

    End Sub

    ''' <summary>
    ''' Mirror of the principal handler for the right-hand banknote indicator and the alternative
    ''' ration.
    ''' </summary>
    Private Sub IndiBilletBanque2PrixLitreChanged(sender As Object, e As EventArgs) Handles indiBilletBanque2.PrixLitreChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        RationAlternative.PrixLitre = indiBilletBanque2.PrixLitre
        ' Recomputes before the refresh below, as on the principal side. The refresh then passes
        ' False rather than the True used when the panel is laid out.
        RationAlternative.CalculeIndicateursEconomiques(Nothing, Nothing)

        indiBilletBanque2.Rafraichit(RationAlternative.EtapeEnCours.Donnees, RationAlternative.CriteresViewModel.ListeCalculCritereEconomique, RationAlternative.Code_production, RationAlternative, False)

    End Sub

End Class
