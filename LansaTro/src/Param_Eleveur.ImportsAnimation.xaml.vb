Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports LansaTro.ApplicationClass

Partial Public Class Param_Eleveur
    Inherits Page

End Class
