''' <summary>
''' LastWriteTime is kept as text, exactly as the file listing supplied it.
''' </summary>
Public Class BaseInfo
    Public Nom As String
    Public LastWriteTime As String
End Class
