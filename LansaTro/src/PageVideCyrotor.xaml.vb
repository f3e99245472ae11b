' Turns the home banner's button events into this page's own IPageVide events, so a host can react
' to menu choices without reaching into the banner control. On load, it initialises the shared
' menu view's modules and binds the banner to that view. The constructor builds the controls and
' then translates them.
Partial Public Class PageVideCyrotor
    Implements IPageVide

    ''' <summary>
    ''' Declaring these events through IPageVide lets a host subscribe through the interface alone;
    ''' the handlers below raise seven of them.
    ''' </summary>
    Event BtnEleveurClick() Implements IPageVide.BtnEleveurClick
    Event BtnProduitClick() Implements IPageVide.BtnProduitClick
    Event BtnRationClick() Implements IPageVide.BtnRationClick
    Event BtnRoadBookClick() Implements IPageVide.BtnRoadBookClick
    Event BtnEpuisetteClick() Implements IPageVide.BtnEpuisetteClick
    Event BtnEvremexClick() Implements IPageVide.BtnEvremexClick
    Event BtnExitClick() Implements IPageVide.BtnExitClick
    Event BtnGestionRationsClick() Implements IPageVide.BtnGestionRationsClick
    Event BtnChargementMelangeuseClick() Implements IPageVide.BtnChargementMelangeuseClick
    Event BtnHistoriquesClick() Implements IPageVide.BtnHistoriquesClick
    Event BtnRationVideClick() Implements IPageVide.BtnRationVideClick
    Event BtnTransfertProduitClick() Implements IPageVide.BtnTransfertProduitClick
    Event BtnProduitVideClick() Implements IPageVide.BtnProduitVideClick
    Event BtnProduitRegionalClick() Implements IPageVide.BtnProduitRegionalClick
    Event BtnProduitNationalClick() Implements IPageVide.BtnProduitNationalClick
    Event BtnProduitMondialClick() Implements IPageVide.BtnProduitMondialClick
    Event BtnMineralALaCarteClick() Implements IPageVide.BtnMineralALaCarteClick

    ''' <summary>
    ''' Each handler relays a banner event unchanged, so subscribers never touch ucBandeauAccueil
    ''' directly.
    ''' </summary>
    Private Sub BtnEleveueMouseDown() Handles ucBandeauAccueil.BtnEleveurClick
        RaiseEvent BtnEleveurClick()
    End Sub

    Private Sub BtnProduitMouseDown() Handles ucBandeauAccueil.BtnProduitClick
        RaiseEvent BtnProduitClick()
    End Sub

    Private Sub BtnRationMouseDown() Handles ucBandeauAccueil.BtnRationClick
        RaiseEvent BtnRationClick()
    End Sub

    Private Sub BtnRoadBookMouseDown() Handles ucBandeauAccueil.BtnRoadBookClick
        RaiseEvent BtnRoadBookClick()
    End Sub

    Private Sub BtnEpuisetteMouseDown() Handles ucBandeauAccueil.BtnEpuisetteClick
        RaiseEvent BtnEpuisetteClick()
    End Sub

    Private Sub BtnCristalRationMouseDown() Handles ucBandeauAccueil.BtnEvremexClick
        RaiseEvent BtnEvremexClick()
    End Sub

    Private Sub BtnQuitterMouseDown() Handles ucBandeauAccueil.BtnExitClick
        RaiseEvent BtnExitClick()
    End Sub

    ''' <summary>
    ''' Holds the shared Instance rather than a new object, so this page and any other user of
    ''' Instance see the same modules.
    ''' </summary>
    Private menuView As MenuSandifeedView = MenuSandifeedView.Instance

    ''' <summary>
    ''' Modules are initialised before the banner gets the view as DataContext, so its bindings see
    ''' initialised state. WPF can raise Loaded again when the page re-enters the visual tree, which
    ''' repeats both steps.
    ''' </summary>
    Private Sub PageVide_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        menuView.InitModules()
        ucBandeauAccueil.DataContext = menuView
    End Sub

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Runs after InitializeComponent because the controls to translate exist only once it has
        ' built them.
        GestionTraduction.TraduireForm(Me)
    End Sub
End Class
