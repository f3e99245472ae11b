' Manages the list of species and a detail form on one page, switching between list, read-only,
' edit and add views through AfficherEcran. The current view is stored in _ecranEnCours, and that
' state decides which buttons the bar shows, what saving does and what closing does. The list and
' the family combo box are filled from the view models' shared GetListeElements methods. The
' species being shown or edited comes from the ViewModel instance and is bound as DataContext.
' When the page is opened through Init from a Param_Atelier page, it lives in its own window, and
' closing it refreshes that page's species list. Leaving the page by navigation goes through
' BtnFermerClick, which can cancel it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Data.OleDb
Imports System.Windows.Navigation

Imports IOPATH = System.IO.Path
Imports IODIRECTORY = System.IO.Directory
Imports LansaTro.Declarations

Public Class Param_Espece
    Inherits Page

    ''' <summary>
    ''' Current view. It is set through AfficherEcran, except after a successful add, and it is read
    ''' by the save, close and change-detection logic and by the button bar.
    ''' </summary>
    Private _ecranEnCours As EtatEcran
    ''' <summary>
    ''' Set only by Init. When it is not Nothing, the page is hosted in a window, and the close
    ''' paths close that window instead of returning to the list.
    ''' </summary>
    Private _parentPage As Param_Atelier
    ''' <summary>
    ''' Declared WithEvents so that Navigating is handled. It is assigned when the page is loaded
    ''' and cleared once a navigation has been accepted.
    ''' </summary>
    Private WithEvents navigation As NavigationService
    ''' <summary>
    ''' Holds the species being shown or edited; the list itself is loaded through the shared
    ''' method.
    ''' </summary>
    Private ViewModel As EspeceViewModel = New EspeceViewModel

#Region "Chargement de la page"    'fonction d'initialisation de la page

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        TraduireForm(Me)
        ucBandeauButtons.InitParametrage()

        AfficherEcran(EtatEcran.CONSULTATION_LISTE)

        MiseAJourAffichageBoutonAction()
        ChargerListeElement()
        ChargerListeFamille()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
    End Sub

    ''' <summary>
    ''' Opens the page directly in add mode, with a new species as DataContext.
    ''' </summary>
    Public Sub Init(page As Param_Atelier)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        _parentPage = page

        Me.BtnAjouterClick(ucBandeauButtons, New RoutedEventArgs())
    End Sub

    Private Sub ChargerListeElement()                                       'Ajoute les éléments dans la vue
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        lvEspece.ItemsSource = EspeceViewModel.GetListeElements()
    End Sub

    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        txtNom.IsEnabled = boolAction
        cboFamille.IsEnabled = boolAction
    End Sub

    Public Sub ChargerListeFamille()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Clearing ItemsSource first forces the combo box to rebind, even when the same collection
        ' comes back. This method is public so another page can refresh the families.
        cboFamille.ItemsSource = Nothing
        cboFamille.ItemsSource = FamilleViewModel.GetListeElements()
    End Sub

    ''' <summary>
    ''' Returns False and leaves the state unchanged when the add or update fails. In the list or
    ''' read-only views nothing is saved, but the list is still reloaded and True is returned.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Select Case _ecranEnCours

            Case EtatEcran.MODIFICATION
                If ViewModel.ModifierElement() Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If

            Case EtatEcran.AJOUT
                If ViewModel.AjouterElement() Then
                    ' Switches the state directly, without AfficherEcran, so the title stays as it
                    ' is. Later saves then update the record that was just added instead of
                    ' inserting it again.
                    _ecranEnCours = EtatEcran.MODIFICATION
                    ucBandeauButtons.CacherBtnEnregistrer()
                Else
                    Return False
                End If
        End Select

        ChargerListeElement()
        Return True
    End Function

#End Region

