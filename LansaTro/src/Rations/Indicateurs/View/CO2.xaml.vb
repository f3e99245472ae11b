' Code-behind for a control whose DataContext is a CO2ViewModel. It caches that view model on each
' DataContext change, shows the help cursor while the pointer is over the control, and passes a
' right-button release to the view model's AfficherAppuis.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports LansaTro.Rations.Indicateurs.Model
Imports LansaTro.Rations.Indicateurs.ViewModel


Namespace Rations.Indicateurs.View
Partial Public Class CO2
    Private _viewModel As CO2ViewModel

    Private Sub FormDataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' The DataContext is converted to CO2ViewModel here; clearing the DataContext leaves the
        ' field Nothing, which the right-click handler checks.
        _viewModel = DataContext
    End Sub

    Private Sub AppuisMouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' Mouse.OverrideCursor applies to the whole application, so the leave handler below must
        ' reset it to Nothing.
        Mouse.OverrideCursor = Cursors.Help
    End Sub

    Private Sub AppuisMouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub appuisRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonUp
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        If Not IsNothing(_viewModel) Then
            _viewModel.AfficherAppuis()
        End If
    End Sub

End Class
End Namespace
