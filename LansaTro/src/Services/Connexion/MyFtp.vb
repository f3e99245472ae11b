' Carries out FTP, FTPS or SFTP file operations through WinSCP for the IConnexionFTP interface.
' Each public method takes one address string holding credentials, host and remote path, and
' RenvoieSessionOptions turns it into session settings. The method then opens a fresh session in a
' Using block, performs one operation and disposes the session. Exceptions are written to the
' console and the application log and come back as False or as the list gathered so far. Proxy
' settings stored by SetParametresProxy apply to every session built after that call.
Imports WinSCP

Namespace Services.Connexion
    Public Class MyFtp
        Implements IConnexionFTP

        ''' <summary>
        ''' Nothing means a direct connection; otherwise RenvoieSessionOptions adds these proxy
        ''' settings to every later session.
        ''' </summary>
        Dim _parametresProxy As ParametresProxyModel = Nothing

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Must be called before the transfer methods for the proxy to take effect; passing Nothing
        ''' turns the proxy off for later sessions.
        ''' </summary>
        Public Sub SetParametresProxy(ByVal parametres As ParametresProxyModel) Implements IConnexionFTP.SetParametresProxy
            _parametresProxy = parametres
        End Sub

        ''' <summary>
        ''' Returns True only when the transfer passes Check and the remote size equals the local
        ''' size. Any exception, including a missing local file, is logged and gives False.
        ''' </summary>
        Public Function UploadFile(ByVal fileAdr As String, ByVal ftpadr As String, Optional ByVal sftp As Boolean = False, Optional ByVal test As Boolean = False) As Boolean Implements IConnexionFTP.UploadFile
            Try
                ' The host is the text after the last '@' up to the first '/'.
                Dim nomFichier As String = ftpadr.Split("@"c).Last.Split("/"c).First
                ' The remote path is whatever follows the host and its slash. If no '/' follows
                ' the host, Substring goes past the end and throws, so the method returns False.
                Dim destPath As String = ftpadr.Split("@"c).Last.Substring(Len(nomFichier) + 1)
                ' The local length is read before the upload and compared with the remote length
                ' afterwards.
                Dim infoFichier As New System.IO.FileInfo(fileAdr)
                GestionApplication.EcritLog("local file size: " & infoFichier.Length)


                ' Settings are parsed again from the same address; see RenvoieSessionOptions for
                ' the layout.
                Dim sessionOptions As SessionOptions = RenvoieSessionOptions(ftpadr, sftp)

                Using session As New Session
                    ' Connect
                    GestionApplication.EcritLog("   Ouverture de session...")
                    If MODE_DEBOGAGE Then
                        ' In MODE_DEBOGAGE, WinSCP writes its debug log to a file under
                        ' REP_BUREAU.
                        session.DebugLogPath = REP_BUREAU & "/logwinscp.txt"
                    End If
                    session.Open(sessionOptions)
                    GestionApplication.EcritLog("   Session ouverte.")

                    ' Upload files
                    Dim transferOptions As New TransferOptions
                    ' Binary mode sends the bytes unchanged; in text mode WinSCP converts line
                    ' endings, which would break the size comparison below.
                    transferOptions.TransferMode = TransferMode.Binary

                    GestionApplication.EcritLog("   transferResult = session.PutFiles(" & fileAdr & "," & destPath & ", False, transferOptions)")
                    ' Forward slashes in the local path become backslashes before PutFiles; the
                    ' log line above still shows the path as it was passed.
                    fileAdr = Replace(fileAdr, "/", "\")
                    Dim transferResult As TransferOperationResult
                    ' Passing False keeps the local file after upload.
                    transferResult = session.PutFiles(fileAdr, destPath, False, transferOptions)

                    ' Throw on any error
                    transferResult.Check()

                    ' Print results
                    Dim remoteSize As Long = session.GetFileInfo(destPath).Length

                    GestionApplication.EcritLog("remote file size: " & remoteSize)
                    ' A size mismatch returns False even though the file stays on the server. The
                    ' Using block still closes the session.
                    If infoFichier.Length <> remoteSize Then
                        GestionApplication.EcritLog("local file size <> remote file size")
                        Return False
                    Else
                        GestionApplication.EcritLog("   Upload réussi")
                        ' One console line per transferred file, written only when the sizes
                        ' match.
                        For Each transfer In transferResult.Transfers
                            Console.WriteLine("Upload of {0} succeeded", transfer.FileName)
                        Next
                    End If
                End Using

                Return True
            Catch e As Exception
                Console.WriteLine("Error: {0}", e)
                GestionApplication.EcritLog("Error: {0}" & e.ToString)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The remote address comes first and the local target second. Success rests on Check
        ''' alone, with no size comparison as in UploadFile.
        ''' </summary>
        Public Function DownloadFile(ByVal ftpadr As String, ByVal fileAdr As String, Optional ByVal sftp As Boolean = False) As Boolean Implements IConnexionFTP.DownloadFile
            Try
                Dim nomFichier As String = ftpadr.Split("@"c).Last.Split("/"c).First
                Dim destPath As String = ftpadr.Split("@"c).Last.Substring(Len(nomFichier) + 1)
                Dim sessionOptions As SessionOptions = RenvoieSessionOptions(ftpadr, sftp)

                Using session As New Session
                    ' Connect
                    GestionApplication.EcritLog("   Ouverture de session...")
                    If MODE_DEBOGAGE Then
                        session.DebugLogPath = REP_BUREAU & "/logwinscp.txt"
                    End If
                    session.Open(sessionOptions)
                    GestionApplication.EcritLog("   Session ouverte.")

                    ' Download files
                    Dim transferOptions As New TransferOptions
                    transferOptions.TransferMode = TransferMode.Binary

                    GestionApplication.EcritLog("   transferResult = session.GetFiles(" & destPath & "," & fileAdr & ", False, transferOptions)")
                    Dim transferResult As TransferOperationResult
                    ' The remote path is the source and fileAdr the local target; False leaves the
                    ' remote file in place.
                    transferResult = session.GetFiles(destPath, fileAdr, False, transferOptions)

                    ' Throw on any error
                    transferResult.Check()
                    GestionApplication.EcritLog("   Download réussi.")

                    ' Print results
                    For Each transfer In transferResult.Transfers
                        Console.WriteLine("Download of {0} succeeded", transfer.FileName)
                    Next
                End Using

                Return True
            Catch e As Exception
                Console.WriteLine("Error: {0}", e)
                GestionApplication.EcritLog("Error: {0}" & e.ToString)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns True both when the file is removed and when it does not exist; only a connection
        ''' or removal failure gives False.
        ''' </summary>
        Public Function DeleteFile(ByVal ftpadr As String, Optional ByVal sftp As Boolean = False) As Boolean Implements IConnexionFTP.DeleteFile
            Try
                Dim nomFichier As String = ftpadr.Split("@"c).Last.Split("/"c).First
                Dim destPath As String = ftpadr.Split("@"c).Last.Substring(Len(nomFichier) + 1)
                Dim sessionOptions As SessionOptions = RenvoieSessionOptions(ftpadr, sftp)

                Using session As New Session
                    ' Connect
                    GestionApplication.EcritLog("   Ouverture de session...")

                    session.Open(sessionOptions)
                    GestionApplication.EcritLog("   Session ouverte.")

                    ' Delete files
                    If session.FileExists(destPath) Then
                        GestionApplication.EcritLog("   transferResult = session.RemoveFiles(" & destPath & ")")
                        Dim transferResult As RemovalOperationResult
                        ' Existence is checked first, so a missing file is logged and not treated
                        ' as an error.
                        transferResult = session.RemoveFiles(destPath)

                        ' Throw on any error
                        transferResult.Check()
                        Console.WriteLine("Delete succeeded")
                        GestionApplication.EcritLog("   Fichier effacé.")
                    Else
                        GestionApplication.EcritLog("   Le fichier n'existe pas.")
                    End If
                End Using

                Return True
            Catch e As Exception
                Console.WriteLine("Error: {0}", e)
                GestionApplication.EcritLog("Error: {0}" & e.ToString)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Removes destPath with RemoveFiles without checking that it exists first; any failure
        ''' reported by Check is caught and gives False.
        ''' </summary>
        Public Function DeleteFolder(ByVal ftpadr As String, Optional ByVal sftp As Boolean = False) As Boolean Implements IConnexionFTP.DeleteFolder
            Try
                Dim nomFichier As String = ftpadr.Split("@"c).Last.Split("/"c).First
                Dim destPath As String = ftpadr.Split("@"c).Last.Substring(Len(nomFichier) + 1)
                Dim sessionOptions As SessionOptions = RenvoieSessionOptions(ftpadr, sftp)

                Using session As New Session
                    ' Connect
                    GestionApplication.EcritLog("   Ouverture de session...")

                    session.Open(sessionOptions)
                    GestionApplication.EcritLog("   Session ouverte.")

                    ' Delete files
                    GestionApplication.EcritLog("   transferResult = session.RemoveFiles(" & destPath & ")")
                    Dim transferResult As RemovalOperationResult
                    transferResult = session.RemoveFiles(destPath)

                    ' Throw on any error
                    transferResult.Check()
                    Console.WriteLine("Delete succeeded")
                    GestionApplication.EcritLog("   Fichier effacé.")

                End Using

                Return True
            Catch e As Exception
                Console.WriteLine("Error: {0}", e)
                GestionApplication.EcritLog("Error: {0}" & e.ToString)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The list is created before the Try, so on error the caller gets the entries collected so
        ''' far. That is an empty list if the failure comes before the listing, so an empty result
        ''' does not tell an empty folder from a failure.
        ''' </summary>
        Public Function GetList(ByVal ftpadr As String, Optional ByVal sftp As Boolean = False) As List(Of BaseInfo) Implements IConnexionFTP.GetList
            Dim liste As New List(Of BaseInfo)
            liste.Clear()

            Try
                Dim nomFichier As String = ftpadr.Split("@"c).Last.Split("/"c).First
                Dim destPath As String = ftpadr.Split("@"c).Last.Substring(Len(nomFichier) + 1)
                Dim sessionOptions As SessionOptions = RenvoieSessionOptions(ftpadr, sftp)

                Using session As New Session
                    ' Connect
                    GestionApplication.EcritLog("   Ouverture de session...")

                    session.Open(sessionOptions)
                    GestionApplication.EcritLog("   Session ouverte.")

                    Dim transferOptions As New TransferOptions
                    transferOptions.TransferMode = TransferMode.Binary

                    GestionApplication.EcritLog("   Avant listage...")
                    Dim listFiles As RemoteDirectoryInfo
                    ' Lists the remote path that follows the host in the address.
                    listFiles = session.ListDirectory(destPath)

                    GestionApplication.EcritLog("   Directory listé.")
                    For Each entry As Object In listFiles.Files
                        ' Because entry is typed Object, LastWriteTime is resolved by late binding
                        ' at run time; the name is the entry's ToString.
                        liste.Add(New BaseInfo With {.Nom = entry.ToString, .LastWriteTime = entry.LastWriteTime})
                    Next

                    GestionApplication.EcritLog("   Tableau rempli.")
                End Using
                Return liste
            Catch e As Exception
                Console.WriteLine("Error: {0}", e)
                GestionApplication.EcritLog("Error: {0}" & e.ToString)
                Return liste
            End Try
        End Function

        ''' <summary>
        ''' Works like GetList but keeps only each entry's ToString, with the same partial-list
        ''' behaviour on error.
        ''' </summary>
        Public Function GetListNoms(ByVal ftpadr As String, Optional ByVal sftp As Boolean = False) As List(Of String) Implements IConnexionFTP.GetListNoms
            Dim liste As New List(Of String)
            liste.Clear()


            Try
                Dim nomFichier As String = ftpadr.Split("@"c).Last.Split("/"c).First
                Dim destPath As String = ftpadr.Split("@"c).Last.Substring(Len(nomFichier) + 1)
                Dim sessionOptions As SessionOptions = RenvoieSessionOptions(ftpadr, sftp)

                Using session As New Session
                    ' Connect
                    GestionApplication.EcritLog("   Ouverture de session...")

                    session.Open(sessionOptions)
                    GestionApplication.EcritLog("   Session ouverte.")

                    Dim transferOptions As New TransferOptions
                    transferOptions.TransferMode = TransferMode.Binary

                    GestionApplication.EcritLog("   Avant listage...")
                    Dim listFiles As RemoteDirectoryInfo
                    listFiles = session.ListDirectory(destPath)

                    GestionApplication.EcritLog("   Directory listé.")
                    For Each entry As Object In listFiles.Files
                        liste.Add(entry.ToString)
                    Next

                    GestionApplication.EcritLog("   Tableau rempli.")
                End Using
                Return liste
            Catch e As Exception
                Console.WriteLine("Error: {0}", e)
                GestionApplication.EcritLog("Error: {0}" & e.ToString)
                Return liste
            End Try

        End Function

        ''' <summary>
        ''' Splits the address into session settings. For a six-character prefix followed by
        ''' U:P@H/D/F, UserName becomes U, Password P and HostName H, while the callers' own split
        ''' gives the remote path D/F.
        ''' </summary>
        Private Function RenvoieSessionOptions(ByVal ftpadr As String, ByVal sftp As Boolean) As SessionOptions
            Dim nomFichier As String = ftpadr.Split("@"c).Last.Split("/"c).First
            Dim destPath As String = ftpadr.Split("@"c).Last.Substring(Len(nomFichier) + 1)
            ' Skips the first six characters and keeps the text up to the first ':', which is used
            ' below as the user name.
            Dim ftpIP As String = ftpadr.Substring(6).Split(":"c).First
            ' The password is the text between that ':' and the next '@'.
            Dim ftpPwd As String = ftpadr.Substring(6 + ftpIP.Length + 1).Split("@"c).First

            ' Setup session options
            Dim sessionOptions As New SessionOptions
            With sessionOptions
                ' SFTP pins the server host key and sets a 5000 ms timeout. FTP is plain unless
                ' PUBLICATION_FTPS is set; then it uses explicit TLS with a pinned certificate
                ' fingerprint.
                If sftp Then
                    .Protocol = Protocol.Sftp
                    .SshHostKeyFingerprint = "ssh-rsa 2048 28:d2:61:ba:80:c6:a8:ad:bc:11:52:32:67:91:e8:73"
                    .TimeoutInMilliseconds = 5000
                Else
                    .Protocol = Protocol.Ftp
                    If PUBLICATION_FTPS Then
                        .FtpSecure = FtpSecure.Explicit
                        .TlsHostCertificateFingerprint = "74:94:1a:e5:50:97:69:e0:57:2a:cb:7c:d0:3f:6c:f2:3f:13:f6:7e"
                    End If
                End If

                ' The port is set only when GESTION_PORT is on; otherwise WinSCP uses the
                ' protocol's default port.
                If GESTION_PORT Then
                    If sftp Then
                        .PortNumber = PORT_SFTP
                    Else
                        .PortNumber = PORT_FTP
                    End If
                End If

                ' Gives every protocol a 5-second timeout.
                .Timeout = New System.TimeSpan(0, 0, 5)
                .HostName = nomFichier
                .UserName = ftpIP
                .Password = ftpPwd
                ' Proxy host and credentials are passed as raw WinSCP settings only when
                ' SetParametresProxy has stored parameters.
                If Not IsNothing(_parametresProxy) Then
                    .AddRawSettings("FtpProxyLogonType", "7")
                    .AddRawSettings("ProxyHost", _parametresProxy.HoteProxy)
                    .AddRawSettings("ProxyUsername", _parametresProxy.IdProxy)
                    .AddRawSettings("ProxyPassword", _parametresProxy.PwdProxy)

                End If
            End With
            Return sessionOptions
        End Function


    End Class
End Namespace
