' Handles the criteria step of a ration calculation page. It dispatches step initialisation, shows
' or hides option checkboxes and criteria groups, reloads criteria grids from the current ration
' `RationEnCours`, and validates cell edits in those grids. Control usually starts in the combo
' `SelectionChanged` handler, which calls its single-argument overload, which in turn calls
' `RafraichitListeCriteres(True)`. That method pushes the combo selections into the ration, loads
' the production, economic and breeding criteria, and may call `RechargerPeriodeEngraissement` for
' fattening periods. All methods share `RationEnCours` and its view models, the page's combos, and
' the emptiness flags set after each refresh.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class CalculRation
    Inherits Page

#Region "Initialisation"

    ''' <summary>
    ''' Dispatches on the current step number. Half steps 4.5, 5.5 and 8.5 have their own
    ''' initialisers. Steps 7 and 8 share `InitialiserEtape7`, which is the only one that receives
    ''' `precedent`. Step 3 and any number not listed fall through without doing anything.
    ''' </summary>
    Private Sub InitialiserEtape(Optional ByVal precedent As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Select Case RationEnCours.EtapeEnCours.Numero
            Case 1
                InitialiserEtape1()
            Case 2
                InitialiserEtape2()
            Case 3
            Case 4
                InitialiserEtape4(False, Nothing)
            Case 4.5
                InitialiserEtape45()
            Case 5
                InitialiserEtape5()
            Case 5.5
                InitialiserEtape55()
            Case 6
                InitialiserEtape6()
            Case 7, 8
                InitialiserEtape7(precedent)
            Case 8.5
                InitialiserEtape85()
            Case 9
                InitialiserEtape9()
        End Select
    End Sub

    ''' <summary>
    ''' When a saved calculation is loading, or the ration already holds a `Dispersion_elevee`
    ''' value, the checkbox mirrors that stored value. Otherwise it starts unchecked. The `Or`
    ''' evaluates both operands, but neither has side effects.
    ''' </summary>
    Private Sub SetDispersionElevee()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' maj affichage en fonction des criteres
        If RationEnCours.ChargementCalcul = True Or IsNothing(RationEnCours.Dispersion_elevee) = False Then
            chkDispersionElevee.IsChecked = RationEnCours.Dispersion_elevee
        Else
            chkDispersionElevee.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Reads `ProductionX` instead of the combo item, so it relies on `RafraichitListeCriteres`
    ''' having already copied the selected production into the ration. With no production selected,
    ''' the checkbox stays collapsed whatever the stored flag is.
    ''' </summary>
    Private Sub AfficheDispersionElevee()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If IsNothing(cboChoixProduction.SelectedItem) = True Then
            chkDispersionElevee.Visibility = Visibility.Collapsed
        Else
            If RationEnCours.ProductionX.Dispersion = True Then
                chkDispersionElevee.Visibility = Visibility.Visible
            Else
                chkDispersionElevee.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Has three outcomes. If the ration does not offer the project option, the panel is hidden and
    ''' the ration is reset. If it offers it but some products lack a price, the user is warned and
    ''' the same reset is applied. If prices are complete, the panel shows and is filled from the
    ''' ration. Resetting `Projet_data` and `Date_debut_application` on the ration keeps the stored
    ''' state consistent with the hidden panel.
    ''' </summary>
    Private Sub AfficheProjetData()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If RationEnCours.AfficheProjetData() = True Then
            'on a un éleveur de groupe
            If ValiderPrixProduits() = False Then
                'des produits n'ont pas de prix donc on ne peut préremplir la ration
                If chkRationData.IsChecked = True Then
                    ' The message depends on whether the user had already ticked the option: one
                    ' tells them it is being unticked, the other just explains why the option is
                    ' absent.
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous avez coché '" + Eleveur.NomCanope + "' pour cette ration, mais des produits n'ont pas de prix, je décoche cette option.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    chkRationData.IsChecked = False
                Else
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("L'éleveur fait partie du '" + Eleveur.NomCanope + "' mais des produits n'ont pas de prix, cette option n'est pas visible.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If

                ' The UI and the ration are cleared together, so a later save cannot keep the
                ' project flag or a start date while the option is hidden.
                stpData.Visibility = Visibility.Collapsed

                txtDateApplication.Text = ""

                chkRationData.IsChecked = False
                RationEnCours.Projet_data = False
                RationEnCours.Date_debut_application = Nothing
            Else
                'prix renseignés
                stpData.Visibility = Visibility.Visible

                txtDateApplication.Text = ""
                chkRationData.IsChecked = RationEnCours.Projet_data

                If RationEnCours.Projet_data = True Then
                    ' The date panel is only made visible when the flag is set and the stored
                    ' value parses as a date. This method never collapses it.
                    If IsDate(RationEnCours.Date_debut_application) Then
                        txtDateApplication.Text = RationEnCours.Date_debut_application
                        stpDateApplication.Visibility = Visibility.Visible
                    End If
                End If
            End If
        Else
            ' Applies the same reset as the missing-price case, for breeders to whom the option
            ' does not apply.
            stpData.Visibility = Visibility.Collapsed

            txtDateApplication.Text = ""

            chkRationData.IsChecked = False
            RationEnCours.Projet_data = False
            RationEnCours.Date_debut_application = Nothing
        End If
    End Sub

#End Region

#Region "Menu"

    ''' <summary>
    ''' The checkbox is collapsed first, so it reappears only when the correction data say the ideal
    ''' system is available for a selected production.
    ''' </summary>
    Private Sub AfficheIdealSystem()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        chkIdealSystem.Visibility = Visibility.Collapsed

        ' When a saved calculation is loading, the corrections are initialised first, so that
        ' `IdealSystemDisponible` reads up-to-date data.
        If RationEnCours.ChargementCalcul = True Then
            RationEnCours.InitialiserCorrections()
        End If

        If IsNothing(cboChoixProduction.SelectedItem) = False Then

            ' Each time this runs with the system available, the box is re-checked, which replaces
            ' any earlier user choice.
            If RationEnCours.CorrectionViewModel.IdealSystemDisponible() = True Then
                chkIdealSystem.Visibility = Visibility.Visible
                chkIdealSystem.IsChecked = True
            End If

            ' The label is set whenever a production is selected, even if the checkbox stays
            ' collapsed.
            chkIdealSystem.Content = GestionDonnees.RenvoieNom(1, "OPTION_CALCUL", "", "", "", False, True, False, "")
        End If
    End Sub

#Region "Criteres"

    'selection race niveau
    Private Sub CboNiveauRaceSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboNiveau.SelectionChanged, cboRace.SelectionChanged, cboTypeRationVL.SelectionChanged, cboPhase.SelectionChanged, cboGMQ.SelectionChanged, cboTypeRation.SelectionChanged
        ' Shared by six combos. It logs the visible selections, then compares each selected code
        ' with the code stored on the ration. A mismatch triggers a full reload through the
        ' single-argument overload. Nothing happens until the production menu reports a valid
        ' selection.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If menuProductionView.EstSelectionValide() = True Then 'verifier choix Menu Production
            If IsNothing(cboNiveau.SelectedItem) = False Then
                GestionApplication.EcritLog(DirectCast(cboNiveau.SelectedItem, Niveau).Nom)
            End If

            If IsNothing(cboRace.SelectedItem) = False Then
                GestionApplication.EcritLog(DirectCast(cboRace.SelectedItem, Race).Nom)
            End If

            If IsNothing(cboTypeRationVL.SelectedItem) = False Then
                GestionApplication.EcritLog(DirectCast(cboTypeRationVL.SelectedItem, TypeRation).Nom)
            End If

            If IsNothing(cboPhase.SelectedItem) = False Then
                GestionApplication.EcritLog(DirectCast(cboPhase.SelectedItem, Phase).Nom)
            End If

            'traitement pour la selection de race par program
            Dim codeRace As Integer = Val(RationEnCours.Code_race)
            ' `Val` turns the ration's stored codes into integers so they can be compared with the
            ' `Code_*` properties of the selected items.
            Dim codeNiveau As Integer = Val(RationEnCours.Code_niveau)
            Dim codeTypeRation As Integer = Val(RationEnCours.Code_type_ration)
            Dim codePhase As Integer = Val(RationEnCours.Code_phase)

            ' Each `AndAlso` guards its cast against an empty combo, and the surrounding `Or`
            ' reloads if any one code differs. For example, stored race code 3 and a newly picked
            ' race with code 5 gives 5 <> 3, so the page reloads.
            If (IsNothing(cboNiveau.SelectedItem) = False AndAlso DirectCast(cboNiveau.SelectedItem, Niveau).Code_niveau <> codeNiveau) Or
                (IsNothing(cboRace.SelectedItem) = False AndAlso DirectCast(cboRace.SelectedItem, Race).Code_race <> codeRace) Or
                (IsNothing(cboTypeRationVL.SelectedItem) = False AndAlso (CType(cboTypeRationVL.SelectedItem, TypeRation).Code_type_ration <> codeTypeRation)) Or
                (IsNothing(cboPhase.SelectedItem) = False AndAlso (CType(cboPhase.SelectedItem, Phase).Code_phase <> codePhase)) Then
                ' si code race <> selection alors on recharge la page
                CboNiveauRaceSelectionChanged(sender)
            End If

            'nouveau changement du 17/07/2013
            If IsNothing(cboGMQ.SelectedItem) = False AndAlso IsNothing(cboTypeRation.SelectedItem) = False AndAlso stkGMQ.Visibility = Visibility.Visible Then
                ' `RafraichitListeCriteres` collapses every group while the ration type or GMQ
                ' combo is empty. Once both are filled and the GMQ panel shows, but both
                ' production groups are still collapsed, a reload is forced so the groups can come
                ' back. Together with the blocks before and after it, one selection change can run
                ' the reload up to three times.
                If grpChoixCriteresProduction.Visibility = Visibility.Collapsed And grpChoixCriteresProductionJB.Visibility = Visibility.Collapsed Then
                    CboNiveauRaceSelectionChanged(sender)
                End If
            End If

            'nouveau changement du 08/08/2017
            If IsNothing(cboTypeRationVL.SelectedItem) = False AndAlso stkTypeRationVL.Visibility = Visibility.Visible Then
                ' Applies the same recovery for the dairy ration-type panel: if a ration type is
                ' picked while both production groups are collapsed, the page reloads.
                If grpChoixCriteresProduction.Visibility = Visibility.Collapsed And grpChoixCriteresProductionJB.Visibility = Visibility.Collapsed Then
                    CboNiveauRaceSelectionChanged(sender)
                End If
            End If

            'maj race et phase
            RationEnCours.ChangerRace()
            ' Race and phase are updated on the ration after any reload, whether or not a reload
            ' happened.
            RationEnCours.ChangerPhase()
        End If
    End Sub

    ''' <summary>
    ''' Performs the actual reload. It logs the selections, refreshes the criteria while asking the
    ''' ration to reload them, checks the alternative ration, and records which combos are empty.
    ''' </summary>
    Private Sub CboNiveauRaceSelectionChanged(ByVal sender As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If menuProductionView.EstSelectionValide() = True Then 'verifier choix Menu Production
            If IsNothing(cboNiveau.SelectedItem) = False Then
                GestionApplication.EcritLog(DirectCast(cboNiveau.SelectedItem, Niveau).Nom)
            End If

            If IsNothing(cboRace.SelectedItem) = False Then
                GestionApplication.EcritLog(DirectCast(cboRace.SelectedItem, Race).Nom)
            End If

            If IsNothing(cboTypeRationVL.SelectedItem) = False Then
                GestionApplication.EcritLog(DirectCast(cboTypeRationVL.SelectedItem, TypeRation).Nom)
            End If

            If IsNothing(cboPhase.SelectedItem) = False Then
                GestionApplication.EcritLog(DirectCast(cboPhase.SelectedItem, Phase).Nom)
            End If

            RafraichitListeCriteres(True)

            ' Runs after the refresh, so the check sees the ration with the new selections already
            ' applied.
            VerifierSuppressionRationAlternative(sender)

            'gestion variables pour vérifier quelle combo est vide ou non
            NiveauVide = IsNothing(cboNiveau.SelectedItem)
            ' The flags record emptiness after the refresh, not before it.
            RaceVide = IsNothing(cboRace.SelectedItem)
            TypeRationVide = IsNothing(cboTypeRationVL.SelectedItem)
            PhaseVide = IsNothing(cboPhase.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' `ChargerCriteres` is passed to each of the ration's three loaders. The group visibility
    ''' decided here is then overridden by the conduct-criteria branch and finally by the
    ''' non-modifiable check near the end.
    ''' </summary>
    Private Sub RafraichitListeCriteres(Optional ByVal ChargerCriteres As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim bFiltrer As Boolean = False

        'recupere le niveau selectionne
        If menuProductionView.EstSelectionValide() = True Then
            ' The selections are copied into the ration first, because the `Code_*` values read
            ' just after come from the ration. A view-model code is only overwritten when its
            ' combo has a selection, so an empty combo leaves the previous code in the view model.
            RationEnCours.ProductionX = cboChoixProduction.SelectedItem
            RationEnCours.NiveauX = cboNiveau.SelectedItem
            RationEnCours.TypeRationX = cboTypeRationVL.SelectedItem
            RationEnCours.PhaseX = cboPhase.SelectedItem

            RationEnCours.CriteresViewModel.Code_eleveur = RationEnCours.Code_eleveur

            If IsNothing(RationEnCours.NiveauX) = False Then
                RationEnCours.CriteresViewModel.Code_niveau = RationEnCours.Code_niveau
            End If

            RationEnCours.RaceX = cboRace.SelectedItem
            If IsNothing(RationEnCours.RaceX) = False Then
                RationEnCours.CriteresViewModel.Code_race = RationEnCours.Code_race
            End If

            'recupere le type de ration selectionne
            If IsNothing(RationEnCours.TypeRationX) = False Then
                RationEnCours.CriteresViewModel.Code_type_ration = RationEnCours.Code_type_ration
            End If

            'recupere la phase selectionnee
            If IsNothing(RationEnCours.PhaseX) = False Then
                RationEnCours.CriteresViewModel.Code_phase = RationEnCours.Code_phase
            End If

            ' recupere la methode de calcul
            RationEnCours.CriteresViewModel.Code_calcul = RationEnCours.Code_calcul

            'recuperer les criteres de production en fonction du choix
            dgCriteresProduction.ItemsSource = RationEnCours.ChargerCriteres(ChargerCriteres)

            If RationEnCours.CriteresViewModel.ListeCalculCritere.Count = 0 Then
                grpChoixCriteresProduction.Visibility = Visibility.Collapsed
            Else
                grpChoixCriteresProduction.Visibility = Visibility.Visible
            End If

            RafraichitTypeRation()
            RafraichitGMQ()

            ' Production criterion code 19 sets the ration's phase mode: a value of 0 or 1 means
            ' single phase, and 2 means bi-phase. Any other value, or no such criterion, leaves
            ' `RationBiPhase` unchanged. This must happen before the economic load, because
            ' `RechargerPeriodeEngraissement` reads `RationBiPhase`.
            Dim oCalculCriterePhase = RationEnCours.CriteresViewModel.ListeCalculCritere.Where(Function(source) source.Code_critere = 19).FirstOrDefault

            If IsNothing(oCalculCriterePhase) = False Then
                Select Case oCalculCriterePhase.Valeur
                    Case 0, 1
                        RationEnCours.RationBiPhase = False
                    Case 2
                        RationEnCours.RationBiPhase = True
                End Select
            End If

            'recuperer les criteres économique en fonction du choix
            If RationEnCours.ChargerCriteresEconomiques(ChargerCriteres) = True Then
                RechargerPeriodeEngraissement()
            End If

            If RationEnCours.CriteresViewModel.ListeCalculCritereEconomique.Count = 0 Then
                grpChoixCriteresEconomiques.Visibility = Visibility.Collapsed
            Else
                grpChoixCriteresEconomiques.Visibility = Visibility.Visible
            End If

            'recuperer les criteres elevage en fonction du choix
            dgCriteresElevage.ItemsSource = RationEnCours.ChargerCriteresElevage(ChargerCriteres)

            If RationEnCours.CriteresViewModel.ListeCalculCritereElevage.Count = 0 Then
                grpChoixCriteresElevage.Visibility = Visibility.Collapsed
            Else
                grpChoixCriteresElevage.Visibility = Visibility.Visible
            End If

            ' When a saved calculation is loading, the ration-type combo is bound to the phase
            ' criterion so that it shows the stored phase value.
            If RationEnCours.ChargementCalcul = True Then
                cboTypeRation.DataContext = oCalculCriterePhase
            End If

            ' Conduct-criteria mode. While the ration type or GMQ is unselected, every group is
            ' hidden and only the GMQ list is refreshed. Once both are selected, the conduct,
            ' economic and JB production grids are bound to the fattening-period view model, and
            ' the conduct and JB production groups show only if economic criteria exist.
            If RationEnCours.CorrectionViewModel.IsCriteresConduites = True Then
                If IsNothing(cboTypeRation.SelectedItem) Or IsNothing(cboGMQ.SelectedItem) Then
                    grpChoixCriteresProduction.Visibility = Visibility.Collapsed
                    grpChoixCriteresProductionJB.Visibility = Visibility.Collapsed
                    grpChoixCriteresConduite.Visibility = Visibility.Collapsed
                    grpChoixCriteresEconomiques.Visibility = Visibility.Collapsed
                    grpChoixCriteresElevage.Visibility = Visibility.Collapsed
                    bFiltrer = True
                    RafraichitGMQ()
                Else
                    grpChoixCriteresProduction.Visibility = Visibility.Collapsed
                    grpChoixCriteresProductionJB.Visibility = Visibility.Visible
                    dgCriteresEconomiques.ItemsSource = RationEnCours.PeriodeEngraissementViewModel.ListeCriteresEconomique
                    dgCriteresConduite.ItemsSource = RationEnCours.PeriodeEngraissementViewModel.ListeCriteresConduite
                    dgCriteresProductionJB.ItemsSource = RationEnCours.PeriodeEngraissementViewModel.ListeCriteresProduction
                    cboTypeRation.DataContext = oCalculCriterePhase

                    If RationEnCours.CriteresViewModel.ListeCalculCritereEconomique.Count = 0 Then
                        grpChoixCriteresConduite.Visibility = Visibility.Collapsed
                        grpChoixCriteresProductionJB.Visibility = Visibility.Collapsed
                    Else
                        grpChoixCriteresConduite.Visibility = Visibility.Visible
                        grpChoixCriteresProductionJB.Visibility = Visibility.Visible
                    End If

                    grpChoixCriteresProduction.Visibility = Visibility.Collapsed
                End If
            Else
                '12/08/2013
                If stkGMQ.Visibility = Visibility.Visible Then
                    If IsNothing(cboTypeRation.SelectedItem) Or IsNothing(cboGMQ.SelectedItem) Then
                        grpChoixCriteresProduction.Visibility = Visibility.Collapsed
                        grpChoixCriteresProductionJB.Visibility = Visibility.Collapsed
                        grpChoixCriteresConduite.Visibility = Visibility.Collapsed
                        grpChoixCriteresEconomiques.Visibility = Visibility.Collapsed
                        grpChoixCriteresElevage.Visibility = Visibility.Collapsed
                        bFiltrer = True
                    Else
                        grpChoixCriteresProductionJB.Visibility = Visibility.Collapsed
                        grpChoixCriteresConduite.Visibility = Visibility.Collapsed
                        dgCriteresEconomiques.ItemsSource = RationEnCours.CriteresViewModel.ListeCalculCritereEconomique
                    End If
                Else
                    grpChoixCriteresProductionJB.Visibility = Visibility.Collapsed
                    grpChoixCriteresConduite.Visibility = Visibility.Collapsed
                    dgCriteresEconomiques.ItemsSource = RationEnCours.CriteresViewModel.ListeCalculCritereEconomique
                    RafraichitGMQ()
                End If
            End If
        Else
            ' Without a valid production menu selection, the grids are unbound and everything is
            ' hidden.
            dgCriteresProduction.ItemsSource = Nothing
            dgCriteresEconomiques.ItemsSource = Nothing
            dgCriteresElevage.ItemsSource = Nothing

            CacherCriteres()
        End If

        ' This final check applies after every branch above: if the selected production's ration
        ' reports its criteria as not modifiable, all criteria groups are hidden.
        If IsNothing(RationEnCours.ProductionX) = False Then
            If IsNothing(RationEnCours.RationProduction) = False Then
                If RationEnCours.RationProduction.CriteresModifiables() = False Then
                    CacherCriteres()
                End If
            End If
        End If

        ' Images are updated on every path through the method, including the invalid-selection
        ' one.
        MisAJourAffichageImages()
    End Sub

    ''' <summary>
    ''' Collapses the five criteria groups and the GMQ, herd-GMQ and ration-type panels. It leaves
    ''' `stkTypeRationVL` as it is.
    ''' </summary>
    Private Sub CacherCriteres()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        grpChoixCriteresProduction.Visibility = Visibility.Collapsed
        grpChoixCriteresEconomiques.Visibility = Visibility.Collapsed
        grpChoixCriteresElevage.Visibility = Visibility.Collapsed

        grpChoixCriteresProductionJB.Visibility = Visibility.Collapsed
        grpChoixCriteresConduite.Visibility = Visibility.Collapsed

        stkGMQ.Visibility = Visibility.Collapsed
        stkGMQBande.Visibility = Visibility.Collapsed

        stkTypeRation.Visibility = Visibility.Collapsed
    End Sub

#End Region

#Region "Criteres Engraissement"

    ''' <summary>
    ''' Acts only in conduct-criteria mode. The argument is the negation of `RationBiPhase`:
    ''' criterion 19 equal to 2 makes the ration bi-phase, so False is passed, while 0 or 1 passes
    ''' True. The period grid is then rebound and the plan checkbox re-evaluated.
    ''' </summary>
    Private Sub RechargerPeriodeEngraissement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If RationEnCours.CorrectionViewModel.IsCriteresConduites = True Then
            RationEnCours.ChargerPeriodesEngraissement(Not RationEnCours.RationBiPhase)
            dgPeriodeEngraissementJB.ItemsSource = RationEnCours.PeriodeEngraissementViewModel.ListePeriodesEngraissement

            ChangerAffichagePlanEngraissement()
        End If
    End Sub

    ''' <summary>
    ''' `sender` and its `DataContext` are used late-bound, so the sender must expose `IsChecked`
    ''' and `DataContext`, and the context must expose `EstSelectionnePeriodeEngraissement`. The
    ''' method exits early while the ration or its period view model does not exist yet.
    ''' </summary>
    Private Sub PeriodeEngraissementChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If IsNothing(RationEnCours) Then
            Exit Sub
        End If

        If IsNothing(RationEnCours.PeriodeEngraissementViewModel) Then
            Exit Sub
        End If


        If IsNothing(sender.DataContext) = False Then
            ' Only a checkbox state that differs from the period's selected flag changes the
            ' period, so an event that leaves them equal does nothing.
            If IsEquals(sender.IsChecked, sender.DataContext.EstSelectionnePeriodeEngraissement) = False Then
                RationEnCours.PeriodeEngraissementViewModel.ChangerPeriodeEngraissement(DirectCast(sender.DataContext, PeriodeEngraissement).Code_periode_engraissement)

                ChangerAffichagePlanEngraissement()

                ' The ration records the period code only when the first ration type is selected.
                ' Any other type clears it.
                If cboTypeRation.SelectedIndex = 0 Then
                    RationEnCours.Code_periode = DirectCast(sender.DataContext, PeriodeEngraissement).Code_periode_engraissement
                Else
                    RationEnCours.Code_periode = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hidden by default. The plan checkbox shows only when a chosen period exists, that period has
    ''' `Plan_engraissement` set, and the ration is single phase.
    ''' </summary>
    Private Sub ChangerAffichagePlanEngraissement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        chkPlanEngraissement.Visibility = Visibility.Collapsed

        If IsNothing(RationEnCours.PeriodeEngraissementViewModel) = False Then
            If IsNothing(RationEnCours.PeriodeEngraissementViewModel.Donnees) = False Then
                ' `AndAlso` skips reading `Plan_engraissement` when no period is chosen. `And`
                ' then combines that result with the single-phase test.
                If IsNothing(RationEnCours.PeriodeEngraissementViewModel.Donnees.PeriodeChoisi) = False AndAlso
                RationEnCours.PeriodeEngraissementViewModel.Donnees.PeriodeChoisi.Plan_engraissement = True And
                RationEnCours.RationBiPhase = False Then
                    chkPlanEngraissement.Visibility = Visibility.Visible

                    ' When a saved calculation is loading, the checkbox mirrors the stored
                    ' `Plan_rationnement`. Otherwise it is checked each time it is shown.
                    If RationEnCours.ChargementCalcul = True Then
                        If RationEnCours.Plan_rationnement = True Then
                            chkPlanEngraissement.IsChecked = True
                        Else
                            chkPlanEngraissement.IsChecked = False
                        End If
                    Else
                        chkPlanEngraissement.IsChecked = True
                    End If
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Stops editing of period rows marked `Disabled`. Any exception, such as a row context that is
    ''' not a `PeriodeEngraissement`, is caught, and the edit goes ahead.
    ''' </summary>
    Private Sub DgPeriodesEngraissementBeginningEdit(ByVal sender As System.Object, ByVal e As System.Windows.Controls.DataGridBeginningEditEventArgs) Handles dgPeriodeEngraissementJB.BeginningEdit
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            Dim oObject As PeriodeEngraissement = DirectCast(e.Row.DataContext, PeriodeEngraissement)

            If IsNothing(oObject) = False Then
                If oObject.Equals(RationEnCours) = False Then
                    If oObject.Disabled = True Then
                        e.Cancel = True
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Applies only to the value column, and the row context is used late-bound. Breeding criterion
    ''' 4 cancels the in-cell edit and opens the environment entry panel instead, and criterion 5
    ''' does the same with the potential entry panel. Criterion 10 cannot be edited in the cell at
    ''' all.
    ''' </summary>
    Private Sub DgCriteresElevageBeginningEdit(ByVal sender As System.Object, ByVal e As System.Windows.Controls.DataGridBeginningEditEventArgs) Handles dgCriteresElevage.BeginningEdit
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            If e.Column.Equals(ValeurCritereElevageColumn) = False Then
                Exit Sub
            Else
                Dim oObject As Object = e.Row.DataContext

                If IsNothing(oObject) = False Then
                    If oObject.Equals(RationEnCours) = False Then
                        'cas particulier nous affichons une popup pour saisir le potentiel
                        If oObject.Code_critere_elevage = 4 Then
                            e.Cancel = True
                            grdSaisieEnvironnement.Visibility = Visibility.Visible
                        End If

                        If oObject.Code_critere_elevage = 5 Then
                            e.Cancel = True
                            grdSaisiePotentiel.Visibility = Visibility.Visible
                        End If

                        If oObject.Code_critere_elevage = 10 Then
                            e.Cancel = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shared by six grids. Period rows are validated by the period view model, and every other row
    ''' by its own `ValiderCritere` as a `CalculCritereCommun`. The recalculations below run whether
    ''' or not the edit was cancelled.
    ''' </summary>
    Private Sub DgCriteresCellEditEnding(ByVal sender As System.Object, ByVal e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgCriteresElevage.CellEditEnding, dgCriteresProduction.CellEditEnding, dgPeriodeEngraissementJB.CellEditEnding, dgCriteresProductionJB.CellEditEnding, dgCriteresConduite.CellEditEnding, dgCriteresEconomiques.CellEditEnding
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim oCalculCritere As Object = e.EditingElement.DataContext

        If sender.Equals(dgPeriodeEngraissementJB) = False Then
            If DirectCast(oCalculCritere, CalculCritereCommun).ValiderCritere() = False Then
                e.Cancel = True
            End If
        Else
            Dim codeFonction As Integer = 0

            ' `DisplayIndex` is the column's current on-screen position. Position 2 maps to
            ' function code 3 and position 3 to code 7; any other column passes 0.
            Select Case e.Column.DisplayIndex
                Case 2
                    codeFonction = 3
                Case 3
                    codeFonction = 7
            End Select

            If RationEnCours.PeriodeEngraissementViewModel.ValiderCritere(DirectCast(oCalculCritere, PeriodeEngraissement), codeFonction) = False Then
                e.Cancel = True
            End If
        End If

        ' Economic and conduct edits recompute the economic criteria, and breeding edits recompute
        ' the breeding criteria.
        If sender.Equals(dgCriteresEconomiques) Or sender.Equals(dgCriteresConduite) Then
            RationEnCours.CriteresViewModel.CalculCritereEconomique()
        End If

        If sender.Equals(dgCriteresElevage) Then
            RationEnCours.CriteresViewModel.CalculCritereElevage()
        End If

        ' A conduct edit also rebuilds the fattening periods, because those periods are derived
        ' from the conduct criteria.
        If sender.Equals(dgCriteresConduite) Then
            RechargerPeriodeEngraissement()
        End If

        If sender.Equals(dgPeriodeEngraissementJB) Then
            ' An edit in period column 2 recomputes that period's GMQ from its `PV` and the
            ' ration's herd GMQ, which `Val` turns into a number.
            If e.Column.DisplayIndex = 2 Then
                DirectCast(oCalculCritere, PeriodeEngraissement).GMQ = CalculeBesoinsJBBR.RenvoieGMQ(DirectCast(oCalculCritere, PeriodeEngraissement).PV, Val(RationEnCours.GMQ_bande))
            End If
        End If
    End Sub

#End Region

End Class
