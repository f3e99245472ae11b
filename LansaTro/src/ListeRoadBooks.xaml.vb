' WPF code-behind for a road book list that translates its controls when built, keeps its
' DataContext as the view model, and passes lvITK selection changes on as a parameterless event.
Imports System.Windows.Controls.Primitives
Public Class ListeRoadBooks

#Region "DEFINITION DES CHAMPS"
    Private _viewModel As ListeRoadBooksViewModel = Nothing
#End Region

#Region "EVENEMENT SELECTION CHANGED"
    Public Event EleveurSelectionChanged()
#End Region

#Region "CONSTRUCTEUR"
    Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent so that the controls to translate already exist.
        TraduireForm(Me)
    End Sub
#End Region

#Region "EVENEMENT CHANGEMENT DE DATACONTEXT"

    Private Sub ListeRoadBooksDataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' DirectCast throws if the DataContext is any other type.
        _viewModel = DirectCast(DataContext, ListeRoadBooksViewModel)
    End Sub

#End Region

#Region "EVENEMENT SELECTION CHANGED ELEVEUR"

    Private Sub lvITK_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvITK.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The event carries no data, so handlers must read the selection themselves.
        RaiseEvent EleveurSelectionChanged()
    End Sub

#End Region
End Class
