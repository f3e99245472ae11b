' A WPF page that relays clicks from its ucBandeauAccueil banner as its own IPageVide events, so a
' host subscribes to the page through the interface instead of to the banner control. When the
' page loads, it initialises the modules of the shared MenuCaltalinView and only then binds the
' banner to that view. The constructor builds the XAML controls first and then hands the page to
' GestionApplication.TraduireForm.
Imports System.Windows.Controls
Imports LansaTro.Constants.MenuAction

''' <summary>
''' Logique d'interaction pour PageVideSyvatro.xaml
''' </summary>
Partial Public Class PageVideSyvatro
    Inherits Page
    Implements IPageVide


#Region "Event"
    Public Event BtnEleveurClick() Implements IPageVide.BtnEleveurClick

    Public Event BtnProduitClick() Implements IPageVide.BtnProduitClick

    Public Event BtnRationClick() Implements IPageVide.BtnRationClick

    Public Event BtnRoadBookClick() Implements IPageVide.BtnRoadBookClick

    Public Event BtnEpuisetteClick() Implements IPageVide.BtnEpuisetteClick

    ''' <summary>
    ''' Bouton Evremex
    ''' </summary>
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
#End Region

    ''' <summary>
    ''' Shared instance, so module state set by InitModules is seen by every other user of
    ''' MenuCaltalinView.Instance.
    ''' </summary>
    Private menuView As MenuCaltalinView = MenuCaltalinView.Instance

#Region "Method"
    ''' <summary>
    ''' Each handler in this region re-raises the matching page event with no arguments, so the page
    ''' adds nothing between the banner click and the host.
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
    ''' The banner's Evremex click is re-raised as BtnEvremexClick, whatever this method is named.
    ''' </summary>
    Private Sub BtnCristalRationMouseDown() Handles ucBandeauAccueil.BtnEvremexClick
        RaiseEvent BtnEvremexClick()
    End Sub

    Private Sub BtnQuitterMouseDown() Handles ucBandeauAccueil.BtnExitClick
        RaiseEvent BtnExitClick()
    End Sub
#End Region

    Private Sub PageVide_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' InitModules runs before the banner is bound, so bindings evaluated on assignment read
        ' module state that is already initialised.
        Me.menuView.InitModules()

        ' The banner binds to the shared view object, the same instance that InitModules just
        ' updated.
        Me.ucBandeauAccueil.DataContext = menuView
    End Sub

    ''' <summary>
    ''' TraduireForm is called after InitializeComponent so that the controls declared in the XAML
    ''' already exist when the page is passed to it.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Call GestionApplication.TraduireForm(Me)
    End Sub

End Class
