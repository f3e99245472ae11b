' Code-behind for a WPF page that edits a list of presentation entries through a view model, with
' a shared button bar driving add, modify, delete, save and close. Each button handler calls the
' matching view-model action and then refreshes the bar, which also shows or hides the save button
' according to whether the view model reports pending changes. Once loaded, the page listens to
' its NavigationService so that leaving the page first asks the view model to close, and the
' navigation is cancelled when that close is refused.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Windows.Navigation

Partial Public Class Param_presentation

    ''' <summary>
    ''' Declared WithEvents so the view model's ViewModelChanged and ViewModelClose events reach the
    ''' handlers below.
    ''' </summary>
    Private WithEvents _viewModel As New PresentationRegionalViewModel
    ''' <summary>
    ''' Assigned in PageLoaded; because the field is WithEvents, setting it to Nothing later unhooks
    ''' the Navigating handler.
    ''' </summary>
    Private WithEvents navigation As NavigationService
    ''' <summary>
    ''' True only while NavigationServiceNavigating runs, so a close raised during that handler does
    ''' not start a second navigation.
    ''' </summary>
    Private _navigationCalled As Boolean = False
 
    Public Sub New()
 
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        GestionApplication.TraduireForm(Me)
        DataContext = _viewModel
        ' The bar is put into parameter mode before its first refresh, and that refresh reads
        ' lvPresentation, so both must follow InitializeComponent.
        Me.ucBandeauButtons.InitParametrage()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub PageLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' NavigationService is only available once the page is hosted, which is why it is captured
        ' on Loaded rather than in the constructor.
        navigation = NavigationService
    End Sub

    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' SelectedIndex is -1 when no row is selected, which lets the bar decide which actions
        ' apply; the save button is then re-evaluated separately.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_viewModel.EcranEnCours, lvPresentation.SelectedIndex, Declarations.Location.MONDIAL)
        ValiderModifications()
    End Sub

    Private Sub ucBandeauButtons_BtnAjouterProduitClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Ajouter()
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Modifier()
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Supprimer()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The bar is refreshed only when the view model accepts the close; returning False lets
        ' the Navigating handler cancel the navigation.
        If CType(_viewModel, PresentationRegionalViewModel).Fermer() Then
            MiseAJourAffichageBoutonAction()
            Return True
        End If
        Return False
    End Function

    Private Sub ucBandeauButtons_BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Fermer()
    End Sub

    Private Sub ucBandeauButtons_BtnEnregistrerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Enregistrer()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub lvTonnage_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvPresentation.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub _viewModel_ViewModelChanged() Handles _viewModel.ViewModelChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ValiderModifications()
    End Sub

    Private Sub ValiderModifications()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If CBool(_viewModel.ModificationApportee()) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub lvTonnage_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvPresentation.MouseDoubleClick
        ' A double-click on a row runs exactly the same path as the modify button.
        ucBandeauButtons_BtnModifierClick(ucBandeauButtons, New System.Windows.RoutedEventArgs)
    End Sub

    Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Not _navigationCalled Then
            ' When the view model closes by itself, for example through the close button, the page
            ' moves to the blank page unless a navigation is already in progress.
            NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If
    End Sub

    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _navigationCalled = True
        ' If the form is already closed, the handler only detaches; otherwise Fermer is asked, a
        ' refusal cancels the navigation and keeps the page, and acceptance detaches.
        If _viewModel.FormClosed Then
            ' Detaching stops this page from intercepting later navigations of the same host.
            navigation = Nothing
        ElseIf Fermer() = False Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If
        ' Reset so that a later ViewModelClose outside navigation can again trigger the move to
        ' the blank page.
        _navigationCalled = False
    End Sub
End Class
