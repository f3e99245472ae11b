''' <summary>
''' Abstract SMTP account settings (login, password, host, SSL flag, port) that
''' GestionMail.CreateMessageSmtp reads to configure and authenticate its client.
''' </summary>
Public MustInherit Class AccountMail

    Public MustOverride ReadOnly Property Login As String
    Public MustOverride ReadOnly Property Pwd As String

    Public MustOverride ReadOnly Property Serveur As String
    Public MustOverride ReadOnly Property Ssl As Boolean
    Public MustOverride ReadOnly Property Port As Integer
End Class
