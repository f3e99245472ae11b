Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' Banner strip heading a dialog: an empty band in the theme's control colour, with no content or
''' events of its own.
''' </summary>
Public Class BandeauToolbox
    Inherits Border

    Public Sub New()
        Background = SystemColors.ControlBrush
    End Sub
End Class
