' Code-behind for a WPF view: it translates its controls on construction, takes its view model
' from DataContext whenever that changes, and forwards the close button to the view model's
' Fermer.
Imports System.Windows
Imports LansaTro.Produits.ViewModel

Namespace Produits.View

Public Class VerrouxProduits
    Private WithEvents _viewModel As VerrouxProduitsVM

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        TraduireForm(Me)
    End Sub

    Private Sub FormDataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _viewModel = DataContext
    End Sub


    Private Sub ucBandeauButtons_BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        _viewModel.Fermer()
    End Sub
End Class
End Namespace
