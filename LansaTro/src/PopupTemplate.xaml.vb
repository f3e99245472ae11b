Imports System.Windows.Controls

Partial Public Class PopupTemplate
    Inherits System.Windows.Controls.UserControl

End Class
