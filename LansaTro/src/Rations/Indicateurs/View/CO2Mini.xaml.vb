' Code-behind for a control bound to a CO2MiniViewModel. It caches the DataContext, shows the help
' cursor while hovered and resets it on leave, and forwards a right-button release to the view
' model's AfficherAppuis.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports LansaTro.Rations.Indicateurs.ViewModel

Namespace Rations.Indicateurs.View
Partial Public Class CO2Mini
    Private _viewModel As CO2MiniViewModel

    Private Sub FormDataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _viewModel = DataContext
    End Sub

    Private Sub AppuisMouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Mouse.OverrideCursor = Cursors.Help
    End Sub

    Private Sub appuisRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonUp
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)

        ' Skipped while no DataContext has been set.
        If Not IsNothing(_viewModel) Then
            _viewModel.AfficherAppuis()
        End If
    End Sub

End Class
End Namespace
