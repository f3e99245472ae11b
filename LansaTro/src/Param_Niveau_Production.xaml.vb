' Code-behind for a WPF page that lists production levels and lets the user view, edit, add or
' delete one. The page moves between four states held in _ecranEnCours: list, read-only record,
' modification and addition. AfficherEcran switches between them and refreshes the toolbar
' buttons. Data comes from NiveauViewModel: the shared GetListeElements fills the list, and the
' ViewModel instance opens or creates the record bound as DataContext. Leaving the page goes
' through BtnFermerClick, which can ask whether to save pending changes and can cancel the
' navigation.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation

Public Class Param_Niveau_Production
    ''' <summary>
    ''' Current screen state, written only by AfficherEcran and by a successful add in
    ''' EnregistrerModifications; ModificationApportee, BtnFermerClick and ListeProductionsClick all
    ''' branch on it.
    ''' </summary>
    Private _ecranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Declared WithEvents so NavigationServiceNavigating is wired when ParamAtelierLoaded assigns
    ''' it; setting it to Nothing detaches that handler.
    ''' </summary>
    Private WithEvents navigation As System.Windows.Navigation.NavigationService
    Private ViewModel As New NiveauViewModel

#Region "INITIALISATION ECRAN"

    ''' <summary>
    ''' Starts in the list state with the Enregistrer button hidden.
    ''' </summary>
    Public Sub New()
        ' Cet appel est requis par la conception du concepteur.
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitParametrage()
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
    End Sub

    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            ' Called on the type, not on the ViewModel field, so the list does not depend on the
            ' record being edited; a load error is logged and the list keeps its previous source.
            lvNiveau.ItemsSource = NiveauViewModel.GetListeElements()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Only the name box is toggled; the production checklist is guarded separately by the
        ' state check in ListeProductionsClick.
        txtNom.IsEnabled = boolAction
    End Sub

#End Region

#Region "MODIFICATION/AJOUT/SUPPRESSION ELEMENT"

    ''' <summary>
    ''' Returns False only when the ViewModel refuses the add or the change, so callers keep the
    ''' form open. In any other state nothing is saved, but the list is still reloaded and True is
    ''' returned.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Select Case _ecranEnCours
            Case Declarations.EtatEcran.MODIFICATION

                If ViewModel.ModifierElement() Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
            Case Declarations.EtatEcran.AJOUT

                If ViewModel.AjouterElement() Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                    ' After a successful add the record exists, so the state moves to modification
                    ' and a second save updates it instead of inserting it again.
                    _ecranEnCours = Declarations.EtatEcran.MODIFICATION
                Else
                    Return False
                End If
        End Select

        ' Reloads the list so a new or renamed level shows up when the user returns to it.
        ChargerListeElement()

        Return True
    End Function

#End Region

#Region "EvenementsIHM"

    Private Sub LvNiveauSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvNiveau.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        MiseAJourAffichageBoutonAction()

    End Sub

