Option Explicit On

Partial Public Class CalculRation
    Inherits Global.System.Windows.Controls.Page

End Class
