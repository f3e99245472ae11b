' Code-behind for a WPF page that lists regions and opens a form to add, view or edit one, bound
' to a RegionViewModel that holds the current screen state, the region being edited and its lists.
' Actions from the ucBandeauButtons banner are handled here and passed to the view model. Every
' edit handler ends in VerifierModifications, which asks the view model whether anything changed
' and shows or hides the save button. The view model's EcranEnCours decides which buttons appear
' and what closing does. When Param_Usine hosts the page through Init, it opens straight into add
' mode, and closing it closes the containing window.
Imports System.Data.SqlServerCe
Public Class Param_Region

    ''' <summary>
    ''' Set only by Init. When it is set, closing the form from add or edit mode closes the hosting
    ''' window instead of going back to the list.
    ''' </summary>
    Private ParentPage As Param_Usine
    ''' <summary>
    ''' Declared WithEvents so that NavigationServiceNavigating receives Navigating. It is filled in
    ''' the Loaded handler and cleared once a navigation away has been accepted, which stops further
    ''' Navigating events reaching this page.
    ''' </summary>
    Private WithEvents navigation As System.Windows.Navigation.NavigationService

    ''' <summary>
    ''' Bound as the page's DataContext. It holds EcranEnCours, which the banner, the close logic
    ''' and the list click handlers all read.
    ''' </summary>
    Private ViewModel As New RegionViewModel
    ''' <summary>
    ''' Declared WithEvents so that clicks on checkbox columns it builds for dgListeActionsCalcul
    ''' reach FlexibleDGService_CheckBoxClick.
    ''' </summary>
    Private WithEvents FlexibleDGService As New FlexibleDataGridService

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        Call TraduireForm(Me)

        ucBandeauButtons.InitParametrage()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = ViewModel
        Call AfficherListeRegions()
        Call MiseAJourAffichageBoutonAction()

        ' Both archiving detail grids start hidden. The Checked/Unchecked handlers below reveal
        ' them when the bound checkboxes become checked.
        grdArchivageAutomatique.Visibility = Visibility.Collapsed
        grdArchivageAutomatiqueRation.Visibility = Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Entry point used by Param_Usine. It records the parent page and opens the add form by
    ''' calling the add button's handler directly, so a hosted page always starts in AJOUT mode.
    ''' </summary>
    Public Sub Init(ByVal page As Param_Usine)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ParentPage = page

        Call BtnAjouterClick(ucBandeauButtons.btnAjouterProduit, New RoutedEventArgs())

    End Sub

#Region "Navigation entre pages"

    ''' <summary>
    ''' Resets the view model to CONSULTATION_LISTE, refreshes the banner, then reloads the regions
    ''' from the view model.
    ''' </summary>
    Public Sub AfficherListeRegions()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Raz de l'affichage
        Call AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        Call MiseAJourAffichageBoutonAction()

        ' Affichage de la liste
        Call ViewModel.AfficherListeRegions()

    End Sub

    ''' <summary>
    ''' Passes the current screen state and the list's selected index to the banner, which is -1
    ''' when nothing is selected. In list state it then shows the archiving button to
    ''' administrators, developers or nation managers. In every other state it leaves that button as
    ''' the banner set it.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Menu du bas
        Call ucBandeauButtons.MiseAJourAffichageBoutonAction(ViewModel.EcranEnCours, Me.lvRegion.SelectedIndex, Location.MONDIAL)

        Select Case ViewModel.EcranEnCours

            Case EtatEcran.CONSULTATION_LISTE

                If ADMINISTRATEUR Or DEVELOPPEUR Or EST_RESPONSABLE_NATION Then
                    ucBandeauButtons.btnArchivageAutomatique.Visibility = Visibility.Visible
                End If

        End Select

    End Sub

    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call ViewModel.AfficherEcran(newEcran)
        Call MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' Reuses the close logic as a guard on leaving the page. A False result (the user chose
    ''' Cancel, or saving failed) cancels the navigation. Because sender is Me and not the close
    ''' button, the list state returns True without starting a second navigation.
    ''' </summary>
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If Not BtnFermerClick(Me, New RoutedEventArgs()) Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If

    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The page's NavigationService is captured at Loaded time rather than in the constructor,
        ' because it is only available once the page is hosted.
        navigation = Me.NavigationService

    End Sub

#End Region

    ''' <summary>
    ''' The view model has to open the region before the columns are rebuilt, because the new
    ''' columns bind by index into the region's ListeActionsCalcul.
    ''' </summary>
    Public Sub AfficherRegion(ByVal regionAffichee As Region)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Affichage des données
        Call ViewModel.OuvrirRegion(regionAffichee)

        ' Hydratation du DataGrid des actions de calcul
        Call InitListeActionsCalculs()

        ' Mise à jour du bandeau des boutons
        Call MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' Same sequence as AfficherRegion, but starts a new region in the view model and puts focus on
    ''' the name box.
    ''' </summary>
    Public Sub AjouterRegion()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Affichage de l'écran d'ajout de région
        Call ViewModel.AjouterRegion()

        ' Hydratation du DataGrid des actions de calcul
        Call InitListeActionsCalculs()

        ' Placement du focus sur le nom de l'élément
        Call txtNom.Focus()

        ' Mise à jour du bandeau des boutons
        Call MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' Rebuilds the dynamic columns of the actions grid. Column 0 is kept and every other column is
    ''' removed by deleting index 1 repeatedly. With 4 columns the loop runs for i = 1 to 3 and
    ''' leaves only column 0. With one column the loop does not run.
    ''' </summary>
    Private Sub InitListeActionsCalculs()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Suppression de toutes les colonnes variables
        For i As Integer = 1 To Me.dgListeActionsCalcul.Columns.Count - 1
            Call Me.dgListeActionsCalcul.Columns.RemoveAt(1)
        Next

        ' Ajout des colonnes récupérées dynamiquement
        Dim Inc As Integer = 0

        ' Actions are added in Code_action_calcul order, and column Inc binds to
        ' ListeActionsCalcul[Inc]. The view model's list therefore has to be in the same order, or
        ' a header would sit over another action's checkbox.
        For Each actionCalc As ActionCalcul In CType(ActionCalculViewModel.GetListeElements(), List(Of ActionCalcul)).OrderBy(Function(x) x.Code_action_calcul)

            ' Each column's header is the translated name for the action code. The checkbox binds
            ' to Etat.EstSelectionne and the column's visibility to Etat.Visible of the element at
            ' the same index.
            Me.dgListeActionsCalcul.Columns.Add(FlexibleDGService.CreerColumn(RenvoieNom(CStr(actionCalc.Code_action_calcul), "ACTION_CALCUL", "", "", "", False, True, False, ""), "ListeActionsCalcul[" & CStr(Inc) & "].Etat.EstSelectionne", False, True, "ListeActionsCalcul[" & CStr(Inc) & "].Etat.Visible"))

            Inc = Inc + 1

        Next

    End Sub

    ''' <summary>
    ''' Returns the view model's save result. On success the save button is hidden. On failure it
    ''' stays visible and False is returned, which the close logic uses to keep the form open.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If ViewModel.EnregistrerElement Then
            Call ucBandeauButtons.CacherBtnEnregistrer()
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds a confirmation text before deleting. One selected region shows its name. Otherwise a
    ''' plural question is followed by each name on its own line. With nothing selected, the plural
    ''' question is shown with no names.
    ''' </summary>
    Public Sub SupprimerElement()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim msgBoxContenu As String

        If lvRegion.SelectedItems.Count = 1 Then
            msgBoxContenu = Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbCrLf & vbCrLf & DirectCast(lvRegion.SelectedItem, Region).Nom
        Else
            msgBoxContenu = Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbCrLf & vbCrLf
            ' Aggregate starts from the question and appends each name followed by CRLF. Selecting
            ' A then B gives the question, a blank line, then "A" and "B" on separate lines.
            msgBoxContenu = (From item As Region In lvRegion.SelectedItems Select item).Aggregate(msgBoxContenu, Function(current, item) current & item.Nom & vbCrLf)
        End If

        If MsgBox(msgBoxContenu, vbQuestion + vbYesNo, Nothing) = vbYes Then

            ' The selection is copied into a list before deletion, since the refresh that follows
            ' reloads the list view.
            Dim listeRegions As List(Of Region) = (From item As Region In lvRegion.SelectedItems Select item).ToList

            Call ViewModel.SupprimerElement(listeRegions)

            ' Rafraichissement de la liste
            Call AfficherListeRegions()

        End If

    End Sub

    Private Sub LvRegionSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvRegion.SelectionChanged

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' All text fields of the form share this handler, so each keystroke re-evaluates whether the
    ''' save button is shown.
    ''' </summary>
    Private Sub TxtNomTextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtDureeUtilisation.TextChanged, txtDureeModification.TextChanged, txtDureeCreationRation.TextChanged, txtDureeUtilisationRation.TextChanged, txtCodeGescom.TextChanged

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call VerifierModifications()

    End Sub

    Private Sub CboResponsableSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboResponsable.SelectionChanged

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call VerifierModifications()

    End Sub


    Private Sub LvRegionMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvRegion.MouseDoubleClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' A double-click that leaves nothing selected does nothing.
        If IsNothing(lvRegion.SelectedItem) Then Exit Sub
        Call AfficherRegion(DirectCast(lvRegion.SelectedItem, Region))

    End Sub

    ''' <summary>
    ''' Passes the clicked checkbox as sender, so ListePaysClick reads the country from its
    ''' DataContext and does not toggle the flag itself.
    ''' </summary>
    Private Sub ChkPaysClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call ListePaysClick(sender)

    End Sub

    Private Sub LvPaysKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvPays.KeyUp

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Space toggles the selected country only if it is active. SelectedItem is accessed
        ' late-bound, and the AndAlso skips reading Etat when there is no selection.
        If e.Key = System.Windows.Input.Key.Space And Not IsNothing(Me.lvPays.SelectedItem) AndAlso Me.lvPays.SelectedItem.Etat.EstActive Then
            Call ListePaysClick()
        End If

    End Sub

    ''' <summary>
    ''' These checkboxes only affect the save button. Their values reach the view model through
    ''' bindings.
    ''' </summary>
    Private Sub ChkMajAutomatiqueClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkMAJAutomatique.Click, chkProjetData.Click, chkOrigineProduitRequise.Click, chkDesactif.Click

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call VerifierModifications()

    End Sub

    ''' <summary>
    ''' Visibility of the matching grid is handled by ChkArchivageAutomatiqueChecked. This handler
    ''' only re-checks for changes.
    ''' </summary>
    Private Sub ChkArchivageAutomatiqueClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkArchivageAutomatique.Click

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call VerifierModifications()

    End Sub


    Private Sub ChkArchivageAutomatiqueRationClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkArchivageAutomatiqueRation.Click

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' IsChecked is a nullable Boolean, so an indeterminate state collapses the grid just like
        ' unchecked.
        If Me.chkArchivageAutomatiqueRation.IsChecked Then
            grdArchivageAutomatiqueRation.Visibility = Visibility.Visible
        Else
            grdArchivageAutomatiqueRation.Visibility = Visibility.Collapsed
        End If

        Call VerifierModifications()

    End Sub

    ''' <summary>
    ''' Checked and Unchecked also fire when a binding sets the value, so the grid follows the value
    ''' loaded with a region and not only user clicks.
    ''' </summary>
    Private Sub ChkArchivageAutomatiqueChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkArchivageAutomatique.Checked, chkArchivageAutomatique.Unchecked

        If Me.chkArchivageAutomatique.IsChecked Then
            grdArchivageAutomatique.Visibility = Visibility.Visible
        Else
            grdArchivageAutomatique.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub ChkArchivageAutomatiqueRationChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkArchivageAutomatiqueRation.Checked, chkArchivageAutomatiqueRation.Unchecked

        If Me.chkArchivageAutomatiqueRation.IsChecked Then
            grdArchivageAutomatiqueRation.Visibility = Visibility.Visible
        Else
            grdArchivageAutomatiqueRation.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub ChkAteliersClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call ListeAteliersClick(sender)

    End Sub

    Private Sub ChkModulesClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call ListeModulesClick(sender)

    End Sub

    Private Sub ChkPresentationClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call ListePresentationClick(sender)

    End Sub

    ''' <summary>
    ''' Raised by checkbox columns built in InitListeActionsCalculs.
    ''' </summary>
    Private Sub FlexibleDGService_CheckBoxClick() Handles FlexibleDGService.CheckBoxClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call VerifierModifications()

    End Sub

    Private Function ModificationApportee() As Boolean

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Return ViewModel.ModificationApportee()

    End Function

    ''' <summary>
    ''' Shared by the mouse and keyboard paths. It does nothing when the list has no items source or
    ''' the form is in read-only CONSULTATION_FICHE mode. With no sender (Space key) it flips
    ''' EstSelectionne on the selected country. With a sender, the flag is left to the clicked
    ''' checkbox.
    ''' </summary>
    Private Sub ListePaysClick(Optional ByVal sender As Object = Nothing)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim code_Pays As Integer

        Dim listePays As IEnumerable = Me.lvPays.ItemsSource

        If IsNothing(listePays) Then Exit Sub

        ' Pas de réponse de la page sur clik si en mode consultation fiche
        If ViewModel.EcranEnCours = EtatEcran.CONSULTATION_FICHE Then Exit Sub

        If IsNothing(sender) Then
            code_Pays = Me.lvPays.SelectedItem.Code_Pays
            Me.lvPays.SelectedItem.Etat.EstSelectionne = Not Me.lvPays.SelectedItem.Etat.EstSelectionne
        Else
            code_Pays = sender.DataContext.Code_Pays
        End If

        Call VerifierModifications()

    End Sub

    ''' <summary>
    ''' The only place that shows or hides the save button after an edit, based on the view model's
    ''' change check.
    ''' </summary>
    Public Sub VerifierModifications()

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If ModificationApportee() Then
            Call ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Call ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub

    ''' <summary>
    ''' Same pattern as ListePaysClick. In addition, RafraichitListes runs after the toggle, so any
    ''' refresh it does sees the new workshop selection.
    ''' </summary>
    Private Sub ListeAteliersClick(Optional ByVal sender As Object = Nothing)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim codeAtelier As Integer

        Dim listeAteliers As IEnumerable = Me.lvAtelier.ItemsSource

        If IsNothing(listeAteliers) Then Exit Sub

        ' Pas de réponse de la page sur clik si en mode consultation fiche
        If ViewModel.EcranEnCours = EtatEcran.CONSULTATION_FICHE Then Exit Sub

        If IsNothing(sender) Then
            codeAtelier = Me.lvAtelier.SelectedItem.Code_Atelier
            Me.lvAtelier.SelectedItem.Etat.EstSelectionne = Not Me.lvAtelier.SelectedItem.Etat.EstSelectionne
        Else
            codeAtelier = sender.DataContext.Code_Atelier
        End If

        ' Mise à jour graphique à chaque modification de la liste ateliers
        Call ViewModel.RafraichitListes()

        ' Vérification de l'apparition du bouton "Enregistrer"
        Call VerifierModifications()

    End Sub

    ''' <summary>
    ''' Same flow as ListeAteliersClick, applied to presentations and their code_presentation.
    ''' </summary>
    Private Sub ListePresentationClick(Optional ByVal sender As Object = Nothing)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim codeAtelier As Integer

        Dim listePresentation As IEnumerable = Me.lvPresentation.ItemsSource

        If IsNothing(listePresentation) Then Exit Sub

        ' Pas de réponse de la page sur clik si en mode consultation fiche
        If ViewModel.EcranEnCours = EtatEcran.CONSULTATION_FICHE Then Exit Sub

        If IsNothing(sender) Then
            codeAtelier = Me.lvPresentation.SelectedItem.code_presentation
            Me.lvPresentation.SelectedItem.Etat.EstSelectionne = Not Me.lvPresentation.SelectedItem.Etat.EstSelectionne
        Else
            codeAtelier = sender.DataContext.code_presentation
        End If

        ' Mise à jour graphique à chaque modification de la liste présentations
        Call ViewModel.RafraichitListes()

        ' Vérification de l'apparition du bouton "Enregistrer"
        Call VerifierModifications()

    End Sub

    ''' <summary>
    ''' Unlike the workshop and presentation handlers, ValiderAffichageModules runs before the
    ''' toggle. On the keyboard path it therefore sees the module state from before the flip.
    ''' </summary>
    Private Sub ListeModulesClick(Optional ByVal sender As Object = Nothing)

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim codeModuleRegional As Integer

        Dim listeModulesRegionaux As IEnumerable = Me.lvModules.ItemsSource

        If IsNothing(listeModulesRegionaux) Then Exit Sub

        ' Pas de réponse de la page sur clik si en mode consultation fiche
        If ViewModel.EcranEnCours = EtatEcran.CONSULTATION_FICHE Then Exit Sub

        ' Gestion de l'affichage uniquement si 1 module actif
        Call ViewModel.ValiderAffichageModules()

        If IsNothing(sender) Then
            codeModuleRegional = Me.lvModules.SelectedItem.Code_module_regional
            Me.lvModules.SelectedItem.Etat.EstSelectionne = Not Me.lvModules.SelectedItem.Etat.EstSelectionne
        Else
            codeModuleRegional = sender.DataContext.Code_module_regional
        End If

        ' Vérification de l'apparition du bouton "Enregistrer"
        Call VerifierModifications()

    End Sub

