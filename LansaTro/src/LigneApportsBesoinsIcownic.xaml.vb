''' <summary>
''' Row control with no code of its own beyond loading its XAML layout.
''' </summary>
Public Class LigneApportsBesoinsIcownic

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
