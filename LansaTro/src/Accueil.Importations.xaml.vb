Imports System.Net.NetworkInformation
Imports System.Deployment.Application
Partial Public Class Accueil
    Inherits System.Windows.Window

End Class
