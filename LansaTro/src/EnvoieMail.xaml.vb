' Code-behind for a WPF mail-sending page that binds to an EnvoieMailViewModel and passes its
' button bar's Validate and Close clicks to that view model. The page can close in two ways: the
' view model's ViewModelClose event navigates to an empty page, and navigating away first asks the
' view model to close. The _navigationCalled flag keeps these two paths from starting a second
' navigation.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Navigation

Public Class EnvoieMail

    Dim WithEvents _viewModel As New EnvoieMailViewModel

    Dim WithEvents navigation As NavigationService
    ''' <summary>
    ''' True only while NavigationServiceNavigating runs, so a ViewModelClose raised from Fermer
    ''' during that handler does not call Navigate again.
    ''' </summary>
    Dim _navigationCalled As Boolean = False

    Public Sub New()

        InitializeComponent()
        DataContext = _viewModel

        ucBandeauButtons.InitValiderFermer()

    End Sub
    Private Sub PageLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        '-- Ecriture log
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Captured on Loaded, once the page is hosted; assigning this WithEvents field is what
        ' hooks up the Navigating handler.
        navigation = Me.NavigationService
    End Sub

#Region "Boutons bandeau"
    Private Sub ucBandeauButtons_BtnValiderClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        '-- Ecriture log
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        _viewModel.Valider()

    End Sub
    Private Sub ucBandeauButtons_BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        '-- Ecriture log
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Fermer()

    End Sub
    Private Function Fermer() As Boolean
        '-- Ecriture log
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        _viewModel.Fermer()
        Return True

    End Function
#End Region

#Region "Navigation"
    'Suite a la demande de fermeture sur le viewModel.
    Private Sub _viewModel_ViewModelClose() Handles _viewModel.ViewModelClose
        '-- Ecriture log
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not (_navigationCalled) Then
            ' This navigation raises Navigating in turn, so the page is detached or closed through
            ' NavigationServiceNavigating.
            NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If

    End Sub
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating

        '-- Ecriture log
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        _navigationCalled = True
        If _viewModel.FormClosed Then
            ' Clearing the field unhooks the handler, so later navigations of the host no longer
            ' reach this page.
            navigation = Nothing
        Else
            If Not Fermer() Then
                e.Cancel = True
            Else
                navigation = Nothing
            End If
        End If
        _navigationCalled = False

    End Sub

#End Region

End Class
