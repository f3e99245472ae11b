' Event data holding a current pan and zoom, each an immutable Point fixed by the constructor.
Imports System
Imports System.Windows

Friend Class PanZoomArgs
    Inherits EventArgs

    Public ReadOnly currentPan As Point
    Public ReadOnly currentZoom As Point


    Public Sub New(ByVal currentPan As Point, ByVal currentZoom As Point)
        Me.currentPan = currentPan
        Me.currentZoom = currentZoom
    End Sub
End Class
