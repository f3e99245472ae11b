' Code-behind for a WPF page that relays clicks from its banner control, ucBandeauAccueil, as the
' page's own IPageVide events, so a host subscribing through the interface never touches the
' banner directly. The shared menu view object is prepared and bound to the banner when the page
' loads, and the constructor translates the page once its controls exist.
Imports System.Windows.Media.Animation

Public Class PageVideJambon : Implements IPageVide

    ''' <summary>
    ''' Holds the shared MenuCaltalinView instance, so any state InitModules sets up is shared with
    ''' other users of that instance.
    ''' </summary>
    Private menuView As MenuCaltalinView = MenuCaltalinView.Instance

    ''' <summary>
    ''' These events are declared to implement IPageVide, so a host holding only the interface can
    ''' subscribe to them.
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
    ''' Each handler re-raises the matching banner event with no arguments. Despite the MouseDown
    ''' names, they are bound to the banner's click events.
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
    ''' The banner's BtnEvremexClick is relayed here, under a handler name that differs from the
    ''' event name.
    ''' </summary>
    Private Sub BtnCristalRationMouseDown() Handles ucBandeauAccueil.BtnEvremexClick
        RaiseEvent BtnEvremexClick()
    End Sub

    Private Sub BtnQuitterMouseDown() Handles ucBandeauAccueil.BtnExitClick
        RaiseEvent BtnExitClick()
    End Sub

    ''' <summary>
    ''' WPF can raise Loaded more than once, so InitModules may run again on the shared instance.
    ''' The modules are initialised before the banner's DataContext is set, so its bindings first
    ''' read the prepared state.
    ''' </summary>
    Private Sub PageVide_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.menuView.InitModules()
        Me.ucBandeauAccueil.DataContext = Me.menuView
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent because the page's controls must already exist to be
        ' translated.
        GestionTraduction.TraduireForm(Me)
    End Sub
End Class
