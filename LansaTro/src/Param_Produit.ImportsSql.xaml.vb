Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading


Partial Public Class Param_Produit
    Inherits Page

End Class
