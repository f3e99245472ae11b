' Code-behind for a WPF page that edits tonnage entries through a TonnageRegionalViewModel bound
' as its DataContext. Each button-bar click passes to the matching view-model action: add, modify,
' delete, save or close. Afterwards MiseAJourAffichageBoutonAction refreshes the buttons,
' including showing or hiding Save according to ModificationApportee. Once loaded, the page hooks
' its NavigationService so that leaving the page first asks the view model to close, and cancels
' the navigation if it refuses. The _navigationCalled flag stops ViewModelClose from starting a
' second navigation while one is already under way.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Navigation

Public Class Param_tonnage

#Region "DECLARATION"
    ''' <summary>
    ''' Declared WithEvents so the ViewModelChanged and ViewModelClose handlers below are attached.
    ''' </summary>
    Private WithEvents _viewModel As New TonnageRegionalViewModel
    ''' <summary>
    ''' Assigned in PageLoaded because a WPF page's NavigationService is not available until the
    ''' page is hosted. Assigning Nothing to this WithEvents field detaches the Navigating handler.
    ''' </summary>
    Private WithEvents navigation As NavigationService
    ''' <summary>
    ''' True only while NavigationServiceNavigating runs.
    ''' </summary>
    Private _navigationCalled As Boolean = False
#End Region

#Region "INIT"
    Public Sub New()
        InitializeComponent()
        TraduireForm(Me)
        DataContext = _viewModel
        ucBandeauButtons.InitParametrage()
        ' Sets the initial button state before any selection exists.
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub PageLoaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EcritFunctionName(MethodBase.GetCurrentMethod)
        navigation = NavigationService
    End Sub
#End Region

#Region "METHODE PRIVEE"
    Private Sub MiseAJourAffichageBoutonAction()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Passes the view model's current screen, the list selection (-1 when nothing is selected)
        ' and the MONDIAL location.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_viewModel.EcranEnCours, lvTonnage.SelectedIndex, Declarations.Location.MONDIAL)
        ' Save visibility depends on pending changes, so it is refreshed together with the other
        ' buttons.
        ValiderModifications()
    End Sub

    Private Sub ucBandeauButtons_BtnAjouterProduitClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        _viewModel.Ajouter()
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        _viewModel.Modifier()
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        _viewModel.Supprimer()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Function Fermer() As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' A False result from the view model leaves the page and its buttons unchanged.
        If _viewModel.Fermer Then
            MiseAJourAffichageBoutonAction()
            Return True
        End If
        Return False
    End Function

    Private Sub ucBandeauButtons_BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        ' The result is ignored here; only the navigation handler acts on it.
        Fermer()
    End Sub

    Private Sub ucBandeauButtons_BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        EcritFunctionName(MethodBase.GetCurrentMethod)
        _viewModel.Enregistrer()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub lvTonnage_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvTonnage.SelectionChanged
        EcritFunctionName(MethodBase.GetCurrentMethod)
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub _viewModel_ViewModelChanged() Handles _viewModel.ViewModelChanged
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ValiderModifications()
    End Sub

    Private Sub ValiderModifications()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        If CBool(_viewModel.ModificationApportee) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub lvTonnage_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvTonnage.MouseDoubleClick
        ' A double-click on a row behaves exactly like the Modify button.
        ucBandeauButtons_BtnModifierClick(ucBandeauButtons, New RoutedEventArgs)
    End Sub

    Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Skipped while a navigation is already in progress, so no nested navigation is started
        ' from inside Navigating.
        If Not _navigationCalled Then NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

    ''' <summary>
    ''' Déclenchée au changement de page
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles navigation.Navigating
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Set before Fermer, because closing may raise ViewModelClose during this handler.
        _navigationCalled = True
        If Not _viewModel.FormClosed Then
            If Fermer() Then
                navigation = Nothing
            Else
                ' Cancelling keeps the user on the page when the view model refuses to close.
                e.Cancel = True
            End If
        Else
            navigation = Nothing
        End If
        ' Reset so that a later ViewModelClose raised outside navigation navigates to the empty
        ' page again.
        _navigationCalled = False
    End Sub
#End Region

End Class
