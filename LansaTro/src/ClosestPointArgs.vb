' Event data carrying a closest point and a locked flag, both read-only fields fixed by the
' constructor.
Imports System
Imports System.Windows

Public Class ClosestPointArgs
    Inherits EventArgs

    Public ReadOnly Locked As Boolean
    Public ReadOnly ClosestPoint As Point


    Public Sub New(ByVal locked__1 As Boolean, ByVal closestPoint__2 As Point)
        Locked = locked__1
        ClosestPoint = closestPoint__2
    End Sub
End Class
