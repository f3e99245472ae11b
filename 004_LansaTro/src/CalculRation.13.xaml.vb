Imports System.Windows.Controls

Partial Public Class CalculRation
    Inherits Page

End Class