#Region "Gestion Boutons"
    Private Sub LvEspeceSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvEspece.SelectionChanged
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' A successful save then closes, either back to the list or by closing the host window.
        If EnregistrerModifications() Then
            Me.BtnFermerClick(ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    Private Sub BtnAfficherFicheClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        AfficherEcran(EtatEcran.CONSULTATION_FICHE)
        ActiverSaisie(False)
        MiseAJourAffichageBoutonAction()

        ' DataContext is bound after the state becomes CONSULTATION_FICHE, so the resulting text
        ' and selection changes never show the save button.
        Me.DataContext = ViewModel.OpenEspece(lvEspece.SelectedItem)
        lblasterisqueNom.Visibility = Visibility.Collapsed
        lblasterisqueFamille.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Returns whether closing may go ahead. The Navigating handler cancels the navigation when
    ''' this returns False.
    ''' </summary>
    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Select Case _ecranEnCours

            Case EtatEcran.CONSULTATION_FICHE
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                MiseAJourAffichageBoutonAction()
                Return True

            Case EtatEcran.CONSULTATION_LISTE
                ' Only the real close button navigates to the empty page. When the Navigating
                ' handler calls this, it passes Me and gets True, so that navigation continues.
                If sender.Equals(ucBandeauButtons.btnFermer) Then
                    NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True ' Pour ne pas planter sur l'evenement TextChanged dans le filtre
                End If

            Case EtatEcran.MODIFICATION, EtatEcran.AJOUT

                ' Yes saves and then falls through to the common exit below, Cancel aborts the
                ' close, and No discards the changes and leaves at once.
                If ViewModel.ModificationApportee Then
                    Select Case MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                        Case MessageBoxResult.Yes
                            If EnregistrerModifications() = False Then
                                Return False
                            End If

                        Case MessageBoxResult.Cancel
                            Return False

                        Case Else
                            If Not IsNothing(_parentPage) Then

                                Dim Ajout As Boolean = True
                                Dim ParentUne As Window = Parent

                                ParentUne.Close()

                                Return True
                            Else
                                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                                Me.DataContext = Nothing
                                Return True
                            End If
                    End Select
                End If

                ' Reached when nothing was changed, or after a successful save.
                If Not IsNothing(_parentPage) Then
                    'Si parent page is not nothing alors Espece est ouvert depuis une autre page
                    'Dans l'onglet parametrage cette variable est toujours nothing et l'onglet reste ouverte
                    _parentPage.ChargerListeEspece()
                    Dim ParentUn As Window = Parent

                    ParentUn.Close()
                    Return True
                Else
                    AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                End If

                Return True

        End Select

        Return True
    End Function

    Private Sub BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim Message As String

        ' One selected item shows its name. Several items list every name on its own line; for
        ' example, items A and B give the question, a blank line, then "A", a line break, "B" and
        ' a line break.
        If lvEspece.SelectedItems.Count = 1 Then
            Message = TraitementChaines.Traduire("Voulez-vous supprimer l'élément sélectionné ?", False, False, "") + vbCrLf + vbCrLf & lvEspece.SelectedItem.Nom
        Else
            Message = TraitementChaines.Traduire("Voulez-vous supprimer les éléments sélectionnés ?", False, False, "") + vbCrLf + vbCrLf
            Message = lvEspece.SelectedItems.Cast(Of Espece)().Aggregate(Message, Function(current, item) current & item.Nom + vbCrLf)
        End If

        If FunctionsApplication.MsgBox(Message, vbQuestion + vbYesNo, Nothing) = vbYes Then
            ViewModel.SupprimerElement(lvEspece.SelectedItems, False)
            ' Leaves the form only when the item was open for editing. DataContext is cleared in
            ' every case so the deleted species is no longer bound.
            If _ecranEnCours = EtatEcran.MODIFICATION Then
                AfficherEcran(EtatEcran.CONSULTATION_LISTE)
            End If
            ChargerListeElement()
            Me.DataContext = Nothing
        End If

    End Sub

    Private Sub BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' DataContext is bound while the previous state is still active, so ModificationApportee
        ' returns False for the field updates this causes, and the save button stays hidden until
        ' the user really edits something.
        Me.DataContext = ViewModel.OpenEspece(lvEspece.SelectedItem)

        AfficherEcran(EtatEcran.MODIFICATION)
        ActiverSaisie(True)
        txtNom.Focus()
        lblasterisqueNom.Visibility = Visibility.Visible
        lblasterisqueFamille.Visibility = Visibility.Visible
    End Sub

    Private Sub BtnAjouterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Me.DataContext = ViewModel.CreateNewEspece

        AfficherEcran(EtatEcran.AJOUT)
        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        lblasterisqueNom.Visibility = Visibility.Visible
        lblasterisqueFamille.Visibility = Visibility.Visible
    End Sub
#End Region


    ''' <summary>
    ''' The save button follows ModificationApportee on every keystroke.
    ''' </summary>
    Private Sub TxtNomTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtNom.TextChanged
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Same rule as for the name: any family change re-evaluates whether there is something to
    ''' save.
    ''' </summary>
    Private Sub CboFamilleSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboFamille.SelectionChanged
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Always False in the list and read-only views. Otherwise it defers to the view model's own
    ''' change tracking.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If _ecranEnCours = EtatEcran.CONSULTATION_LISTE Or _ecranEnCours = EtatEcran.CONSULTATION_FICHE Then
            Return False
        Else
            Return ViewModel.ModificationApportee
        End If
    End Function

#Region "Methodes diverses"
    Private Sub MiseAJourAffichageBoutonAction()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' Passes the state, the selected index and Location.MONDIAL, so the bar can enable the
        ' buttons that need a selection.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_ecranEnCours, lvEspece.SelectedIndex, Location.MONDIAL)
    End Sub

    ''' <summary>
    ''' Sets the state, the title and which grid is visible. Every call also refreshes the button
    ''' bar.
    ''' </summary>
    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        _ecranEnCours = newEcran
        Select Case _ecranEnCours

            Case EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des espèces", False, False, "")
                grdListe.Visibility = Visibility.Visible
                grdFiche.Visibility = Visibility.Collapsed

            Case EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = TraitementChaines.Traduire("Fiche espèce", False, False, "")
                grdListe.Visibility = Visibility.Collapsed
                grdFiche.Visibility = Visibility.Visible

            Case EtatEcran.MODIFICATION
                txtbTitre.Text = TraitementChaines.Traduire("Modification espèce", False, False, "")
                grdListe.Visibility = Visibility.Collapsed
                grdFiche.Visibility = Visibility.Visible

            Case EtatEcran.AJOUT
                txtbTitre.Text = TraitementChaines.Traduire("Ajout espèce", False, False, "")
                grdListe.Visibility = Visibility.Collapsed
                grdFiche.Visibility = Visibility.Visible

        End Select

        MiseAJourAffichageBoutonAction()
    End Sub
#End Region

    Private Sub BtnAjouterFamilleClick(sender As Object, e As RoutedEventArgs) Handles btnAjouterFamille.Click
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Dim Param_fam As Param_famille = New Param_famille()
        Dim FamilleSelect As Famille = New Famille

        ' Remembers the current family, because the family page can lead to the combo box being
        ' rebound, which loses the selection.
        FamilleSelect = cboFamille.SelectedItem

        Param_fam.Init(Me)

        Dim fenetre As WindowVide = New WindowVide()
        fenetre.Owner = MyMainWindow
        fenetre.Content = Param_fam
        ' ShowDialog blocks until the family window is closed; only then is the previous selection
        ' restored.
        fenetre.ShowDialog()

        cboFamille.SelectedItem = FamilleSelect
    End Sub

    ''' <summary>
    ''' Does nothing without a selection. Administrators open the item in edit mode, and other users
    ''' get the read-only view.
    ''' </summary>
    Private Sub LvEspeceMouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lvEspece.MouseDoubleClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If IsNothing(lvEspece.SelectedItem) Then Exit Sub
        If Declarations.ADMINISTRATEUR Then
            Me.BtnModifierClick(sender, New RoutedEventArgs)
        Else
            Me.BtnAfficherFicheClick(sender, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Cancels the navigation when closing is declined (Cancel, or a failed save). Otherwise it
    ''' detaches the service so this page stops handling its later navigations.
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles navigation.Navigating
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' The page's NavigationService is captured here when the page loads, rather than in the
        ' constructor.
        navigation = NavigationService
    End Sub
End Class
