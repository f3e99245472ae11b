Namespace Model.Connexion
    ''' <summary>
    ''' Reads the download site (by FTP or HTTP): a file's size, and the file itself copied to a
    ''' local path.
    ''' </summary>
    Public Interface IConnexion
        Function DownloadFile(ByVal source As String, ByVal destination As String) As Boolean
        Function IsURLAccessible() As Boolean
        Function GetFileSize(ByVal source As String) As Long
    End Interface
End Namespace
