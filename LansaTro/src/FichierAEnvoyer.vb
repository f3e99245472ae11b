''' <summary>
''' Holds one upload's three fixed values: the local file path, the remote folder appended to the
''' server URL, and the file name used on the server; they are set only by the constructor.
''' </summary>
Public Class FichierAEnvoyer
    Private _localPath As String
    Private _serverPath As String
    Private _serverName As String

    Public Sub New(ByVal localPath As String, ByVal serverPath As String, ByVal serverName As String)
        Me._localPath = localPath
        Me._serverPath = serverPath
        Me._serverName = serverName
    End Sub

    Public Function GetLocalPath() As String
        Return _localPath
    End Function

    '/setupsandifeed/
    Public Function GetServerPath() As String
        Return _serverPath
    End Function

    Public Function GetServerName() As String
        Return _serverName
    End Function


End Class
