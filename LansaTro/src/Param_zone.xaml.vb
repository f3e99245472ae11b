' Code-behind for a WPF page that edits zones through a ZoneRegionalViewModel bound as its
' DataContext. Clicks on the button bar and on the zone list call the view model's actions, then
' refresh the bar from the current screen and selection. That refresh also shows or hides the save
' button from the view model's ModificationApportee flag. Leaving the page is coordinated with the
' hosting frame: a navigation away first asks the view model to close and is cancelled if it
' refuses.
Imports System.Windows
Imports LansaTro.Declarations.GestionInterfaces
Imports System.Windows.Controls.Primitives

''' <summary>
''' La page de paramétrage des zones de la gestion minérale à la carte
''' </summary>
Partial Public Class Param_zone

    ''' <summary>
    ''' Le viewmodel contenant la logique de la page
    ''' </summary>
    Private WithEvents _viewModel As New ZoneRegionalViewModel

    ''' <summary>
    ''' Le navigation service du frame principal du module
    ''' </summary>
    Private WithEvents navigation As Navigation.NavigationService

    ''' <summary>
    ''' True only while the Navigating handler runs, so a ViewModelClose raised during that
    ''' handler's Fermer call does not start a second navigation to the empty page.
    ''' </summary>
    Private _navigationCalled As Boolean = False
    Sub New()
        MyBase.New()

        InitializeComponent()

        'Traduction de la page
        GestionApplication.TraduireForm(Me)

        ' Set after InitializeComponent, so the XAML bindings resolve against this view model.
        DataContext = _viewModel

        ' The bar is set up for parametrage before the first refresh; at this point
        ' lvZone.SelectedIndex is normally -1 (no selection).
        ucBandeauButtons.InitParametrage()

        'On modifie l'affichage du bandeau de boutons
        MiseAJourAffichageBoutonAction()
    End Sub

#Region "Traitement du module"

    Private Sub PageLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        'On garde le navigation service afin de gérer la fermeture du formulaire lors d'un retour à un autre module
        navigation = Me.NavigationService
    End Sub
#End Region

#Region "Gestion des méthodes du ViewModel"

    Private Sub MiseAJourAffichageBoutonAction()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Mise à jour de l'affichage du bandeau de boutons selon la sélection de l'objet
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_viewModel.EcranEnCours, lvZone.SelectedIndex, Declarations.Location.MONDIAL)
        ' Chained here so every button-bar refresh also re-evaluates the save button.
        ValiderModifications()
    End Sub

    Private Sub ucBandeauButtons_BtnAjouterProduitClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Activation de la création
        _viewModel.Ajouter()
        ' Puts the caret in the name field so the new zone can be typed immediately.
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnModifierClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Modifier()
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnSupprimerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Supprimer()
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Returns whether the view model accepted leaving edit mode; the bar is refreshed only on
    ''' success. The navigation guard relies on this result.
    ''' </summary>
    Private Function Fermer() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Passage en mode visualisation
        If _viewModel.Fermer() Then
            MiseAJourAffichageBoutonAction()
            Return True
        End If

        Return False
    End Function

    Private Sub ucBandeauButtons_BtnFermerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        ' The result is ignored; a refused close simply leaves the page in its current mode.
        Fermer()
    End Sub

    Private Sub ucBandeauButtons_BtnEnregistrerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Enregistrer()
        MiseAJourAffichageBoutonAction()
    End Sub

#End Region

#Region "Gestion de l'interface graphique"

    Private Sub lvTonnage_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvZone.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub _viewModel_ViewModelChanged() Handles _viewModel.ViewModelChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ValiderModifications()
    End Sub

    Private Sub ValiderModifications()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _viewModel.ModificationApportee Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub lvTonnage_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvZone.MouseDoubleClick
        ' Double-click reuses the modify path, passing the button bar as the sender.
        ucBandeauButtons_BtnModifierClick(ucBandeauButtons, New RoutedEventArgs)
    End Sub
#End Region

#Region "Evènements de fermeture du module"
    Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' If the user navigates elsewhere, the Navigating handler sets the flag and calls Fermer;
        ' a close raised then skips this navigation because one is already underway.
        If _navigationCalled = False Then
            Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If
    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _navigationCalled = True
        ' If the view model has already closed, navigation proceeds. Otherwise it is cancelled
        ' when Fermer refuses.
        If _viewModel.FormClosed = True Then
            ' Clearing the WithEvents field detaches the handler, so later navigations of the
            ' frame no longer run this page's guard.
            navigation = Nothing
        Else
            If Fermer() = False Then
                e.Cancel = True
            Else
                navigation = Nothing
            End If
        End If
        ' Reset on every path, so a later close raised by the view model navigates normally.
        _navigationCalled = False
    End Sub
#End Region

End Class
