Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports Torvoro.UploadCalculData
Imports Microsoft.VisualBasic.CompilerServices
Imports DataTable = System.Data.DataTable
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Windows.Markup

Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page


End Class
