' Relays clicks from the embedded home banner control to the page's own IPageVide events, so
' whoever hosts the page only listens through that interface. When the page loads, it sets up the
' modules of the shared menu view and binds the banner to it. Elements are translated right after
' they are built in the constructor.
Partial Public Class PageVideElvevan
    Implements IPageVide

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
    ''' Shared single instance of the menu view, which also becomes the banner's DataContext on
    ''' load.
    ''' </summary>
    Private menuView As MenuSandifeedView = MenuSandifeedView.Instance

    ''' <summary>
    ''' Each handler below only re-raises the same-named event of this page; despite the MouseDown
    ''' names, they react to the banner's click events.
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
    ''' Forwards the Evremex click, whatever the handler name says.
    ''' </summary>
    Private Sub BtnCristalRationMouseDown() Handles ucBandeauAccueil.BtnEvremexClick
        RaiseEvent BtnEvremexClick()
    End Sub

    Private Sub BtnQuitterMouseDown() Handles ucBandeauAccueil.BtnExitClick
        RaiseEvent BtnExitClick()
    End Sub
    ''' <summary>
    ''' Modules are initialized before the DataContext is assigned, so the banner's bindings see a
    ''' ready menu view; WPF can raise Loaded again if the page is re-attached, repeating both
    ''' steps.
    ''' </summary>
    Private Sub PageVide_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.menuView.InitModules()
        Me.ucBandeauAccueil.DataContext = menuView
    End Sub

    ''' <summary>
    ''' Translation must follow InitializeComponent, since the elements to translate only exist
    ''' afterwards.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Traduire les éléments de la page
        TraduireForm(Me)

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub

End Class
