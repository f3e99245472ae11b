''' <summary>
''' Fallback account GestionMail.GetAccountMailSecours returns when the Icownic flag is on, tried
''' only if the primary account's send returned False. It is constant throughout, with a literal
''' password rather than one produced by GestionPwd.Krypt, and its own SMTP host on port 587 with
''' SSL.
''' </summary>
Public Class AccountMailIcownicSolvivia
    Inherits AccountMail
    Public Overrides ReadOnly Property Login As String
        Get
            Return "icownic@mailhost.example"
        End Get
    End Property
    Public Overrides ReadOnly Property Pwd As String
        Get
            Return "PLACEHOLDER_PASSWORD"
        End Get
    End Property
    Public Overrides ReadOnly Property Serveur As String
        Get
            Return "smtp.mailhost.example"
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
