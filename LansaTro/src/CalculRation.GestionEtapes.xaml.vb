' Drives the page's step-by-step ration calculation wizard. Forward and back buttons move
' RationEnCours between numbered steps, and each step is validated before it is left. Forward
' moves run BtnSuivantClick, then ChangerEtape, then ValiderEtapeCalcul (which dispatches to a
' ValiderEtapeN), then SetEtapeSuivant, then InitNewEtape; this repeats while a saved calculation
' is being reloaded (ChargementCalcul). After every move the tab control is set to the step's
' Numero_tab and all other step tabs are disabled. The file also toggles the zootechnical-effect
' panels, captures the page to a PNG for printing and loads the breeder's environment data.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Data.SqlServerCe

Imports System.Windows.Markup

Imports System.Windows.Media.Imaging
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls.Primitives

Partial Public Class CalculRation
    Inherits Page

#Region "Chargement de la fiche"

#Region "Gestion des icones selon le type d'action"

    ''' <summary>
    ''' Chooses between the action grid and the zootechnical-effect grid. With an empty action
    ''' combo, both grids are collapsed and the add button is disabled. Otherwise the add button is
    ''' active only on the step whose Code_etape_calcul is 5. With no action selected, the Icownic
    ''' flag shows the effect grid instead of the action grid; once an action is selected, the
    ''' action grid is always shown.
    ''' </summary>
    Public Sub MettreAJourAfficheageEffetZootechnique()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If cboActionCalcul.Items.Count = 0 Then
            grdActionCalcul.Visibility = Visibility.Collapsed
            grdEffetZootechnique.Visibility = Visibility.Collapsed
            btnAjouterEffetZootechnique.IsActiv = False
        Else
            If Not IsNothing(RationEnCours.EtapeEnCours) AndAlso RationEnCours.EtapeEnCours.Code_etape_calcul = 5 Then
                btnAjouterEffetZootechnique.IsActiv = True
            Else
                btnAjouterEffetZootechnique.IsActiv = False
            End If
            If IsNothing(cboActionCalcul.SelectedItem) Then
                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                    grdActionCalcul.Visibility = Visibility.Collapsed
                    grdEffetZootechnique.Visibility = Visibility.Visible
                Else
                    grdActionCalcul.Visibility = Visibility.Visible
                    grdEffetZootechnique.Visibility = Visibility.Collapsed
                End If
            Else
                grdEffetZootechnique.Visibility = Visibility.Collapsed
                grdActionCalcul.Visibility = Visibility.Visible
            End If
        End If

    End Sub

    ''' <summary>
    ''' Delegates to the banner control, which owns the action buttons.
    ''' </summary>
    Private Sub CacherTousLesBoutonsAction()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ucBandeauButtons.CacherTousLesBoutonsAction()

    End Sub

#End Region

    ''' <summary>
    ''' With no breeder selected in the first-step control, the production list is cleared.
    ''' Otherwise menuProductionView reloads productions for the ration's workshop, breeder and
    ''' production. Exceptions are logged and swallowed, so on failure the combo keeps whatever it
    ''' held before.
    ''' </summary>
    Sub ChargerListeProductions()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            If IsNothing(ucPremiereEtape.cboChoixEleveur.SelectedItem) Then
                cboChoixProduction.ItemsSource = Nothing
            Else
                menuProductionView.InitByAtelier(RationEnCours.CodeAtelier, False, RationEnCours.EleveurX, RationEnCours.ProductionX)
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodInfo.GetCurrentMethod())
        End Try

    End Sub

#End Region


