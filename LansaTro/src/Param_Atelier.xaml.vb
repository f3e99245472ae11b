' Manages the list of Atelier items in a WPF page with four screen states: list, read-only sheet,
' modification and addition. The state lives in EcranEnCours and is changed only through
' AfficherEcran, which also swaps the visible grid, sets the title and refreshes the button strip.
' Buttons in ucBandeauButtons raise the events handled here; each handler loads an Atelier into
' DataContext through ViewModel, fills the races list and turns inputs on or off. Saving goes
' through EnregistrerModifications, and closing goes through BtnFermerClick. The Navigating event,
' hooked in Loaded, also runs BtnFermerClick and cancels the navigation when it returns False.
Imports System.Windows.Navigation
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class Param_Atelier

    ''' <summary>
    ''' Current screen state. It decides which grid is shown, what closing does, whether
    ''' ModificationApportee can report changes and whether race clicks are ignored.
    ''' </summary>
    Private EcranEnCours As EtatEcran

    Public Function OnBrowseBack() As ExecutedRoutedEventHandler
        Return Nothing
    End Function

    ''' <summary>
    ''' Declared WithEvents so that NavigationServiceNavigating runs while a service is assigned;
    ''' setting it to Nothing detaches that handler.
    ''' </summary>
    Private WithEvents navigation As NavigationService

    ''' <summary>
    ''' Holds the Atelier being shown or edited. The atelier list itself is read through the
    ''' AtelierViewModel type, not through this instance.
    ''' </summary>
    Private ViewModel As New AtelierViewModel

    Public Sub New()
        InitializeComponent()
        TraduireForm(Me)
        ucBandeauButtons.InitParametrage()

        ' The state is set to list mode before the lists load, so the button strip starts out
        ' matching the list screen.
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
        ChargerListeEspece()
    End Sub

    '**************************************
    ' Charge la liste des ateliers dans
    ' la ListView
    '**************************************
    Private Sub ChargerListeElement()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' On failure the error is reported through ErrorMessage rather than thrown, and the
            ' ListView keeps its previous source.
            Me.lvAtelier.ItemsSource = AtelierViewModel.GetListeElements
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Passing False makes the sheet read-only; passing True enables the name, species and
    ''' add-species inputs for editing or adding.
    ''' </summary>
    Private Sub ActiverSaisie(boolaction As Boolean)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.txtNom.IsEnabled = boolaction
        Me.chkBilanEco.IsEnabled = boolaction
        Me.cboEspece.IsEnabled = boolaction
        Me.btnAjouterEspece.IsEnabled = boolaction

    End Sub
    Public Sub ChargerListeEspece()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' The source is cleared first so the ComboBox rebinds even if GetListeElements returns
            ' the same collection instance.
            Me.cboEspece.ItemsSource = Nothing
            Me.cboEspece.ItemsSource = EspeceViewModel.GetListeElements
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub
    '**************************************
    ' Enregistre l'atelier avant de fermer
    '**************************************
    Private Function EnregistrerModifications() As Boolean
        ' Returning False leaves the state and the sheet as they are. In any state other than
        ' MODIFICATION or AJOUT nothing is saved, but the lists are still reloaded and True is
        ' returned.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Select Case EcranEnCours
            Case EtatEcran.MODIFICATION
                If ViewModel.ModifierElement() Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False ' Message d'erreur déjà géré par le ViewModel
                End If
            Case EtatEcran.AJOUT
                If ViewModel.AjouterElement() Then
                    ' Once added, the item counts as existing, so a later save calls
                    ' ModifierElement instead of adding it a second time.
                    EcranEnCours = EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False ' Message d'erreur déjà géré par le ViewModel
                End If
        End Select
        ChargerListeElement()
        ChargerListeRaces()
        Return True
    End Function

    '*******************************************
    ' Affichage des races
    '*******************************************
    Private Sub ChargerListeRaces()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The races list comes from the view model for whichever Atelier it currently holds, so
        ' this must run after OpenAtelier or CreateNewAtelier.
        Me.lvRaces.ItemsSource = ViewModel.ChargerListeRaces()
    End Sub

    '*******************************************
    ' Selection d'un atelier dans le listview
    '*******************************************
    Private Sub LvAtelierSelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lvAtelier.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The action buttons depend on SelectedIndex, so they are refreshed on every selection
        ' change.
        MiseAJourAffichageBoutonAction()
    End Sub

    '**************************************
    ' Clic sur le bouton ENREGISTRER la fiche
    '**************************************
    Private Sub BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If EnregistrerModifications() Then
            ' The close logic runs with the button strip as sender. After an addition the state is
            ' already MODIFICATION here, so the change check decides whether the list comes back
            ' straight away.
            BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    '**************************************
    ' Clic sur le bouton AFFICHERFICHE
    '**************************************
    Private Sub BtnAfficherFicheClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        AfficherEcran(EtatEcran.CONSULTATION_FICHE)
        ActiverSaisie(False)
        MiseAJourAffichageBoutonAction()
        ' DirectCast passes Nothing to OpenAtelier when no row is selected.
        DataContext = ViewModel.OpenAtelier(DirectCast(Me.lvAtelier.SelectedItem, Atelier))
        ChargerListeRaces()
        ' The required-field markers are hidden because nothing can be typed on the read-only
        ' sheet.
        Me.lblasterisqueNom.Visibility = Windows.Visibility.Hidden
        Me.lblasterisqueEspece.Visibility = Windows.Visibility.Hidden
    End Sub

    '**************************************
    ' Clic sur le bouton FERMER
    '**************************************
    Private Function BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Returns False only when closing must be blocked (Cancel chosen or a failed save).
        ' NavigationServiceNavigating relies on this value to cancel a navigation.
        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_FICHE
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True
            Case EtatEcran.CONSULTATION_LISTE
                ' Only the strip's own close button leaves the page from list mode. Other senders,
                ' such as Me from the Navigating handler, get True so that their pending
                ' navigation goes ahead.
                If (sender.Equals(ucBandeauButtons.btnFermer)) Then
                    ' This navigation raises Navigating again. The handler then calls this method
                    ' in list state with Me as sender, gets True and lets the navigation finish.
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True
                End If
            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT
                If ModificationApportee() Then
                    Select Case MessageBox.Show(Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                        Case MessageBoxResult.Yes
                            ' Yes: a failed save keeps the sheet open. A successful one returns to
                            ' the list and falls through to the final Return True, keeping
                            ' DataContext. No clears DataContext, and Cancel blocks the close.
                            If Not EnregistrerModifications() Then Return False
                            AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                        Case MessageBoxResult.Cancel
                            Return False
                        Case Else
                            AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                            Me.DataContext = Nothing
                            Return True
                    End Select
                Else
                    AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                    Return True
                End If
        End Select
        Return True
    End Function

    '**************************************
    ' Clic sur le bouton SUPPRIMER
    '**************************************
    Private Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim strMessage As String
        Dim returnValue As Integer

        If (lvAtelier.SelectedItems.Count = 1) Then
            ' For one row the prompt is followed by a blank line and the row's Nom.
            strMessage = Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") + vbCrLf + vbCrLf & Me.lvAtelier.SelectedItem.Nom
        Else
            strMessage = Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") + vbCrLf + vbCrLf
            ' Each selected Nom is appended on its own line. For example, rows A and B give the
            ' prompt, a blank line, then "A" and "B", each followed by vbCrLf.
            strMessage = Me.lvAtelier.SelectedItems.Cast(Of Atelier)().Aggregate(strMessage, Function(current, item) current + item.Nom + vbCrLf)
        End If
        returnValue = FunctionsApplication.MsgBox(strMessage, MsgBoxStyle.YesNo, Nothing)
        If returnValue = vbYes Then
            ViewModel.SupprimerElement(lvAtelier.SelectedItems, False)
            If EcranEnCours = EtatEcran.MODIFICATION Then AfficherEcran(EtatEcran.CONSULTATION_LISTE)
            ChargerListeElement()
            ' DataContext is cleared so the sheet no longer shows a deleted item.
            Me.DataContext = Nothing
        End If
    End Sub

    '**************************************
    ' Clic sur le bouton MODIFIER
    '**************************************
    Private Sub BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.DataContext = ViewModel.OpenAtelier(DirectCast(Me.lvAtelier.SelectedItem, Atelier))
        ChargerListeRaces()
        ' AfficherEcran also refreshes the button strip, so no separate call is needed here. The
        ' markers shown below flag the required name and species.
        AfficherEcran(EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueEspece.Visibility = Windows.Visibility.Visible
    End Sub

    '**************************************
    ' Clic sur le bouton AJOUTER
    '**************************************
    Private Sub BtnAjouterClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' A fresh Atelier from the view model becomes the sheet's source, and its races list is
        ' built from it.
        Me.DataContext = ViewModel.CreateNewAtelier()
        ChargerListeRaces()
        AfficherEcran(EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        lblasterisqueEspece.Visibility = Windows.Visibility.Visible
    End Sub

    '**************************************
    ' Controle existence de modification
    ' dans la fiche
    '**************************************
    Private Sub TxtNomTextChanged(sender As Object, e As Object) Handles txtNom.TextChanged, cboEspece.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        VerifierModifications()
    End Sub

    Private Sub VerifierModifications()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If (ModificationApportee()) Then
            ' The save button is visible only while the view model reports unsaved changes.
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Function ModificationApportee() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' In the two consultation states this always returns False, so the save button stays
        ' hidden and closing never asks to save.
        If EcranEnCours = EtatEcran.CONSULTATION_LISTE Or EcranEnCours = EtatEcran.CONSULTATION_FICHE Then Return False
        Return ViewModel.ModificationApportee
    End Function

    '**************************************
    ' Affiche/cache le bouton de gauche
    '**************************************
    Private Sub MiseAJourAffichageBoutonAction()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' SelectedIndex is -1 when no row is selected. The strip uses this, together with the
        ' state, to decide which actions to offer.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, Me.lvAtelier.SelectedIndex, Location.MONDIAL)
    End Sub

    '**************************************************
    ' Définition de l'écran en cours et de ses éléments
    '**************************************************
    Private Sub AfficherEcran(newEcran As EtatEcran)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The state is stored first so that the MiseAJourAffichageBoutonAction call at the end
        ' sees the new value. The three sheet states differ only by their title.
        EcranEnCours = newEcran

        Select Case EcranEnCours
            Case EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = Traduire("Gestion des ateliers", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Hidden
            Case EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = Traduire("Fiche atelier", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.MODIFICATION
                txtbTitre.Text = Traduire("Modification atelier", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.AJOUT
                txtbTitre.Text = Traduire("Ajout atelier", False, False, "")
                grdListe.Visibility = Windows.Visibility.Hidden
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Passes the check box itself, so ListeRacesClick reads the race code from the check box's
    ''' DataContext rather than from the ListView selection.
    ''' </summary>
    Private Sub ChkRacesClick(sender As Object, e As RoutedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ListeRacesClick(sender)
    End Sub

    ''' <summary>
    ''' With no sender (the keyboard path), the selected row's EstSelectionne is toggled here. With
    ''' a sender, only its code is read. Either way the view model rebuilds the list for that code
    ''' and the save button is updated.
    ''' </summary>
    Private Sub ListeRacesClick(Optional sender As Object = Nothing)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim code_race As Integer
        Dim mySource As IEnumerable

        mySource = lvRaces.ItemsSource
        If IsNothing(mySource) Then Exit Sub

        ' Races cannot be changed on the read-only sheet.
        If EcranEnCours = EtatEcran.CONSULTATION_FICHE Then Exit Sub
        If IsNothing(sender) Then
            ' LvRacesKeyUp only calls this path after checking that a row is selected.
            code_race = lvRaces.SelectedItem.Code_Race
            lvRaces.SelectedItem.EstSelectionne = Not lvRaces.SelectedItem.EstSelectionne
        Else
            code_race = sender.DataContext.Code_Race
        End If
        lvRaces.ItemsSource = ViewModel.RafraichitListeRaces(lvRaces.ItemsSource, code_race)
        VerifierModifications()
    End Sub

    Private Sub BtnAjouterEspeceClick(sender As Object, e As RoutedEventArgs) Handles btnAjouterEspece.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim Param_Espece As New Param_Espece
        Dim Espece As New Espece

        ' The current species is kept so it can be selected again after the dialog, in case the
        ' ComboBox items change while the dialog is open.
        Espece = cboEspece.SelectedItem
        Param_Espece.Init(Me)
        Dim MyWindow As New WindowVide
        MyWindow.Owner = MyMainWindow
        MyWindow.Content = Param_Espece
        ' ShowDialog blocks until the species window closes, so the reselection below runs
        ' afterwards.
        MyWindow.ShowDialog()
        cboEspece.SelectedItem = Espece
    End Sub

    Private Sub LvAtelierMouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lvAtelier.MouseDoubleClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(lvAtelier.SelectedItem) Then Exit Sub

        ' Administrators open the item in modification mode; other users get the read-only sheet.
        If ADMINISTRATEUR Then BtnModifierClick(sender, New RoutedEventArgs) Else BtnAfficherFicheClick(sender, New RoutedEventArgs)
    End Sub
    Private Sub LvRacesKeyUp(sender As Object, e As Windows.Input.KeyEventArgs) Handles lvRaces.KeyUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Etat is read only after both the Space-key and selection checks pass, so an inactive
        ' race cannot be toggled from the keyboard.
        If (e.Key = Key.Space And Not IsNothing(lvRaces.SelectedItem) AndAlso lvRaces.SelectedItem.Etat.EstActive) Then ListeRacesClick(Nothing)
    End Sub

#Region "NAVIGATION"
    '*************************************************************
    ' Détection d'un retour arrière dans le navigation.Navigating
    ' Pour gérer l'enregistrement
    '*************************************************************
    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles navigation.Navigating
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Every navigation away, including going back, goes through the close logic. When it
        ' returns False the navigation is cancelled and the page stays.
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            ' Clearing the field removes the WithEvents handler, so the navigation that was just
            ' accepted is not intercepted again.
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Taken in Loaded rather than in the constructor, because the page only has a
        ' NavigationService once it is hosted in a frame or navigation window.
        navigation = NavigationService
    End Sub
#End Region

End Class
