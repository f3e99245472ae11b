Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Public Class EncryptingTest

    ''' <summary>
    ''' permet de tester que l'encryptage correspondant au décryptage
    ''' </summary>
    Public Sub Lance()

        Dim listeTable As List(Of TableDefinition) = (From source In db.TableDefinition).ToList()
        Dim crypt As New Cryptage
        For Each table In listeTable
            If table.Nom <> crypt.DecryptFileName(crypt.EncryptFileName(table.Nom)) Then
                MsgBox("erreur de crypage")
            End If
        Next

    End Sub


End Class

Public Class Cryptage

    'Triple DES
    Private TripleDes As New TripleDESCryptoServiceProvider

    'Function to convert unicode key to SHA1 hash for encryption
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider

        'Hash the key
        Dim Hash() As Byte = sha1.ComputeHash(Encoding.Unicode.GetBytes(key))

        'Truncate or pad the hash
        ReDim Preserve Hash(length - 1)
        Return Hash
    End Function

    Sub New()
        'Set Triple DES key to a Unicode string key and a null initialization vector
        TripleDes.Key = TruncateHash(Krypt("PLACEHOLDER_ENCRYPTION_KEY"), TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    Function EncryptFileName(ByVal plainText As String) As String
        'Encrypt the Unicode string and base 64 encode for easy transport over the internet
        Return EncryptData(plainText, True)
    End Function

    Function DecryptFileName(ByVal plainText As String) As String
        'Decrypt the base 64 encoded string back to the Unicode string
        Return DecryptData(plainText, True)
    End Function

    Function EncryptContenu(ByVal plainText As String) As String
        'Encrypt the Unicode string and base 64 encode for easy transport over the internet
        Return EncryptData(plainText, False)
    End Function

    Function DecryptContenu(ByVal plainText As String) As String
        'Decrypt the base 64 encoded string back to the Unicode string
        Return DecryptData(plainText, False)
    End Function

    Private Function EncryptData(ByVal plaintext As String, ByVal replace As Boolean) As String
        'Convert the plaintext string to a byte array
        Dim plaintextBytes() As Byte = Encoding.Unicode.GetBytes(plaintext)

        'Create the stream
        Dim ms As New System.IO.MemoryStream
        'Create the encoder to write to the stream
        Dim encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

        'Use the crypto stream to write the byte array to the stream
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()

        'Convert the encrypted stream to a printable string
        Dim res As String = Convert.ToBase64String(ms.ToArray)
        If replace Then
            'retrait des slash et des anti-slash
            res = res.Replace("/", "_")
            res = res.Replace("\", "-")

            If DecryptData(res, True) <> plaintext AndAlso DEVELOPPEUR Then
                MsgBox("!!")
            End If

        End If

        Return res

    End Function

    Private Function DecryptData(ByVal encryptedtext As String, replace As String) As String
        If replace Then
            'remplacement des slash et des anti-slash
            encryptedtext = encryptedtext.Replace("_", "/")
            encryptedtext = encryptedtext.Replace("-", "\")
        End If


        'Convert the encrypted text string to a byte array
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

        'Create the stream
        Dim ms As New System.IO.MemoryStream
        'Create the decoder to write to the stream
        Dim decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

        'Use the crypto stream to write the byte array to the stream
        decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        decStream.FlushFinalBlock()

        'Convert the plaintext stream to a string
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)

    End Function

End Class
