' Sends a single mail over SMTP with System.Net.Mail, trying a primary account first and then a
' fallback. EnvoieMessageParMail gets the two accounts from GetAccountMail and
' GetAccountMailSecours, which branch on the same Icownic interface flag, and hands each one to
' CreateMessageSmtp. CreateMessageSmtp builds the client and the message, attaches up to two files
' and reports a send failure as False instead of throwing. Failures are logged and, unless silent
' mode is set, shown to the user.
Imports System.Net.Mail

Public Class GestionMail

#Region "Constantes"
    Public Const AdresseMailIcownic = "icownic@supplier.example"
#End Region

    ''' <summary>
    ''' Returns True only if one of the two accounts sent the message. Both attachment names are
    ''' always passed along, and CreateMessageSmtp skips the empty ones.
    ''' </summary>
    Public Shared Function EnvoieMessageParMail(adresseMail As String, sujetMail As String, corpsMail As String, Optional nomFichierJointMail As String = "", Optional saveit As Boolean = False, Optional silencieuse As Boolean = False, Optional nomFichierJointMail2 As String = "") As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim ok As Boolean = False

        ' On a developer workstation every mail goes to a fixed address whatever recipient the
        ' caller gave, and the failure messages below then show that address.
        If Declarations.POSTE_DEVELOPPEUR Then
            adresseMail = "developer@mail.example"
        End If

        Try

            If Not ok AndAlso Not ok Then
                Try

                    ' An exception here skips the fallback and leaves ok False. It can come from
                    ' building an account or from setup inside CreateMessageSmtp, such as an
                    ' attachment file that cannot be opened.
                    Dim accountMail = GetAccountMail()
                    ok = CreateMessageSmtp(adresseMail, sujetMail, corpsMail, accountMail, {nomFichierJointMail, nomFichierJointMail2}.ToList())
                    ' The fallback runs only when the primary send returned False, not when it
                    ' threw.
                    If Not ok Then
                        Dim accountMailSecours = GetAccountMailSecours()
                        ok = CreateMessageSmtp(adresseMail, sujetMail, corpsMail, accountMailSecours, {nomFichierJointMail, nomFichierJointMail2}.ToList())

                    End If
                Catch ex As Exception
                    GestionApplication.EcritLog(ex.Message)
                    GestionApplication.EnvoieLog(True)
                End Try
            End If

            ' If a file was attached, two dialogs appear: the generic failure, then one naming the
            ' file and recipient so the user can send it by hand. Silent mode suppresses both.
            If Not ok Then
                If Not silencieuse Then
                    MsgBox(GestionTraduction.Traduire("Impossible d'envoyer le fichier par courriel !"))
                End If
                If nomFichierJointMail <> "" AndAlso Not silencieuse Then
                    MsgBox(nomFichierJointMail & " : " & GestionTraduction.Traduire("Vous pouvez envoyer vous-même ce fichier par courriel à l'adresse : ") & "'" & adresseMail & "' !")
                End If
            End If

            Return ok

        Catch ex As Exception
            If Not silencieuse Then
                MsgBox(GestionTraduction.Traduire("Impossible d'envoyer le fichier par courriel !"))
            End If

            Return False

        End Try
    End Function

    Public Shared Function GetAccountMail() As AccountMail
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Uses the same flag as GetAccountMailSecours, so the primary and fallback accounts always
        ' come from the same pair.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Return New AccountMailIcownic
        Else
            Return New AccountMailCaltalin
        End If
    End Function

    Public Shared Function GetAccountMailSecours() As AccountMail
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Return New AccountMailIcownicSolvivia
        Else
            Return New AccountMailCaltalinSolvivia
        End If
    End Function


    Public Shared Function CreateMessageSmtp(mail As String, objet As String, corps As String, account As AccountMail, listeFichierJoint As List(Of String)) As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim smtpServeur As String
        smtpServeur = account.Serveur

        Dim smtpLogin = account.Login
        Dim smtpPassword = account.Pwd
        Dim smtpSsl = account.Ssl
        ' The account login doubles as the From address, so each account sends as itself.
        Dim smtpFrom = account.Login

        Dim smtpPort As Integer
        smtpPort = account.Port

        ' Client and message are disposed on every exit path, including the Returns inside the Try
        ' below.
        Using smtpMail As New SmtpClient(smtpServeur, smtpPort)
            Using mess As New MailMessage

                smtpMail.Credentials = New Net.NetworkCredential(smtpLogin, smtpPassword)
                smtpMail.EnableSsl = smtpSsl

                ' Timeout in milliseconds; each non-empty attachment below overwrites it.
                smtpMail.Timeout = 100000 ' 100 secondes par 5Mo

                mess.Subject = objet
                mess.Body = corps
                mess.From = New MailAddress(smtpFrom)

                ' Attach a file to the e-mail message.
                For Each nomFichierJointMail In listeFichierJoint

                    If nomFichierJointMail <> "" Then
                        Dim joint As New Attachment(nomFichierJointMail)
                        mess.Attachments.Add(joint)

                        Dim fileInfo As New IO.FileInfo(nomFichierJointMail)
                        ' Size in megabytes of 1,000,000 bytes. CLng rounds to the nearest whole
                        ' number, so 5.4 MB gives 5 and 7.6 MB gives 8.
                        Dim tailleEnMo As Long = CLng(fileInfo.Length / 1000000)

                        ' Above 5 MB the timeout is 100000 * size / 3, so 12 MB gives 400000 ms
                        ' and 6 MB gives 200000 ms. Each file resets the value, so the last
                        ' non-empty attachment in the list decides the timeout.
                        If tailleEnMo > 5 Then
                            ' plus d'un timeout de 100 donc ...
                            smtpMail.Timeout = CInt(100000 * tailleEnMo / 3)
                        Else
                            smtpMail.Timeout = 100000
                        End If

                    End If
                Next

                ' A single recipient. A malformed address makes Add throw, and that exception
                ' propagates to the caller's Catch.
                mess.To.Add(mail)

                Try

                    smtpMail.Send(mess)
                    Return True

                Catch ex As Exception
                    GestionApplication.EcritLog(ex.ToString())
                    GestionApplication.EnvoieLog(True)
                    Return False
                End Try
            End Using
        End Using


    End Function

End Class
