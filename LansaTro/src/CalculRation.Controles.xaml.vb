#Region " Imports "

Imports System.Windows.Controls

#End Region

Partial Public Class CalculRation
    Inherits Page

#Region " Contrôles "

#End Region

End Class
