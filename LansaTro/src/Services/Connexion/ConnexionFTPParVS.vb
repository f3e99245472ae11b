' Moves files between the local machine and an FTP server through System.Net: downloading into a
' local folder, uploading with one retry after creating the remote folder, deleting files and
' folders, and listing a remote folder. Every public operation first calls RenvoieProprietes,
' which fills the shared login, password and URL fields from the decrypted security configuration
' and refuses when the Ecriture_FTP flag is off, so those fields only hold usable values after
' that call. Remote addresses are built by plain string concatenation of a base URL, the subfolder
' and the file name. Exceptions are caught inside every method and turned into a Boolean or a list
' result rather than rethrown.
Imports System.Net
Imports System.IO

Namespace Services.Connexion
Public Class ConnexionFTPParVS
    Implements IConnexion
    ''' <summary>
    ''' Connection settings shared by all operations; they stay unset until RenvoieProprietes runs
    ''' and are overwritten each time it runs.
    ''' </summary>
    Dim _urlUpload As String
    Dim _urlDownload As String
    Dim _urlFiles As String
    Dim _login As String
    Dim _pwd As String
    Dim _mode As String


    Private Function RenvoieProprietes() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' When FTP writing is disabled the fields are left untouched and each public caller
            ' returns its failure value at once.
            If Not Ecriture_FTP Then Return False
            Dim section = New Config.SecuritySection()
            ' Each setting is read encrypted from the security section and decrypted on every
            ' call; an error while reading or decrypting any of them falls into the empty catch
            ' and yields False, possibly after earlier fields were already updated.
            _login = GestionPwd.Decrypt(section.Loginftpvs)
            _pwd = GestionPwd.Decrypt(section.Ftppwdvs)
            _urlUpload = GestionPwd.Decrypt(section.FtpvsUluploadFile)
            _urlDownload = GestionPwd.Decrypt(section.FtpvsUlDownloadFile)
            _urlFiles = GestionPwd.Decrypt(section.FtpvsUrlFiles)
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
    Public Function DownloadFile(ByVal sousDossierInternet As String, ByVal nomFichierInternet As String, ByVal cheminLocal As String) As Boolean Implements IConnexion.DownloadFile
        Try
            If Not RenvoieProprietes() Then Return False
            ' Ensures the subfolder ends with a separator so the file name is appended as a child:
            ' "in" becomes "in/", while "in\" is kept as is; a null subfolder throws here and ends
            ' in the outer catch.
            If Not sousDossierInternet.EndsWith("/") And Not sousDossierInternet.EndsWith("\") Then sousDossierInternet = sousDossierInternet + "/"
            ' The remote address is the download base URL followed by the subfolder and the file
            ' name, so the base URL is expected to end with a separator.
            Dim uri As New Uri(_urlDownload + sousDossierInternet + nomFichierInternet)
            Using request As New WebDownload()
                Try
                    request.Credentials = New Net.NetworkCredential(_login, _pwd)
                    ' The file is saved in the local folder under the remote file name; download
                    ' errors are logged through GestionApplication and return False, while errors
                    ' before this point go to Logger.
                    request.DownloadFile(uri, System.IO.Path.Combine(cheminLocal, nomFichierInternet))
                    Return True
                Catch ex As Exception
                    GestionApplication.EcritLog(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & ":" & System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ex.Message)
                    Return False
                End Try
            End Using
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return False
    End Function

    Public Function UploadFile(ByVal cheminFichierLocal As String, ByVal sousDossierInternet As String, ByVal nomFichierInternet As String) As Boolean Implements IConnexion.UploadFile
        Try
            If Not RenvoieProprietes() Then Return False
            Dim filetransfered As New FileInfo(cheminFichierLocal)
            Dim fichier As New IO.FileInfo(cheminFichierLocal)
            ' Reading Length requires the local file to exist; a missing file throws
            ' FileNotFoundException and the outer catch returns False.
            Dim tailleFichierLocal As Long = fichier.Length
            GestionApplication.EcritLog("local file size: " & tailleFichierLocal)
            If Not sousDossierInternet.EndsWith("/") And Not sousDossierInternet.EndsWith("\") Then sousDossierInternet = sousDossierInternet + "/"
            ' The target is built from _urlDownload, the same base used by every other operation
            ' in this class.
            Dim uri As New Uri(_urlDownload + sousDossierInternet + nomFichierInternet)
            Using request As New WebClient() 'System.Net.WebClient
                request.Credentials = New Net.NetworkCredential(_login, _pwd)
                GestionApplication.EcritLog("credetinals ok")
                Try
                    ' A first failure, such as a missing remote folder, leads to one attempt to
                    ' create the folder and upload again; a failure during that attempt returns
                    ' False.
                    request.UploadFile(uri, cheminFichierLocal)
                Catch ex As Exception
                    Try
                        GestionApplication.EcritLog(ex.ToString)
                        Dim path As String = sousDossierInternet
                        ' Drops the trailing slash to get the folder to create: "in/out/" gives
                        ' "in/out" and "/" gives an empty string, i.e. the base URL itself; a
                        ' subfolder that ended with "\" and holds no "/" makes InStrRev return 0
                        ' and Left receive -1, which throws and returns False.
                        path = Strings.Left(path, InStrRev(path, "/") - 1)

                        Dim r2 As WebRequest = WebRequest.Create(New Uri(_urlDownload + path))
                        r2.Method = WebRequestMethods.Ftp.MakeDirectory
                        r2.Credentials = New Net.NetworkCredential(_login, _pwd)

                        ' A single MakeDirectory request is sent for the whole path; GetResponse
                        ' throws if the server refuses it, which skips the second upload.
                        r2.GetResponse()
                        request.UploadFile(uri, cheminFichierLocal)
                    Catch ex1 As Exception
                        GestionApplication.EcritLog(ex1.ToString)
                        Return False
                    End Try
                End Try
            End Using
            ' Reached once either the first upload or the second attempt has succeeded.
            Return True
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return False
    End Function

    Public Function DeleteFile(ByVal sousDossierInternet As String, ByVal nomFichierInternet As String) As Boolean Implements IConnexion.DeleteFile
        Try
            If Not RenvoieProprietes() Then Return False
            If Not sousDossierInternet.EndsWith("/") And Not sousDossierInternet.EndsWith("\") Then sousDossierInternet = sousDossierInternet + "/"
            Dim request As FtpWebRequest = CType(WebRequest.Create(New Uri(_urlDownload + sousDossierInternet + nomFichierInternet)), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.DeleteFile
            ' Clearing Proxy sends the FTP request directly instead of through any default proxy.
            request.Proxy = Nothing
            request.Credentials = New Net.NetworkCredential(_login, _pwd)
            ' GetResponse throws when the server answers with an error reply, for example when the
            ' file does not exist.
            Dim response As FtpWebResponse = CType(request.GetResponse, FtpWebResponse)
            Return True
        Catch ex As Exception
        End Try
        Return True
    End Function

    Public Function DeleteFolder(ByVal sousDossierInternet As String) As Boolean Implements IConnexion.DeleteFolder
        Try
            If Not RenvoieProprietes() Then Return False
            ' Unlike DeleteFile, no separator is appended here, so the subfolder path is used
            ' exactly as given.
            Dim request As FtpWebRequest = CType(WebRequest.Create(New Uri(_urlDownload + sousDossierInternet)), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.RemoveDirectory
            request.Proxy = Nothing
            request.Credentials = New Net.NetworkCredential(_login, _pwd)
            Dim response As FtpWebResponse = CType(request.GetResponse, FtpWebResponse)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Function GetList(ByVal sousDossierInternet As String, ByVal extension As String) As System.Collections.Generic.List(Of BaseInfo) Implements IConnexion.GetList
        Dim listeFichiersInternet As New List(Of BaseInfo)
        Try
            If Not RenvoieProprietes() Then Return New List(Of BaseInfo)
            Dim request As FtpWebRequest = CType(WebRequest.Create(New Uri(_urlDownload + sousDossierInternet)), FtpWebRequest)
            ' ListDirectoryDetails returns one text line per entry in the server's own listing
            ' format, and each line is handed to BaseInfo to parse.
            request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            request.Credentials = New NetworkCredential(_login, _pwd)
            request.Proxy = Nothing
            request.UsePassive = True
            request.UseBinary = True
            request.EnableSsl = False
            Using lstDirectory As Stream = CType(request.GetResponse, FtpWebResponse).GetResponseStream()
                Using lstReader As StreamReader = New StreamReader(lstDirectory)
                    While Not lstReader.EndOfStream
                        Dim Entry As String = lstReader.ReadLine()
                        Dim info As BaseInfo = New BaseInfo(Entry, True)
                        ' Keeps only entries whose parsed name is non-empty and ends with .zip in
                        ' any letter case, so "A.ZIP" passes while "a.txt" or a line parsed to no
                        ' name is dropped.
                        If info.Nom <> "" AndAlso Strings.LCase(info.Nom).EndsWith(".zip") Then
                            listeFichiersInternet.Add(info)
                        End If

                    End While
                End Using
            End Using
        Catch ex As Exception
            ' An error in the middle of reading keeps the entries already collected, so the caller
            ' may receive a partial list.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return listeFichiersInternet
    End Function

    Public Function GetListNoms(ByVal sousDossierInternet As String) As List(Of String) Implements IConnexion.GetListNoms
        Dim listeFichiersInternet As New List(Of String)
        Try
            If Not RenvoieProprietes() Then Return New List(Of String)
            Dim request As FtpWebRequest = CType(WebRequest.Create(New Uri(_urlDownload + sousDossierInternet)), FtpWebRequest)
            ' ListDirectory returns bare names, one per line, which are added without parsing or
            ' filtering.
            request.Method = WebRequestMethods.Ftp.ListDirectory
            request.Credentials = New NetworkCredential(_login, _pwd)
            request.Proxy = Nothing
            request.UsePassive = True
            request.UseBinary = True
            request.EnableSsl = False
            Using lstDirectory As Stream = CType(request.GetResponse, FtpWebResponse).GetResponseStream()
                Using lstReader As StreamReader = New StreamReader(lstDirectory)
                    While Not lstReader.EndOfStream
                        Dim Entry As String = lstReader.ReadLine()
                        listeFichiersInternet.Add(Entry)
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' As in GetList, entries read before an error are still returned.
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        Return listeFichiersInternet
    End Function
End Class
End Namespace