#Region "Gestion etapes"

    ''' <summary>
    ''' Advances a single step under a wait cursor. Unlike BtnSuivantClick, it neither loops while a
    ''' calculation is loading nor forces a target step.
    ''' </summary>
    Private Sub BtnPlanComplementationClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnPlanDeComplementation.Click

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        ChangerEtape()
        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Shared by several forward buttons. It works in two modes: the normal wizard, or the separate
    ''' window that edits an alternative ration.
    ''' </summary>
    Private Sub BtnSuivantClick(sender As Object, e As RoutedEventArgs) Handles btnValider.Click, ucBandeauButtons.BtnSuivantClick, ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())

        Dim reussi As Boolean = False
        If Not RationEnCours.EcranRationAlternative Then
            ' reussi records that the move started from step 1; it is used below to force the
            ' Icownic jump.
            If RationEnCours.EtapeEnCours.Numero = 1 Then
                reussi = True
                ' Outside the premium version, a calculation whose option code is 1 is refused
                ' before any step changes.
                If VERSION_PREMIUM = False Then
                    Dim criteresCalcul As Calcul = ucPremiereEtape.cboCalcul.SelectedItem
                    If Not IsNothing(criteresCalcul) AndAlso criteresCalcul.Code_option_calcul = 1 Then
                        FunctionsApplication.MsgBox(TraitementChaines.Traduire("Impossible, vous êtes en version UF/PDI et vous tentez d'ouvrir une ration Ideal System !"))
                        Exit Sub
                    End If
                End If
            End If
            Mouse.OverrideCursor = Cursors.Wait
            'affichage du contenu suivant le type de calcul
            Dim calculFini As Boolean = False
            ' Each pass validates the current step and moves one step on. When a saved calculation
            ' is being reloaded, ChargementCalcul stays True, so the loop keeps advancing. It
            ' stops once something sets the flag to False, as ChangerEtape does when a validation
            ' fails. calculFini records that at least one pass ran in loading mode.
            Do 'cumul des étapes pour bloquer au dela de la 4.5suivant s'il y a des données à charger
                ChangerEtape()
                If RationEnCours.ChargementCalcul Then
                    calculFini = True
                End If
            Loop While RationEnCours.ChargementCalcul

            ' After a reload, the wizard lands on step 4.5 whatever step the loop stopped on.
            If calculFini Then
                RationEnCours.SetEtapeByNumero(4.5)
                InitNewEtape()
            Else
                ' Without a reload, a move that started from step 1 under the Icownic flag jumps
                ' straight to step 4.
                If reussi Then 'cas des icownic, on passe obligatoirement à 5
                    If GestionInterfaces.ApplicationJalveLio.Icownic Then
                        RationEnCours.SetEtapeByNumero(4)
                        InitNewEtape()
                    End If
                End If
            End If
            Mouse.OverrideCursor = Cursors.Arrow
            ' Hides the launch overlay that ValiderEtape1 makes visible.
            grdLancementCalcul.Visibility = Windows.Visibility.Collapsed
        Else
            'sauvegarder les valeurs saisies
            For Each produit As ProduitCalcul In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee
                Dim origine As ProduitCalcul = produit
                Dim copie = (From prod In RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul Where prod.Code_produit = origine.Code_produit Select prod).SingleOrDefault
                If IsNothing(copie) Then Continue For
                copie.Quantite_MS = origine.Quantite_MS
                copie.Quantite_MB = origine.Quantite_MB
            Next
            ' Attaches this ration to its parent as the alternative. The parent page then rebuilds
            ' its step 4.5 and refreshes its indicator before the hosting window closes.
            RationEnCours.RationParent.RationAlternative = RationEnCours
            CType(parentPage, CalculRation).InitialiserEtape45()
            'mise à jour de la première en cas de modif en deuxième
            CType(parentPage, CalculRation).indiBilletBanque.Rafraichit(RationEnCours.RationParent.EtapeEnCours.Donnees, RationEnCours.RationParent.CriteresViewModel.ListeCalculCritereEconomique, RationEnCours.RationParent.Code_production, RationEnCours.RationParent, RationEnCours.RationParent.EcranRationAlternative Or RationEnCours.RationParent.EcranPlanRationnement)
            ' Parent must be a Window here, otherwise the cast throws.
            CType(Parent, Window).Close()
        End If
    End Sub

    ''' <summary>
    ''' When validation fails, the cursor is restored, the overlay is hidden and ChargementCalcul is
    ''' cleared so the loading loop in BtnSuivantClick ends. When it succeeds, the UI is rebuilt
    ''' only if SetEtapeSuivant reports a move.
    ''' </summary>
    Private Sub ChangerEtape()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If Not ValiderEtapeCalcul() Then
            Mouse.OverrideCursor = Cursors.Arrow
            grdLancementCalcul.Visibility = Windows.Visibility.Collapsed
            If Not IsNothing(RationEnCours) Then RationEnCours.ChargementCalcul = False
        Else
            If RationEnCours.SetEtapeSuivant Then InitNewEtape()
        End If

    End Sub

    ''' <summary>
    ''' Selects the tab from Numero_tab, disables every step tab and re-enables only the selected
    ''' one, so the user cannot jump steps by clicking tabs. Forward moves pass False to
    ''' InitialiserEtape; ValiderChangementEtape passes True for back moves.
    ''' </summary>
    Private Sub InitNewEtape()

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        tbEtapesCalcul.SelectedIndex = RationEnCours.EtapeEnCours.Numero_tab
        For Each onglet In {tbEtape1, tbEtape2, tbEtape4, tbEtape5, tbEtape6, tbEtape7, tbEtape8}
            onglet.IsEnabled = False
        Next
        ' SelectedItem is reached late-bound, so the selected tab must expose IsEnabled.
        tbEtapesCalcul.SelectedItem.IsEnabled = True
        InitialiserEtape(False)
        MiseAJourAffichageBoutonAction()
        MiseAJoursAffichageIndicateurs()

    End Sub

    ''' <summary>
    ''' Under the Icownic flag, going back from step 9 jumps directly to step 4.5. The result of
    ''' SetEtapeByNumero is not checked there, so reussi stays True. Other steps use
    ''' SetEtapePrecedent and its result.
    ''' </summary>
    Private Sub BtnPrecedentClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnModifier.Click, ucBandeauButtons.BtnPrecedentClick, ucBandeauButtons.BtnModifierClick

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        Dim reussi As Boolean = True
        'retour à l'étape 5 en cas d'icownic
        If GestionInterfaces.ApplicationJalveLio.Icownic AndAlso
                Not IsNothing(RationEnCours) AndAlso
                Not IsNothing(RationEnCours.EtapeEnCours) AndAlso
                RationEnCours.EtapeEnCours.Numero = 9 Then
            RationEnCours.SetEtapeByNumero(4.5)
        Else
            reussi = RationEnCours.SetEtapePrecedent
        End If
        ValiderChangementEtape(reussi)

    End Sub

    ''' <summary>
    ''' Applies the same tab synchronisation as InitNewEtape, but passes True to InitialiserEtape.
    ''' When reussi is False the UI is left untouched, and the wait cursor set by the caller is
    ''' still restored.
    ''' </summary>
    Private Sub ValiderChangementEtape(reussi As Boolean)

        If reussi Then
            tbEtapesCalcul.SelectedIndex = RationEnCours.EtapeEnCours.Numero_tab
            For Each onglet In {tbEtape1, tbEtape2, tbEtape4, tbEtape5, tbEtape6, tbEtape7, tbEtape8}
                onglet.IsEnabled = False
            Next
            tbEtapesCalcul.SelectedItem.IsEnabled = True
            InitialiserEtape(True)
            MiseAJourAffichageBoutonAction()
            MiseAJoursAffichageIndicateurs()
        End If
        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

