' Code-behind for a page that shows the view model's bases as extra grid columns and controls how
' the page is left. Assigning DataContext stores the view model in a WithEvents field, which wires
' its events to the handlers below and rebuilds the columns. Once loaded, the page keeps its
' NavigationService so it can veto navigation while the view model forbids closing. It can also
' navigate on to a product page or close itself.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports LansaTro.ApplicationJalveLio
Imports LansaTro.Evremex.Model

Namespace Evremex
Public Class AjoutEvremex

    Public Function OnBrowseBack() As System.Windows.Input.ExecutedRoutedEventHandler
        'In OnBrowseBack we disable the default behavior of the back and forward
        'buttons.
        'By returning a null command, we disable the default behaviour of pressing the 
        'back and forward buttons
        Return Nothing

    End Function

#Region "Init"
    Sub New()
        InitializeComponent()
        GestionTraduction.TraduireForm(Me)
    End Sub

    Private WithEvents _viewModel As EvremexRecetteVM
    Private WithEvents navigation As NavigationService

    Private Sub FormDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Assigning the WithEvents field moves the Fermer, AtelierValider and ViewModelOpenProduit
        ' handlers onto the new view model.
        _viewModel = Me.DataContext
        Me.ChargerReferenceBase()
    End Sub

    Private Sub ChargerReferenceBase()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If Not IsNothing(_viewModel.ListeBases) Then

            Dim Liste As List(Of Model.Base) = _viewModel.ListeBases

            ' The first two columns stay fixed. Earlier dynamic columns are dropped so that a
            ' rebuild does not duplicate them. For example, three bases give columns 3 to 5, bound
            ' to Valeurs[0] to Valeurs[2].
            While dgBase.Columns.Count > 2
                dgBase.Columns.Remove(dgBase.Columns.Last)
            End While
            For i As Integer = 0 To Liste.Count - 1
                'Ajout de la nouvelle colonne
                Dim newCol As New DataGridTextColumn
                newCol.Header = GestionTraduction.Traduire("Base ", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant) & Liste(i).Nom
                ' Column i reads index i of each row's Valeurs, so that list must follow the order
                ' of ListeBases.
                Dim mib As New Data.Binding("Valeurs[" & i & "]")
                newCol.Binding = mib
                newCol.Width = 100
                dgBase.Columns.Add(newCol)

            Next
        End If
    End Sub

    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If _viewModel.FermerurePossible = False Then
            e.Cancel = True
            Return
        Else
            'Remove Event Handler
            navigation = Nothing
        End If
    End Sub

    Private Sub AjoutEvremexLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' NavigationService is Nothing when the page is not in a navigation host, and then the
        ' navigation steps below are skipped.
        Me.navigation = Me.NavigationService
    End Sub

#End Region

    Private Sub _viewModel_Fermer() Handles _viewModel.Fermer
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' When the parent is a window the page closes it; otherwise the page is replaced by an
        ' empty page.
        Dim win As Window = Me.Parent
        If IsNothing(win) Then
            If Not IsNothing(navigation) Then
                navigation.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
            End If
        Else
            win.Close()
        End If
    End Sub

    Private Sub _viewModel_AtelierValider() Handles _viewModel.AtelierValider
        Me.ChargerReferenceBase()
    End Sub


    Private Sub _viewModel_ViewModelOpenProduit() Handles _viewModel.ViewModelOpenProduit
        Dim tmp As New Param_Produit
        tmp.SetProduit(EnumsApplication.Location.ELEVEUR, 0, False)
        ' Passes the product the view model created to the product page before navigating there.
        tmp.Init(Nothing, _viewModel.GetProduitCree)
        MenuIcownicView.Instance.AfficherMenuProduitEleveur()
        If Not IsNothing(navigation) Then
            navigation.Navigate(tmp)
        End If

    End Sub

End Class
End Namespace
