' Manages production records through four screen states: a list, a read-only record view, an edit
' view and an add view. The state is held in _ecranEnCours and applied by AfficherEcran. Opening a
' record binds the DataContext to the object returned by the shared ProductionViewModel, then
' fills the buttons list and the ration-type combo; the combo's content decides whether the
' criteria tabs show at once or wait for btnOK. Every input change asks ModificationApportee
' whether to show or hide the save button; it answers False in both consultation states and
' otherwise defers to the view model. Saving, closing and leaving the page all end in
' BtnFermerClick, which can prompt to save and can refuse, which cancels an outgoing navigation.
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Ink
Imports System.Windows.Navigation

Public Class Param_Production
    ''' <summary>
    ''' Current screen state. Only AfficherEcran writes it, apart from EnregistrerModifications
    ''' after a successful add. It drives the title, which grid is visible, the button band, and
    ''' whether edits count as modifications.
    ''' </summary>
    Private _ecranEnCours As EtatEcran
    ''' <summary>
    ''' When True, NavigationServiceNavigating lets any navigation through without running the close
    ''' logic, so no save prompt appears and nothing is cancelled.
    ''' </summary>
    Public Abaque As Boolean = False

    ''' <summary>
    ''' One instance for the page's lifetime, holding the production opened by OpenProduction or
    ''' CreateNewProduction until it is saved or compared. The production and workshop lists are
    ''' fetched through the type names instead of through this instance.
    ''' </summary>
    Dim ViewModel As New ProductionViewModel


    ''' <summary>
    ''' Declared WithEvents so NavigationServiceNavigating receives Navigating. Setting it to
    ''' Nothing detaches that handler.
    ''' </summary>
    Private WithEvents navigation As NavigationService

    ''' <summary>
    ''' AfficherEcran runs before the combos are filled, so any SelectionChanged handler raised
    ''' meanwhile sees the list state and ModificationApportee returns False.
    ''' </summary>
    Public Sub New()

        InitializeComponent()
        TraduireForm(Me)

        ucBandeauButtons.InitParametrage()
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
        ChargerListeAtelier()
        ChargerListeTypeProduction()

    End Sub

    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Cleared first so the list rebinds even when the same collection instance is returned
            ' again.
            lvProduction.ItemsSource = Nothing
            lvProduction.ItemsSource = ProductionViewModel.GetListeElements

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Sub ChargerListeAtelier()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            cboAtelier.ItemsSource = Nothing
            cboAtelier.ItemsSource = AtelierViewModel.GetListeElements

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Sub ChargerListeTypeProduction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            cboTypeProduction.ItemsSource = Nothing
            cboTypeProduction.ItemsSource = ViewModel.GetListeTypeProduction

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' With no ration types, the combo's grid is hidden and the criteria load immediately.
    ''' Otherwise the criteria tabs stay hidden until a type is picked and btnOK is pressed.
    ''' </summary>
    Private Sub ChargerListeTypeRation()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            cboTypeRation.ItemsSource = Nothing

            cboTypeRation.ItemsSource = ViewModel.GetListeTypeRation

            If cboTypeRation.Items.Count = 0 Then
                grdTypeRation.Visibility = Windows.Visibility.Hidden
                ' cboTypeRation has no items here, so its SelectedItem is Nothing and
                ' ChargerListeCriteres receives Nothing.
                ChargerListeCriteres()
                tabCtrCriteres.Visibility = Windows.Visibility.Visible
            Else
                grdTypeRation.Visibility = Windows.Visibility.Visible
                tabCtrCriteres.Visibility = Windows.Visibility.Hidden
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' No try/catch, so exceptions reach the caller. Only the first list depends on the chosen
    ''' ration type; the economic and breeding lists take no argument.
    ''' </summary>
    Private Sub ChargerListeCriteres()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        lvCriteres.ItemsSource = ViewModel.ChargerListeCriteres(cboTypeRation.SelectedItem)
        lvCriteresEconomiques.ItemsSource = ViewModel.ChargerListeCriteresEconomiques()
        lvCriteresElevage.ItemsSource = ViewModel.ChargerListeCriteresElevage()
    End Sub

    Private Sub ChargerListeBoutons()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        lvBoutons.ItemsSource = ViewModel.ChargerListeBoutons()

    End Sub

    ''' <summary>
    ''' Covers only the header fields. The buttons and criteria lists are kept read-only instead by
    ''' their click handlers, which return early in CONSULTATION_FICHE.
    ''' </summary>
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        txtNom.IsEnabled = boolAction
        cboAtelier.IsEnabled = boolAction

        chkDispersion.IsEnabled = boolAction
        cboTypeProduction.IsEnabled = boolAction
        chkCalcul.IsEnabled = boolAction
        txtPasProgression.IsEnabled = boolAction
        txtPasRationnement.IsEnabled = boolAction
        txtBorneMin.IsEnabled = boolAction
        txtBorneMax.IsEnabled = boolAction
        chkContraintes.IsEnabled = boolAction
    End Sub

    ''' <summary>
    ''' Returns True only after the record itself was added or modified and the list reloaded. It
    ''' returns False when the view model reports failure or when only the criteria for a ration
    ''' type were stored, so BtnEnregistrerClick and BtnFermerClick keep the record open.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Select Case _ecranEnCours
            Case EtatEcran.MODIFICATION
                ' In edit mode with the criteria tabs open, a save stores only the criteria, then
                ' clears the ration type and hides the tabs. A second save then stores the record
                ' itself.
                If Not IsNothing(cboTypeRation.SelectedItem) AndAlso tabCtrCriteres.Visibility = Windows.Visibility.Visible Then
                    ViewModel.SauvegarderCriteres()
                    cboTypeRation.SelectedItem = Nothing
                    tabCtrCriteres.Visibility = Windows.Visibility.Hidden
                    ' The save button is shown again if other changes remain. It is not hidden
                    ' here when none remain.
                    If ModificationApportee() Then
                        ucBandeauButtons.AfficherBtnEnregistrer()
                    End If

                    Return False
                Else
                    If ViewModel.ModifierElement Then
                        ucBandeauButtons.CacherBtnEnregistrer()
                    Else
                        Return False
                    End If
                End If

            Case EtatEcran.AJOUT
                If ViewModel.AjouterElement Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                    ' Set directly rather than through AfficherEcran, so the title and grids stay
                    ' as they are. A later save goes through ModifierElement instead of adding the
                    ' record again.
                    _ecranEnCours = EtatEcran.MODIFICATION
                Else
                    Return False
                End If

        End Select

        ' Reached after a successful add or modify, and also in consultation states, where the
        ' Select does nothing and True is returned.
        ChargerListeElement()

        Return True
    End Function


    Private Sub LvProductionSelectionChanged(ByVal sender As Object, ByVal e As Windows.Controls.SelectionChangedEventArgs) Handles lvProduction.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Opens the selected record editable for administrators and read-only for everyone else. Does
    ''' nothing when no row is selected.
    ''' </summary>
    Private Sub LvProductionMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvProduction.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If IsNothing(lvProduction.SelectedItem) Then
            Return
        End If

        If ADMINISTRATEUR Then
            BtnModifierClick(sender, New RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If
    End Sub

    
    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' After a successful save the state is MODIFICATION, so BtnFermerClick returns to the list
        ' and prompts only if the view model still reports changes.
        If EnregistrerModifications() Then
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    Private Sub BtnAfficherFicheClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The state is set before the DataContext, so change events raised by binding the record
        ' see a consultation state and leave the save button hidden.
        AfficherEcran(EtatEcran.CONSULTATION_FICHE)
        ActiverSaisie(False)
        MiseAJourAffichageBoutonAction()
        Me.DataContext = ViewModel.OpenProduction(lvProduction.SelectedItem)
        tabcrtlProduction.SelectedItem = tabFiche
        ChargerListeBoutons()
        ' Runs after OpenProduction; GetListeTypeRation takes no argument, so what it lists comes
        ' from the view model's state.
        ChargerListeTypeRation()
        'Si la production a un abaque
        If ViewModel.AbaquePresent Then
            btnAbaque.Visibility = Windows.Visibility.Visible
        Else
            btnAbaque.Visibility = Windows.Visibility.Hidden
        End If

        ' The required-field markers are hidden in read-only mode and shown in edit and add modes.
        lblasterisqueNom.Visibility = Windows.Visibility.Hidden
        lblasterisqueAtelier.Visibility = Windows.Visibility.Hidden
        lblasterisqueType.Visibility = Windows.Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Returns whether leaving the current state is allowed; NavigationServiceNavigating turns
    ''' False into a cancelled navigation. For example, in edit mode with changes and the criteria
    ''' tabs open, answering Yes calls EnregistrerModifications, which stores only the criteria and
    ''' returns False, so the close is refused.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Select Case _ecranEnCours
            Case EtatEcran.CONSULTATION_FICHE
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True

            Case EtatEcran.CONSULTATION_LISTE

                ' Only the band's own close button navigates to the empty page. Other senders,
                ' such as the page itself from NavigationServiceNavigating or the band control
                ' from BtnEnregistrerClick, just get True. The navigation started here raises
                ' Navigating, which re-enters with Me as sender and gets True.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If

            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT

                If ModificationApportee() Then
                    ' MessageBoxResult.Yes and Cancel have the same values as vbYes and vbCancel,
                    ' so the comparisons hold. Closing the dialog yields Cancel, so the Else
                    ' branch is the No answer.
                    Dim Res As Integer = MessageBox.Show(Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                    If Res = vbYes Then
                        If Not EnregistrerModifications() Then
                            Return False
                        End If
                        
                    ElseIf Res = vbCancel Then
                        Return False
                    Else
                        ' Discarding clears the DataContext so the abandoned edits are no longer
                        ' bound.
                        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                        Me.DataContext = Nothing
                        Return True
                    End If
                Else
                    ' With no changes the record stays bound as the DataContext.
                    AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                    Return True
                End If
                ' Reached only after Yes and a successful save.
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                Return True
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Expects at least one selected row; the name for a single row comes from SelectedItem. With
    ''' rows A and B selected, the message ends with a blank line followed by "A" and "B", each on
    ''' its own line.
    ''' </summary>
    Private Sub BtnSupprimerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())


        Dim strIdentifiant As String
        strIdentifiant = CType(lvProduction.SelectedItem, Production).Nom

        Dim msg As String
        If lvProduction.SelectedItems.Count = 1 Then
            msg = Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbCrLf & vbCrLf & strIdentifiant
        Else
            msg = Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbCrLf & vbCrLf
            msg = (From item As Production In lvProduction.SelectedItems
                   Select item).Aggregate(msg, Function(current, item) current & item.Nom & vbCrLf)
        End If


        Dim res As Integer = MsgBox(msg, MsgBoxStyle.YesNo, Nothing)
        If res = vbYes Then
            ' All selected rows go to the view model in one call.
            ViewModel.SupprimerElement(lvProduction.SelectedItems, False)
            ' Only edit mode returns to the list; in other states the screen is kept while the
            ' DataContext is cleared.
            If _ecranEnCours = EtatEcran.MODIFICATION Then
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
            End If
            ChargerListeElement()
            Me.DataContext = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Binding happens while the previous state is still a consultation state, so change events
    ''' raised by the new DataContext are not counted as edits. AfficherEcran then switches to
    ''' MODIFICATION.
    ''' </summary>
    Private Sub BtnModifierClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())


        Me.DataContext = ViewModel.OpenProduction(lvProduction.SelectedItem)
        tabcrtlProduction.SelectedItem = tabFiche
        ChargerListeTypeRation()
        ChargerListeBoutons()


        AfficherEcran(EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()

        If ViewModel.AbaquePresent Then
            btnAbaque.Visibility = Windows.Visibility.Visible
        Else
            btnAbaque.Visibility = Windows.Visibility.Hidden
        End If
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueAtelier.Visibility = Windows.Visibility.Visible
        lblasterisqueType.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' The record comes from CreateNewProduction. The abacus button is always hidden in add mode,
    ''' and the band is refreshed again after AfficherEcran.
    ''' </summary>
    Private Sub BtnAjouterClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Me.DataContext = ViewModel.CreateNewProduction
        ChargerListeBoutons()
        ChargerListeTypeRation()
        tabcrtlProduction.SelectedItem = tabFiche

        AfficherEcran(EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        btnAbaque.Visibility = Windows.Visibility.Hidden
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueAtelier.Visibility = Windows.Visibility.Visible
        lblasterisqueType.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' One handler for all five text boxes. Each keystroke re-evaluates the dirty state, showing
    ''' the save button or hiding it again whenever ModificationApportee returns False.
    ''' </summary>
    Private Sub TxtNomTextChanged(ByVal sender As Object, ByVal e As Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtPasProgression.TextChanged, txtPasRationnement.TextChanged, txtBorneMin.TextChanged, txtBorneMax.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub ChkCalculClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkCalcul.Click, chkContraintes.Click, chkDispersion.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Shared by both combos. cboAtelier is also handled by CboAtelierSelectionChanged, and
    ''' cboTypeProduction by CboTypeProductionSelectionChanged.
    ''' </summary>
    Private Sub CboSelectionChanged(ByVal sender As Object, ByVal e As Windows.Controls.SelectionChangedEventArgs) Handles cboTypeProduction.SelectionChanged, cboAtelier.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())


        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Only toggles which step field is visible and does not touch the save button. For example,
    ''' code 2 shows grdPasRationnement only; code 3, any other code, or no selection hides both
    ''' fields.
    ''' </summary>
    Private Sub CboTypeProductionSelectionChanged(ByVal sender As Object, ByVal e As Windows.Controls.SelectionChangedEventArgs) Handles cboTypeProduction.SelectionChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If Not IsNothing(cboTypeProduction.SelectedItem) Then
            Select Case CType(cboTypeProduction.SelectedItem, TypeProduction).Code_type_production
                Case 1 'Progression   
                    grdPasProgression.Visibility = Windows.Visibility.Visible
                    grdPasRationnement.Visibility = Windows.Visibility.Hidden
                Case 2 'Rationnement
                    grdPasProgression.Visibility = Windows.Visibility.Hidden
                    grdPasRationnement.Visibility = Windows.Visibility.Visible
                Case 3 'Extensive à l'Hectare
                    grdPasProgression.Visibility = Windows.Visibility.Hidden
                    grdPasRationnement.Visibility = Windows.Visibility.Hidden
                Case Else
                    grdPasProgression.Visibility = Windows.Visibility.Hidden
                    grdPasRationnement.Visibility = Windows.Visibility.Hidden
            End Select

        Else
            grdPasProgression.Visibility = Windows.Visibility.Hidden
            grdPasRationnement.Visibility = Windows.Visibility.Hidden
        End If
      
    End Sub

    Private Sub CboAtelierSelectionChanged(ByVal sender As Object, ByVal e As Windows.Controls.SelectionChangedEventArgs) Handles cboAtelier.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Consultation states never count as modified, so binding a record for viewing cannot show the
    ''' save button.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If _ecranEnCours = EtatEcran.CONSULTATION_LISTE Or _ecranEnCours = EtatEcran.CONSULTATION_FICHE Then
            Return False
        End If
       
        Return ViewModel.ModificationApportee()
    End Function

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' SelectedIndex is -1 when no row is selected, which the band receives alongside the
        ' state.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_ecranEnCours, lvProduction.SelectedIndex, Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' The only place that normally changes state. The list grid is visible only in list state, and
    ''' the band is refreshed last so it matches the new state.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        _ecranEnCours = newEcran

        Select Case _ecranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = Traduire("Gestion des productions", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Hidden

            Case EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = Traduire("Fiche production", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible

            Case EtatEcran.MODIFICATION
                txtbTitre.Text = Traduire("Modification production", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.AJOUT
                txtbTitre.Text = Traduire("Ajout production", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible

        End Select

        MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' Has no Handles clause. Forwards the checkbox as sender so the key is read from its
    ''' DataContext.
    ''' </summary>
    Private Sub ChkBoutonsClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ListeBoutonsClick(sender)
    End Sub

    ''' <summary>
    ''' There are two entry paths. With sender Nothing (Space key), the selected row's
    ''' EstSelectionne is toggled here. With a checkbox sender, only its key is read. Either way the
    ''' view model returns the refreshed list for that key. Member access is late-bound, so a
    ''' missing member fails only at run time.
    ''' </summary>
    Private Sub ListeBoutonsClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim cleBouton As Integer

        If IsNothing(lvBoutons.ItemsSource) Then
            Return
        End If

        If _ecranEnCours = EtatEcran.CONSULTATION_FICHE Then
            Return
        End If


        If IsNothing(sender) Then
            'Init. à partir du click sur la ligne
            cleBouton = lvBoutons.SelectedItem.Code_Bouton
            lvBoutons.SelectedItem.Etat.EstSelectionne = Not lvBoutons.SelectedItem.Etat.EstSelectionne

        Else
            'Init. à partir du click sur la case à cocher (et en demandant l'evencement PreviewMouseLeftButtonDown)
            cleBouton = sender.DataContext.Code_Bouton
        End If

        ' The returned collection replaces ItemsSource.
        lvBoutons.ItemsSource = ViewModel.RafraichitListeBoutons(lvBoutons.ItemsSource, cleBouton)

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub ChkCriteresClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ListeCriteresClick(sender)
    End Sub

    Private Sub ChkCriteresEconomiquesClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ListeCriteresEconomiquesClick(sender)
    End Sub


    Private Sub ChkCriteresElevageClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ListeCriteresElevageClick(sender)
    End Sub


    ''' <summary>
    ''' Same pattern as ListeBoutonsClick, keyed on Code_Critere of the ration-type criteria.
    ''' </summary>
    Private Sub ListeCriteresClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim cleCritere As Integer

        If IsNothing(lvCriteres.ItemsSource) Then
            Return
        End If

        If _ecranEnCours = EtatEcran.CONSULTATION_FICHE Then
            Return
        End If

        If IsNothing(sender) Then
            'Init. à partir du click sur la ligne
            cleCritere = lvCriteres.SelectedItem.Code_Critere
            lvCriteres.SelectedItem.Etat.EstSelectionne = Not lvCriteres.SelectedItem.Etat.EstSelectionne
        Else
            'Init. à partir du click sur la case à cocher (et en demandant l'evencement PreviewMouseLeftButtonDown)
            cleCritere = sender.DataContext.Code_Critere

        End If

        lvCriteres.ItemsSource = ViewModel.RafraichitListeCriteres(lvCriteres.ItemsSource, cleCritere)

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Same pattern, keyed on Code_critere_economique.
    ''' </summary>
    Private Sub ListeCriteresEconomiquesClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim cleCritere As Integer

        If IsNothing(lvCriteresEconomiques.ItemsSource) Then
            Return
        End If

        If _ecranEnCours = EtatEcran.CONSULTATION_FICHE Then
            Return
        End If

        If IsNothing(sender) Then
            'Init. à partir du click sur la ligne
            cleCritere = lvCriteresEconomiques.SelectedItem.Code_critere_economique
            lvCriteresEconomiques.SelectedItem.Etat.EstSelectionne = Not lvCriteresEconomiques.SelectedItem.Etat.EstSelectionne
        Else
            'Init. à partir du click sur la case à cocher (et en demandant l'evencement PreviewMouseLeftButtonDown)
            cleCritere = sender.DataContext.Code_critere_economique

        End If

        lvCriteresEconomiques.ItemsSource = ViewModel.RafraichitListeCriteresEconomiques(lvCriteresEconomiques.ItemsSource, cleCritere)


        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If


    End Sub

    ''' <summary>
    ''' Same pattern, keyed on Code_critere_elevage.
    ''' </summary>
    Private Sub ListeCriteresElevageClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim cleCritere As Integer

        If IsNothing(lvCriteresElevage.ItemsSource) Then
            Return
        End If

        If _ecranEnCours = EtatEcran.CONSULTATION_FICHE Then
            Return
        End If

        If IsNothing(sender) Then
            'Init. à partir du click sur la ligne
            cleCritere = lvCriteresElevage.SelectedItem.Code_critere_elevage
            lvCriteresElevage.SelectedItem.Etat.EstSelectionne = Not lvCriteresElevage.SelectedItem.Etat.EstSelectionne
        Else
            'Init. à partir du click sur la case à cocher (et en demandant l'evencement PreviewMouseLeftButtonDown)
            cleCritere = sender.DataContext.Code_critere_elevage
        End If

        lvCriteresElevage.ItemsSource = ViewModel.RafraichitListeCriteresElevage(lvCriteresElevage.ItemsSource, cleCritere)

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If


    End Sub

    ''' <summary>
    ''' Opens the abacus page modally in a window owned by the main window, after handing it this
    ''' page through Init. ShowDialog blocks until that window closes.
    ''' </summary>
    Private Sub BtnAbaqueClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAbaque.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim Page As New Param_Abaque

        Page.Init(Me)

        Dim fenetre As New WindowVide
        fenetre.Owner = MyMainWindow
        fenetre.Content = Page

        fenetre.ShowDialog()
    End Sub

    Private Sub LvBoutonsKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvBoutons.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Space is the keyboard path into ListeBoutonsClick with no sender; a KeyUp with no
        ' selected row is ignored.
        If e.Key = Key.Space And Not IsNothing(lvBoutons.SelectedItem) Then
            ListeBoutonsClick()
        End If

    End Sub

    Private Sub LvCriteresKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvCriteres.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If e.Key = Key.Space And Not IsNothing(lvCriteres.SelectedItem) Then
            ListeCriteresClick()
        End If
    End Sub

    Private Sub LvCriteresEconomqiquesKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvCriteresEconomiques.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If e.Key = Key.Space And Not IsNothing(lvCriteresEconomiques.SelectedItem) Then
            ListeCriteresEconomiquesClick()
        End If
    End Sub

    Private Sub LvCriteresElevageKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvCriteresElevage.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If e.Key = Key.Space And Not IsNothing(lvCriteresElevage.SelectedItem) Then
            ListeCriteresElevageClick()
        End If
    End Sub

    ''' <summary>
    ''' Raised for any navigation of the captured service, including the one BtnFermerClick starts
    ''' from list state. A refused close cancels the navigation. An accepted one detaches the
    ''' handler, so later navigations of that service no longer pass through this page.
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles navigation.Navigating

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not Abaque Then
            If Not BtnFermerClick(Me, New RoutedEventArgs) Then
                e.Cancel = True
            Else
                navigation = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' NavigationService is captured here rather than in the constructor; the page has to be loaded
    ''' first.
    ''' </summary>
    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        navigation = NavigationService
    End Sub

    ''' <summary>
    ''' Loads the criteria for the chosen ration type and shows the tabs; does nothing without a
    ''' selection. The visible tabs are what make EnregistrerModifications store criteria before the
    ''' record.
    ''' </summary>
    Private Sub BtnOKClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If Not IsNothing(cboTypeRation.SelectedItem) Then
            ChargerListeCriteres()
            tabCtrCriteres.Visibility = Windows.Visibility.Visible
        End If
    End Sub
End Class
