Imports LansaTro.Declarations
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Code-behind for a WPF page that lists technicians and edits one technician's record, with all
''' data and screen state held in a TechnicienViewModel that is set as the DataContext. The list
''' view leads to the record view through double-click, the show-record or modify buttons, or the
''' add button. Every edit event funnels into VerifierModifications, which asks the view model
''' whether anything changed and shows or hides the save button. Closing goes through
''' BtnFermerClick, which the Navigating handler also calls so that leaving the page can prompt to
''' save or be cancelled. The outcome depends on whether a parent page was passed to Init: with a
''' parent, the hosting window is closed; without one, the page returns to the technician list.
''' </summary>
Public Class Param_Technicien
    Inherits Page
    ''' <summary>
    ''' Holds the page given to Init, and stays Nothing when the page is used on its own;
    ''' BtnFermerClick uses it to choose between closing the hosting window and going back to the
    ''' list.
    ''' </summary>
    Private ParentPage As Object
    ''' <summary>
    ''' Declared WithEvents so that NavigationServiceNavigating is attached when this is assigned in
    ''' ParamAtelierLoaded and detached when it is set back to Nothing.
    ''' </summary>
    Private WithEvents Navigation As System.Windows.Navigation.NavigationService
    Private viewModel As TechnicienViewModel = New TechnicienViewModel
    ''' <summary>
    ''' Replaced by a new list on every call to InitListeActionsCalculs, one FlexibleDataGridService
    ''' per generated checkbox column.
    ''' </summary>
    Private WithEvents listeColumns As List(Of FlexibleDataGridService)

    Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez les éventuelles initialisations après Un appel InitializeComponent().
        GestionApplication.TraduireForm(Me)

        ' Two button bands are prepared: the main band for technician actions and the band of the
        ' e-mail panel, which starts collapsed just below.
        ucBandeauButtons.InitTechnicien()
        ucBandeauButtonsMail.InitValiderFermer()

        ' The DataContext is set before the list is loaded, so bindings are already live when the
        ' view model fills the list.
        Me.DataContext = viewModel
        grdEnvoieMail.Visibility = Windows.Visibility.Collapsed

        AfficherListeTechniciens()

        ' chkSolutions starts hidden; when Icownic is false it is shown only for ADMINISTRATEUR or
        ' DEVELOPPEUR, and when it is true the whole grdSolution is hidden instead.
        chkSolutions.Visibility = Windows.Visibility.Collapsed
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            grdSolution.Visibility = Windows.Visibility.Collapsed
        Else
            If ADMINISTRATEUR Or DEVELOPPEUR Then
                chkSolutions.Visibility = Windows.Visibility.Visible
            End If
        End If

    End Sub

    ''' <summary>
    ''' Callers that host the page in a window call this with their own page, so that closing
    ''' reloads their technician list and closes that window.
    ''' </summary>
    Public Sub Init(ByVal page As Object, ByVal technicien As Technicien)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ParentPage = page
        AfficherTechnicien(technicien)

    End Sub

    ''' <summary>
    ''' Switches to the list state and asks the view model to reload the technicians;
    ''' SupprimerElement, ChkAnciensClick and the closing paths call it as well.
    ''' </summary>
    Public Sub AfficherListeTechniciens()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()

        viewModel.AfficherListeTechniciens()

    End Sub

    ''' <summary>
    ''' Passes the current screen state and the list's SelectedIndex (-1 when nothing is selected)
    ''' so the band can enable or disable its actions.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ucBandeauButtons.MiseAJourAffichageBoutonAction(viewModel.EcranEnCours, lvTechnicien.SelectedIndex,
                                                        Location.MONDIAL)

    End Sub

    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        viewModel.AfficherEcran(newEcran)
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Any navigation away from the page first runs the close logic with Me as sender. In list
    ''' state that returns True at once. In a record state a False result, such as Cancel at the
    ''' save prompt or a failed save, cancels the navigation. Clearing Navigation detaches this
    ''' handler, so later navigations do not run it again.
    ''' </summary>
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles Navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If BtnFermerClick(Me, New RoutedEventArgs) = False Then
            e.Cancel = True
        Else
            Navigation = Nothing
        End If

    End Sub

    Private Sub ParamAtelierLoaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Captured on Loaded, once the page is in a navigation host, so that the Navigating event
        ' can be handled.
        Navigation = NavigationService

    End Sub

    ''' <summary>
    ''' The order matters: the view model opens the record first, then the action-calculation
    ''' columns are rebuilt to bind to its ListeActionsCalcul, then the buttons are refreshed.
    ''' ChkDesactifClick is called directly, not through a click, so InitActivite runs and the save
    ''' button state is computed for the new record.
    ''' </summary>
    Public Sub AfficherTechnicien(ByVal technicien As Technicien)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        viewModel.OuvrirTechnicien(technicien)

        InitListeActionsCalculs()

        MiseAJourAffichageBoutonAction()

        ChkDesactifClick(Me, New RoutedEventArgs)

    End Sub

    Public Sub AjouterTechnicien()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        viewModel.AjouterTechnicien()

        InitListeActionsCalculs()

        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        ChkDesactifClick(Me, New RoutedEventArgs)

        ' A new technician cannot be marked administrator from this form; the box is disabled
        ' after the record is prepared.
        chkAdministrateur.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Keeps the first grid column and rebuilds every column after it. The loop runs Count - 1
    ''' times and always removes index 1: with 4 columns it removes three times, leaving column 0.
    ''' Then one checkbox column is added per action calculation, sorted by Code_action_calcul.
    ''' Column n binds to ListeActionsCalcul[n] of the view model, so the third action gets index 2
    ''' and binds "ListeActionsCalcul[2].Etat.EstSelectionne". The header and the bound entry match
    ''' only if that list uses the same order.
    ''' </summary>
    Private Sub InitListeActionsCalculs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim index As Integer
        For index = 1 To dgListeActionsCalcul.Columns.Count - 1
            dgListeActionsCalcul.Columns.RemoveAt(1)
        Next
        index = 0
        listeColumns = New List(Of FlexibleDataGridService)
        For Each acAction As ActionCalcul In CType(ActionCalculViewModel.GetListeElements(), List(Of ActionCalcul)).OrderBy(Function(x) x.Code_action_calcul)
            Dim dtgColumn As New FlexibleDataGridService
            Dim column = dtgColumn.CreerColumn(RenvoieNom(acAction.Code_action_calcul, "ACTION_CALCUL", "", "", "", False, True, False, ""),
                                               "ListeActionsCalcul[" & index & "].Etat.EstSelectionne",
                                               False, True,
                                               "ListeActionsCalcul[" & index & "].Etat.Visible")
            ' Each column's checkbox click re-evaluates the save button through ClickCheckbox.
            AddHandler dtgColumn.CheckBoxClick, AddressOf ClickCheckbox
            listeColumns.Add(dtgColumn)
            dgListeActionsCalcul.Columns.Add(column)
            index += 1
        Next
    End Sub

    Private Sub ClickCheckbox()
        VerifierModifications()
    End Sub

    ''' <summary>
    ''' Returns False and leaves the save button visible when the view model refuses or fails to
    ''' save; on success the button is hidden.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If viewModel.EnregistrerElement() Then
            ucBandeauButtons.CacherBtnEnregistrer()
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' With one selected technician, the prompt ends with that name. Otherwise Aggregate appends
    ''' each name followed by a line break: with A and B selected the text is the question, a blank
    ''' line, then "A", then "B". With nothing selected, only the plural question is shown. On Yes,
    ''' the whole selection is deleted and the list is reloaded.
    ''' </summary>
    Public Sub SupprimerElement()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim desc As String
        If lvTechnicien.SelectedItems.Count = 1 Then
            desc = Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbCrLf & vbCrLf &
                   CType(lvTechnicien.SelectedItem, Technicien).Nom
        Else
            desc = Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbCrLf & vbCrLf
            desc = lvTechnicien.SelectedItems.Cast(Of Technicien).Aggregate(desc, Function(current, item) current & (item.Nom & vbCrLf))
        End If

        Dim Reponse As Integer
        Reponse = MsgBox(desc, MsgBoxStyle.Question + MsgBoxStyle.YesNo, Nothing)

        If Reponse = MsgBoxResult.Yes Then
            viewModel.SupprimerElements(lvTechnicien.SelectedItems)
            AfficherListeTechniciens()

        End If

    End Sub

    ''' <summary>
    ''' Only the button band depends on the selection, so nothing else is refreshed here.
    ''' </summary>
    Private Sub LvTechnicienSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvTechnicien.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' One handler for every text box of the record.
    ''' </summary>
    Private Sub TxtNomTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNom.TextChanged,
        txtPrenom.TextChanged, txtAdresse1.TextChanged, txtAdresse2.TextChanged, txtAdresse3.TextChanged,
        txtCodePostal.TextChanged, txtVille.TextChanged, txtTeleBureau.TextChanged, txtTelePortable.TextChanged,
        txtFax.TextChanged, txtTeleDomicile.TextChanged, txtEmail.TextChanged,
        txtMotDePasse.TextChanged, txtDateFin.TextChanged, txtCodeGescom.TextChanged, txtCommentaireFinActivite.TextChanged

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Forces the password box binding to push its text to the view model on every text change,
        ' so the comparison in VerifierModifications sees the current password.
        Me.txtMotDePasse.UpdateLayout()
        Dim be As System.Windows.Data.BindingExpression = Me.txtMotDePasse.GetBindingExpression(TextBox.TextProperty)
        be.UpdateSource()

        VerifierModifications()

    End Sub

    ''' <summary>
    ''' The language, country and solution choices can change the other lists, so they are refreshed
    ''' before changes are checked.
    ''' </summary>
    Private Sub CboLangueSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboLangue.SelectionChanged, cboPays.SelectionChanged, cboSolution.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        viewModel.RafraichitListes()
        VerifierModifications()

    End Sub

    ''' <summary>
    ''' chkDesactif is also handled by ChkDesactifClick, so a click on it runs both handlers.
    ''' </summary>
    Private Sub ChkAdministrateurClick(sender As Object, e As RoutedEventArgs) Handles chkConnect.Click, chkAdministrateur.Click, chkVersionPremium.Click, chkVersionTest.Click, chkChercheur.Click, chkDesactif.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        VerifierModifications()

    End Sub

    Private Sub ChkDesactifClick(sender As Object, e As RoutedEventArgs) Handles chkDesactif.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Lets the view model update the activity state before changes are checked;
        ' AfficherTechnicien and AjouterTechnicien rely on this call too.
        viewModel.InitActivite()
        VerifierModifications()

    End Sub

    ''' <summary>
    ''' These checkbox handlers pass the clicked control on, so the list handler reads the row from
    ''' the control's DataContext instead of toggling the selected row.
    ''' </summary>
    Private Sub ChkRegionsClick(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ListeRegionsClick(sender)

    End Sub

    Private Sub ChkAteliersClick(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ListeAteliersClick(sender)

    End Sub

    Private Sub ChkModulesClick(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ListeModulesClick(sender)

    End Sub

    Private Sub ChkPresentationClick(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ListePresentationsClick(sender)

    End Sub


    Private Sub CboRegionSelectionChanged(sender As Object, e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ListeRegionsChanged()

    End Sub

    ''' <summary>
    ''' A double-click on empty space leaves SelectedItem Nothing, so the record is opened only when
    ''' a row is hit.
    ''' </summary>
    Private Sub LvTechnicienMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvTechnicien.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If IsNothing(lvTechnicien.SelectedItem) Then Exit Sub

        AfficherTechnicien(CType(lvTechnicien.SelectedItem, Technicien))
    End Sub

    Private Sub LvPaysKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvRegion.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' And and AndAlso have the same precedence and are evaluated left to right, so EstActive
        ' is read only when the first part is True, that is, when an item is selected. Space then
        ' toggles the selected row through the call with no sender.
        If e.Key = Key.Space And Not IsNothing(lvRegion.SelectedItem) _
            AndAlso lvRegion.SelectedItem.Etat.EstActive Then
            ListeRegionsClick()
        End If
    End Sub

    Private Sub LvPresentationKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvPresentation.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If e.Key = Key.Space And Not IsNothing(lvPresentation.SelectedItem) _
            AndAlso lvPresentation.SelectedItem.Etat.EstActive Then
            ListePresentationsClick()
        End If
    End Sub

    Private Sub LvAtelierKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvAtelier.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If e.Key = Key.Space And Not IsNothing(lvAtelier.SelectedItem) _
                 AndAlso lvAtelier.SelectedItem.Etat.EstActive Then
            ListeAteliersClick()
        End If
    End Sub

    ''' <summary>
    ''' Both checkboxes change which technicians are listed, so the list is reloaded.
    ''' </summary>
    Private Sub ChkAnciensClick(sender As Object, e As RoutedEventArgs) Handles chkAncienes.Click, chkSolutions.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        AfficherListeTechniciens()

    End Sub

    ' préparation de l'affichage
    Private Sub VerifierModifications()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

    ''' <summary>
    ''' Without a sender (keyboard path), the selected row's EstSelectionne flag is flipped here;
    ''' with a sender (click path), the flag is left as it is. Nothing happens if the list has no
    ''' source, or when the record is open in read-only consultation.
    ''' </summary>
    Private Sub ListeRegionsClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim codeRegion As Integer
        If IsNothing(Me.lvRegion.ItemsSource) Then Exit Sub
        If viewModel.EcranEnCours = EtatEcran.CONSULTATION_FICHE Then Exit Sub

        If IsNothing(sender) Then
            codeRegion = Me.lvRegion.SelectedItem.Code_Region
            Me.lvRegion.SelectedItem.Etat.EstSelectionne = Not Me.lvRegion.SelectedItem.Etat.EstSelectionne
        Else
            codeRegion = sender.DataContext.Code_Region
        End If
        viewModel.RafraichitListes()
        VerifierModifications()

    End Sub

    Private Sub ListeRegionsChanged()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        viewModel.RafraichitListes()

    End Sub

    ''' <summary>
    ''' Same pattern as ListeRegionsClick, without the consultation-state check.
    ''' </summary>
    Private Sub ListeAteliersClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim codeAtelier As Integer
        If IsNothing(Me.lvAtelier.ItemsSource) Then Exit Sub
        If IsNothing(sender) Then
            codeAtelier = Me.lvAtelier.SelectedItem.Code_Atelier
            Me.lvAtelier.SelectedItem.Etat.EstSelectionne = Not Me.lvAtelier.SelectedItem.Etat.EstSelectionne
        Else
            codeAtelier = sender.DataContext.Code_Atelier

        End If
        viewModel.RafraichitListes()
        VerifierModifications()

    End Sub

    ''' <summary>
    ''' Unlike the region, workshop and presentation handlers, this one does not refresh the view
    ''' model lists; it only re-checks for changes.
    ''' </summary>
    Private Sub ListeModulesClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim codeModule As Integer
        If IsNothing(Me.lvModules.ItemsSource) Then Exit Sub
        If IsNothing(sender) Then
            codeModule = Me.lvModules.SelectedItem.Code_module_regional
            Me.lvModules.SelectedItem.Etat.EstSelectionne = Not Me.lvModules.SelectedItem.Etat.EstSelectionne
        Else
            codeModule = sender.DataContext.Code_module_regional

        End If

        VerifierModifications()

    End Sub

    Private Sub ListePresentationsClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim codePresentation As Integer
        If IsNothing(Me.lvPresentation.ItemsSource) Then Exit Sub

        If IsNothing(sender) Then
            codePresentation = Me.lvPresentation.SelectedItem.Code_Presentation
            Me.lvPresentation.SelectedItem.Etat.EstSelectionne = Not Me.lvPresentation.SelectedItem.Etat.EstSelectionne
        Else
            codePresentation = sender.DataContext.Code_Presentation

        End If
        viewModel.RafraichitListes()
        VerifierModifications()

    End Sub

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Return viewModel.ModificationApportee()
    End Function

    ''' <summary>
    ''' After a successful save, the close logic runs with the band as sender, so in a record state
    ''' it returns to the list or closes the hosting window.
    ''' </summary>
    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If EnregistrerModifications() Then
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If

    End Sub

    Private Sub BtnAfficherFicheClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        AfficherTechnicien(lvTechnicien.SelectedItem)
    End Sub

    ''' <summary>
    ''' Returns False when the page must stay open. In list state, only the band's own close button
    ''' navigates to the empty page; any other sender just gets True. In record states, unsaved
    ''' changes trigger a Yes/No/Cancel prompt. Yes saves and then falls through to the common
    ''' closing. Cancel or a failed save returns False. No discards the changes and closes at once.
    ''' </summary>
    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Select Case viewModel.EcranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If
            Case EtatEcran.CONSULTATION_FICHE, EtatEcran.MODIFICATION, EtatEcran.AJOUT

                If ModificationApportee() Then
                    Dim Reponse As Integer
                    Reponse = MessageBox.Show(Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)

                    ' The MessageBoxResult is compared by its integer value, which equals
                    ' MsgBoxResult for Yes (6) and Cancel (2).
                    If Reponse = MsgBoxResult.Yes Then
                        If Not EnregistrerModifications() Then Return False

                    ElseIf Reponse = MsgBoxResult.Cancel Then
                        Return False

                    Else
                        If Not IsNothing(ParentPage) Then
                            ' Only these two parent types are asked to reload their technician
                            ' list; any other parent just has its window closed.
                            If TypeOf (ParentPage) Is ParamApplication Or TypeOf (ParentPage) Is ParamAppli2020 Then
                                ParentPage.ChargerListeTechnicien()
                            End If
                            ' With a parent set, Me.Parent must be a Window; the page is expected
                            ' to be hosted directly in a window.
                            Dim win As Window = Me.Parent
                            win.Close()
                            Return True

                        Else
                            AfficherListeTechniciens()
                            Return True

                        End If

                    End If
                End If

                ' fin de Modif
                If IsNothing(ParentPage) Then
                    AfficherListeTechniciens()
                    Return True

                Else
                    If TypeOf (ParentPage) Is ParamApplication Or TypeOf (ParentPage) Is ParamAppli2020 Then
                        ParentPage.ChargerListeTechnicien()
                    End If

                    Dim win As Window = Me.Parent
                    win.Close()
                    Return True

                End If

            Case Else

                Return True

        End Select

        Return True

    End Function

    Private Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        SupprimerElement()
    End Sub

    Private Sub BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        AfficherTechnicien(lvTechnicien.SelectedItem)
    End Sub

    Private Sub BtnAjouterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        AjouterTechnicien()
    End Sub

    ''' <summary>
    ''' Opens the e-mail panel prefilled with the technician's address and a translated message
    ''' containing the current password text.
    ''' </summary>
    Private Sub BtnEmailClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEmailClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ucBandeauButtonsMail.MiseAJourAffichageBoutonAction()
        grdEnvoieMail.Visibility = Windows.Visibility.Visible

        Dim desc As String = Traduire("Voici votre mot de passe technicien CALTALIN", False, False, "") & " : " + txtMotDePasse.Text
        Dim titre As String = Traduire("Votre mot de passe technicien CALTALIN", False, False, "")

        txtEmailDestinaire.Text = txtEmail.Text
        txtTitre.Text = titre
        txtCommentaire.Text = desc

    End Sub

    Private Sub BtnValiderMailClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtonsMail.BtnValiderClick
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        ' The panel is hidden whether the send succeeds or not; the confirmation appears only when
        ' EnvoieMessageParMail returns True.
        If Connexion.EnvoieMessageParMail(txtEmailDestinaire.Text, txtTitre.Text, txtCommentaire.Text, "", False, False) Then
            MsgBox(Traduire("Message envoyé", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        End If

        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        grdEnvoieMail.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub BtnFermerMailClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtonsMail.BtnFermerClick

        grdEnvoieMail.Visibility = Windows.Visibility.Collapsed
    End Sub

    ' gestion des actions de calculs
    Private Sub dgListeActionsCalcul_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles dgListeActionsCalcul.MouseDown
        VerifierModifications()
    End Sub

    Private Sub dgListeActionsCalcul_KeyUp(sender As Object, e As KeyEventArgs) Handles dgListeActionsCalcul.KeyUp
        VerifierModifications()
    End Sub

    Private Sub dgListeActionsCalcul_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgListeActionsCalcul.CellEditEnding
        VerifierModifications()
    End Sub

End Class
