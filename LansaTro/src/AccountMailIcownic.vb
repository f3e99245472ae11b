''' <summary>
''' Primary SMTP account GestionMail.GetAccountMail returns when the Icownic interface flag is on.
''' Host, SSL flag and port are the same as in AccountMailCaltalin; it has its own login, and its
''' password is likewise produced on each read by GestionPwd.Krypt.
''' </summary>
Public Class AccountMailIcownic
    Inherits AccountMail
    Public Overrides ReadOnly Property Login As String
        Get
            Return "svc.icownic@company.example"
        End Get
    End Property
    Public Overrides ReadOnly Property Pwd As String
        Get
            Return GestionPwd.Krypt("")
        End Get
    End Property
    Public Overrides ReadOnly Property Serveur As String
        Get
            Return "smtp.office365.com"
        End Get
    End Property
    Public Overrides ReadOnly Property Ssl As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property Port As Integer
        Get
            Return 587
        End Get
    End Property
End Class
