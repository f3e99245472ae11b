Imports System.Windows.Controls.Primitives
Imports System.Reflection
Imports System.Data.Common
Imports System.Windows.Threading
Imports LansaTro.Produits.ViewModel
Imports System.Windows.Navigation
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Produits.View
''' <summary>
''' Interaction logic for FicheProduit.xaml
''' </summary>
Partial Public Class FicheProduit

    Private _fermetureEnCours As Boolean = False

    Function OnBrowseBack() As ExecutedRoutedEventHandler
        Return Nothing
    End Function

    Private WithEvents _navigation As NavigationService

    'Constructeur
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        GestionTraduction.TraduireForm(Me)

    End Sub

    Private Sub PageLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Assigning the WithEvents field hooks Navigating. The service is read at load, once the
        ' page is hosted.
        _navigation = Me.NavigationService

    End Sub

    Public Event ProduitChanged()

    Private WithEvents _viewModel As FicheProduitViewModel

    Private Sub FormDataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' The DataContext must be a FicheProduitViewModel, or the cast fails.
        _viewModel = DataContext
    End Sub

    Private Sub ViewModelFermer() Handles _viewModel.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Guard flag, reset when the navigation is refused: a repeated request cannot navigate
        ' or close twice.
        If _fermetureEnCours = False Then
            _fermetureEnCours = True
        Else
            Exit Sub
        End If

        ' A Parent that is not a Window (a Frame, for instance) gives Nothing.
        Dim sousWindow = TryCast(Me.Parent, Window)

        If IsNothing(sousWindow) = True Then
            If IsNothing(Me._navigation) = False Then
                Dim pageRevenir = _viewModel.RenvoiePageRevenir()
                _navigation.Navigate(pageRevenir)
            Else
                'Impossible de retourner à la liste
            End If
        Else
            sousWindow.Close()
        End If

    End Sub

    Private Sub ViewModelAjouterCatégorieCalled() Handles _viewModel.AjouterCatégorieCalled
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim nouvellesCategories As New Param_Categorie_Produit
        nouvellesCategories.InitSousWindow()
        Dim newFenetreVide = New WindowVide With {.Content = nouvellesCategories}
        newFenetreVide.ShowDialog()

        ' ShowDialog blocks, so the list is reloaded only after the categories window closes.
        _viewModel.ChargerListeCategories()
    End Sub

    Private Sub NavigationServiceNavigating(sender As Object, e As NavigatingCancelEventArgs) Handles _navigation.Navigating
        'Indique que la page peut être quittée ou pas
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim canBeClosed As Boolean = _viewModel.DemandeFermeture()

        If canBeClosed = False Then
            e.Cancel = True
            _fermetureEnCours = False
        Else
            ' Setting the WithEvents field to Nothing unhooks this handler, so the approved
            ' navigation and any later ones are not asked again.
            _navigation = Nothing
        End If

    End Sub

End Class
End Namespace
