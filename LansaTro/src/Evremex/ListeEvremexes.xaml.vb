Imports System.Windows.Controls

Namespace Evremex
''' <summary>
''' Logique d'interaction pour ListeEvremexes.xaml
''' </summary>
Partial Public Class ListeEvremexes
    Inherits UserControl

    ''' <summary>
    ''' Hosts subscribe to these events instead of reaching into lvEvremex. The sender passed on is
    ''' the inner ListView, not this control.
    ''' </summary>
    Public Event LvEvremexSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
    Public Event LvEvremexMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        GestionTraduction.TraduireForm(Me)
    End Sub

    Private Sub lvEvremex_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvEvremex.SelectionChanged
        RaiseEvent LvEvremexSelectionChanged(sender, e)
    End Sub

    Private Sub lvEvremex_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvEvremex.MouseDoubleClick
        RaiseEvent LvEvremexMouseDoubleClick(sender, e)
    End Sub

End Class 'ListeEvremexes
End Namespace