#Region "BUTTONS"

    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' A successful save closes the record through the same path as the Fermer button.
        If EnregistrerModifications() Then
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs())
        End If

    End Sub

    Private Sub BtnAfficherFicheClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        ActiverSaisie(False)
        MiseAJourAffichageBoutonAction()

        ' The state is switched before the record is bound; the asterisk marking the required name
        ' is hidden because nothing is editable here.
        DataContext = ViewModel.OpenNiveau(CType(lvNiveau.SelectedItem, Niveau))
        ChargerListeProductions()

        lblasterisqueNom.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Returns False when leaving must be cancelled; NavigationServiceNavigating uses that result
    ''' to block the navigation.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Select Case _ecranEnCours
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                ' Only the real Fermer button leaves the page. Calls from the navigation handler
                ' pass Me, so they return True without starting a second navigation.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If
            ' ModificationApportee is checked directly because the Enregistrer button may be
            ' hidden even when edits exist, for example when closing with Escape.
            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
                'Je teste avec modificationApportee car le bouton de demande d'enregistrement peut ne pas être affiché (comme dans ce cas: lors de l'appui sur la touche échappement)
                If ModificationApportee() Then
                    ' Yes saves and then drops through to the list, Cancel stays on the record,
                    ' and No discards the edits by returning to the list and clearing the
                    ' DataContext.
                    Dim reponse As Integer = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                    Select Case reponse
                        Case MessageBoxResult.Yes
                            If Not EnregistrerModifications() Then
                                Return False
                            End If
                        Case MessageBoxResult.Cancel
                            Return False
                        Case Else
                            AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                            DataContext = Nothing

                            Return True
                    End Select
                Else
                    AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                    Return True
                End If

                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                Return True
        End Select
        Return True
    End Function

    Private Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Dim strMessageSupprimmer As String

        ' Builds the confirmation text. Example: with items A and B selected, the text is the
        ' translated plural question, two line breaks, then "A" and "B", each followed by a line
        ' break.
        If lvNiveau.SelectedItems.Count = 1 Then
            strMessageSupprimmer = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & vbCrLf & vbCrLf & DirectCast(lvNiveau.SelectedItem, Niveau).Nom
        Else
            strMessageSupprimmer = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & vbCrLf & vbCrLf
            strMessageSupprimmer = lvNiveau.SelectedItems.Cast(Of Niveau)().Aggregate(strMessageSupprimmer, Function(current, item) current + item.Nom + vbCrLf)
        End If

        Dim intBoutonRetour As Integer = MsgBox(strMessageSupprimmer, MsgBoxStyle.YesNo, Nothing)

        If intBoutonRetour = vbYes Then
            ' Once the deletion is confirmed, the list is reloaded and the DataContext cleared, so
            ' the form holds no binding to a deleted record.
            ViewModel.SupprimerElement(lvNiveau.SelectedItems, False)
            If _ecranEnCours = Declarations.EtatEcran.MODIFICATION Then
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
            End If
            ChargerListeElement()
            DataContext = Nothing
        End If
    End Sub

    Private Sub BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' The record is bound and its productions loaded before the state changes, so the form is
        ' filled when it appears.
        DataContext = ViewModel.OpenNiveau(CType(lvNiveau.SelectedItem, Niveau))
        ChargerListeProductions()
        AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()

        lblasterisqueNom.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub BtnAjouterClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        DataContext = ViewModel.CreateNewNiveau()
        ' True asks the ViewModel for the production list of a new level, not the one of the open
        ' record.
        ChargerListeProductions(True)
        AfficherEcran(Declarations.EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub ChargerListeProductions(Optional ajout As Boolean = False)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            ' Clearing the source first makes the ListView rebind even if the ViewModel returns
            ' the same list instance.
            lvProductions.ItemsSource = Nothing
            lvProductions.ItemsSource = ViewModel.ChargerListeProductions(ajout)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Shows or hides Enregistrer as the name changes, so the button reflects whether there is
    ''' anything to save.
    ''' </summary>
    Private Sub TxtNomTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' In either consultation state nothing can have been edited, so the ViewModel is not
        ' asked.
        If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE Or _ecranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then
            Return False
        Else
            Return ViewModel.ModificationApportee()
        End If
    End Function


#End Region

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' SelectedIndex is -1 when no level is selected, which lets the toolbar tell whether any
        ' row is selected.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_ecranEnCours, lvNiveau.SelectedIndex, Declarations.Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' Each state sets its own title and shows either the list grid or the record grid, then
    ''' refreshes the toolbar for the new state.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        _ecranEnCours = newEcran

        Select Case _ecranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des niveaux de production", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Hidden
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = TraitementChaines.Traduire("Fiche niveau", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible

            Case Declarations.EtatEcran.MODIFICATION
                txtbTitre.Text = TraitementChaines.Traduire("Modification niveau", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible
            Case Declarations.EtatEcran.AJOUT
                txtbTitre.Text = TraitementChaines.Traduire("Ajout niveau", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select
        MiseAJourAffichageBoutonAction()
    End Sub


    ''' <summary>
    ''' Has no Handles clause, so it must be wired to the row checkboxes from the page markup.
    ''' </summary>
    Private Sub ChkProductionsClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ListeProductionsClick(sender)
    End Sub

    ''' <summary>
    ''' Has two callers. A checkbox click passes the checkbox, whose DataContext supplies the
    ''' production code. The Space key passes nothing, so the selected row's Etat.EstSelectionne is
    ''' flipped here. Both paths then let the ViewModel rebuild the list for that production code
    ''' and refresh Enregistrer.
    ''' </summary>
    Private Sub ListeProductionsClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Dim idProduction As Integer
        Dim source = lvProductions.ItemsSource

        If IsNothing(source) Then
            Return
        End If

        ' In the read-only record the checklist is left unchanged.
        If _ecranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then
            Return
        End If

        If IsNothing(sender) Then
            ' These late-bound accesses read Code_Production and Etat from the selected row at run
            ' time.
            idProduction = lvProductions.SelectedItem.Code_Production
            lvProductions.SelectedItem.Etat.EstSelectionne = Not lvProductions.SelectedItem.Etat.EstSelectionne
        Else
            idProduction = sender.DataContext.Code_Production
        End If

        ' The ViewModel returns the list to display; it is reassigned so the ListView shows the
        ' rebuilt rows.
        lvProductions.ItemsSource = ViewModel.RafraichitListeProductions(CType(lvProductions.ItemsSource, List(Of Production)), idProduction)

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub LvNiveauMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvNiveau.MouseDoubleClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        If IsNothing(lvNiveau.SelectedItem) Then
            Return
        End If
        ' The global ADMINISTRATEUR flag picks an editable or a read-only opening of the
        ' double-clicked level.
        If ADMINISTRATEUR Then
            BtnModifierClick(sender, New RoutedEventArgs())
        Else
            BtnAfficherFicheClick(sender, New RoutedEventArgs())
        End If
    End Sub

    Private Sub LvProductionsKeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvProductions.KeyUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Space is handled on key up and only when a production row is selected, because
        ' ListeProductionsClick reads the selected item.
        If e.Key = Key.Space And Not IsNothing(lvProductions.SelectedItem) Then
            ListeProductionsClick()
        End If
    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Every navigation away first runs the close logic; Cancel on the save prompt, or a failed
        ' save, keeps the user on the page.
        If Not BtnFermerClick(Me, New RoutedEventArgs()) Then
            e.Cancel = True
        Else
            ' Detaching the handler keeps a later navigation from running the close logic a second
            ' time.
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' NavigationService is only available once the page is loaded into a host, which is why
        ' the capture happens in Loaded and not in the constructor.
        navigation = NavigationService
    End Sub


End Class
