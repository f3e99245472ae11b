' Manages remote files over HTTPS by posting a Command field (DeleteFile, DeleteFolder or
' GetFiles) to the configured files URL. Each public method first reloads credentials and URLs
' through RenvoieProprietes and normalises the folder with URLParser. Each then sends the same
' credential fields used by the uploader and the downloader. A delete reply counts as success only
' when the body is exactly "ok", and a listing reply is read as a JSON array of BaseInfo.
' Transport errors from WebClient are not caught in this class and reach the caller.
#Region "imports"

Imports System.Xml.Serialization
Imports LansaTro.Services.Config
Imports System.Text
Imports System.Net
Imports System.Collections.Specialized
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports ICSharpCode.SharpZipLib.Zip

#End Region

Namespace Services.Connexion
    Public Class HttpFileManager
        Private _urlUpload As String
        Private _urlFiles As String
        Private _urlDownload As String
        Private _login As String
        Private _pwd As String
        Private _mode As String


        ''' <summary>
        ''' Settings are decrypted again on every call. A failure is logged and returns False.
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
        ''' Returns True only when the server answers exactly "ok". Any other non-empty reply is
        ''' logged and returns False, and an empty reply returns False without logging.
        ''' </summary>
        Public Function EffacerFichier(sousDossierInternet As String, nomFichierInternet As String) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If RenvoieProprietes() = False Then Return False

            ' The folder gets a trailing "/" when it ends with neither "/" nor "\".
            Dim url As New URLParser(sousDossierInternet, nomFichierInternet)

            ' This is a process-wide setting that affects every later connection in the process,
            ' not just this request.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12

            Using client As New System.Net.WebClient()
                ' fait semblant d'etre Mozilla
                client.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
                Dim param As New System.Collections.Specialized.NameValueCollection
                param.Add("Chemin", url.SousDossier)
                param.Add("NomFichier", url.NomFichier)
                ' The Command field selects the server-side operation; the other fields match the
                ' download and upload requests.
                param.Add("Command", "DeleteFile")
                param.Add("Login", _login)
                param.Add("Pwd", _pwd)
                If Declarations.DEVELOPPEUR Then
                    param.Add("Mode", _mode)
                End If
                Dim retour = client.UploadValues(_urlFiles, "POST", param)

                If retour.Length > 0 Then
                    Dim r As String = System.Text.Encoding.UTF8.GetString(retour.ToArray)
                    Return ParseResultEffacer(r)
                Else
                    ' An empty body is treated as failure without writing anything to the log.
                    Return False
                End If
            End Using
        End Function

        Public Function EffacerDossier(sousDossierInternet As String) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If RenvoieProprietes() = False Then Return False

            ' An empty file name is passed only so that URLParser normalises the folder's trailing
            ' slash. NomFichier is not sent for a folder deletion.
            Dim url As New URLParser(sousDossierInternet, "")

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12

            Using client As New System.Net.WebClient()
                ' fait semblant d'etre Mozilla
                client.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
                Dim param As New System.Collections.Specialized.NameValueCollection
                param.Add("Chemin", url.SousDossier)
                ' No file name field is sent, so the server acts on the whole folder given in
                ' Chemin.
                param.Add("Command", "DeleteFolder")
                param.Add("Login", _login)
                param.Add("Pwd", _pwd)
                If Declarations.DEVELOPPEUR Then
                    param.Add("Mode", _mode)
                End If
                Dim retour = client.UploadValues(_urlFiles, "POST", param)

                If retour.Length > 0 Then
                    Dim r As String = System.Text.Encoding.UTF8.GetString(retour.ToArray)
                    Return ParseResultEffacer(r)
                Else
                    Return False
                End If
            End Using
        End Function

        ''' <summary>
        ''' lecture de la liste des fichiers d'un dossier distant
        ''' </summary>
        Public Function LectureListeFichiers(sousDossierInternet As String, Optional masque As String = "") As List(Of BaseInfo)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            ' On a settings failure an empty list is returned instead of Nothing, so callers can
            ' always enumerate the result.
            If RenvoieProprietes() = False Then Return New List(Of BaseInfo)

            Dim url As New URLParser(sousDossierInternet, "")

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12

            Using client As New System.Net.WebClient()
                ' fait semblant d'etre Mozilla
                client.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
                Dim param As New System.Collections.Specialized.NameValueCollection
                param.Add("Chemin", url.SousDossier)
                param.Add("Command", "GetFiles")
                ' The mask is sent under the field name "Extention" only when it is non-empty. An
                ' empty mask leaves the field out, so the server applies no filter from this side.
                If masque <> "" Then
                    param.Add("Extention", masque)
                End If
                param.Add("Login", _login)
                param.Add("Pwd", _pwd)
                If Declarations.DEVELOPPEUR Then
                    param.Add("Mode", _mode)
                End If
                Dim retour = client.UploadValues(_urlFiles, "POST", param)

                If retour.Length > 0 Then
                    Dim r As String = System.Text.Encoding.UTF8.GetString(retour.ToArray)
                    Return ParseResult(r)
                Else
                    ' An empty reply gives an empty list, the same result as a folder with no
                    ' files.
                    Return New List(Of BaseInfo)
                End If
            End Using
        End Function

        ''' <summary>
        ''' The reply must be exactly "ok", with no whitespace or newline. Anything else, including
        ''' a server error message, is logged verbatim.
        ''' </summary>
        Private Function ParseResultEffacer(result As String) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            If result = "ok" Then
                Return True
            Else
                GestionApplication.EcritLog(result)
                Return False
            End If
        End Function

        ''' <summary>
        ''' Only a body that starts with "[" is deserialised. An error message or any other text
        ''' gives an empty list. Malformed JSON is logged and also gives an empty list, so every
        ''' path returns a non-Nothing list.
        ''' </summary>
        Private Function ParseResult(result As String) As List(Of BaseInfo)
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            Try
                If result.StartsWith("[") Then
                    Dim json As List(Of BaseInfo) = Nothing
                    json = JsonConvert.DeserializeObject(Of List(Of BaseInfo))(result)
                    Return json
                Else
                    Return New List(Of BaseInfo)
                End If
            Catch ex As Exception
                Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return New List(Of BaseInfo)
            End Try
        End Function

    End Class
End Namespace