#Region "Actions boutons retour, precedent, paramétrage et fermeture"

    ''' <summary>
    ''' Jumps straight to step 2 from any step, without validating the step being left.
    ''' </summary>
    Private Sub BtnParametrageClick(sender As Object, e As Object) Handles btnParametrage.Click

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Mouse.OverrideCursor = Cursors.Wait
        RationEnCours.SetEtapeByNumero(2)
        tbEtapesCalcul.SelectedIndex = RationEnCours.EtapeEnCours.Numero_tab
        For Each onglet In {tbEtape1, tbEtape2, tbEtape4, tbEtape5, tbEtape6, tbEtape7, tbEtape8}
            onglet.IsEnabled = False
        Next
        tbEtapesCalcul.SelectedItem.IsEnabled = True
        InitialiserEtape(False)
        MiseAJourAffichageBoutonAction()
        MiseAJoursAffichageIndicateurs()
        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

#Region "Gestion Sauvegarde"

    ''' <summary>
    ''' Both the home label and the banner's close button end in FermeturePage(True).
    ''' </summary>
    Private Sub BtnFermerClick(sender As Object, e As Object) Handles lblAccueil.MouseLeftButtonDown, ucBandeauButtons.BtnFermerClick

        FermeturePage(True)

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Only steps 1, 2, 4, 5 and 6 have a validator. Any other step number, including fractional
    ''' ones such as 4.5, passes without a check.
    ''' </summary>
    Private Function ValiderEtapeCalcul() As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Select Case RationEnCours.EtapeEnCours.Numero
            Case 1
                Return ValiderEtape1()
            Case 2
                Return ValiderEtape2()
            Case 4
                Return ValiderEtape4()
            Case 5
                Return ValiderEtape5()
            Case 6
                Return ValiderEtape6()
        End Select
        Return True

    End Function

    ''' <summary>
    ''' Step 1 discards any previous state by building both rations anew: RationSource is
    ''' initialised for the first step and copied into RationEnCours with method code 1. The
    ''' first-step control then fills both; if it refuses, False goes back to ChangerEtape, which
    ''' hides the overlay.
    ''' </summary>
    Private Function ValiderEtape1() As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        RationEnCours = New Ration()
        RationSource = New Ration()
        RationSource.InitialiserPremiereEtape()
        RationEnCours.CopyFrom(RationSource)
        RationEnCours.Code_methode_calcul = 1
        If Not ucPremiereEtape.Valider(RationSource, RationEnCours) Then
            Return False
        Else
            ' The project-data panel is shown only when the ration allows it. The checkbox is
            ' ticked and the date shown only when the stored start date parses as a date.
            If RationEnCours.AfficheProjetData Then
                stpData.Visibility = Visibility.Visible
                If IsDate(RationEnCours.Date_debut_application) Then
                    chkRationData.IsChecked = True
                    txtDateApplication.Text = RationEnCours.Date_debut_application
                    stpDateApplication.Visibility = Visibility.Visible
                Else
                    chkRationData.IsChecked = False
                End If
            Else
                stpData.Visibility = Visibility.Collapsed
            End If
            ChargerListeProductions()
            ' Shows the overlay and forces a render pass by invoking an empty delegate at Render
            ' priority. This lets the overlay paint before the later loading, which runs on the UI
            ' thread.
            grdLancementCalcul.Visibility = Windows.Visibility.Visible
            Me.Dispatcher.Invoke(DispatcherPriority.Render, EmptyDelegate)
            Me.UpdateLayout()
            'Cette actionne le ChoixElevageLookupControl_AfficherCritereElevage dedans, ce qui rafraichit eventuellement la liste des produits.
            Try
                ' Any exception in this block is swallowed, including the one thrown when
                ' CodeAtelier has no value, so step 1 still returns True.
                AtelierChoisi = RationEnCours.CodeAtelier.Value
                Dim dp As ObjectDataProvider = Me.FindResource("CritereElevageDataSource").Refresh()
            Catch ex As Exception
                'le Me.FindResource("CritereElevageDataSource") plante de manière aléatoire au démarrage si le contexteRation a déjà été visité 
            End Try
            Return True
        End If

    End Function

    ''' <summary>
    ''' Each visible selection control must have a value, otherwise False is returned; hidden
    ''' controls get their code-0 element instead. Every failure jumps to Fin, skipping the rest, so
    ''' the ration keeps whatever was already copied into it.
    ''' </summary>
    Private Function ValiderEtape2() As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim retour As Boolean = True
        If IsNothing(cboChoixProduction.SelectedItem) Then
            retour = False
        Else
            RationEnCours.ProductionX = cboChoixProduction.SelectedItem
            RationEnCours.CorrectionViewModel.Code_production = RationEnCours.Code_production.Value
            If stkChoixNiveau.Visibility = Visibility.Visible Then
                If Not IsNothing(cboNiveau.SelectedItem) Then
                    RationEnCours.NiveauX = cboNiveau.SelectedItem
                Else
                    retour = False
                    GoTo Fin
                End If
            Else
                RationEnCours.NiveauX = NiveauViewModel.GetElementByCode(0) 'si rien n'est saisi, on le met le code 0 (indifférent)
            End If
            If stkChoixRace.Visibility = Windows.Visibility.Visible Then
                If Not IsNothing(cboRace.SelectedItem) Then
                    RationEnCours.RaceX = cboRace.SelectedItem
                Else
                    retour = False
                    GoTo Fin
                End If
            Else
                RationEnCours.RaceX = RaceViewModel.GetElementByCode(0)
            End If

            If stkGMQ.Visibility = Visibility.Visible Then
                If Not IsNothing(cboGMQ.SelectedItem) Then
                    RationEnCours.GMQ_bande = cboGMQ.SelectedItem
                Else
                    retour = False
                    GoTo Fin
                End If
            End If

            If stkTypeRationVL.Visibility = Visibility.Visible Then
                If Not IsNothing(cboTypeRationVL.SelectedItem) Then
                    RationEnCours.TypeRationX = cboTypeRationVL.SelectedItem
                Else
                    retour = False
                    GoTo Fin
                End If
            End If

            ' The ration-type combo is only checked for a selection; its value is not copied here.
            If stkTypeRation.Visibility = Windows.Visibility.Visible Then
                If IsNothing(cboTypeRation.SelectedItem) Then
                    retour = False
                    GoTo Fin
                End If
            End If

            ' Any of the six grids failing IsValid stops step 2.
            For Each dg In {dgCriteresElevage, dgCriteresProduction, dgCriteresEconomiques, dgPeriodeEngraissementJB, dgCriteresProductionJB, dgCriteresConduite}
                If Not IsValid(dg) Then
                    retour = False
                    GoTo Fin
                End If
            Next
            ' Etape2Change is reset here and set again below from the criteria view model, but
            ' only outside loading.
            RationEnCours.Etape2Change = False
            If Not RationEnCours.ChargementCalcul Then
                'si l'on est pas en etape2 car qe l'on charge un calcul specifie depuis la ration
                'il est indispensable de passer par la pour afficher les économiques du billet de banque
                If RationEnCours.CorrectionViewModel.IsCriteresConduites Then
                    RationEnCours.PeriodeEngraissementViewModel.RecopierCriterePV()
                End If
                ' Criteria validation runs only outside loading, so a reloaded calculation is not
                ' rechecked.
                If Not RationEnCours.CriteresViewModel.ValiderCriteres() Then
                    retour = False
                    GoTo Fin
                End If

                If RationEnCours.CorrectionViewModel.IsCriteresConduites Then
                    If Not RationEnCours.PeriodeEngraissementViewModel.ValiderCriteres() Then
                        retour = False
                        GoTo Fin
                    End If
                End If

            End If

            ' With conduct criteria, the rationing plan follows the checkbox when it is visible.
            ' When the plan is off, the table is dropped, the step 8.5 product lists are emptied
            ' and data for the elements returned for step 16 is reset. SingleOrDefault throws if
            ' two steps are numbered 8.5.
            If RationEnCours.CorrectionViewModel.IsCriteresConduites Then
                If chkPlanEngraissement.Visibility = Visibility.Visible AndAlso chkPlanEngraissement.IsChecked Then
                    RationEnCours.Plan_rationnement = True
                Else
                    RationEnCours.Plan_rationnement = False
                    RationEnCours.TableauRationnement = Nothing
                    'reinitialiser les valeurs calculées s'il y en avait par hasard
                    Dim etape8b = (From source In RationEnCours.ListeEtapesCalcul Where source.Numero = 8.5 Select source).SingleOrDefault
                    If Not IsNothing(etape8b) Then
                        etape8b.Donnees.ListeProduitCalcul = New List(Of ProduitCalcul)
                        etape8b.Donnees.ListeProduitCumulee = New List(Of ProduitCalcul)
                    End If
                    For Each UF In NiveauCIRepository.GetListeElementsByEtape(16, RationEnCours.Code_production)
                        UF.Donnees = New DonneesCalcul
                    Next
                End If
            End If

            If Not RationEnCours.ChargementCalcul Then ' on ne teste pas si l'on ouvre un calcul etape2Change dejà forcé à true 
                If RationEnCours.CriteresViewModel.Etape2Change Then
                    RationEnCours.Etape2Change = True
                End If
            End If

            ' When step 2 changed and an alternative ration is attached, the user is asked first.
            ' Yes copies the action list and the three criteria lists into the alternative through
            ' CloneObjet and CloneListe; No leaves the alternative as it is.
            If RationEnCours.Etape2Change Then
                'on teste si la ration est en lien avec une Alternative, dans ce cas on propose des les modifier pareillement
                If Not IsNothing(RationEnCours.RationAlternative) Then
                    Dim texte As String = TraitementChaines.Traduire("Vous avez modifié des informations, hors il y a une ration alternative attachée à cette ration. ") + vbCrLf
                    texte += TraitementChaines.Traduire("Voulez-vous changer ces informations pour la ration alternative (OUI), ou laisser tel quel (NON)?")
                    Dim choix As MsgBoxResult = FunctionsApplication.MsgBox(texte, MsgBoxStyle.YesNo)
                    If choix = MsgBoxResult.Yes Then
                        RationEnCours.RationAlternative.ActionCalculViewModel.ListeActionCalcul = CloneObjet(RationEnCours.ActionCalculViewModel.ListeActionCalcul)
                        RationEnCours.RationAlternative.CriteresViewModel.ListeCalculCritere = CloneListe(RationEnCours.CriteresViewModel.ListeCalculCritere)
                        RationEnCours.RationAlternative.CriteresViewModel.ListeCalculCritereEconomique = CloneListe(RationEnCours.CriteresViewModel.ListeCalculCritereEconomique)
                        RationEnCours.RationAlternative.CriteresViewModel.ListeCalculCritereElevage = CloneListe(RationEnCours.CriteresViewModel.ListeCalculCritereElevage)
                    End If
                End If
            End If

            ' Dispersion is taken from the checkbox only when it is visible, and is False
            ' otherwise.
            If chkDispersionElevee.Visibility = Windows.Visibility.Visible Then
                RationEnCours.Dispersion_elevee = chkDispersionElevee.IsChecked
            Else
                RationEnCours.Dispersion_elevee = False
            End If

            ' The option code follows IdealSystemDisponible: element 0 when unavailable and
            ' element 1 when available. The correction view model then mirrors the ration's
            ' resulting Code_option_calcul.
            If Not RationEnCours.CorrectionViewModel.IdealSystemDisponible Then
                RationEnCours.OptionCalculX = OptionCalculRepository.GetElementByCode(0)
                RationEnCours.CorrectionViewModel.IdealSystem = False
            Else
                RationEnCours.OptionCalculX = OptionCalculRepository.GetElementByCode(1)
                RationEnCours.CorrectionViewModel.IdealSystem = True
            End If
            RationEnCours.CorrectionViewModel.Code_option_calcul = RationEnCours.Code_option_calcul
            ' A date that does not parse clears the stored start date. When the checkbox is
            ' unticked, the stored date is left unchanged.
            If stpData.Visibility = Visibility.Visible Then
                RationEnCours.Projet_data = chkRationData.IsChecked
                If chkRationData.IsChecked Then
                    If IsDate(txtDateApplication.Text) Then
                        RationEnCours.Date_debut_application = txtDateApplication.Text
                    Else
                        RationEnCours.Date_debut_application = Nothing
                    End If
                End If
            End If


            ' These reloads run only once every check has passed, after all the inputs above are
            ' stored on the ration.
            RationEnCours.ChargerListeCorrectionsCalcul()
            RationEnCours.ChargerPrixLait()
            ChangerImageDeFond()
            RationEnCours.InitialiserCriteres()
            ChargerListeActionsCalcul()
        End If

' Every failure path above jumps here with retour set to False.
Fin:
        Return retour

    End Function

    ''' <summary>
    ''' Delegates to VerifierEtape4(False); on success it marks the ration-type criterion as chosen.
    ''' </summary>
    Public Function ValiderEtape4() As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If RationEnCours.VerifierEtape4(False) Then
            RationEnCours.CritereTypeRationChoisi = True
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Swaps the logo image for the logo-less one and pumps pending messages so the swap is drawn.
    ''' The page is then rendered at 300 DPI into a PNG. The Icownic flag changes the height offset
    ''' to -10 (which adds height) and the extra width to 50.
    ''' </summary>
    Public Function InitialiserImpression(ByVal fileName As String, Optional icownic As Boolean = False) As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim page = CType(Parent, Window)
        Dim decalage As Single = 40
        'parfois, lorsque la popup de demande de génération s'afficheait, le contenu de la page totalement arraché ce qui rendait la capture de la page barbant
        'ainsi, ajout d'une ligne et d'un croupion d'image que l'on fait apparaitre, sinon le capture se retrouve vide et je ne sais pas grand chose
        Dim croupionImage As Single = 70
        If icownic = True Then
            decalage = -10
            croupionImage = 50
        End If
        Try
            imgAvecLogo.Visibility = Windows.Visibility.Collapsed
            imgSansLogo.Visibility = Windows.Visibility.Visible
            System.Windows.Forms.Application.DoEvents()
            ' Converts 96-DPI layout units to 300-DPI pixels. For example, a 960 by 800 page with
            ' offset 40 gives width 960*300/96 = 3000 and height (800-40)*300/96 = 2375.
            Dim width As Integer = CInt(CInt(ActualWidth) * 300 / 96.0)
            Dim height As Integer = CInt((CInt(ActualHeight) - decalage) * 300 / 96) ' un decalage de 40 pixels semble necessaire
            Dim G As Double = 300
            Dim target1 As RenderTargetBitmap

            If RationEnCours.EtapeEnCours.Numero = 4.5 Then
                target1 = New RenderTargetBitmap(width, height, G, G, Media.PixelFormats.Pbgra32)
            Else
                ' The extra width is added after scaling, so it is in bitmap pixels: 3000 becomes
                ' 3070, or 3050 under the Icownic flag. Step 4.5 gets no extra width.
                target1 = New RenderTargetBitmap(CInt(width + croupionImage), height, G, G, Media.PixelFormats.Pbgra32)
            End If

            target1.Render(Me)
            Dim encoder1 As New PngBitmapEncoder()
            Dim outputFrame1 As BitmapFrame = BitmapFrame.Create(target1)
            encoder1.Frames.Add(outputFrame1)
            ' FileMode.Create overwrites any existing file at that path.
            Using file1 As System.IO.FileStream = File.Open(fileName, FileMode.Create)
                encoder1.Save(file1)
            End Using
            imgAvecLogo.Visibility = Windows.Visibility.Visible
            imgSansLogo.Visibility = Windows.Visibility.Collapsed
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
            imgAvecLogo.Visibility = Windows.Visibility.Visible
            imgSansLogo.Visibility = Windows.Visibility.Collapsed
            Return False
        End Try
        ' Returns True once the capture is written; on failure the exception is logged and
        ' False is returned.
        Return True

    End Function

    ''' <summary>
    ''' With the coverage options hidden, UFL_MAT is used. Otherwise the checked radio button
    ''' decides, and if none is checked the previous MethodeCalculEquilibre is kept. The equilibrium
    ''' quantities are recomputed and the step always validates.
    ''' </summary>
    Public Function ValiderEtape5() As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        If grpOptionsCouverture.Visibility = Visibility.Collapsed Then
            RationEnCours.MethodeCalculEquilibre = OptionCouverture.UFL_MAT
        Else
            If optUFLPDIN.IsChecked Then RationEnCours.MethodeCalculEquilibre = OptionCouverture.UFL_PDIN
            If optUFLPDIE.IsChecked Then RationEnCours.MethodeCalculEquilibre = OptionCouverture.UFL_PDIE
            If optPDINPDIE.IsChecked Then RationEnCours.MethodeCalculEquilibre = OptionCouverture.PDIN_PDIE
        End If
        RationEnCours.CalculeQuantitesEquilibres()

        Return True

    End Function

    ''' <summary>
    ''' Copies the MS quantity of the cumulated product tagged with step code 9 onto the first
    ''' calculation product, only when both exist. SingleOrDefault throws if more than one product
    ''' carries code 9. The step always validates.
    ''' </summary>
    Public Function ValiderEtape6() As Boolean

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim produit = (From prod In RationEnCours.EtapeEnCours.Donnees.ListeProduitCumulee Where prod.Code_etape_calcul = 9 Select prod).SingleOrDefault
        If Not IsNothing(produit) AndAlso
                RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul.Count > 0 Then
            RationEnCours.EtapeEnCours.Donnees.ListeProduitCalcul(0).Quantite_MS = produit.Quantite_MS
        End If

        Return True

    End Function

    ''' <summary>
    ''' Acts only when charger is True and a production is selected. A reloaded calculation uses the
    ''' environment effects stored under its Code_calcul; otherwise the breeder's effects for the
    ''' current production are used. When no data is found, the control is not initialised, and
    ''' errors are logged without a message.
    ''' </summary>
    Private Sub ChargerEnvironnementEleveur(Optional charger As Boolean = False)

        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Try
            If charger Then
                If Not IsNothing(cboChoixProduction.SelectedItem) Then
                    If RationEnCours.ChargementCalcul Then
                        Dim environnementCalcul As EffetEnvironnementCalcul = EffetEnvironnementRepository.GetListeElementsCalcul(RationEnCours.Code_calcul)
                        If Not IsNothing(environnementCalcul) Then
                            ucSaisieEnvironnement.Init(environnementCalcul)
                        End If
                    Else
                        'c'est ucSaisieEnvironnement qui declenche la saisie auto de ucCorrectionEnvironnement
                        Dim environnement As EffetEnvironnementEleveur = EffetEnvironnementRepository.GetListeElementsEleveur(RationEnCours.Code_eleveur, RationEnCours.Code_production)
                        If Not IsNothing(environnement) Then
                            ucSaisieEnvironnement.Init(environnement)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodInfo.GetCurrentMethod())
        End Try

    End Sub

#End Region

End Class
