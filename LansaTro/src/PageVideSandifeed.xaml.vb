' Hosts the banner control ucBandeauAccueil on a WPF page and presents it through the IPageVide
' contract. Clicks on the banner are re-raised as the page's own events, so a listener subscribes
' to the page rather than to the banner. When the page loads, the shared MenuSandifeedView
' instance prepares its modules and becomes the banner's binding source.
Imports System.Windows
Imports Torvoro.Reg.SynchroRegionales.UserCtrls
Imports Torvoro.Reg.SynchroRegionales.Views
Imports Torvoro.Reg.SynchroRegionales.Views.Vides

Public Class PageVideSandifeed
    Implements IPageVide
#Region "Evènements"
    ''' <summary>
    ''' These events are the page's public surface for IPageVide; a handler below raises one when
    ''' the matching banner event fires.
    ''' </summary>
    Public Event BtnEleveurClick() Implements IPageVide.BtnEleveurClick
    Public Event BtnProduitClick() Implements IPageVide.BtnProduitClick
    Public Event BtnRationClick() Implements IPageVide.BtnRationClick
    Public Event BtnRoadBookClick() Implements IPageVide.BtnRoadBookClick
    Public Event BtnEpuisetteClick() Implements IPageVide.BtnEpuisetteClick
    Public Event BtnEvremexClick() Implements IPageVide.BtnEvremexClick
    Public Event BtnExitClick() Implements IPageVide.BtnExitClick
    Public Event BtnGestionRationsClick() Implements IPageVide.BtnGestionRationsClick
    Public Event BtnChargementMelangeuseClick() Implements IPageVide.BtnChargementMelangeuseClick
    Public Event BtnHistoriquesClick() Implements IPageVide.BtnHistoriquesClick
    Public Event BtnRationVideClick() Implements IPageVide.BtnRationVideClick
    Public Event BtnTransfertProduitClick() Implements IPageVide.BtnTransfertProduitClick
    Public Event BtnProduitVideClick() Implements IPageVide.BtnProduitVideClick
    Public Event BtnProduitRegionalClick() Implements IPageVide.BtnProduitRegionalClick
    Public Event BtnProduitNationalClick() Implements IPageVide.BtnProduitNationalClick
    Public Event BtnProduitMondialClick() Implements IPageVide.BtnProduitMondialClick
    Public Event BtnMineralALaCarteClick() Implements IPageVide.BtnMineralALaCarteClick

    ''' <summary>
    ''' Each relay takes no arguments and simply forwards. The Handles clause, not the method name,
    ''' decides which banner event triggers it.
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
    ''' Although the name differs, this relay forwards the banner's BtnEvremexClick as the page's
    ''' BtnEvremexClick.
    ''' </summary>
    Private Sub BtnCristalRationMouseDown() Handles ucBandeauAccueil.BtnEvremexClick
        RaiseEvent BtnEvremexClick()
    End Sub

    Private Sub BtnQuitterMouseDown() Handles ucBandeauAccueil.BtnExitClick
        RaiseEvent BtnExitClick()
    End Sub
#End Region

    ''' <summary>
    ''' Holds the single shared view instance, so every page built this way binds to the same
    ''' object.
    ''' </summary>
    Private menuView As MenuSandifeedView = MenuSandifeedView.Instance

    Private Sub PageVide_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Modules are prepared before the assignment below, so the banner's bindings resolve
        ' against a view whose modules are already initialised.
        menuView.InitModules()
        Me.ucBandeauAccueil.DataContext = menuView
    End Sub

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Translation runs after InitializeComponent because the page's controls must exist before
        ' their text can be changed.
        GestionApplication.TraduireForm(Me)
        ' Ajoutez une initialisation quelconque après l'appel d'InitializeComponent().

    End Sub

End Class
