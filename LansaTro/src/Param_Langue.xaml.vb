' Runs a WPF page for managing languages, switching one screen between a list, a read-only record,
' an edit form and an add form. The state held in EcranEnCours decides what AfficherEcran shows,
' which toolbar buttons are offered, whether typing counts as a change, and what closing does.
' Toolbar and list events call LangueViewModel to load, open, create, save or delete entries, then
' reload the list. BtnFermerClick is the common exit path: the Close button, a successful save
' and, once the page has loaded, any navigation away all pass through it, and a False result keeps
' the user on the form.
Imports System.Windows
Imports System.Windows.Controls
Imports LansaTro.Declarations
Imports System.Windows.Input
Imports MessageBox = System.Windows.MessageBox
Imports System.Windows.Navigation

Partial Public Class Param_Langue
    Inherits Page

    ''' <summary>
    ''' Current screen state; AfficherEcran is the only place that changes it apart from
    ''' EnregistrerModifications, which moves a saved addition to MODIFICATION.
    ''' </summary>
    Private EcranEnCours As EtatEcran
    ''' <summary>
    ''' Declared WithEvents so that assigning the page's NavigationService hooks the Navigating
    ''' handler, and setting it to Nothing unhooks it.
    ''' </summary>
    Private WithEvents navigation As NavigationService

    Private ViewModel As LangueViewModel = New LangueViewModel

#Region "Constructeur"
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        GestionApplication.TraduireForm(Me)

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.ucBandeauButtons.InitParametrage()
        ' Starts on the list; AfficherEcran already refreshes the toolbar for that state.
        Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        Me.MiseAJourAffichageBoutonAction()

        Me.ChargerListeElement()
    End Sub
#End Region

    ''' <summary>
    ''' Rebinds the list from the shared GetListeElements call on the type, not the instance; on an
    ''' exception the error is logged and the previous ItemsSource stays in place.
    ''' </summary>
    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try
            lvLangue.ItemsSource = LangueViewModel.GetListeElements()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

#Region "Procédures ajout / modif / suppression"

    ''' <summary>
    ''' permet de désactiver/activer la saisie sur la fiche (permet de seulement consulter)
    ''' </summary>
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Me.txtNom.IsEnabled = boolAction
        Me.txtSymbole.IsEnabled = boolAction

    End Sub

    ''' <summary>
    ''' Permet de sauvegarder les modifications apportées sur la fiche courante
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' A failed save returns False before the list is reloaded, so the form stays open with the
        ' user's input. In consultation states nothing is saved, but the list is still reloaded
        ' and True returned.
        Select Case Me.EcranEnCours
            Case EtatEcran.MODIFICATION
                If ViewModel.ModifierElement() Then
                    Me.ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If

            Case EtatEcran.AJOUT

                If ViewModel.AjouterElement() Then
                    Me.ucBandeauButtons.CacherBtnEnregistrer()

                    ' After an addition the form counts as an edit of the new record, so a second
                    ' save updates it instead of adding a duplicate.
                    Me.EcranEnCours = EtatEcran.MODIFICATION
                Else
                    Return False
                End If

        End Select

        Me.ChargerListeElement()

        Return True

    End Function

    Private Sub LvLangueSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvLangue.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' Closing runs through BtnFermerClick with the toolbar as sender; the state is now
        ' MODIFICATION, so the form returns to the list unless the view model still reports
        ' unsaved changes.
        If EnregistrerModifications() Then
            Me.BtnFermerClick(Me.ucBandeauButtons, New RoutedEventArgs())
        End If
    End Sub

    Private Sub BtnAfficherFicheClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Me.AfficherEcran(EtatEcran.CONSULTATION_FICHE)
        Me.ActiverSaisie(False)
        Me.MiseAJourAffichageBoutonAction()
        ' The selected item is cast to Langue and handed to OpenLangue; the result becomes the
        ' binding source of the record form.
        Me.DataContext = ViewModel.OpenLangue(CType(lvLangue.SelectedItem(), Langue))
        lblasterisqueNom.Visibility = Visibility.Hidden
        lblasterisqueSymbole.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Returns whether leaving the current screen may go ahead. Edit states with changes ask
    ''' Yes/No/Cancel: Cancel or a failed save returns False, Yes with a successful save reaches the
    ''' list switch below, and No drops the DataContext.
    ''' </summary>
    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Select Case Me.EcranEnCours
            Case EtatEcran.CONSULTATION_FICHE
                Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                Me.MiseAJourAffichageBoutonAction()
            Case EtatEcran.CONSULTATION_LISTE
                ' Only the real Close button navigates to the empty page. Other callers, such as
                ' the Navigating handler passing Me, get True, so a navigation already under way
                ' is allowed rather than started again.
                If sender.Equals(Me.ucBandeauButtons.btnFermer) Then
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If

            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT
                If ModificationApportee() Then
                    Select Case MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                        Case MessageBoxResult.Yes
                            If Not EnregistrerModifications() Then
                                Return False
                            End If
                        Case MessageBoxResult.Cancel
                            Return False
                        Case Else
                            Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                            Me.DataContext = Nothing
                            Return True
                    End Select
                Else
                    Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                    Return True
                End If

                Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)

        End Select

        Return True
    End Function

    Private Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim message As String

        If lvLangue.SelectedItems.Count = 1 Then
            ' Builds a confirmation naming the items. For two selected items named A and B the
            ' text is the translated question, two line breaks, then "A", a line break, "B" and a
            ' final line break.
            message = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & ControlChars.NewLine & ControlChars.NewLine & CType(lvLangue.SelectedItem(), Langue).Nom
        Else
            message = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & ControlChars.NewLine & ControlChars.NewLine

            message = (From item As Langue In lvLangue.SelectedItems Select item).Aggregate(message, Function(current, item) current & (item.Nom & ControlChars.NewLine))
        End If

        If FunctionsApplication.MsgBox(message, MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
            Me.ViewModel.SupprimerElement(lvLangue.SelectedItems, False)

            ' Returns to the list only from the edit state, then reloads and clears the record
            ' form.
            If Me.EcranEnCours = EtatEcran.MODIFICATION Then
                Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)
            End If

            Me.ChargerListeElement()

            Me.DataContext = Nothing
        End If

    End Sub

    Private Sub BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' The DataContext is assigned before the state changes to MODIFICATION, so any TextChanged
        ' raised by the new values is judged under the earlier state, where ModificationApportee
        ' returns False.
        Me.DataContext = ViewModel.OpenLangue(CType(lvLangue.SelectedItem(), Langue))

        Me.AfficherEcran(EtatEcran.MODIFICATION)
        Me.ActiverSaisie(True)
        Me.txtNom.Focus()

        ' The asterisks mark the name and symbol as fields to fill while the form is editable;
        ' consultation hides them.
        lblasterisqueNom.Visibility = Visibility.Visible
        lblasterisqueSymbole.Visibility = Visibility.Visible
    End Sub

    Private Sub BtnAjouterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' A new record from the view model is bound before entering AJOUT, following the same
        ' order as editing.
        Me.DataContext = ViewModel.CreateNewLangue()

        Me.AfficherEcran(EtatEcran.AJOUT)
        Me.ActiverSaisie(True)

        Me.txtNom.Focus()
        Me.MiseAJourAffichageBoutonAction()
        lblasterisqueNom.Visibility = Visibility.Visible
        lblasterisqueSymbole.Visibility = Visibility.Visible
    End Sub

