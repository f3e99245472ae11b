Imports System.Windows.Controls

Public Class CalculVide

    ''' <summary>
    ''' Initialise une nouvelle instance de la classe <see cref="LansaTro.CalculVide" />.
    ''' </summary>
    Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Must follow InitializeComponent so the page's controls exist when their texts are
        ' translated.
        GestionApplication.TraduireForm(Me)

        menuView.EcranParametrageModele.MenuX = Nothing
        ucBandeauButtons.InitFermer()
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)

        menuView.ActiverMainMenu()
        Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

#Region "Attributs"

    ''' <summary>
    ''' Initialized before the constructor body runs, so the constructor can already use it.
    ''' </summary>
    Private menuView As MenuIcownicView = MenuIcownicView.Instance

#End Region

End Class
