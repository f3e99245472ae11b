' Code-behind for a WPF connection page that takes its PageConnexionViewModel from DataContext and
' gives the embedded proxy-settings control its own ParametresProxyViewModel. When that proxy view
' model raises ReconnectionCalled, the page passes the proxy parameters to the page view model for
' a reconnection. Once loaded, the page also listens to its NavigationService so that leaving the
' page goes through BtnFermerClick.
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class PageConnexion
    Inherits Page

    Private WithEvents _viewModel As PageConnexionViewModel
    Private WithEvents _proxyViewModel As New ParametresProxyViewModel
    Private WithEvents navigation As System.Windows.Navigation.NavigationService
    Dim _navigationCalled As Boolean = False  ' Permet de savoir si une autre page a été appelée avant que l'utilisateur ait pu répondre à la boite de dialogue lui demandant s'il veut sauvegarder
#Region "Gestionnaire"
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        GestionTraduction.TraduireForm(Me)
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ucBandeauButtons.InitFermer()
        ucParametresProxy.DataContext = _proxyViewModel
    End Sub

    Private Sub PageLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' A WPF page has no NavigationService until it is hosted, so the WithEvents field is
        ' hooked here rather than in the constructor.
        navigation = NavigationService
    End Sub


    Private Sub FormDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _viewModel = Me.DataContext
    End Sub


    ''' <summary>
    ''' Appel page suivante
    ''' </summary>
    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Passing Me as sender makes BtnFermerClick return True, so navigation goes ahead.
        ' Clearing the WithEvents field then detaches this handler, so later navigations from the
        ' host are not intercepted.
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If
    End Sub
#End Region

#Region " gestion evnmt reconnexion via changement proxy manuel "
    Private Sub _proxyViewModel_ReconnectionCalled() Handles _proxyViewModel.ReconnectionCalled
        ' Relies on DataContext having been set, because _viewModel is assigned only in
        ' FormDataContextChanged.
        _viewModel.Reconnecter(_proxyViewModel.RenvoieParametresProxy)
    End Sub

#End Region

#Region "Clics des boutons"

    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Dim retour As Boolean = True
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Only the real close button takes this branch: it navigates to the empty page and returns
        ' False. That navigation fires Navigating, which calls back here with Me as sender and
        ' gets True.
        If sender.Equals(ucBandeauButtons.btnFermer) Then
            Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
            retour = False
        End If
        Return retour
    End Function
#End Region

End Class
