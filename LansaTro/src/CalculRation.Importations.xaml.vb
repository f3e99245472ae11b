Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Ionic.Zip
Imports System.Data.SqlServerCe
Imports System.Windows.Media.Animation
Imports LansaTro.Controles

Partial Public Class CalculRation

    Inherits System.Windows.Controls.Page

End Class
