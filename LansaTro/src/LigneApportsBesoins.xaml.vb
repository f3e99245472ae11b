''' <summary>
''' Code-behind that only loads the control's XAML-defined components.
''' </summary>
Public Class LigneApportsBesoins

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
