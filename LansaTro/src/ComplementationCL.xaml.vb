' Code-behind for the ComplementationCL XAML view; holds a Ration, and its
' right-mouse-button-release handler does nothing.
Imports System.Data.SqlServerCe
Imports System.Windows
Imports System.Windows.Controls

Public Class ComplementationCL

    Private RationEnCours As Ration

    Private Sub DgCIMouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    End Sub

End Class
