Imports System.Windows.Controls.Primitives

Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page

End Class
