' Page code-behind that edits a set of records through a view model, which is regional or national
' depending on the location passed in. Each toolbar click and each list or form event is passed to
' the view model. The page then refreshes the toolbar from the view model's current screen and its
' modified flag. Leaving the page is intercepted: the view model is asked to close, and the
' navigation is cancelled if closing is refused. When the view model raises its own close event,
' the page navigates to an empty page unless a navigation is already under way.
Imports System.Windows
Imports System.Windows.Controls

Public Class Param_CDC
    Inherits System.Windows.Controls.Page

#Region "Initialisation des champs"

    ''' <summary>
    ''' Declared WithEvents so the ViewModelChanged and ViewModelClose handlers below receive its
    ''' events. Only the location constructor assigns it; the parameterless constructor leaves it
    ''' Nothing.
    ''' </summary>
    Private WithEvents _viewModel As CDCCommunViewModel
    ''' <summary>
    ''' Held WithEvents so its Navigating event reaches NavigationServiceNavigating. Setting it to
    ''' Nothing detaches that handler.
    ''' </summary>
    Private WithEvents navigation As System.Windows.Navigation.NavigationService
    ''' <summary>
    ''' True only while NavigationServiceNavigating runs. If closing the view model raises
    ''' ViewModelClose during that handler, this flag stops the page from starting a second
    ''' navigation.
    ''' </summary>
    Private _navigationCalled As Boolean = False

#End Region

