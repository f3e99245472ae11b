''' <summary>
''' The password dialog that guards the Cristal System option on the settings screens. The code
''' names no stored password for this option and gives the dialog no way to tell its caller the
''' password was right, so it accepts none: it says so and closes, and the option stays unticked.
''' </summary>
Public Class CristalSystem
    Inherits System.Windows.Controls.UserControl
    Private ParentPage As Object

    Public Sub init(ByVal pageAppelante As Object)
        ParentPage = pageAppelante
    End Sub

    Private Sub CristalSystemLoaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        MsgBox(Traduire("Cette option n'est pas disponible !", False, False, ""), vbOKOnly, Nothing)
        System.Windows.Window.GetWindow(Me).Close()
    End Sub
End Class
