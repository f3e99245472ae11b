' Code-behind that reads its MenuProductionView from the DataContext and, when OK is clicked with
' a valid selection, raises ProduitConcreteValide once.
Imports System.Reflection

Public Class ChoixCriteresEleveur

    Public Event ProduitConcreteValide()

    Private WithEvents _viewModel As MenuProductionView = Nothing

    Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        GestionApplication.TraduireForm(Me)
    End Sub

    Private Sub ChoixCriteresEleveurDataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' The view model must be set here before btnOK is clicked, since BtnOkClick reads it.
        _viewModel = Me.DataContext
    End Sub

    Private Sub BtnOkClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        If _viewModel.EstSelectionValide Then
            RaiseEvent ProduitConcreteValide()
            ' Disabling the button stops a second click from raising the event again.
            btnOK.IsEnabled = False
        End If
    End Sub

End Class
