' Uploads one local file over HTTPS to the configured upload URL as a hand-built
' multipart/form-data POST. EcrireFichier reloads settings and writes the text fields (folder,
' file name, credentials, and mode in developer builds) into the request stream. It then writes
' the file part named upfile and closes the stream. Only after that does it set the timeout and
' read the response. The upload counts as successful only when the response body is exactly "ok".
Imports System.Xml.Serialization
Imports LansaTro.Services.Config
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Collections.Specialized



Namespace Services.Connexion
    Public Class HttpUploader
        Private _urlUpload As String
        Private _urlFiles As String
        Private _urlDownload As String
        Private _login As String
        Private _pwd As String
        Private _mode As String


        ''' <summary>
        ''' Same decryption as the downloader and the file manager, but a failure goes to
        ''' System.Diagnostics.Trace instead of Logger before False is returned.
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
                System.Diagnostics.Trace.TraceError(ex.ToString())
                Return False
            End Try
        End Function

        ''' <summary>
        ''' fonction generale pour l'upload de fichiers
        ''' </summary>
        Public Function EcrireFichier(cheminFichierLocal As String, sousDossierInternet As String, nomFichierInternet As String) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If RenvoieProprietes() = False Then Return False

            Dim url As New URLParser(sousDossierInternet, nomFichierInternet)

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12

            Dim req As WebRequest = WebRequest.Create(_urlUpload)

            req.Method = "POST"

            ' The boundary is a dash prefix plus the current tick count in hex, which makes a
            ' collision with the file content unlikely. The header carries it bare, while the body
            ' lines use it with a "--" prefix.
            Dim boundary As String = "---------------------------" + DateTime.Now.Ticks.ToString("x", System.Globalization.NumberFormatInfo.InvariantInfo)
            req.ContentType = "multipart/form-data; boundary=" + boundary

            ' From here on, boundary holds the "--" form used as a part delimiter inside the body.
            boundary = "--" & boundary

            Dim size As Long

            ' Opening the request stream starts sending the request. All parts must be written
            ' before this Using block ends, because GetResponse follows its disposal.
            Using requestStream As Stream = req.GetRequestStream

                ' Write the values
                Dim param As New System.Collections.Specialized.NameValueCollection
                param.Add("Chemin", url.SousDossier)
                param.Add("NomFichier", url.NomFichier)
                param.Add("Login", _login)
                param.Add("Pwd", _pwd)
                If Declarations.DEVELOPPEUR Then
                    param.Add("Mode", _mode)
                End If
                ' NameValueCollection keys come back in insertion order, so the parts appear as
                ' Chemin, NomFichier, Login, Pwd and then Mode. Each part is a delimiter line, a
                ' Content-Disposition header, a blank line, and the value in UTF-8 followed by a
                ' line break. Environment.NewLine gives the CRLF breaks used on Windows.
                For Each var As String In param.Keys
                    Dim s As Byte() = System.Text.Encoding.ASCII.GetBytes(boundary + System.Environment.NewLine)
                    requestStream.Write(s, 0, s.Length)
                    s = System.Text.Encoding.ASCII.GetBytes(String.Format("Content-Disposition: form-data; name=""{0}""{1}{1}", var, System.Environment.NewLine))
                    requestStream.Write(s, 0, s.Length)
                    s = System.Text.Encoding.UTF8.GetBytes(param.Item(var) & System.Environment.NewLine)
                    requestStream.Write(s, 0, s.Length)
                Next

                Dim fichierUpload As UploadFile
                Using uploadFileStream As FileStream = IO.File.OpenRead(cheminFichierLocal)
                    ' The part is always sent as text/plain, replacing the octet-stream default
                    ' set by UploadFile's constructor. The file name comes from URLParser and
                    ' matches the NomFichier field.
                    fichierUpload = New UploadFile With {.Filename = url.NomFichier, .Name = "upfile", .ContentType = "text/plain", .Stream = uploadFileStream}
                    If Not IsNothing(fichierUpload) Then
                        Dim s As Byte() = System.Text.Encoding.ASCII.GetBytes(boundary + System.Environment.NewLine)
                        requestStream.Write(s, 0, s.Length)
                        ' The file name is UTF-8 encoded here, unlike the ASCII part headers, so
                        ' accented names keep their characters in the header.
                        s = System.Text.Encoding.UTF8.GetBytes(String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}", fichierUpload.Name, fichierUpload.Filename, System.Environment.NewLine))
                        requestStream.Write(s, 0, s.Length)
                        s = System.Text.Encoding.ASCII.GetBytes(String.Format("Content-Type: {0}{1}{1}", fichierUpload.ContentType, Environment.NewLine))
                        requestStream.Write(s, 0, s.Length)
                        ' The file bytes are copied unchanged from the local stream, then a line
                        ' break ends the part.
                        fichierUpload.Stream.CopyTo(requestStream)
                        s = System.Text.Encoding.ASCII.GetBytes(System.Environment.NewLine)
                        requestStream.Write(s, 0, s.Length)
                    Else
                        Return False
                    End If
                    ' The closing delimiter is the boundary with a trailing "--", which tells the
                    ' server that no more parts follow.
                    Dim boundaryBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(boundary + "--")
                    requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
                End Using
            End Using


            ' The file is measured again after sending, only to size the response timeout.
            Dim fi As New System.IO.FileInfo(cheminFichierLocal)
            size = fi.Length
            ' Timeout is in milliseconds and never below 1,000,000, so a 5,000,000-byte file gets
            ' 5,000,000 ms. CInt throws OverflowException when the file is larger than
            ' Integer.MaxValue bytes.
            req.Timeout = CInt(Math.Max(1000000, size))


            Using resp As WebResponse = req.GetResponse
                Using fileStream As Stream = resp.GetResponseStream
                    Using r As New System.IO.MemoryStream
                        fileStream.CopyTo(r)
                        ' The whole response is buffered in memory and decoded as UTF-8 before it
                        ' is compared.
                        Return ParseResult(System.Text.Encoding.UTF8.GetString(r.ToArray))
                    End Using
                End Using
            End Using

        End Function

        ''' <summary>
        ''' Any reply other than exactly "ok" returns False without being logged, unlike the file
        ''' manager's delete check.
        ''' </summary>
        Private Function ParseResult(result As String) As Boolean
            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
            If result = "ok" Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class
End Namespace
