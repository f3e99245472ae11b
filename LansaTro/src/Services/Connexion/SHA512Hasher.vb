Imports System
Imports System.Text
Imports System.Security.Cryptography
Imports LansaTro.Services.Config

Namespace Services.Connexion

''' <summary>
''' The SHA512Hasher class hashes string data with or without a key.
''' </summary>
''' <remarks>
''' This class is actually a very simple wrapper around the HMACSHA512
''' class.
''' </remarks>
    Public Class SHA512Hasher
        ''' <summary>
        ''' Private constructor prevents the compiler from generating a
        ''' default constructor.
        ''' </summary>
        ''' <remarks>
        ''' I include this declaration in case someone forgets that this
        ''' class contains only static members and tries to create an
        ''' instance of this class.
        ''' </remarks>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Create a Base64-encoded hash from a string, using an empty key.
        ''' </summary>
        ''' <param name="clearText">The string to hash.</param>
        ''' <returns>A Base64-encoded string.</returns>
        ''' <remarks>
        ''' To convert the hash into it's "binary" form, call the 
        ''' Convert.FromBase64String() method.
        ''' </remarks>
        Public Shared Function Base64Hash(clearText As String) As String
            Return Base64Hash(clearText, [String].Empty)
        End Function

        ''' <summary>
        ''' Create a Base64-encoded hash from a string, using a key.
        ''' </summary>
        ''' <param name="clearText">The string to hash.</param>
        ''' <param name="key">The key to use when creating the hash.</param>
        ''' <returns>A Base64-encoded string.</returns>
        ''' <remarks>
        ''' To convert the hash into it's "binary" form, call the 
        ''' Convert.FromBase64String() method.
        ''' </remarks>
        Public Shared Function Base64Hash(clearText As String, key As String) As String
            Return System.Convert.ToBase64String(computeHash(clearText, key))
        End Function

        ''' <summary>
        ''' Create a hex-encoded hash from a string, using an empty key.
        ''' </summary>
        ''' <param name="clearText">The string to hash.</param>
        ''' <returns>A string showing the hex-encoded value of the hash.</returns>
        Public Shared Function HexHash(clearText As String) As String
            Return HexHash(clearText, [String].Empty)
        End Function

        ''' <summary>
        ''' Create a hex-encoded hash from a string, using a key.
        ''' </summary>
        ''' <param name="clearText">The string to hash.</param>
        ''' <param name="key">The key to use when creating the hash.</param>
        ''' <returns>A string showing the hex-encoded value of the hash.</returns>
        Public Shared Function HexHash(clearText As String, key As String) As String
            Dim hashBytes As Byte() = computeHash(clearText, key)
            Dim hex As New StringBuilder()
            ' Format "x2" gives two lowercase digits per byte and keeps leading zeros, so byte 10
            ' becomes "0a".
            For i As Integer = 0 To hashBytes.Length - 1
                hex.Append(hashBytes(i).ToString("x2"))
            Next
            Return hex.ToString()
        End Function


        ''' <summary>
        ''' Compute an HMAC SHA-512 hash of the string, signing the data using
        ''' the given key.
        ''' </summary>
        ''' <param name="clearText">The string to hash.</param>
        ''' <param name="key">The key to use when creating the hash.</param>
        ''' <returns>A byte array containing the hash value.</returns>
        Private Shared Function computeHash(clearText As String, key As String) As Byte()
            ' Both text and key are encoded as UTF-8, so the same input hashes alike on any
            ' machine, whatever the system code page. A Nothing text or key makes GetBytes throw
            ' ArgumentNullException.
            Dim uEncoder As New UTF8Encoding()

            ' HMAC first hashes keys longer than the 128-byte SHA-512 block and pads shorter ones
            ' to that size.
            Using myHmac As New HMACSHA512(uEncoder.GetBytes(key))

                ' The result is always 64 bytes, so HexHash returns 128 characters and Base64Hash 88.
                Return myHmac.ComputeHash(uEncoder.GetBytes(clearText))
            End Using
        End Function

    End Class
End Namespace
