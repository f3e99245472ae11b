' WPF page whose constructor loads its XAML, then passes itself to TraduireForm.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports Torvoro.Caltalin.Donnees
Partial Public Class MelangeCarte
    Inherits Page

    Public Sub New()
        InitializeComponent()
        ' Must follow InitializeComponent, so the page's controls already exist.
        TraduireForm(Me)
    End Sub

End Class