#Region "FORM"

    ''' <summary>
    ''' Translates the form but sets no view model and no data context.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        TraduireForm(Me)
    End Sub

    Public Sub New(ByVal location As Declarations.Location)
        MyBase.New()
        InitializeComponent()
        TraduireForm(Me)

        ' Any location other than REGIONAL, national included, gets the national view model.
        If location = Declarations.Location.REGIONAL Then
            _viewModel = New CDCRegionalViewModel()
        Else
            _viewModel = New CDCNationalViewModel()
        End If

        ' The data context and column headers are set from the view model before the toolbar is
        ' initialised and refreshed, because the refresh reads the view model's screen state.
        DataContext = _viewModel

        colMaxi.Header = _viewModel.HeaderMaxi
        colMini.Header = _viewModel.HeaderMini

        ucBandeauButtons.InitParametrage()

        MiseAJourAffichageBoutonAction()

        MettreAJourGridEntetes()
    End Sub

    ''' <summary>
    ''' Shows exactly one of the unit and percentage columns: unit when HorsRation is False,
    ''' percentage when it is True. This runs only from the constructor, so a later change of
    ''' HorsRation is not reflected.
    ''' </summary>
    Private Sub MettreAJourGridEntetes()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not _viewModel.HorsRation Then
            colUnite.Visibility = Visibility.Visible
            colPourcentage.Visibility = Visibility.Collapsed
        Else
            colUnite.Visibility = Visibility.Collapsed
            colPourcentage.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub PageLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' NavigationService is reached here rather than in the constructor, so the guard is
        ' attached to the service hosting the loaded page.
        navigation = Me.NavigationService
    End Sub

    ''' <summary>
    ''' The toolbar state is computed from the current screen and the list's selected index, which
    ''' is -1 when no row is selected. The method ends with ValiderModifications, so Save visibility
    ''' follows the modified flag after every refresh.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ucBandeauButtons.MiseAJourAffichageBoutonAction(_viewModel.EcranEnCours, lvCDC.SelectedIndex, Declarations.Location.MONDIAL)

        ' "Copy from" is offered on every screen except the list, where the screen opens.
        If _viewModel.EcranEnCours <> EtatEcran.CONSULTATION_LISTE Then
            ucBandeauButtons.AfficherBtnCopierDepuis()
        End If

        ValiderModifications()
    End Sub

#End Region

#Region "UserControl BandeauButtons"

    Private Sub ucBandeauButtons_BtnAjouterProduitClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Ajouter()

        txtNom.Focus()

        MiseAJourAffichageBoutonAction()
    End Sub


    Private Sub ucBandeauButtons_BtnModifierClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Modifier()
        txtNom.Focus()

        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub ucBandeauButtons_BtnSupprimerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Supprimer()

        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Returns the view model's verdict on closing. The toolbar is refreshed only when closing
    ''' succeeds. The Close button ignores the result; the navigation guard uses it to cancel.
    ''' </summary>
    Private Function Fermer() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If _viewModel.Fermer() Then
            MiseAJourAffichageBoutonAction()
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub ucBandeauButtons_BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Fermer()
    End Sub

    Private Sub ucBandeauButtons_BtnEnregistrerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.Enregistrer()

        MiseAJourAffichageBoutonAction()
    End Sub

#End Region

#Region "Control lvTonnage"

    Private Sub lvTonnage_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvCDC.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        MiseAJourAffichageBoutonAction()
    End Sub
#End Region

#Region "Control _viewModel"
    Private Sub _viewModel_ViewModelChanged() Handles _viewModel.ViewModelChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ValiderModifications()
    End Sub

    Private Sub ValiderModifications()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The Save button is shown only while the view model reports unsaved changes.
        If _viewModel.ModificationApportee Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
#End Region

#Region "Control lvTonnage"

    Private Sub lvTonnage_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvCDC.MouseDoubleClick
        ' A double-click on a row runs the same path as the Modify button.
        ucBandeauButtons_BtnModifierClick(ucBandeauButtons, New RoutedEventArgs)
    End Sub
#End Region

#Region "Control lvProduits"
    Private Sub BtnAjouterMP_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnAjouterMP.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _viewModel.AjouterMP()
        ValiderModifications()
    End Sub

    Private Sub BtnSupprimerMP_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnAjouterMP.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' The clicked button's DataContext is the row item. Anything that is not a
        ' EvremexCDCRegionalProduitRegional is ignored.
        Dim element = TryCast(e.OriginalSource.DataContext, EvremexCDCRegionalProduitRegional)
        If Not IsNothing(element) Then
            ' After removal, Save visibility is re-evaluated because the list has changed.
            _viewModel.SupprimerMP(element)
            ValiderModifications()
        End If
    End Sub

    Private Sub chkProduction_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ValiderModifications()
    End Sub
#End Region

#Region "Fiche"
    ''' <summary>
    ''' Each edit in the form re-checks the modified flag, so Save appears as soon as a change is
    ''' made.
    ''' </summary>
    Private Sub txtLibelle_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        ValiderModifications()
    End Sub

    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ValiderModifications()
    End Sub

    Private Sub dgNutriments_CellEditEnding(ByVal sender As System.Object, ByVal e As System.Windows.Controls.DataGridCellEditEndingEventArgs)
        ValiderModifications()
    End Sub

#End Region

    Private Sub ucBandeauButtons_BtnCopieClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnCopierDepuisClick
        ' Only opens the view model's choice of a record to copy from; the toolbar is not
        ' refreshed here.
        _viewModel.AfficherChoixCDC()
    End Sub

#Region "Navigation"


    Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Skipped while the Navigating handler runs, because that navigation is already leaving
        ' the page.
        If Not _navigationCalled Then
            Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If
    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        _navigationCalled = True

        ' If the form is already closed, the handler is detached and navigation goes ahead.
        ' Otherwise, a refused Fermer sets e.Cancel, so the user stays on the page with the
        ' handler still attached. The next attempt to leave is then checked again.
        If _viewModel.FormClosed Then
            navigation = Nothing
        Else
            If Not Fermer() Then
                e.Cancel = True
            Else
                navigation = Nothing
            End If
        End If

        ' Reset so that a later close requested by the view model itself navigates to the empty
        ' page.
        _navigationCalled = False
    End Sub



#End Region
End Class