#Region "Gestion des boutons"

    ''' <summary>
    ''' After a successful save, runs the close logic as if the close button were pressed. A failed
    ''' save leaves the form open.
    ''' </summary>
    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If EnregistrerModifications() Then
            Call BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs())
        End If

    End Sub

    Private Sub BtnAfficherFicheClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call AfficherRegion(CType(lvRegion.SelectedItem, Region))

    End Sub

    ''' <summary>
    ''' The global publication flag chooses between two archiving pages. Both receive this page
    ''' through Init before navigation.
    ''' </summary>
    Private Sub BtnArchivageAutomatiqueClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnArchivageAutomatiqueClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        If PUBLICATION_CDC_EVREMEX Then
            Dim page As New Param_Archivage_Automatique2019
            Call page.Init(Me)
            Me.NavigationService.Navigate(page)
        Else
            Dim page As New Param_Archivage_Automatique
            Call page.Init(Me)
            Me.NavigationService.Navigate(page)
        End If

    End Sub

    ''' <summary>
    ''' Returns whether leaving the current screen is allowed. Fiche view goes back to the list.
    ''' List view navigates to the empty page only when called from the close button. Add and edit
    ''' modes with changes ask Yes/No/Cancel: Yes saves (False if saving fails), Cancel returns
    ''' False, and No discards the changes.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Select Case ViewModel.EcranEnCours

            Case EtatEcran.CONSULTATION_FICHE

                Call AfficherListeRegions()

                Return True

            Case EtatEcran.CONSULTATION_LISTE

                ' The Navigating handler passes Me here. Only the banner's close button triggers
                ' the navigation to the empty page.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If

            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT

                If ModificationApportee() Then

                    Dim resultMsgBox As Integer = MessageBox.Show(Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)

                    Select Case CType(resultMsgBox, MessageBoxResult)

                        Case MessageBoxResult.Yes

                            If Not EnregistrerModifications() Then
                                Return False
                            End If

                        Case MessageBoxResult.Cancel

                            Return False

                        Case Else

                            ' Discarding changes on a hosted page closes the window without asking
                            ' the parent to reload its regions.
                            If Not IsNothing(ParentPage) Then
                                ' Me.Parent is converted to Window, which requires a hosted page
                                ' to sit directly in a Window.
                                Dim parentWindow As Window = Me.Parent

                                Call parentWindow.Close()

                                Return True
                            End If

                            ' Chargement de la liste
                            Call AfficherListeRegions()

                            Return True

                    End Select

                End If

                ' Reached with no changes or after a successful save. A hosted page first makes
                ' Param_Usine reload its regions and then closes its window.
                If IsNothing(ParentPage) Then
                    ' Chargement de la liste
                    Call AfficherListeRegions()
                    Return True
                Else
                    ParentPage.ChargerListeRegions()

                    Dim parentWindow As Window = Me.Parent

                    Call parentWindow.Close()

                End If

        End Select

        Return True

    End Function

    Private Sub BtnSupprimerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call SupprimerElement()

    End Sub

    Private Sub BtnModifierClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call AfficherRegion(CType(lvRegion.SelectedItem, Region))

    End Sub

    Private Sub BtnAjouterClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call AjouterRegion()

    End Sub

#End Region

    ''' <summary>
    ''' Reloads the region list through the view model without changing the screen state or the
    ''' banner.
    ''' </summary>
    Private Sub ChkObsoleteClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkObsolete.Click

        Call EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Call ViewModel.AfficherListeRegions()

    End Sub

End Class
