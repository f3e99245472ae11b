Imports System.IO
Imports WinSCP

''' <summary>
''' Static helpers that each open their own WinSCP session from one address string, do a single
''' remote operation, and close the session when the Using block ends. No connection is kept between
''' calls.
''' </summary>
Public Class MyFtp

    ' SFTP connects only to a server whose host key matches this fingerprint, the same key that
    ' Services.Connexion.MyFtp checks.
    Private Const EmpreinteCleHoteSsh As String = "ssh-rsa 2048 28:d2:61:ba:80:c6:a8:ad:bc:11:52:32:67:91:e8:73"

    ''' <summary>
    ''' Uploads fileAdr to the path given inside ftpadr and returns True on success. Any exception,
    ''' such as a failed connection or a failed transfer, is logged and turns into False. A size
    ''' mismatch after the upload also gives False. When test is True, the session gives up after
    ''' three seconds.
    ''' </summary>
    Public Shared Function UploadFile(fileAdr As String, ftpadr As String, Optional sftp As Boolean = False, Optional test As Boolean = False) As Boolean
        Try
            Dim ftpuser, Ftppwd, ftpserver, remotepath As String
            Dim success As Boolean = True
            Dim localSize As Long
            Dim remoteSize As Long

            Dim f As FileInfo = New FileInfo(fileAdr)

            ftpserver = ftpadr.Split("@").Last.Split("/").First
            remotepath = ftpadr.Split("@").Last.Substring(Len(ftpserver))

            ftpuser = ftpadr.Substring(6).Split(":").First
            Ftppwd = ftpadr.Substring(6 + ftpuser.Length + 1).Split("@").First

            Dim localFile As FileInfo = New FileInfo(fileAdr)
            ' Measured before the transfer so it can be compared with the remote size once the
            ' upload is done.
            localSize = localFile.Length
            EcritLog("local file size: " & localSize.ToString)

            ' Set up session options
            Dim sessionOptions As New SessionOptions
            With sessionOptions
                ' Over SFTP the session accepts only the host key given by EmpreinteCleHoteSsh;
                ' plain FTP gets no such check.
                If sftp Then
                    .Protocol = Protocol.Sftp
                    .SshHostKeyFingerprint = EmpreinteCleHoteSsh
                Else
                    .Protocol = Protocol.Ftp
                End If
                .HostName = ftpserver
                .UserName = ftpuser
                .Password = Ftppwd
            End With

            Using session As New Session
                ' Connect
                EcritLog("   Ouverture de session...")
                If test Then
                    ' Three seconds instead of the session's default wait, so a test against an
                    ' unreachable server fails quickly.
                    session.Timeout = New TimeSpan(0, 0, 3)

                End If
                session.Open(sessionOptions)
                EcritLog("   Session ouverte.")

                ' Set up file transfer Options
                Dim transferOptions As New TransferOptions
                ' Binary mode sends the bytes unchanged. A text mode could convert line endings
                ' and make the size check below fail even on a good upload.
                transferOptions.TransferMode = TransferMode.Binary

                ' Upload files
                EcritLog("   transferResult = session.PutFiles(" & fileAdr & "," & remotepath & ", False, transferOptions)")
                ' Switches the local path to Windows separators only after the log line, so the
                ' log shows the path as it was received.
                fileAdr = Replace(fileAdr, "/", "\")
                Dim transferResult As TransferOperationResult
                ' The False argument keeps the local file after it has been sent.
                transferResult = session.PutFiles(fileAdr, remotepath, False, transferOptions)

                ' Throw on any error
                transferResult.Check()

                Dim remoteFile As RemoteFileInfo = session.GetFileInfo(remotepath)
                remoteSize = remoteFile.Length
                EcritLog("remote file size: " & remoteSize.ToString)

                ' Equal byte counts are the only check on the uploaded content. A mismatch returns
                ' False, and the Using block still closes the session.
                If localSize <> remoteSize Then
                    EcritLog("local file size <> remote file size")
                    Return False
                Else
                    EcritLog("   Upload réussi")
                End If
                ' Print results
                For Each transfer In transferResult.Transfers
                    Console.WriteLine("Upload of {0} succeeded", transfer.FileName)
                Next
            End Using

            Return True

        Catch e As Exception
            Console.WriteLine("Error: {0}", e)
            EcritLog("Error: {0}" & e.ToString)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Downloads the remote file named in ftpadr to fileAdr, parsing the address as UploadFile does
    ''' except that the remote path loses its leading slash. Returns True once the transfer checks
    ''' out and False after any logged exception; there is no size comparison here.
    ''' </summary>
    Public Shared Function DownloadFile(ftpadr As String, fileAdr As String, Optional sftp As Boolean = False) As Boolean

        Try
            Dim ftpuser, Ftppwd, ftpserver, remotepath As String
            Dim success As Boolean = True
            Dim f As FileInfo = New FileInfo(fileAdr)

            ftpserver = ftpadr.Split("@").Last.Split("/").First
            remotepath = ftpadr.Split("@").Last.Substring(Len(ftpserver) + 1)

            ftpuser = ftpadr.Substring(6).Split(":").First
            Ftppwd = ftpadr.Substring(6 + ftpuser.Length + 1).Split("@").First

            ' Set up session options
            Dim sessionOptions As New SessionOptions
            With sessionOptions
                If sftp Then
                    .Protocol = Protocol.Sftp
                    .SshHostKeyFingerprint = EmpreinteCleHoteSsh
                Else
                    .Protocol = Protocol.Ftp
                End If
                .HostName = ftpserver
                .UserName = ftpuser
                .Password = Ftppwd
            End With

            Using session As New Session
                ' Connect
                EcritLog("   Ouverture de session...")
                session.Open(sessionOptions)
                EcritLog("   Session ouverte.")

                ' Set up file transfer Options
                Dim transferOptions As New TransferOptions
                transferOptions.TransferMode = TransferMode.Binary

                ' Download files
                EcritLog("   transferResult = session.GetFiles(" & remotepath & "," & fileAdr & ", False, transferOptions)")

                Dim transferResult As TransferOperationResult
                ' False keeps the remote file after it has been copied.
                transferResult = session.GetFiles(remotepath, fileAdr, False, transferOptions)

                ' Throw on any error
                transferResult.Check()
                EcritLog("   Download réussi.")

                ' Print results
                For Each transfer In transferResult.Transfers
                    Console.WriteLine("Download of {0} succeeded", transfer.FileName)
                Next
            End Using

            Return True

        Catch e As Exception
            Console.WriteLine("Error: {0}", e)
            EcritLog("Error: {0}" & e.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the remote file named in ftpadr. A file that does not exist is only logged and still
    ''' returns True, so True means the file is absent afterwards rather than that something was
    ''' removed. False comes only from an exception.
    ''' </summary>
    Public Shared Function DeleteFile(ftpadr As String, Optional sftp As Boolean = False) As Boolean

        Try
            Dim ftpuser, Ftppwd, ftpserver, remotepath As String
            Dim success As Boolean = True

            ftpserver = ftpadr.Split("@").Last.Split("/").First
            remotepath = ftpadr.Split("@").Last.Substring(Len(ftpserver) + 1)

            ftpuser = ftpadr.Substring(6).Split(":").First
            Ftppwd = ftpadr.Substring(6 + ftpuser.Length + 1).Split("@").First

            ' Set up session options
            Dim sessionOptions As New SessionOptions
            With sessionOptions
                If sftp Then
                    .Protocol = Protocol.Sftp
                    .SshHostKeyFingerprint = EmpreinteCleHoteSsh
                Else
                    .Protocol = Protocol.Ftp
                End If
                .HostName = ftpserver
                .UserName = ftpuser
                .Password = Ftppwd
            End With


            Using session As New Session
                ' Connect
                EcritLog("   Ouverture de session...")
                session.Open(sessionOptions)
                EcritLog("   Session ouverte.")

                If session.FileExists(remotepath) Then
                    ' Delete files
                    EcritLog("   transferResult = session.RemoveFiles(" & remotepath & ")")
                    Dim removeResult As RemovalOperationResult
                    removeResult = session.RemoveFiles(remotepath)

                    ' Throw on any error
                    removeResult.Check()
                    Console.WriteLine("Delete succeeded")
                    EcritLog("   Fichier effacé.")
                Else
                    EcritLog("   Le fichier n'existe pas.")
                End If
            End Using

            Return True

        Catch e As Exception
            Console.WriteLine("Error: {0}", e)
            EcritLog("Error: {0}" & e.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the remote directory named in ftpadr and returns one BaseInfo per entry. The list is
    ''' created before the Try, so on failure the entries gathered so far (often none) come back
    ''' instead of an exception. An empty result can therefore mean an empty directory or a failed
    ''' connection.
    ''' </summary>
    Public Shared Function GetList(ftpadr As String, Optional sftp As Boolean = False) As List(Of BaseInfo)
        Dim myList As New List(Of BaseInfo)
        myList.Clear()
        Try
            Dim ftpuser, Ftppwd, ftpserver, remotepath As String
            Dim success As Boolean = True

            ' Only the log text differs between protocols. It logs the part after the last "@",
            ' which leaves the user name and password out of the log.
            If sftp Then
                EcritLog("SDir " & ftpadr.Split("@").Last)
            Else
                EcritLog("Dir " & ftpadr.Split("@").Last)
            End If


            ftpserver = ftpadr.Split("@").Last.Split("/").First
            remotepath = ftpadr.Split("@").Last.Substring(Len(ftpserver) + 1)

            ftpuser = ftpadr.Substring(6).Split(":").First
            Ftppwd = ftpadr.Substring(6 + ftpuser.Length + 1).Split("@").First

            ' Set up session options
            Dim sessionOptions As New SessionOptions
            With sessionOptions
                If sftp Then
                    .Protocol = Protocol.Sftp
                    .SshHostKeyFingerprint = EmpreinteCleHoteSsh
                Else
                    .Protocol = Protocol.Ftp
                End If
                .HostName = ftpserver
                .UserName = ftpuser
                .Password = Ftppwd
            End With

            Using session As New Session
                ' Connect
                EcritLog("   Ouverture de session...")
                session.Open(sessionOptions)
                EcritLog("   Session ouverte.")

                ' Set up file transfer Options
                Dim transferOptions As New TransferOptions
                transferOptions.TransferMode = TransferMode.Binary

                EcritLog("   Avant listage...")
                Dim directory As RemoteDirectoryInfo = session.ListDirectory(remotepath)
                EcritLog("   Directory listé.")

                ' Every entry of the listing is taken as it comes, with no filter on kind or name.
                ' Nom receives the entry's ToString text and LastWriteTime its remote timestamp.
                For Each fileInfo As RemoteFileInfo In directory.Files
                    Dim myInfo As New BaseInfo
                    myInfo.Nom = fileInfo.ToString
                    myInfo.LastWriteTime = fileInfo.LastWriteTime
                    myList.Add(myInfo)
                Next
                EcritLog("   Tableau rempli.")

            End Using
            Return myList

        Catch e As Exception
            Console.WriteLine("Error: {0}", e)
            EcritLog("Error: {0}" & e.ToString)
            Return myList
        End Try

    End Function

End Class
