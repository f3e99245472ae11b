' Holds the description of one multipart file part: the form field name, the file name sent to the
' server, the content type and the stream that supplies the bytes. HttpUploader fills it in and
' reads the fields back while writing the request body.
Namespace Services.Connexion

    Public Class UploadFile

        Private _Name As String

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Private _Filename As String

        Public Property Filename() As String
            Get
                Return _Filename
            End Get
            Set(ByVal value As String)
                _Filename = value
            End Set
        End Property

        ''' <summary>
        ''' New parts default to application/octet-stream unless a caller sets ContentType, as
        ''' HttpUploader does with text/plain.
        ''' </summary>
        Public Sub New()
            ContentType = "application/octet-stream"
        End Sub

        Private _ContentType As String

        Public Property ContentType() As String
            Get
                Return _ContentType
            End Get
            Set(ByVal value As String)
                _ContentType = value
            End Set
        End Property

        ''' <summary>
        ''' The stream is only referenced here, never opened or disposed. Its owner must keep it
        ''' open until the part has been written, as HttpUploader's Using block does.
        ''' </summary>
        Private _Stream As IO.Stream

        Public Property Stream() As IO.Stream
            Get
                Return _Stream
            End Get
            Set(ByVal value As IO.Stream)
                _Stream = value
            End Set
        End Property

    End Class
End Namespace
