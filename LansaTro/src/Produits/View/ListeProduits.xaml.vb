' Code-behind for a product list page that turns the view model's events into navigation, dialogs
' and a send-product panel. The view model comes from DataContext, and its events for open, add,
' list, export, Libra and close drive the handlers here. Open and add both build a FicheProduit
' whose DataContext is the view model returned by ModifierProduit or AjouterProduit, then pass it
' to AfficherFiche. The NavigationService is cached when the page loads, and while that cache is
' Nothing the forms fall back to a modal window. The send-product panel is shown and hidden only
' through the view model's AfficheEnvoieProduit flag.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports LansaTro.Produits.ViewModel
Imports LansaTro.Produits.Model

Namespace Produits.View
    Partial Public Class ListeProduits
        Inherits System.Windows.Controls.Page

        'Objet contenant les données de la page
        Private WithEvents _viewModel As ListeProduitsViewModel
        Private _navigationCalled As Boolean = False
        ''' <summary>
        ''' Set when the page loads and left Nothing when the page has no navigation host;
        ''' AfficherFiche and the close handler both test it.
        ''' </summary>
        Private WithEvents navigation As NavigationService

        Public Sub New()

            ' Cet appel est requis par le concepteur.
            InitializeComponent()
            ' Runs after InitializeComponent so the controls it receives already exist.
            Call TraduireForm(Me)
        End Sub

        Private Sub PageLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Captured here rather than in the constructor because NavigationService is only
            ' available once the page is attached to its host.
            navigation = NavigationService
            txtRecherche.Focus()
        End Sub

        Private Sub FormDataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            ' Because the field is declared WithEvents, assigning a new DataContext moves every
            ' Handles _viewModel handler below to the new view model.
            _viewModel = DataContext
        End Sub

        Private Sub ViewModelProduitChoisiChanged(produitChoisi As ProduitSnapshot, e As RoutedEventArgs) Handles _viewModel.ProduitChoisiChanged
            lvProduit.ScrollIntoView(produitChoisi)
        End Sub

        Private Sub LvProduitKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles lvProduit.KeyDown
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Any key pressed in the list sends focus back to the search box.
            txtRecherche.Focus()
        End Sub

        Private Sub TxtRechercheLostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles txtRecherche.LostFocus
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Clearing the search text on focus loss means each new search starts from an empty
            ' string.
            _viewModel.TextRecherche = ""
        End Sub

        Private Sub LvProduitMouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvProduit.MouseDoubleClick
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            OuvrirProduit()
        End Sub

        Private Sub OptEnvoieProduit_Fermer(sender As Object, e As EventArgs) Handles optEnvoieProduit.Fermer
            ' Reverses what the export and Libra handlers do by setting the view model flag back
            ' to False.
            _viewModel.AfficheEnvoieProduit = False
        End Sub

        Private Sub ViewModelOuvrirProduitCalled() Handles _viewModel.OuvrirProduitCalled
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            OuvrirProduit()
        End Sub

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Procédure : OuvrirProduit
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Sub OuvrirProduit()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' The view model decides whether opening is allowed; when it refuses, no form is
            ' created.
            If _viewModel.EstOuvertureProduitPossible() Then
                Dim produitFiche = New FicheProduit

                ' The add handler differs only in calling AjouterProduit here; the rest of both
                ' paths is identical.
                Dim produitFicheVM = _viewModel.ModifierProduit()
                produitFiche.DataContext = produitFicheVM
                AfficherFiche(produitFiche)
            End If
        End Sub

        Private Sub ViewModelAjouterProduitCalled() Handles _viewModel.AjouterProduitCalled
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Dim produitFiche = New FicheProduit

            Dim produitFicheVM = _viewModel.AjouterProduit()
            produitFiche.DataContext = produitFicheVM
            AfficherFiche(produitFiche)
        End Sub

        ''' <summary>
        ''' Without a navigation host, the product form opens in a modal window owned by the main window.
        ''' </summary>
        Private Sub AfficherFiche(produitFiche As FicheProduit)
            ' ShowDialog in the fallback blocks this handler until the form's window is closed.
            If Not IsNothing(navigation) Then
                navigation.Navigate(produitFiche)
            Else
                Dim win = New WindowVide() With {.Owner = Declarations.MyMainWindow, .Content = produitFiche}
                win.ShowDialog()
            End If
        End Sub

        Private Sub ViewModelAfficherListeCalled(euro As Boolean) Handles _viewModel.AfficherListeCalled
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Confirmation comes first because the screen is slow to open; any answer but Yes
            ' leaves the page unchanged.
            If FunctionsApplication.MsgBox(GestionTraduction.Traduire("Etes-vous sûr de vouloir visualiser cet écran (l'ouverture est un peu longue...) ?", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant),
                      MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then

                Dim liste = New Param_Nutriments_Produits
                ' Archived minerals switch on both flags, and the last argument is the inverse of
                ' euro. For example, Mineraux False with MinerauxArchives True gives True for both
                ' flags.
                liste.Init(Me, _viewModel.Location, New List(Of ProduitMetier), _
                           _viewModel.ProduitsArchives Or _viewModel.MinerauxArchives, _viewModel.Mineraux Or _viewModel.MinerauxArchives, _
                           Not euro)

                ' Reads NavigationService directly rather than the cached field, but falls back to
                ' the same owned modal window.
                If Not IsNothing(NavigationService) Then
                    NavigationService.Navigate(liste)
                Else
                    Dim win = New WindowVide() With {.Owner = Declarations.MyMainWindow, .Content = liste}
                    win.ShowDialog()
                End If
            End If
        End Sub

        Private Sub ViewModelExporterCalled() Handles _viewModel.ExporterCalled
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' Export passes an empty string where the Libra handler passes the extracted CDC.
            optEnvoieProduit.Init(lvProduit.SelectedItem, "", False)
            _viewModel.AfficheEnvoieProduit = True
        End Sub

        Private Sub ViewModelLibraCalled() Handles _viewModel.LibraCalled
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim cdc = ""
                ' CDC extraction runs only when this regional option is active; otherwise the
                ' panel receives an empty string.
                If ModuleRegionalViewModel.EstGestionMineralCarteOptimisationActive() Then
                    cdc = ExportCDCController.RenvoieExport.ExtraireCDC(lvProduit.SelectedItem, Nothing)
                End If

                optEnvoieProduit.Init(lvProduit.SelectedItem, cdc, False)
                _viewModel.AfficheEnvoieProduit = True
            Catch ex As Exception
                ' If extraction or Init throws, ErrorMessage reports it and the panel stays
                ' hidden, because the flag is set only after Init.
                ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End Sub

        Private Sub ViewModelFermerCalled() Handles _viewModel.FermerCalled
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' When the page is the Content of a WindowVide, its Parent is that Window, so closing
            ' it ends the dialog. In a frame it navigates to the empty page, and with no
            ' navigation host it does nothing.
            Dim win = TryCast(Parent, Window)
            If IsNothing(win) Then
                If Not IsNothing(navigation) Then
                    navigation.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                End If
            Else
                win.Close()
            End If
        End Sub
    End Class
End Namespace
