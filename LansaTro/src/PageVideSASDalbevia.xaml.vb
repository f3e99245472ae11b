' A WPF page that hosts the home banner control ucBandeauAccueil and relays the banner's button
' clicks outward as its own IPageVide events, so code holding the page through that interface can
' react to navigation without reaching into the banner. The constructor builds the XAML tree and
' translates the page. The Loaded handler then prepares the shared menu view and makes it the
' banner's data source.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class PageVideSASDalbevia
    Inherits Page
    Implements IPageVide

    ''' <summary>
    ''' Taken from MenuSandifeedView.Instance when the page is constructed; it is the object the
    ''' Loaded handler initializes and binds to the banner.
    ''' </summary>
    Private menuView As MenuSandifeedView = MenuSandifeedView.Instance

    ''' <summary>
    ''' These events carry no arguments, so subscribers learn only which button was pressed.
    ''' </summary>
    Public Event BtnEleveurClick As IPageVide.BtnEleveurClickEventHandler Implements IPageVide.BtnEleveurClick
    Public Event BtnProduitClick As IPageVide.BtnProduitClickEventHandler Implements IPageVide.BtnProduitClick
    Public Event BtnRationClick As IPageVide.BtnRationClickEventHandler Implements IPageVide.BtnRationClick
    Public Event BtnRoadBookClick As IPageVide.BtnRoadBookClickEventHandler Implements IPageVide.BtnRoadBookClick
    Public Event BtnEpuisetteClick As IPageVide.BtnEpuisetteClickEventHandler Implements IPageVide.BtnEpuisetteClick
    Public Event BtnEvremexClick As IPageVide.BtnEvremexClickEventHandler Implements IPageVide.BtnEvremexClick
    Public Event BtnExitClick As IPageVide.BtnExitClickEventHandler Implements IPageVide.BtnExitClick
    Public Event BtnGestionRationsClick As IPageVide.BtnGestionRationsClickEventHandler Implements IPageVide.BtnGestionRationsClick
    Public Event BtnChargementMelangeuseClick As IPageVide.BtnChargementMelangeuseClickEventHandler Implements IPageVide.BtnChargementMelangeuseClick
    Public Event BtnHistoriquesClick As IPageVide.BtnHistoriquesClickEventHandler Implements IPageVide.BtnHistoriquesClick
    Public Event BtnRationVideClick As IPageVide.BtnRationVideClickEventHandler Implements IPageVide.BtnRationVideClick
    Public Event BtnTransfertProduitClick As IPageVide.BtnTransfertProduitClickEventHandler Implements IPageVide.BtnTransfertProduitClick
    Public Event BtnProduitVideClick As IPageVide.BtnProduitVideClickEventHandler Implements IPageVide.BtnProduitVideClick
    Public Event BtnProduitRegionalClick As IPageVide.BtnProduitRegionalClickEventHandler Implements IPageVide.BtnProduitRegionalClick
    Public Event BtnProduitNationalClick As IPageVide.BtnProduitNationalClickEventHandler Implements IPageVide.BtnProduitNationalClick
    Public Event BtnProduitMondialClick As IPageVide.BtnProduitMondialClickEventHandler Implements IPageVide.BtnProduitMondialClick
    Public Event BtnMineralALaCarteClick As IPageVide.BtnMineralALaCarteClickEventHandler Implements IPageVide.BtnMineralALaCarteClick

    ''' <summary>
    ''' Each handler below re-raises one banner event unchanged. The wiring comes from its Handles
    ''' clause, not from the handler's name.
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

    ''' <summary>
    ''' Despite its name, this forwards the banner's Evremex click as BtnEvremexClick.
    ''' </summary>
    Private Sub BtnCristalRationMouseDown() Handles ucBandeauAccueil.BtnEvremexClick
        RaiseEvent BtnEvremexClick()
    End Sub

    ''' <summary>
    ''' Forwards the banner's exit click as BtnExitClick.
    ''' </summary>
    Private Sub BtnQuitterMouseDown() Handles ucBandeauAccueil.BtnExitClick
        RaiseEvent BtnExitClick()
    End Sub

    ''' <summary>
    ''' WPF raises Loaded each time the page enters the visual tree, which can happen more than
    ''' once, so InitModules may run repeatedly.
    ''' </summary>
    Private Sub PageVide_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        menuView.InitModules()
        ' Assigned after InitModules, so the banner's bindings are first evaluated against the
        ' prepared menu view.
        ucBandeauAccueil.DataContext = menuView
    End Sub

    Public Sub New()
        Me.InitializeComponent()
        ' Must follow InitializeComponent, since the page's XAML controls do not exist before that
        ' call.
        GestionTraduction.TraduireForm(Me)
    End Sub

End Class
