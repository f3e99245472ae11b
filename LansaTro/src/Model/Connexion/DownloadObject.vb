Namespace Model.Connexion
''' <summary>
''' Record handed to WebClient as UserState. It lets the completion handler check the expected size
''' at the file's path and report, by id, which download finished.
''' </summary>
Public Class DownloadObject

#Region "Attributs"

    'Destination du fichier téléchargé
    Private _filePath As String
    'Taille du ficher téléchargé
    Private _fileSize As Long
    'Id du fichier à downloader
    Private _id As Integer

#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' fileSize is the size expected from the server, not the current local size.
    ''' </summary>
    Public Sub New(ByVal filePath As String, ByVal fileSize As Long, ByVal id As Integer)
        _filePath = filePath
        _fileSize = fileSize
        _id = id
    End Sub
#End Region

#Region "Méthodes"

    Public Function GetFileSize() As Long
        Return _fileSize
    End Function

    Public Function GetFilePath() As String
        Return _filePath
    End Function

    Public Function GetId() As Integer
        Return _id
    End Function

#End Region

End Class
End Namespace
