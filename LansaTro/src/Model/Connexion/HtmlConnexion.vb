Namespace Model.Connexion
''' <summary>
''' HTTP variant of IConnexion that uses a plain WebClient with no credentials. Its GetFileSize
''' returns 0 for any source.
''' </summary>
Public Class HtmlConnexion
    Implements IConnexion

    Public Function DownloadFile(source As String, destination As String) As Boolean Implements IConnexion.DownloadFile
        Try
            Using client = New System.Net.WebClient
                client.DownloadFile(source, destination)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Treats the server as reachable when toto.txt can be downloaded from the HTML URL into the
    ''' temp folder.
    ''' </summary>
    Public Function IsURLAccessible() As Boolean Implements IConnexion.IsURLAccessible
        Dim uri As String = ""
        Dim stream = Services.FileManager.GetRepTemp()

        Try
            uri = URLManager.GetHtmlURL()
            ' Removing any old copy first makes the later existence check reflect this download
            ' only.
            If IO.File.Exists(stream & "toto.txt") Then
                IO.File.Delete(stream & "toto.txt")
            End If
            Dim exist = False
            Dim valid As Boolean = DownloadFile(uri & "toto.txt", stream & "toto.txt")
            If Not valid Then
                Return False
            End If

            If Not IO.File.Exists(stream & "toto.txt") Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetFileSize(source As String) As Long Implements IConnexion.GetFileSize
        Return 0
    End Function

End Class
End Namespace
