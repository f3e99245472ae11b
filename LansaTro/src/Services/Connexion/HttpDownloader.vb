' Downloads one remote file over HTTPS by posting form fields to the configured download URL and
' saving the raw response bytes into a local folder. LireFichier reloads credentials and URLs
' through RenvoieProprietes before each request. It sends the folder, the file name and the
' credentials, plus the mode field in developer builds. It hands the response to ParseResult only
' when the whole body equals one of the server's known error messages, and any other non-empty
' body is treated as the file content.
Imports System.Xml.Serialization
Imports LansaTro.Services.Config
Imports System.IO
Imports System.Net
Imports System.Collections.Specialized
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports ICSharpCode.SharpZipLib.Zip

Namespace Services.Connexion
    Public Class HttpDownloader

        Private _urlUpload As String
        Private _urlDownload As String
        Private _urlFiles As String
        Private _login As String
        Private _pwd As String
        Private _mode As String


        ''' <summary>
        ''' Settings are decrypted again on every call, so changes to the security section apply to
        ''' the next transfer. A failure is logged and returns False.
        ''' </summary>
        Private Function RenvoieProprietes() As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                Dim config As New SecuritySection

                _login = GestionPwd.Decrypt(config.Login)
                _pwd = GestionPwd.Decrypt(config.Pwd)
                _mode = GestionPwd.Decrypt(config.Mode)
                _urlUpload = GestionPwd.Decrypt(config.Uploadurl)
                _urlDownload = GestionPwd.Decrypt(config.Downloadurl)
                _urlFiles = GestionPwd.Decrypt(config.Filesurl)

                Return True
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' fonction generale pour le telechargement de fichiers
        ''' </summary>
        Public Function LireFichier(sousDossierInternet As String, nomFichierInternet As String, cheminLocal As String) As Boolean

            ' No try block wraps this method, so a WebException from the POST, or an IO error
            ' while writing, reaches the caller.
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If RenvoieProprietes() = False Then Return False

            ' URLParser appends "/" to the folder when it ends with neither "/" nor "\", so "in"
            ' is sent as "in/".
            Dim url As New URLParser(sousDossierInternet, nomFichierInternet)

            ' This sets a process-wide property, so every later .NET connection in the process is
            ' also limited to TLS 1.1 and 1.2.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12

            Using client As New System.Net.WebClient()
                ' fait semblant d'etre Mozilla
                client.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
                ' Form fields are posted in insertion order: Chemin, NomFichier, Login, Pwd, and
                ' Mode only when DEVELOPPEUR is set.
                Dim param As New System.Collections.Specialized.NameValueCollection
                param.Add("Chemin", url.SousDossier)
                param.Add("NomFichier", url.NomFichier)
                param.Add("Login", _login)
                param.Add("Pwd", _pwd)
                If Declarations.DEVELOPPEUR Then
                    param.Add("Mode", _mode)
                End If
                Dim retour = client.UploadValues(_urlDownload, "POST", param)

                ' An empty body is treated as a missing file and raises FileNotFoundException
                ' instead of returning False.
                If retour.Length > 0 Then
                    Dim texteRetour = System.Text.Encoding.UTF8.GetString(retour)
                    ' The comparison is against the whole decoded body, so an error message with
                    ' any extra character (such as a trailing newline) falls through and gets
                    ' saved as if it were file content.
                    Select Case texteRetour
                        Case "Invalid creditinals.", "Login failed.", "Invalid path.", "Invalid file name.", "File not found."
                            Return ParseResult(texteRetour, cheminLocal, nomFichierInternet)
                    End Select
                    ' cheminLocal is a folder and the local file keeps the remote name, e.g.
                    ' "C:\data" with "a.txt" gives "C:\data\a.txt". An existing file there is
                    ' overwritten.
                    File.WriteAllBytes(Path.Combine(cheminLocal, nomFichierInternet), retour)
                    Return True
                Else
                    Throw New System.IO.FileNotFoundException()
                End If
            End Using
        End Function

        ''' <summary>
        ''' Each of the five known messages is written to the application log and yields False. Any
        ''' other text is written to cheminLocal\nomFichierLocal, replacing an existing file, and
        ''' yields True.
        ''' </summary>
        Private Function ParseResult(result As String, cheminLocal As String, nomFichierLocal As String) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' An empty result returns False before any logging.
            If result = "" Then Return False

            Select Case result
                Case "Invalid creditinals."
                    GestionApplication.EcritLog(result)
                    Return False
                Case "Login failed."
                    GestionApplication.EcritLog(result)
                    Return False
                Case "Invalid path."
                    GestionApplication.EcritLog(result)
                    Return False
                Case "Invalid file name."
                    GestionApplication.EcritLog(result)
                    Return False
                Case "File not found."
                    GestionApplication.EcritLog(result)
                    Return False
                Case Else
                    ' StreamWriter with append False truncates an existing file and writes the
                    ' text using its default UTF-8 encoding.
                    Using sw As New System.IO.StreamWriter(Path.Combine(cheminLocal, nomFichierLocal), False)
                        sw.Write(result)
                    End Using
                    Return True
            End Select
        End Function

    End Class
End Namespace