#End Region

#Region "Evènement change pour le contrôle des modification"
    ''' <summary>
    ''' Shared by both text boxes: the save button is shown only while the view model reports a
    ''' difference, so typing a value back to its original hides it again.
    ''' </summary>
    Private Sub TxtNomTextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtSymbole.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Me.ModificationApportee() Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
#End Region

#Region "Procédures de gestion de l'affichage"

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' In consultation states nothing counts as modified, whatever the bound values are.
        If Me.EcranEnCours = EtatEcran.CONSULTATION_LISTE Or Me.EcranEnCours = EtatEcran.CONSULTATION_FICHE Then Return False

        Return ViewModel.ModificationApportee()
    End Function

    Private Sub MiseAJourAffichageBoutonAction()

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' SelectedIndex is -1 when nothing is selected, which lets the toolbar decide which
        ' buttons need a selection.
        Me.ucBandeauButtons.MiseAJourAffichageBoutonAction(Me.EcranEnCours, lvLangue.SelectedIndex, Location.MONDIAL)

    End Sub

    Private Sub AfficherEcran(newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' The state is stored before updating the display, since the final toolbar refresh reads
        ' it.
        Me.EcranEnCours = newEcran

        ' Only CONSULTATION_LISTE shows the list grid; the other three states share the record
        ' grid and differ only by title.
        Select Case Me.EcranEnCours

            Case EtatEcran.CONSULTATION_LISTE
                Me.txtbTitre.Text = TraitementChaines.Traduire("Gestion des langues", False, False, "")
                Me.grdListe.Visibility = Visibility.Visible
                Me.grdFiche.Visibility = Visibility.Hidden

            Case EtatEcran.CONSULTATION_FICHE
                Me.txtbTitre.Text = TraitementChaines.Traduire("Fiche langue", False, False, "")
                Me.grdListe.Visibility = Visibility.Hidden
                Me.grdFiche.Visibility = Visibility.Visible

            Case EtatEcran.MODIFICATION
                Me.txtbTitre.Text = TraitementChaines.Traduire("Modification langue", False, False, "")
                Me.grdListe.Visibility = Visibility.Hidden
                Me.grdFiche.Visibility = Visibility.Visible
            Case EtatEcran.AJOUT
                Me.txtbTitre.Text = TraitementChaines.Traduire("Ajout langue", False, False, "")
                Me.grdListe.Visibility = Visibility.Hidden
                Me.grdFiche.Visibility = Visibility.Visible
        End Select

        Me.MiseAJourAffichageBoutonAction()

    End Sub

#End Region

#Region "Events indicateurs KEY liste"

    Private Sub LvLangueMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvLangue.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' A double-click on an empty area does nothing; otherwise administrators open the edit
        ' form and other users the read-only record.
        If IsNothing(lvLangue.SelectedItem) Then Exit Sub

        If ADMINISTRATEUR Then
            Me.BtnModifierClick(sender, New RoutedEventArgs())
        Else
            Me.BtnAfficherFicheClick(sender, New RoutedEventArgs())
        End If
    End Sub
#End Region

    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' A False result cancels the navigation and keeps the page. Otherwise the field is
        ' cleared, which detaches this handler so later navigations from the host no longer
        ' consult this page.
        If Not BtnFermerClick(Me, New RoutedEventArgs()) Then
            e.Cancel = True
        Else
            Me.navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The page's NavigationService is read once it is loaded into its host; assigning it to
        ' the WithEvents field starts the Navigating handling above.
        navigation = NavigationService
    End Sub
End Class
