' Code-behind for the formula page. The constructor translates the page and sets up a button bar
' with Close, Export and Import. Every button handler passes the work to the view model taken from
' DataContext, then shows or hides the Save button to match ModificationApportee. Leaving the page
' is checked with ValiderFermeture in two places: the Close button navigates to the empty page
' itself, and the Navigating handler on the captured NavigationService can cancel any other
' navigation. _navigationCalled and clearing navigation keep these two checks from both running
' for the same navigation.
Imports System.Windows.Navigation

Namespace Evremex
    Public Class EvremexFormules

        Private WithEvents _viewModel As EvremexFormulesViewModel
        ''' <summary>
        ''' Declared WithEvents so that setting it to Nothing detaches NavigationServiceNavigating,
        ''' and assigning the page's service attaches it.
        ''' </summary>
        Private WithEvents navigation As NavigationService
        ''' <summary>
        ''' True only while NavigationServiceNavigating is running its check; Fermer does nothing
        ''' while it is set.
        ''' </summary>
        Private _navigationCalled As Boolean = False

        Public Sub New()
            InitializeComponent()

            GestionTraduction.TraduireForm(Me)
            ucBandeauButtons.InitFermer()
            ucBandeauButtons.AfficherBtnExport()
            ucBandeauButtons.AfficherBtnImport()
        End Sub

        Private Sub PageLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Captured on Loaded rather than in the constructor, because NavigationService is only
            ' available once the page is hosted by a navigator.
            navigation = Me.NavigationService
        End Sub

        Private Sub FormDataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            ' DirectCast throws if DataContext holds another type; the handlers below all assume
            ' _viewModel has been set here before any button is used.
            _viewModel = DirectCast(Me.DataContext, EvremexFormulesViewModel)
        End Sub
        Private Sub ucBandeauButtons_BtnExportClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnExportClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            _viewModel.ExporterFichier()
            ' Export and import can change the model, so the Save button state is recomputed after
            ' each one.
            ValiderModifications()
        End Sub

        Private Sub ucBandeauButtons_BtnImportClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImportClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            _viewModel.ImporterFichier()
            ValiderModifications()
        End Sub

        Private Sub ucBandeauButtons_BtnFermerClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Fermer()
        End Sub

        Private Sub Fermer()
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If Not _navigationCalled Then
                If _viewModel.ValiderFermeture Then
                    ' Detaching the handler first means the navigation below does not trigger
                    ' NavigationServiceNavigating and ValiderFermeture is not asked a second time.
                    navigation = Nothing
                    Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                End If
            End If

        End Sub

        Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs) Handles navigation.Navigating
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            _navigationCalled = True
            If Not _viewModel.ValiderFermeture Then
                ' Cancelling keeps the page open; the flag is reset so a later Close or navigation
                ' is checked again.
                e.Cancel = True
                _navigationCalled = False
                Return
            End If
            ' Once leaving is approved, the page stops listening to the navigation service.
            navigation = Nothing
            _navigationCalled = False
        End Sub

        Private Sub ucBandeauButtons_BtnEnregistrerClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
            _viewModel.EnregistrerModifications()
            ValiderModifications()
        End Sub

        ''' <summary>
        ''' Called after every action that can change data, so Save is visible only while the model
        ''' reports pending changes.
        ''' </summary>
        Private Sub ValiderModifications()
            If _viewModel.ModificationApportee Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End Sub
    End Class
End Namespace
