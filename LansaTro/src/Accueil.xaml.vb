Imports Microsoft.Win32
Imports System.Deployment.Application
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.text.xml
Imports System.Data.Linq
Imports WinSCP
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class Accueil
    Inherits Window

End Class
