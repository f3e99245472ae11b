Imports System.Configuration

Namespace Services.Config
    ''' <summary>
    ''' The values below are fixed strings compiled into the class, not ConfigurationProperty
    ''' entries, so the configuration file cannot change them. Each is returned exactly as stored;
    ''' nothing here converts it.
    ''' </summary>
    Public Class SecuritySection
        Inherits ConfigurationSection

        ''' <summary>
        ''' HttpDownloader and HttpUploader create an instance with New each time they read their
        ''' settings.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Not usable as stored: the HTTP transfer classes pass it through GestionPwd.Decrypt and
        ''' send the result as the Login form field.
        ''' </summary>
        Public ReadOnly Property Login() As String
            Get
                Return "HkllczKXLQ7bzb7SM7HHJlqO+lAMR+KTO7bQXenNMGqyxYH7Yt05XQAPEu+VdYwd"
            End Get

        End Property

        ''' <summary>
        ''' Decrypted the same way and sent as the Pwd form field alongside Login on every transfer.
        ''' </summary>
        Public ReadOnly Property Pwd() As String
            Get
                Return "BFnjiYIxi3wTxu61cTz4KnbjkGRtgLadyd5cuICAw+9TEjgJ8B5W41xjiFf4UmBm"
            End Get
        End Property

        ''' <summary>
        ''' Decrypted with the others on every transfer but sent as the Mode field only when
        ''' Declarations.DEVELOPPEUR is set.
        ''' </summary>
        Public ReadOnly Property Mode As String
            Get
                Return "AO3nuNOXidfh0m+rwZycVQJaCKAXXaa9Bdak8qIxgBo="
            End Get
        End Property

        ''' <summary>
        ''' Decrypted into _urlUpload, the address HttpUploader posts its multipart body to.
        ''' </summary>
        Public ReadOnly Property Uploadurl As String
            Get
                Return "d+uFix9CLCis2hnk7egUoUuyd59A0jyWzRDXaL/kcZibvLxuu4qJ2dRqAS1zPTx9"
            End Get
        End Property

        ''' <summary>
        ''' Decrypted into _urlDownload, the address HttpDownloader posts its form fields to; if any
        ''' Decrypt call throws, RenvoieProprietes returns False and no request is sent.
        ''' </summary>
        Public ReadOnly Property Downloadurl As String
            Get
                Return "d+uFix9CLCis2hnk7egUoWxcX1CbsVboK79pdaB4nP0DUnMXe967Gb2qAhEpGTSA0ROg49j3ZpL6pyJw+pmL9w=="
            End Get
        End Property

        ''' <summary>
        ''' Decrypted into _urlFiles by both HTTP transfer classes.
        ''' </summary>
        Public ReadOnly Property Filesurl As String
            Get
                Return "d+uFix9CLCis2hnk7egUoYZ0pMB2VdM9ftc9CaINrzsIaB60fW34M7Sunup7/uWQ"

            End Get
        End Property

        Public ReadOnly Property Urlsynchro As String
            Get
                Return "oXswEEPLP6RzG9H01PmZRnGiOZlDveQUve+8H7I6/xjkJXwBDv6en+jecToQdGvdV33qNiaEyQHZhkSOFR0+Iw=="
            End Get
        End Property

        Public ReadOnly Property Loginftpvs As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property Ftppwdvs As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property FtpvsUluploadFile As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property FtpvsUlDownloadFile As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property FtpvsUrlFiles As String
            Get
                Return ""
            End Get
        End Property

    End Class
End Namespace
