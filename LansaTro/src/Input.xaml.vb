' Loads the window's XAML controls first, so GestionApplication.TraduireForm can then translate
' them.
Option Explicit On
Option Strict Off

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Partial Public Class InputWindow
    Public Sub New()
        InitializeComponent()

        ' Traduire les messages
        GestionApplication.TraduireForm(Me)
    End Sub

End Class
