' Code-behind for a WPF page that lists packaging records and drives their editing through a view
' model used as the DataContext. Toolbar clicks, list double-clicks and selection changes are
' forwarded to the view model, and each is followed by a refresh of which toolbar buttons are
' shown. The save button is shown or hidden from the view model's modified state, whenever an
' action runs or the view model raises its change event. Closing is coordinated both ways: a close
' raised by the view model navigates to an empty page, and an outside navigation first asks the
' view model to close.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation

Public Class Param_conditionnement
#Region "Déclarations"
    Private WithEvents _viewModel As New ConditionnementRegionalViewModel
    ''' <summary>
    ''' Set on Loaded, not in the constructor. Setting it to Nothing detaches the Navigating
    ''' handler, because the field is declared WithEvents.
    ''' </summary>
    Private WithEvents navigation As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' True only while the Navigating handler runs, so a ViewModelClose raised during that handler
    ''' does not start a second navigation.
    ''' </summary>
    Private _navigationCalled As Boolean = False
#End Region
#Region "Constructeur"
    Sub New()
        InitializeComponent()
        GestionApplication.TraduireForm(Me)
        Me.DataContext = _viewModel
        ucBandeauButtons.InitParametrage()
        ' Runs after DataContext is set, so the initial button state and save visibility come from
        ' the fresh view model.
        MiseAJourAffichageBoutonAction()
    End Sub
#End Region
#Region "Initialisation"
    Private Sub PageLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        navigation = Me.NavigationService
    End Sub
#End Region

#Region "Gestion des Boutons Action"

    ''' <summary>
    ''' Passes the current screen, the list selection (-1 when nothing is selected) and a fixed
    ''' MONDIAL location. It then re-evaluates the save button, so every action that calls this also
    ''' refreshes save visibility.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucBandeauButtons.MiseAJourAffichageBoutonAction(_viewModel.EcranEnCours, lvConditionnement.SelectedIndex, Declarations.Location.MONDIAL)
        ValiderModifications()
    End Sub

    Private Sub ucBandeauButtons_BtnAjouterProduitClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Ajouter()
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnModifierClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Modifier()
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnSupprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Supprimer()
        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Returns True only when the view model agrees to close, and refreshes the buttons only in
    ''' that case.
    ''' </summary>
    Private Function Fermer(Optional ByVal btnFermer As Boolean = False) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _viewModel.Fermer() = True Then
            MiseAJourAffichageBoutonAction()
            Return True
        End If

        Return False
    End Function

    Private Sub ucBandeauButtons_BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Fermer(True)
    End Sub

    Private Sub ucBandeauButtons_BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Enregistrer()
        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub lvTonnage_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvConditionnement.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        MiseAJourAffichageBoutonAction()
    End Sub

#End Region

#Region "Gestion modifications"
    Private Sub _viewModel_ViewModelChanged() Handles _viewModel.ViewModelChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ValiderModifications()
    End Sub

    Private Sub ValiderModifications()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _viewModel.ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' A double-click on a row behaves exactly like the Modify button.
    ''' </summary>
    Private Sub lvTonnage_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvConditionnement.MouseDoubleClick
        ucBandeauButtons_BtnModifierClick(ucBandeauButtons, New RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Skipped when the close comes from an outside navigation, since that navigation is already
    ''' leaving the page.
    ''' </summary>
    Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _navigationCalled = False Then
            Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If

    End Sub

    ''' <summary>
    ''' If the view model has already closed, the handler only detaches. Otherwise Fermer decides
    ''' whether the navigation goes ahead. The flag is cleared at the end on both paths.
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _navigationCalled = True
        If _viewModel.FormClosed = True Then
            ' si la fermeture provient du viewModel, pas la peine de refermer la fênetre.
            navigation = Nothing
        Else
            If Fermer() = False Then
                e.Cancel = True 'On ne navigue pas si l'utilisateur n'a pas confirmé
            Else
                navigation = Nothing 'On arrete de suivre l'event pour que l'event de navigation ne soit plus déclenché à l'infini.
            End If
        End If
        _navigationCalled = False
    End Sub

End Class
