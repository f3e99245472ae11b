' Renommer's own GestionPwd: only Decrypt, which the linked HttpUploader calls, with the same
' scheme as LansaTro's GestionPwd.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Module GestionPwd

    ''' <summary>
    ''' The key is 256 bits (keySize \ 8 = 32 bytes), derived from the pass phrase and salt by
    ''' PasswordDeriveBytes with SHA1 and 2 iterations. Rijndael then decrypts in CBC mode, with the
    ''' ASCII bytes of initVector as the IV.
    ''' </summary>
    Public Function Decrypt(ByVal cipherText As String) As String
        Dim passPhrase As String = "<PASSPHRASE>"
        Dim saltValue As String = "<SALT_VALUE>"
        Dim hashAlgorithm As String = "SHA1"
        Dim passwordIterations As Integer = 2
        Dim initVector As String = "<IV-16-BYTES-XX>"
        Dim keySize As Integer = 256

        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
        ' Text that is not valid Base64 throws here, and nothing in this function catches it.
        Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)
        Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)
        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        Dim msDecrypt As New MemoryStream(cipherTextBytes)
        Dim csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
        ' Padding only adds bytes, so the plaintext is never longer than the ciphertext. Only
        ' decryptedByteCount bytes are decoded below.
        Dim plainTextBytes(cipherTextBytes.Length - 1) As Byte
        Dim decryptedByteCount As Integer = csDecrypt.Read(plainTextBytes, 0, plainTextBytes.Length)
        msDecrypt.Close()
        csDecrypt.Close()
        Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        Return plainText
    End Function

End Module
