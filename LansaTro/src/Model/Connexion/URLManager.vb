Imports LansaTro.Services

Namespace Model.Connexion
Public Class URLManager

    ''' <summary>
    ''' XORs each character with the key character at the same position, cycling the key. With a
    ''' 3-character key, text characters 1 to 5 use key positions 1, 2, 3, 1, 2. Applying it twice
    ''' returns the input.
    ''' </summary>
    Private Shared Function Krypt(texte As String) As String
        Dim A As Integer
        Dim serialKey As String = "KRYPT_KEY_PLACEHOLDER"
        Dim STPos As Integer
        Dim OStPos As Integer
        Dim result As String
        Dim encodedtext As String
        encodedtext = ""
        STPos = 0
        For A = 1 To Len(texte)
            STPos = STPos + 1
            If STPos > Len(serialKey) Then STPos = 1
            OStPos = Asc(Mid(texte, A, 1)) Xor Asc(Mid(serialKey, STPos, 1))
            result = Chr(OStPos)
            encodedtext = encodedtext & result
        Next
        Return encodedtext
    End Function

    Public Shared Function GetUrlUpdate() As String
        ' The getters keep their values only in this XORed form and decode them on every call, so
        ' each stored literal must be re-encoded with Krypt if the key changes.
        Return Krypt("55>~j};=p""/=jgi" & vbNullChar & "<16:2" & vbFormFeed & "wxr" & ChrW(5) & "ckfo|jq|ajn>1'>:0" & ChrW(&H1E) & "(05}'6-+'-3!4$#!+&|     3 *")
    End Function

    Public Shared Function GetFtpURL() As String
        Return Krypt("55>~j}bkt`vkf}axa400?:""" & ChrW(&H11) & """1""|'$""!&:2!&+) <'|2/*!72 8")
    End Function

    Public Shared Function GetUsername() As String
        Return Krypt(";/" & ChrW(&H7F) & "(.*kg")
    End Function
    Public Shared Function GetPwd() As String
        Return Krypt(ChrW(&H12) & "3;7-3" & vbFormFeed & "ewx")
    End Function

    Public Shared Function GetHtmlURL() As String
        ' Returned as is. HtmlConnexion appends file names directly, so the trailing slash is
        ' required.
        Return "www.downloads.example/telechargement/app/"
    End Function
End Class
End Namespace
