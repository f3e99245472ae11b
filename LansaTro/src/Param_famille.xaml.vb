' WPF page for managing families. It shows either a list of families or a single family's sheet,
' which can be read-only, in add mode or in edit mode. The field _ecranEnCours holds the current
' screen state. That state decides which grid is visible, which banner buttons appear, whether
' edits count as changes, and how closing behaves. Each banner-button handler asks
' FamilleViewModel to open, create, save or delete a family, then switches state through
' AfficherEcran. When opened from a Param_Espece page through Init, the page starts in add mode,
' and on exit it refreshes that page's family list and closes its hosting window. Leaving by
' navigation runs the same close logic through the navigation service captured on Loaded.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Navigation
Imports WinSCP
Imports Ionic.Zip
Imports System.Reflection


#End Region 'Imports

Public Class Param_famille
#Region "Attributes"
    ''' <summary>
    ''' Current screen state. It is changed through AfficherEcran, except after a successful add,
    ''' where EnregistrerModifications sets it to MODIFICATION directly.
    ''' </summary>
    Dim _ecranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Set only by Init. When not Nothing, closing refreshes this page's family list and closes the
    ''' Window that hosts this control instead of returning to the list.
    ''' </summary>
    Dim _parentPage As Param_Espece
    ''' <summary>
    ''' Declared WithEvents so its Navigating event reaches the handler below. Setting it to Nothing
    ''' detaches that handler, so an approved navigation is not intercepted twice.
    ''' </summary>
    Private WithEvents navigation As NavigationService
    ''' <summary>
    ''' Instance used to create, open, save, compare and delete the edited family, while the list
    ''' itself comes from the shared GetListeElements.
    ''' </summary>
    Dim ViewModel As New FamilleViewModel
#End Region 'Attributes


#Region "Init"
    Public Sub New()
        InitializeComponent()
        traduireForm(Me)
        ucBandeauButtons.InitParametrage()
        ' The list state is set before the list is loaded, so the page always opens on the list
        ' grid.
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
    End Sub 'New


    ''' <summary>
    ''' Entry point when hosted for a Param_Espece page: it stores the caller and goes straight into
    ''' add mode by invoking the add handler with the banner as sender.
    ''' </summary>
    Public Sub Init(ByVal page As Param_Espece)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        _parentPage = page
        BtnAjouterClick(ucBandeauButtons, New RoutedEventArgs)
    End Sub
#End Region 'Init

#Region "Méthodes privées"

    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        lvFamille.ItemsSource = FamilleViewModel.GetListeElements()
    End Sub

    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        txtNom.IsEnabled = boolAction
    End Sub

    ''' <summary>
    ''' Returns False only when the view model refuses the add or the update, leaving the state
    ''' unchanged. In any other state nothing is saved, but the list is still reloaded and True is
    ''' returned.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Select Case _ecranEnCours
            Case Declarations.EtatEcran.AJOUT
                If ViewModel.AjouterElement Then
                    ' After a successful add the state becomes MODIFICATION, so a second save
                    ' updates the same record instead of adding it again.
                    _ecranEnCours = Declarations.EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If

            Case Declarations.EtatEcran.MODIFICATION
                If ViewModel.ModifierElement Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
        End Select

        ' Reloaded so a new or renamed family appears in the list.
        ChargerListeElement()

        Return True
    End Function
#End Region 'Méthodes privées


#Region "Methodes Public"

#End Region ' Methodes Public

