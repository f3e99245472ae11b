' Code-behind for a WPF page that relays button clicks from its header control, ucBandeauAccueil,
' to listeners of IPageVide. Each handler catches one header click event and re-raises the
' matching event on the page, so consumers subscribe to the page, not the control. On load, the
' shared MenuSandifeedView initializes its modules and becomes the header's DataContext.
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports MoutonCollection.ApplicationManager.UIManager

Public Class PageVideVelvatra
    Implements IPageVide

    ''' <summary>
    ''' Holds the process-wide singleton, so every instance of this page binds its header to the
    ''' same view state.
    ''' </summary>
    Private menuView As MenuSandifeedView = MenuSandifeedView.Instance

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
        ''' Relays carry no arguments, so subscribers learn only which button was pressed.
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
        ''' Despite its name, this handler forwards the header's Evremex click.
        ''' </summary>
        Private Sub BtnCristalRationMouseDown() Handles ucBandeauAccueil.BtnEvremexClick
            RaiseEvent BtnEvremexClick()
        End Sub

        Private Sub BtnQuitterMouseDown() Handles ucBandeauAccueil.BtnExitClick
            RaiseEvent BtnExitClick()
        End Sub

        ''' <summary>
        ''' WPF can raise Loaded more than once, such as when the page re-enters the visual tree, so
        ''' InitModules may run repeatedly; the DataContext is assigned afterwards so bindings
        ''' resolve against initialized modules.
        ''' </summary>
        Private Sub PageVide_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
            menuView.InitModules()
            ucBandeauAccueil.DataContext = menuView
        End Sub

        ''' <summary>
        ''' InitializeComponent must run first so the named XAML controls exist before TraduireForm
        ''' translates the page.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            GestionApplication.TraduireForm(Me)
        End Sub
    End Class
