Imports System.Windows.Controls
Imports System.Data.SqlServerCe
Imports System.ComponentModel.Composition
Imports System.Data.Linq

Partial Public Class DeclVentes
    Inherits System.Windows.Controls.UserControl

End Class
