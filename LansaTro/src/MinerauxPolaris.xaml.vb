' Declares a user control class that adds no members of its own to UserControl.
Imports System.Windows.Controls

Public Class MinerauxPolaris
    Inherits UserControl
End Class
