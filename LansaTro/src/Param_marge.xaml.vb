' Binds a view model as the page's data context and routes the button strip's Valider and Fermer
' clicks to it, closing after a successful save. Navigating away asks the view model to close and
' cancels the navigation if it refuses. A close raised by the view model itself sends the page to
' an empty page, unless the close began inside the navigation handler.
Imports BaseApplication.Exceptions
Imports BaseApplication
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Navigation

Partial Public Class Param_marge

   Private WithEvents _viewModel As New MargeRegionalViewModel

   Private WithEvents navigation As NavigationService
   ''' <summary>
   ''' Set only while the Navigating handler runs, so a close raised from inside it does not start a
   ''' second navigation.
   ''' </summary>
   Private _navigationCalled As Boolean = False

   Public Sub New()
      InitializeComponent()
      GestionApplication.TraduireForm(Me)
      Me.DataContext = _viewModel
      ucBandeauButtons.InitValiderFermer()
      MiseAJourAffichageBoutonAction()
   End Sub

   Private Sub PageLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

      ' The handler on Navigating is hooked only once this WithEvents field is assigned, which
      ' happens after the page has loaded.
      navigation = NavigationService
   End Sub

   Private Sub MiseAJourAffichageBoutonAction()
      Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

      ucBandeauButtons.MiseAJourAffichageBoutonAction()
   End Sub

   Private Function Fermer() As Boolean
      Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

      If _viewModel.Fermer Then
         MiseAJourAffichageBoutonAction()
         Return True
      Else
         Return False
      End If
   End Function

   Private Sub ucBandeauButtons_BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
      Fermer()
   End Sub

   Private Sub ucBandeauButtons_BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
      Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

      If _viewModel.Enregistrer Then
         Fermer()
      End If
      ' Runs whether or not saving succeeded, so the buttons are refreshed after a failed save
      ' too.
      MiseAJourAffichageBoutonAction()
   End Sub

   Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
      Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

      If Not _navigationCalled Then
         NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
      End If
   End Sub

   Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
      Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

      _navigationCalled = True
      If _viewModel.FormClosed Then
         ' Clearing the WithEvents field detaches the Navigating handler, so later navigations are
         ' no longer intercepted.
         navigation = Nothing
      Else
         If Not Fermer() Then
            ' The view model refused to close, so the page stays where it is.
            e.Cancel = True
         Else
            navigation = Nothing
         End If
      End If
      _navigationCalled = False
   End Sub

End Class
