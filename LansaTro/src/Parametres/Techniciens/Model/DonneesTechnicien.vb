' Plain data holder with no behaviour: two technician names, version, usage date, client and
' language as text, plus flags for centralisation, Evremex, and internet, HTTP and FTP
' connections.
Namespace Parametres.Techniciens.Model
Public Class DonneesTechnicien
    Public Property NomTechnicienBase As String
    Public Property NomTechnicienIni As String
    Public Property Version As String
    Public Property DateUtilisation As String
    Public Property Client As String
    Public Property Centralisation As Boolean
    Public Property Evremex As Boolean
    Public Property Langue As String
    Public Property ConnexionInternet As Boolean
    Public Property ConnexionHttp As Boolean
    Public Property ConnexionFtp As Boolean
End Class
End Namespace
