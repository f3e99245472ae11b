' Runs a WPF page that lists Race elements and switches between four screen states: list,
' read-only record, modification and addition. Buttons on the ucBandeauButtons band raise events.
' Their handlers set the state through AfficherEcran, put the element returned by the
' RaceViewModel into DataContext, and refresh the band's button display. EcranEnCours is the
' shared state that decides how closing, saving and change detection behave. Once the page is
' loaded it keeps its NavigationService in a WithEvents field, so any navigation away first runs
' the close logic and is cancelled if that logic refuses.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation

''' <summary>
''' Logique d'interaction pour Param_Race.xaml
''' </summary>
Public Class Param_Race
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Current screen state; it selects the branch taken in EnregistrerModifications,
    ''' BtnFermerClick and ModificationApportee, and it is only changed through AfficherEcran or
    ''' after a successful addition.
    ''' </summary>
    Private EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Declared WithEvents so that NavigationServiceNavigating is attached whenever a service is
    ''' assigned here; it is filled in the Loaded handler and set back to Nothing once a navigation
    ''' is allowed.
    ''' </summary>
    Private WithEvents navigation As NavigationService
    ''' <summary>
    ''' One view model instance serves the whole page life, so the element opened for editing and
    ''' its change tracking stay in the same object until the page is discarded.
    ''' </summary>
    Private ViewModel As New RaceViewModel

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez toute initialisation après l'appel InitializeComponent().
        GestionApplication.TraduireForm(Me)

        ucBandeauButtons.InitParametrage()

        ' The screen starts in list mode before the list is filled, so the buttons are first
        ' computed with SelectedIndex -1; selecting a row later refreshes them through
        ' LvRaceSelectionChanged.
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
    End Sub

    Private Sub ChargerListeElement()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            ' The list comes from a shared member of RaceViewModel rather than from the ViewModel
            ' instance; on an exception the error is logged and the previous ItemsSource is kept.
            lvRace.ItemsSource = RaceViewModel.GetListeElements()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Only the name box and the workshop list are toggled; txtCodeData keeps whatever enabled
        ' state it already has.
        txtNom.IsEnabled = boolAction
        lvAteliers.IsEnabled = boolAction
    End Sub

    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' In the two consultation states neither branch runs, so the method just reloads the list
        ' and returns True.
        Select Case EcranEnCours
            Case Declarations.EtatEcran.MODIFICATION
                If ViewModel.ModifierElement() Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
            Case Declarations.EtatEcran.AJOUT
                If ViewModel.AjouterElement() Then
                    ' After a successful addition the state becomes MODIFICATION, so a later save
                    ' in the same session calls ModifierElement instead of adding a second
                    ' element.
                    EcranEnCours = Declarations.EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
        End Select

        ' The list is reloaded on every successful save so that a new or renamed element appears
        ' in lvRace.
        ChargerListeElement()
        Return True
    End Function

    Private Sub LvRaceSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvRace.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' A successful save is followed by the normal close logic with the band as sender, which
        ' brings the page back to the list; a failed save leaves the edit screen open.
        If EnregistrerModifications() = True Then
            BtnFermerClick(ucBandeauButtons, New System.Windows.RoutedEventArgs)
        End If
    End Sub

    Private Sub BtnAfficherFicheClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)

        ActiverSaisie(False)

        MiseAJourAffichageBoutonAction()

        ' The record is opened only after the state switch, and always from the row currently
        ' selected in lvRace.
        DataContext = ViewModel.OpenRace(lvRace.SelectedItem)

        ChargerListeAteliers()

        lblasterisqueNom.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Returns False when closing must be refused (the user cancels, or the save fails); the
    ''' Navigating handler relies on this to cancel navigation.
    ''' </summary>
    Private Function BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True

            Case Declarations.EtatEcran.CONSULTATION_LISTE
                ' Only the band's own close button leaves the page, by navigating to the empty
                ' page. That navigation re-enters here through Navigating with Me as sender while
                ' the state is still the list, which returns True and lets the navigation proceed.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If

            Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
                ' Si modification apportée alors que l'on est en mode modification ou en mode ajout, 
                ' proposer d'enregistrer les modifications
                If ModificationApportee() = True Then
                    Dim resultMsg As System.Windows.MessageBoxResult
                    resultMsg = System.Windows.MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), Declarations.NOM_APPLI_AFFICHAGE, System.Windows.MessageBoxButton.YesNoCancel)
                    If resultMsg = System.Windows.MessageBoxResult.Yes Then
                        ' Answering Yes saves first; if the save fails the method returns False
                        ' and the edit screen stays, otherwise execution falls through to the
                        ' switch back to the list.
                        If EnregistrerModifications() = False Then Return False
                    ElseIf resultMsg = System.Windows.MessageBoxResult.Cancel Then
                        Return False
                    Else
                        ' Answering No drops the edits: the list is shown and DataContext is
                        ' cleared so the unsaved element is no longer bound.
                        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                        DataContext = Nothing
                        Return True
                    End If
                Else
                    AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                    Return True
                End If

                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
        End Select

        Return True
    End Function

    Private Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim Message As String
        ' With one selected row the message ends with that name; otherwise every selected name is
        ' appended on its own line, e.g. rows A and B give the question, a blank line, then "A",
        ' "B".
        If lvRace.SelectedItems.Count = 1 Then
            Message = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") & Microsoft.VisualBasic.vbNewLine & Microsoft.VisualBasic.vbNewLine & DirectCast(lvRace.SelectedItem, Race).Nom
        Else
            Message = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") & Microsoft.VisualBasic.vbNewLine & Microsoft.VisualBasic.vbNewLine
            Message = DirectCast(lvRace.SelectedItems, System.Collections.IEnumerable).Cast(Of Race)().Aggregate(Message, Function(current, item) current & item.Nom & Microsoft.VisualBasic.vbNewLine)
        End If

        Dim resultMsg As Integer
        ' FunctionsApplication.MsgBox returns an Integer, compared here with vbYes; any other
        ' answer leaves everything unchanged.
        resultMsg = FunctionsApplication.MsgBox(Message, Microsoft.VisualBasic.MsgBoxStyle.YesNo Or Microsoft.VisualBasic.MsgBoxStyle.Question, Nothing)
        If resultMsg = vbYes Then
            ' Every selected row is passed to the view model at once, not just the focused one.
            ViewModel.SupprimerElement(lvRace.SelectedItems, False)
            ' Only the modification screen is sent back to the list; from the list screen the page
            ' stays where it is.
            If EcranEnCours = Declarations.EtatEcran.MODIFICATION Then AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
            ChargerListeElement()
            DataContext = Nothing
        End If
    End Sub

    Private Sub BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Unlike the add path, the workshop list is loaded without the addition flag, so it is
        ' built for the existing element just opened.
        DataContext = ViewModel.OpenRace(lvRace.SelectedItem)
        ChargerListeAteliers()

        AfficherEcran(Declarations.EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub BtnAjouterClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        DataContext = ViewModel.CreateNewRace()
        ' The True flag asks the view model for the workshop list of a new element.
        ChargerListeAteliers(True)

        AfficherEcran(Declarations.EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub ChargerListeAteliers(Optional ByVal ajout As Boolean = False)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        lvAteliers.ItemsSource = ViewModel.ChargerListeAteliers(ajout)
    End Sub

    ''' <summary>
    ''' Both text boxes share this handler, so the record button follows ModificationApportee after
    ''' every keystroke in either box.
    ''' </summary>
    Private Sub TxtNomTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtCodeData.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If ModificationApportee() = True Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Consultation screens never report changes, so closing from them never asks to save.
        If (EcranEnCours = Declarations.EtatEcran.CONSULTATION_LISTE) Or (EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE) Then Return False
        Return ViewModel.ModificationApportee()
    End Function

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The selected index is -1 when no row is selected; the band uses it together with the
        ' state and Declarations.Location.MONDIAL to choose which buttons to show.
        ucBandeauButtons.MiseAjourAffichageBoutonAction(EcranEnCours, lvRace.SelectedIndex, Declarations.Location.MONDIAL)
    End Sub

    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The state is stored first because the title, the grids and the button refresh below all
        ' depend on it; the record grid serves three states and the list grid only one.
        EcranEnCours = newEcran

        Select Case EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des races", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Collapsed

            Case Declarations.EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = TraitementChaines.Traduire("Fiche race", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible

            Case Declarations.EtatEcran.MODIFICATION
                txtbTitre.Text = TraitementChaines.Traduire("Modification race", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible

            Case Declarations.EtatEcran.AJOUT
                txtbTitre.Text = TraitementChaines.Traduire("Ajout race", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select

        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub LvRaceMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvRace.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If IsNothing(lvRace.SelectedItem) Then Return

        ' Administrators open the row straight in modification mode; other users get the read-only
        ' record.
        If Declarations.ADMINISTRATEUR = True Then
            BtnModifierClick(sender, New System.Windows.RoutedEventArgs)
        Else
            BtnAfficherFicheClick(sender, New System.Windows.RoutedEventArgs)
        End If
    End Sub

    Private Sub ChkAteliersClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The clicked control is forwarded as sender so that ListeAteliersClick reads the workshop
        ' code from its DataContext.
        ListeAteliersClick(sender)
    End Sub

    Private Sub ListeAteliersClick(Optional ByVal sender As Object = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim CodeAtelier As Integer
        Dim listeAteliers As System.Collections.IEnumerable = lvAteliers.ItemsSource

        If IsNothing(listeAteliers) Then Return

        ' Clicks are ignored on the read-only record so that the selection of workshops cannot
        ' change there.
        If EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE Then Return

        ' Without a sender (keyboard path) the selected item's EstSelectionne flag is flipped
        ' here. With a sender only Code_Atelier is read, through late binding on DataContext, and
        ' no flag is changed in this method.
        If IsNothing(sender) Then
            CodeAtelier = lvAteliers.SelectedItem.Code_Atelier
            lvAteliers.SelectedItem.Etat.EstSelectionne = Not lvAteliers.SelectedItem.Etat.EstSelectionne
        Else
            CodeAtelier = sender.DataContext.Code_Atelier
        End If

        ' The view model receives the current list and the workshop code and returns the list to
        ' show, which replaces the ItemsSource.
        lvAteliers.ItemsSource = ViewModel.RafraichitListeAteliers(lvAteliers.ItemsSource, CodeAtelier)

        ' The record button is re-evaluated because toggling a workshop counts as a change just
        ' like editing the text boxes.
        If ModificationApportee() Then ucBandeauButtons.AfficherBtnEnregistrer() Else ucBandeauButtons.CacherBtnEnregistrer()
    End Sub

    Private Sub LvAteliersKeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvAteliers.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Space on a selected workshop acts like a click on it, through the path that takes no
        ' sender.
        If (e.Key = Key.Space) And IsNothing(lvAteliers.SelectedItem) = False Then
            ListeAteliersClick()
        End If
    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Any navigation away runs the close logic first; a refusal (Cancel or a failed save)
        ' cancels the navigation and keeps the page.
        If Not BtnFermerClick(Me, New System.Windows.RoutedEventArgs) Then
            e.Cancel = True

        Else
            ' Clearing the field detaches this handler, so later navigations of the same service
            ' no longer run the close logic of this page.
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The NavigationService is captured only on Loaded, once the page is hosted and the
        ' service is available; assigning it attaches the Navigating handler.
        navigation = NavigationService
    End Sub
End Class