#Region "Events"
#Region "Affichage Evènements UI"
    Private Sub LvFamilleSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles lvFamille.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        MiseAJourAffichageBoutonAction()
    End Sub


    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' On a successful save the close logic runs in MODIFICATION state, which returns to the
        ' list or, with a parent page, refreshes it and closes the window.
        If EnregistrerModifications() Then
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Affiche la fiche de la famille sélectionnée dans la liste
    ''' </summary>
    Private Sub BtnAfficherFicheClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        ActiverSaisie(False)
        MiseAJourAffichageBoutonAction()
        Me.DataContext = ViewModel.OpenFamille(lvFamille.SelectedItem)
        ' The required-field asterisk is hidden because the sheet is read-only here.
        lblasterisqueNom.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Returns whether leaving the current screen is allowed; the Navigating handler cancels
    ''' navigation when it gets False. Example: in AJOUT with unsaved changes, Cancel returns False,
    ''' and Yes followed by a failed save also returns False. No discards the changes: it closes the
    ''' window when hosted by a parent page, otherwise it shows the list and clears DataContext.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Select Case _ecranEnCours
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                ' Only the banner's own close button navigates to the empty page; any other
                ' sender, such as the page itself from the Navigating handler, just gets True so
                ' the pending navigation proceeds.
                If (sender.Equals(ucBandeauButtons.btnFermer)) Then
                    NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If
            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
                If ModificationApportee() Then
                    Dim strMessage As String = traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, "")
                    Select Case MessageBox.Show(strMessage, Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                        Case MessageBoxResult.Yes
                            If Not EnregistrerModifications Then
                                Return False
                            End If
                        Case MessageBoxResult.Cancel
                            Return False
                        Case Else
                            If Not IsNothing(_parentPage) Then
                                Dim sansSuppressionContexte As Boolean = True
                                CType(Me.Parent, Window).Close()
                                Return True
                            Else
                                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                                Me.DataContext = Nothing
                                Return True
                            End If
                    End Select
                End If

                ' Reached when there were no changes or they were saved successfully.
                If IsNothing(_parentPage) Then
                    AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                Else
                    _parentPage.ChargerListeFamille()
                    CType(Me.Parent, Window).Close()
                End If
                Return True
        End Select

        ' CONSULTATION_FICHE ends here, after switching back to the list.
        Return True
    End Function

    'Supprime l'objet sélectionné dans la liste
    Private Sub BtnSupprimerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim strMessage As String
        ' The prompt names the one selected family. Otherwise the else branch runs, which also
        ' covers an empty selection.
        If (lvFamille.SelectedItems.Count = 1) Then
            strMessage = traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbNewLine & vbNewLine & CType(lvFamille.SelectedItem, Famille).Nom
        Else
            strMessage = traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbNewLine & vbNewLine
            ' Aggregate starts from the prompt and appends each selected name followed by a
            ' newline. Example: selecting A and B gives the prompt, a blank line, then A and B on
            ' separate lines.
            strMessage = CType(lvFamille.SelectedItems, IEnumerable).Cast(Of Famille).Aggregate(strMessage, Function(ByVal current, ByVal item) current & item.Nom & vbNewLine)
        End If

        If FunctionsApplication.MsgBox(strMessage, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
            ViewModel.SupprimerElement(lvFamille.SelectedItems, False)
            ' Leaving the edit screen after deleting prevents a deleted record from staying on
            ' screen; DataContext is cleared for the same reason.
            If _ecranEnCours = Declarations.EtatEcran.MODIFICATION Then
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
            End If
            ChargerListeElement()
            Me.DataContext = Nothing
        End If
    End Sub

    Private Sub BtnModifierClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Loads the selected family into the bound fields, then enables input and focuses the name
        ' box.
        Me.DataContext = ViewModel.OpenFamille(lvFamille.SelectedItem)
        AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
    End Sub

    'Affiche le formulaire pour l'ajout d'une famille
    Private Sub BtnAjouterClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Binds a new, empty family so the fiche fields start blank for input.
        Me.DataContext = ViewModel.CreateNewFamille
        AfficherEcran(Declarations.EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
    End Sub

    'Met à jour l'affichage des boutons Action à l'écran
    Private Sub TxtNomTextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Re-evaluated on every keystroke, so the save button follows the current comparison made
        ' by the view model.
        If (ModificationApportee()) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Consultation states never report changes, so closing from them skips the save prompt.
        If (_ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Or _ecranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE) Then
            Return False
        Else
            Return ViewModel.ModificationApportee()
        End If
    End Function

    'Met à jour l'affichage des boutons d'actions à l'écran
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' SelectedIndex is -1 when nothing is selected, which the banner receives together with
        ' the state and a fixed MONDIAL location.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_ecranEnCours, lvFamille.SelectedIndex, Declarations.Location.MONDIAL)
    End Sub


    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The state is stored first so the closing button update sees the new value. The three
        ' fiche states share the same grid layout and differ only in their title.
        _ecranEnCours = newEcran
        Select Case _ecranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = traduire("Gestion des familles", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Collapsed
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = traduire("Fiche famille", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case Declarations.EtatEcran.MODIFICATION
                txtbTitre.Text = traduire("Modification famille", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case Declarations.EtatEcran.AJOUT
                txtbTitre.Text = traduire("Ajout famille", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select
        MiseAJourAffichageBoutonAction()
    End Sub


    Private Sub LvFamilleMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvFamille.MouseDoubleClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Double-clicking empty space does nothing. Administrators open the edit form; other users
        ' get the read-only sheet.
        If IsNothing(lvFamille.SelectedItem) Then Return
        If Declarations.ADMINISTRATEUR Then
            BtnModifierClick(sender, New RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If
    End Sub
#End Region 'Affichage Evènements UI

#Region "Evènements stables"

    'Verifie si des modifications ont été  apportées et propose de les enregistrer avant de fermer
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The page itself is passed as sender, so in list state the close logic never starts
        ' another navigation of its own.
        If Not BtnFermerClick(Me, New System.Windows.RoutedEventArgs) Then
            e.Cancel = True
        Else
            Me.navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Captured at Loaded, when the page is attached to its navigation host, so its Navigating
        ' event can be handled.
        Me.navigation = Me.NavigationService
    End Sub

#End Region 'Evènements stables
#End Region 'Events

End Class 'Param_famille
