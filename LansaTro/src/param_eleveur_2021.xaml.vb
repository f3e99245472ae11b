' Sets up a WPF page whose constructor translates its controls, binds them to a
' ParamEleveurViewModel, and shows either the Icownic or the Caltalin menu according to an
' application-wide flag.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports System.Windows.Threading

''' <summary>
''' Param_Eleveur_2021
''' </summary>
Partial Public Class Param_Eleveur_2021
    Inherits Page

#Region "Declaration des variables"
    Private worker As New BackgroundWorker
    Private edit As Boolean = False
    Private chargement As Boolean = False
    Private paramEleveurVM As New ParamEleveurViewModel
    Private WithEvents navigation As NavigationService
    ''' <summary>
    ''' Refers to the shared MenuIcownicView.Instance rather than to a new view, so state changes
    ''' here affect that one menu.
    ''' </summary>
    Private menuView As MenuIcownicView = MenuIcownicView.Instance
    Private ViewModel As New EleveurViewModel
    Private ongletArchive As Boolean = False
    Private ParentPage As Object
    Private SuppressionCalculModel As New SuppressionCalculModel

    Dim pageParentITK As Boolean = False
    Dim typePageAtelier As Declarations.EcranAtelier
    Dim intTypeEpuisetteSelectionne As Integer

#End Region

#Region "Constructeur"
    Public Sub New()

        ' Cet appel est requis par la conception.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        GestionApplication.TraduireForm(Me)
        ' Bindings declared for this page resolve against the view model held in paramEleveurVM.
        Me.DataContext = paramEleveurVM

        ' The submenu is hidden only when the shared menu is already in the Eleveur state; other
        ' states leave it unchanged.
        If menuView.MenuEtat = MenuEtat.Eleveur Then
            menuView.CacherSousMenu()
        End If

        ' Exactly one of the two menus is visible, and btnAjouterProduit appears only alongside
        ' mnuIcownic.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic = True Then
            mnuCaltalin.Visibility = Visibility.Collapsed
            mnuIcownic.Visibility = Visibility.Visible
            btnAjouterProduit.Visibility = Visibility.Visible
        Else
            mnuCaltalin.Visibility = Visibility.Visible
            mnuIcownic.Visibility = Visibility.Collapsed
            btnAjouterProduit.Visibility = Visibility.Collapsed
        End If

        ' grdPb starts collapsed whichever branch ran above.
        grdPb.Visibility = Visibility.Collapsed

    End Sub

#End Region

End Class
