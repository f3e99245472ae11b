' Manages product categories in one page that switches between a list, a read-only sheet and an
' edit form for modifying or adding. The current screen state in _ecranEnCours decides which grid
' and title show, which view-model call saves, and how closing behaves. Edits are bound through
' DataContext to an element from CategorieViewModel, and each input handler asks
' ModificationApportee whether to show or hide the save button. BtnFermerClick is the common exit:
' it prompts on unsaved changes and returns False to keep the user in place, which also cancels
' page navigation. When the page is opened through Init or InitSousWindow, leaving the form closes
' the hosting window instead of returning to the list.
Imports System.Reflection
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Navigation

Public Class Param_Categorie_Produit

#Region "Chaine de traduction"
    'lDico, tbtitre, "Gestion des catégories de produits"
    'lDico, tbtitre, "Fiche catégorie"
    'lDico, tbtitre, "Modification catégorie de produit"
    'lDico, tbtitre, "Ajout catégorie de produit"
#End Region

    ''' <summary>
    ''' Current screen state; read by the save, close and change-detection logic, so it must be
    ''' updated before those run.
    ''' </summary>
    Dim _ecranEnCours As EtatEcran

    ''' <summary>
    ''' When not Nothing, leaving the edit form casts Me.Parent to Window and closes it, so in that
    ''' case the page must be hosted directly in a Window.
    ''' </summary>
    Dim ParentPage As Object

    ''' <summary>
    ''' Declared WithEvents so that assigning it hooks Navigating, and setting it to Nothing unhooks
    ''' it.
    ''' </summary>
    Private WithEvents navigation As NavigationService

    Private ViewModel As New CategorieViewModel

    ''' <summary>
    ''' Starts in list mode with the three lists loaded; edit controls stay bound to nothing until a
    ''' button sets DataContext.
    ''' </summary>
    Sub New()
        InitializeComponent()
        TraduireForm(Me)
        ucBandeauButtons.InitParametrage()
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
        ChargerListeTypeCategorie()
        ChargerListeIngestibilite()
    End Sub

    ''' <summary>
    ''' Called from the product page: records it as parent and jumps straight into add mode by
    ''' simulating the add click.
    ''' </summary>
    Public Sub Init(ByVal page As Param_Produit)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ParentPage = page
        BtnAjouterClick(ucBandeauButtons, New Windows.RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Opened from the product sheet in its own window: starts in add mode as Init does, and the
    ''' set ParentPage makes leaving close that window.
    ''' </summary>
    Public Sub InitSousWindow()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ParentPage = Me
        BtnAjouterClick(ucBandeauButtons, New Windows.RoutedEventArgs)
    End Sub

    Private Sub ChargerListeElement()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Called on the type, not on the ViewModel field, so the list does not depend on the
            ' element being edited.
            lvCategorie.ItemsSource = CategorieViewModel.GetListeElements(False)
        Catch ex As Exception
            ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Only the name and type inputs are toggled; the check boxes and the ingestibility combo are
    ''' handled elsewhere.
    ''' </summary>
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        txtNom.IsEnabled = boolAction
        cboTypeCategorie.IsEnabled = boolAction
    End Sub

    Public Sub ChargerListeTypeCategorie()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            ' Clearing first forces the combo to rebind even when the view model hands back the
            ' same collection instance.
            cboTypeCategorie.ItemsSource = Nothing
            cboTypeCategorie.ItemsSource = ViewModel.ChargerListeTypeCategorie
        Catch ex As Exception
            ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when the view-model save fails, leaving the form open and the list not
    ''' reloaded; in list or sheet state nothing is saved and True is returned.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Select Case _ecranEnCours
            Case EtatEcran.MODIFICATION
                If ViewModel.ModifierElement() Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
            Case EtatEcran.AJOUT
                If ViewModel.AjouterElement() Then
                    ' After a successful add the form switches to modification, so a second save
                    ' updates the new record instead of inserting it again.
                    _ecranEnCours = EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
        End Select

        ChargerListeElement()
        Return True
    End Function

#Region "Click Boutons pied de page"

    Private Sub LvCategorieSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvCategorie.SelectionChanged
        EcritFunctionName(MethodBase.GetCurrentMethod)
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' A successful save then runs the close logic, which returns to the list or closes the
        ' hosting window.
        If EnregistrerModifications() Then BtnFermerClick(ucBandeauButtons, New Windows.RoutedEventArgs)
    End Sub

    Private Sub BtnAfficherFicheClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Read-only view: inputs disabled and the required-field asterisks hidden.
        AfficherEcran(EtatEcran.CONSULTATION_FICHE)
        ActiverSaisie(False)
        MiseAJourAffichageBoutonAction()
        DataContext = ViewModel.OpenElement(lvCategorie.SelectedItem)
        lblasterisqueNom.Visibility = Windows.Visibility.Collapsed
        lblasterisqueTypeCategorie.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Returns False to mean "stay here"; the Navigating handler relies on this to cancel
    ''' navigation.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Select Case _ecranEnCours
            Case EtatEcran.CONSULTATION_FICHE
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True
            Case EtatEcran.CONSULTATION_LISTE
                ' Only the real close button leaves the page; any other sender, such as the
                ' Navigating handler passing Me, just gets True so the navigation already under
                ' way proceeds.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If
            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT
                If ModificationApportee() Then
                    ' OkCancel (1) Or AbortRetryIgnore (2) gives 3, the YesNoCancel style, so the
                    ' answer is Yes, No or Cancel.
                    Dim result = MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées  ", False, False, ""), MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, Nothing)
                    If result = MsgBoxResult.Yes Then
                        If Not EnregistrerModifications() Then Return False
                    ElseIf result = MsgBoxResult.Cancel Then
                        Return False
                    Else
                        ' Answer No: changes are discarded, closing the hosting window or
                        ' returning to the list with the bound element cleared.
                        If Not IsNothing(ParentPage) Then
                            Dim page = DirectCast(Me.Parent, Window)
                            page.Close()
                            Return True
                        End If
                        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                        DataContext = Nothing
                        Return True
                    End If
                End If
                ' Reached with no pending changes or after a successful save; here DataContext is
                ' left as it was.
                If IsNothing(ParentPage) Then
                    AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                    Return True
                Else
                    Dim page = DirectCast(Me.Parent, Window)
                    page.Close()
                    Return True
                End If
        End Select

        Return True
    End Function

    Private Sub BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' IngestibiliteClick runs before AfficherEcran, while the state is still the previous one;
        ' coming from the list, ModificationApportee is then False, so the save button starts
        ' hidden.
        DataContext = ViewModel.OpenElement(lvCategorie.SelectedItem)
        IngestibiliteClick()
        AfficherEcran(EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueTypeCategorie.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub BtnAjouterClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Same sequence as editing, but bound to a fresh element from the view model.
        DataContext = ViewModel.CreateNewElement
        IngestibiliteClick()
        AfficherEcran(EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueTypeCategorie.Visibility = Windows.Visibility.Visible
    End Sub

#End Region

    ''' <summary>
    ''' Also wired to txtNbDecimales, so either text box refreshes the save button.
    ''' </summary>
    Private Sub TxtNomTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtNbDecimales.TextChanged
        EcritFunctionName(MethodBase.GetCurrentMethod)
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub CboTypeCategorieSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTypeCategorie.SelectionChanged
        EcritFunctionName(MethodBase.GetCurrentMethod)
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Function ModificationApportee() As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Consultation states never report changes; otherwise the view model compares the bound
        ' element.
        If _ecranEnCours = EtatEcran.CONSULTATION_LISTE Or _ecranEnCours = EtatEcran.CONSULTATION_FICHE Then Return False
        Return ViewModel.ModificationApportee()
    End Function

    Private Sub MiseAJourAffichageBoutonAction()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' SelectedIndex is -1 when nothing is selected, which the button band receives as is.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_ecranEnCours, lvCategorie.SelectedIndex, Location.MONDIAL)
    End Sub

    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The state is set before the button refresh below so that the band reflects the new
        ' screen.
        _ecranEnCours = newEcran
        Select Case _ecranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = Traduire("Gestion des catégories de produits", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Collapsed
            Case EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = Traduire("Fiche catégorie", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.MODIFICATION
                txtbTitre.Text = Traduire("Modification catégorie de produit", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.AJOUT
                txtbTitre.Text = Traduire("Ajout catégorie de produit", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub LvCategorieMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvCategorie.MouseDoubleClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' A double-click on empty space is ignored; administrators go to edit mode, others to the
        ' read-only sheet.
        If IsNothing(lvCategorie.SelectedItem) Then Exit Sub
        If ADMINISTRATEUR Then
            BtnModifierClick(sender, New Windows.RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New Windows.RoutedEventArgs)
        End If
    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Any navigation away runs the close logic with sender Me; a False result (cancelled
        ' prompt or failed save) cancels it.
        If Not BtnFermerClick(Me, New Windows.RoutedEventArgs) Then
            e.Cancel = True
        Else
            ' Unhooking prevents the handler from intercepting later navigations once leaving has
            ' been accepted.
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Captured on Loaded because the page's NavigationService is only available once it is
        ' hosted; assigning it hooks Navigating.
        navigation = NavigationService
    End Sub

#Region "Ingestibité"
    Private Sub ChargerListeIngestibilite()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            cboIngestibilite.ItemsSource = ViewModel.ChargerListeIngestibilite()
        Catch ex As Exception
            ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub
#End Region

#Region "Cliques sur les boutons"

    Private Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Expects at least one selected Categorie; the first selected item supplies the name for
        ' the single-item message.
        Dim item = DirectCast(lvCategorie.SelectedItem, Categorie)
        Dim strMsg As String
        Dim listeNatures As String = item.Nom
        If lvCategorie.SelectedItems.Count = 1 Then
            strMsg = Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbCrLf & vbCrLf & listeNatures
        Else
            strMsg = Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbCrLf & vbCrLf
            ' Appends each selected name on its own line, e.g. items A and B give the prompt, a
            ' blank line, then "A", "B".
            strMsg = DirectCast(lvCategorie.SelectedItems, System.Collections.IList).Cast(Of Categorie).Aggregate(strMsg, Function(current, item1) current & (item1.Nom & vbCrLf))
        End If

        Dim result = MsgBox(strMsg, MsgBoxStyle.YesNo, Nothing)
        If result = MsgBoxResult.Yes Then
            ViewModel.SupprimerElement(lvCategorie.SelectedItems, False)

            ' After deletion an open edit form would refer to a removed record, so the page
            ' returns to the list.
            If _ecranEnCours = EtatEcran.MODIFICATION Then
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
            End If

            ChargerListeElement()
            DataContext = Nothing
        End If
    End Sub

#End Region

#Region "Ingestibilité"
    Private Sub ChkIngestibiliteClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkIngestibilite.Click
        EcritFunctionName(MethodBase.GetCurrentMethod)
        IngestibiliteClick()
    End Sub
    Private Sub IngestibiliteClick()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' When the box is unchecked, the combo is forced to the Ingestibilite row with code 0 and
        ' locked; SingleOrDefault gives Nothing if no such row exists.
        If Not (chkIngestibilite.IsChecked = True) Then
            cboIngestibilite.SelectedItem = db.Ingestibilite.SingleOrDefault(Function(ing) ing.Code_ingestibilite = 0)
            cboIngestibilite.IsEnabled = False
        Else
            cboIngestibilite.IsEnabled = True
        End If

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub ChkForcableClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkForcable.Click
        ' Same save-button refresh as the other inputs, so toggling the box back to its original
        ' value hides it again.
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub ChkMSClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkMS.Click
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
#End Region


End Class
