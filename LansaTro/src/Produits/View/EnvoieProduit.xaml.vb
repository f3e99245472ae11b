Imports LansaTro.Produits.Model
Imports LansaTro.Produits.ViewModel

Namespace Produits.View
Partial Public Class EnvoieProduit
    Inherits System.Windows.Controls.UserControl

    Public Event Fermer As EventHandler
    ''' <summary>
    ''' WithEvents lets ViewModelFini handle the view model's Valider and Fermer events. The field
    ''' stays Nothing until Init runs, so the button handlers need Init to have been called first.
    ''' </summary>
    Private WithEvents _viewModel As EnvoieProduitViewModel

    Public Sub New()
        ' The named tree and message elements stay Nothing until this call runs.
        Call Me.InitializeComponent()
        ucBandeauButtons.InitValiderFermer()
    End Sub

    ''' <summary>
    ''' Sends produit, with the attached file pieceJointe when given (see EnvoieProduitViewModel).
    ''' </summary>
    Public Sub Init(produit As ProduitMetier, pieceJointe As String, envoieCopieATechnicien As Boolean)
        ' Assigning a WithEvents field moves the event hookup to the new view model, so a second
        ' Init stops listening to the previous one.
        _viewModel = New EnvoieProduitViewModel(produit, pieceJointe, envoieCopieATechnicien)
        DataContext = _viewModel
    End Sub

    Private Sub BandeauValider(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        _viewModel.BoutonViewModel.OnBtnValiderClick(sender, e)
    End Sub

    Private Sub BandeauFermer(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        _viewModel.BoutonViewModel.OnBtnFermerClick(sender, e)
    End Sub

    ''' <summary>
    ''' Both outcomes, validated or closed, reach the host the same way, through the single Fermer
    ''' event.
    ''' </summary>
    Private Sub ViewModelFini() Handles _viewModel.Valider, _viewModel.Fermer
        RaiseEvent Fermer(Me, EventArgs.Empty)
    End Sub
End Class
End Namespace
