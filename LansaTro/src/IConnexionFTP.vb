''' <summary>
''' Declares downloading, uploading, deleting files and folders, and listing remote entries as
''' BaseInfo objects or as names, after an optional proxy setup. Each call takes an optional sftp
''' flag that defaults to False. DownloadFile takes the remote address first, while UploadFile takes
''' the local file first. Both are Strings, so swapped arguments compile.
''' </summary>
Public Interface IConnexionFTP


    Sub SetParametresProxy(parametres As ParametresProxyModel)

    Function DownloadFile(ftpadr As String, fileAdr As String, Optional ByVal sftp As Boolean = False) As Boolean
    Function UploadFile(ByVal fileAdr As String, ftpadr As String, Optional ByVal sftp As Boolean = False, Optional test As Boolean = False) As Boolean

    Function DeleteFile(ftpadr As String, Optional sftp As Boolean = False) As Boolean
    Function DeleteFolder(ftpadr As String, Optional sftp As Boolean = False) As Boolean

    Function GetList(ftpadr As String, Optional ByVal sftp As Boolean = False) As List(Of BaseInfo)

    Function GetListNoms(ftpadr As String, Optional ByVal sftp As Boolean = False) As List(Of String)

End Interface
