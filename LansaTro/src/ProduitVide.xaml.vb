' Presents an empty product page: construction translates the form, clears
' EcranParametrageModele.MenuX on the shared menu view and hides banner buttons; closing
' reactivates the main menu, then navigates to an empty page.
Partial Public Class ProduitVide
    Private menuView As MenuIcownicView = MenuIcownicView.Instance

    Public Sub New()

        InitializeComponent()

        'Ajout pour traduction
        GestionApplication.TraduireForm(Me)

        ' Remettre à Nothing ecranparam
        menuView.EcranParametrageModele.MenuX = Nothing
        ' Cacher Boutons derriere le menu
        Me.ucBandeauButtons.InitFermer()

    End Sub

    Private Sub BtnFermerClick(sender As Object, e As Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
        menuView.ActiverMainMenu()

        NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

End Class
