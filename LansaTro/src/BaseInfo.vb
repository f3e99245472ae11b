''' <summary>
''' LastWriteTime is kept as text, exactly as the file listing supplied it.
''' </summary>
Public Class BaseInfo
    Public Nom As String
    Public LastWriteTime As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' With estDetaillee, ligne is a line of a detailed FTP listing, Unix ("-rw-r--r-- 1 u g 12 Jan 01 12:00 a.zip")
    ''' or DOS ("01-01-20 12:00PM 12 a.zip"); else it is the name alone. A line too short gives an empty name.
    ''' </summary>
    Public Sub New(ligne As String, estDetaillee As Boolean)
        Nom = ligne
        If Not estDetaillee OrElse ligne = "" Then Return
        Dim dos As Boolean = Char.IsDigit(ligne(0))
        Dim parts = ligne.Split(New Char() {" "c}, If(dos, 4, 9), StringSplitOptions.RemoveEmptyEntries)
        Nom = ""
        If parts.Length < If(dos, 4, 9) Then Return
        Nom = parts(parts.Length - 1).Trim
        LastWriteTime = If(dos, parts(0) & " " & parts(1), parts(5) & " " & parts(6) & " " & parts(7))
    End Sub
End Class
