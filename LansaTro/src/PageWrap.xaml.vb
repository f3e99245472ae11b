Imports System.Windows.Controls

Partial Public Class PageWrap
    Inherits System.Windows.Controls.UserControl

End Class
