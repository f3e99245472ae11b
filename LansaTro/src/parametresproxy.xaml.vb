' Tracks the ParametresProxyViewModel assigned through DataContext changes and forwards clicks on
' the reconnect button to its Reconnect method.
Imports System.Windows

Public Class ParametresProxy

    Private WithEvents _viewModel As ParametresProxyViewModel

    Private Sub FormDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _viewModel = CType(Me.DataContext, ParametresProxyViewModel)
    End Sub

    Private Sub BtnReconnect_Click(sender As Object, e As RoutedEventArgs) Handles BtnReconnect.Click
        _viewModel.Reconnect()
    End Sub

End Class
