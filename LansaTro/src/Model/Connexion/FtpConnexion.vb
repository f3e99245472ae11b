Imports System.Net

Namespace Model.Connexion
''' <summary>
''' FTP implementation of IConnexion. Every call reads the FTP URL and credentials from URLManager
''' afresh.
''' </summary>
Public Class FtpConnexion
    Implements IConnexion

    Public Function DownloadFile(source As String, destination As String) As Boolean Implements IConnexion.DownloadFile
        Dim webClient As New WebClient
        Dim userName = URLManager.GetUsername()
        Dim password = URLManager.GetPwd()
        webClient.Credentials = New NetworkCredential(userName, password)

        Try
            ' The whole file is loaded into memory before writing, and source is appended to the
            ' FTP URL after a slash.
            Dim byteOfData() As Byte = webClient.DownloadData(URLManager.GetFtpURL() & "/" & source)
            ' File.Create overwrites any existing file at destination.
            Dim StreamToSaveFile As IO.FileStream = IO.File.Create(destination)
            StreamToSaveFile.Write(byteOfData, 0, byteOfData.Length)
            StreamToSaveFile.Close()
            Return True
        Catch ex As Exception
            ' Any failure, whether in the download or the write, is reported as False rather than
            ' thrown.
            Return False
        Finally
            webClient.Dispose()
        End Try

    End Function

    Public Function IsURLAccessible() As Boolean Implements IConnexion.IsURLAccessible
        Dim uri As String = ""
        Dim domain As String
        'Récupération : 
        '- de l'uri
        Dim stream = ""

        Try
            Dim Trouve As Boolean = False
            uri = URLManager.GetFtpURL()
            Dim ind As Integer = uri.IndexOf("//")
            domain = Mid(uri, ind + 3)
            If domain.Contains("/") Then
                domain = Left(domain, InStr(domain, "/") - 1)
            End If
            ' The result is True only when IPConnect accepts this host; otherwise, or on any
            ' exception, it is False.
            Trouve = ConnexionService.IPConnect(domain)

            If Not Trouve Then
                If IO.File.Exists(stream & "toto.txt") Then
                    IO.File.Delete(stream & "toto.txt")
                End If
                Dim Valid As Boolean = Me.DownloadFile(uri & "/toto.txt", stream)
                If Not Valid Then
                    Return False
                End If
                If Trouve AndAlso Not IO.File.Exists(stream & "toto.txt") Then
                    Trouve = False
                End If
            End If
            If Trouve Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetFileSize(source As String) As Long Implements IConnexion.GetFileSize
        'Récupération : 
        '- de l'uri
        '- de l'id/pwd s'il y en a
        Dim userName = URLManager.GetUsername()
        Dim password = URLManager.GetPwd()
        Dim request As System.Net.FtpWebRequest
        ' The implicit cast to FtpWebRequest holds only when the FTP URL uses the ftp scheme.
        request = WebRequest.Create(URLManager.GetFtpURL() & "/" & source)
        request.Credentials = New NetworkCredential(userName, password)
        request.Method = System.Net.WebRequestMethods.Ftp.GetFileSize
        ' There is no Try here: a failed request throws to the caller, and
        ' AsyncDownloader.GetFileSize does not catch it either.
        Dim response As System.Net.FtpWebResponse = request.GetResponse()

        ' ContentLength carries the size from the server's SIZE reply.
        Dim fileSize = response.ContentLength
        response.Close()

        Return fileSize
    End Function
End Class
End Namespace
