' Stand-in for the WinSCP .NET library: the members LansaTro's FTP code calls, over SSH.NET for SFTP and FluentFTP for FTP/FTPS.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports FluentFTP
Imports Renci.SshNet

Public Enum Protocol
    Sftp
    Ftp
End Enum

Public Enum FtpSecure
    ''' <summary>
    ''' WinSCP also offers Implicit (TLS from the first byte), which this stub lacks.
    ''' </summary>
    None
    Explicit
End Enum

Public Enum TransferMode
    ''' <summary>
    ''' WinSCP also has Ascii and Automatic modes; here Binary is the only value, and PutFiles and
    ''' GetFiles ignore their TransferOptions argument altogether.
    ''' </summary>
    Binary
End Enum

Public Class SessionOptions
    Friend ReadOnly RawSettings As New Dictionary(Of String, String)

    Public Property Protocol As Protocol
    Public Property HostName As String
    ''' <summary>0 takes the protocol's default port.</summary>
    Public Property PortNumber As Integer
    Public Property UserName As String
    Public Property Password As String
    ''' <summary>"type bits fingerprint", the fingerprint as MD5 hex pairs or SHA-256 base64.</summary>
    Public Property SshHostKeyFingerprint As String
    Public Property GiveUpSecurityAndAcceptAnySshHostKey As Boolean
    Public Property FtpSecure As FtpSecure
    ''' <summary>SHA-1 or SHA-256 of the server certificate as hex pairs.</summary>
    Public Property TlsHostCertificateFingerprint As String
    Public Property Timeout As TimeSpan = TimeSpan.FromSeconds(15)

    Public Property TimeoutInMilliseconds As Integer
        Get
            Return CInt(Timeout.TotalMilliseconds)
        End Get
        Set(value As Integer)
            Timeout = TimeSpan.FromMilliseconds(value)
        End Set
    End Property

    Public Sub AddRawSettings(setting As String, value As String)
        RawSettings(setting) = value
    End Sub
End Class

Public Class TransferOptions
    Public Property TransferMode As TransferMode
End Class

Public Class RemoteFileInfo
    Public ReadOnly Property Name As String
    Public ReadOnly Property Length As Long
    Public ReadOnly Property LastWriteTime As DateTime

    Friend Sub New(name As String, length As Long, lastWriteTime As DateTime)
        Me.Name = name
        Me.Length = length
        Me.LastWriteTime = lastWriteTime
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

Public Class RemoteDirectoryInfo
    Public ReadOnly Property Files As New List(Of RemoteFileInfo)
End Class

Public Class TransferEventArgs
    Public ReadOnly Property FileName As String

    Friend Sub New(fileName As String)
        Me.FileName = fileName
    End Sub
End Class

Public MustInherit Class OperationResultBase
    Friend ReadOnly Failures As New List(Of Exception)

    ''' <summary>Throws the first failure of the operation, if any.</summary>
    Public Sub Check()
        ' In WinSCP the failures are SessionRemoteException objects; this stub stores and rethrows
        ' the SSH.NET, FluentFTP or IO exception as it came.
        If Failures.Count > 0 Then Throw Failures(0)
    End Sub
End Class

Public Class TransferOperationResult
    Inherits OperationResultBase
    Public ReadOnly Property Transfers As New List(Of TransferEventArgs)
End Class

Public Class RemovalOperationResult
    Inherits OperationResultBase
End Class

Public NotInheritable Class Session
    Implements IDisposable

    Private _sftp As SftpClient
    Private _ftp As FtpClient
    Private _timeout As TimeSpan = TimeSpan.FromMinutes(1)

    Public Property DebugLogPath As String

    Public Property Timeout As TimeSpan
        Get
            Return _timeout
        End Get
        Set(value As TimeSpan)
            _timeout = value
            If _sftp IsNot Nothing Then _sftp.OperationTimeout = value
            If _ftp IsNot Nothing Then _ftp.Config.ReadTimeout = CInt(value.TotalMilliseconds)
        End Set
    End Property

    Public Sub Open(options As SessionOptions)
        ' WinSCP applies raw session settings, but this stub refuses any of them and throws
        ' NotSupportedException when the session is opened.
        If options.RawSettings.Count > 0 Then Throw New NotSupportedException("Raw settings are not supported: " & String.Join(", ", options.RawSettings.Keys))
        Dim port As Integer = options.PortNumber
        If options.Protocol = Protocol.Sftp Then
            If String.IsNullOrEmpty(options.SshHostKeyFingerprint) AndAlso Not options.GiveUpSecurityAndAcceptAnySshHostKey Then
                Throw New ArgumentException("SessionOptions.SshHostKeyFingerprint is not set.")
            End If
            Dim info As New ConnectionInfo(options.HostName, If(port = 0, 22, port), options.UserName, New PasswordAuthenticationMethod(options.UserName, options.Password))
            info.Timeout = options.Timeout
            _sftp = New SftpClient(info)
            AddHandler _sftp.HostKeyReceived, Sub(sender, e) e.CanTrust = options.GiveUpSecurityAndAcceptAnySshHostKey OrElse SshKeyMatches(options.SshHostKeyFingerprint, e.FingerPrintMD5, e.FingerPrintSHA256)
            _sftp.Connect()
        Else
            Dim ms As Integer = options.TimeoutInMilliseconds
            _ftp = New FtpClient(options.HostName, options.UserName, options.Password, If(port = 0, 21, port))
            _ftp.Config.ConnectTimeout = ms
            _ftp.Config.ReadTimeout = ms
            _ftp.Config.DataConnectionConnectTimeout = ms
            _ftp.Config.DataConnectionReadTimeout = ms
            _ftp.Config.EncryptionMode = If(options.FtpSecure = FtpSecure.Explicit, FtpEncryptionMode.Explicit, FtpEncryptionMode.None)
            Dim expected As String = options.TlsHostCertificateFingerprint
            If Not String.IsNullOrEmpty(expected) Then
                AddHandler _ftp.ValidateCertificate, Sub(sender, e) e.Accept = TlsCertificateMatches(expected, e.Certificate)
            End If
            _ftp.Connect()
        End If
        Log("Opened " & options.Protocol.ToString() & " session to " & options.HostName)
    End Sub

    ''' <summary>
    ''' WinSCP accepts wildcards and folders in localPath and can move several files; this stub
    ''' treats localPath as one file and records at most one transfer.
    ''' </summary>
    Public Function PutFiles(localPath As String, remotePath As String, Optional remove As Boolean = False, Optional options As TransferOptions = Nothing) As TransferOperationResult
        Dim result As New TransferOperationResult
        Dim source As String = LocalName(localPath)
        Try
            Dim target As String = If(remotePath.EndsWith("/"), remotePath & Path.GetFileName(source), remotePath)
            Log("Upload " & source & " to " & target)
            If _sftp IsNot Nothing Then
                Using input As Stream = File.OpenRead(source)
                    _sftp.UploadFile(input, target, True)
                End Using
            ElseIf _ftp.UploadFile(source, target, FtpRemoteExists.Overwrite) <> FtpStatus.Success Then
                Throw New IOException("Upload of " & source & " failed.")
            End If
            If remove Then File.Delete(source)
            result.Transfers.Add(New TransferEventArgs(source))
        Catch ex As Exception
            result.Failures.Add(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' As with PutFiles, remotePath is taken as one file, with no wildcard expansion as WinSCP
    ''' would do.
    ''' </summary>
    Public Function GetFiles(remotePath As String, localPath As String, Optional remove As Boolean = False, Optional options As TransferOptions = Nothing) As TransferOperationResult
        Dim result As New TransferOperationResult
        Try
            Dim target As String = LocalName(localPath)
            If target.EndsWith(Path.DirectorySeparatorChar) OrElse Directory.Exists(target) Then target = Path.Combine(target, remotePath.Substring(remotePath.LastIndexOf("/"c) + 1))
            Log("Download " & remotePath & " to " & target)
            If _sftp IsNot Nothing Then
                If Not _sftp.Exists(remotePath) Then Throw New FileNotFoundException("Remote file not found.", remotePath)
                Using output As Stream = File.Create(target)
                    _sftp.DownloadFile(remotePath, output)
                End Using
            ElseIf _ftp.DownloadFile(target, remotePath, FtpLocalExists.Overwrite) <> FtpStatus.Success Then
                Throw New IOException("Download of " & remotePath & " failed.")
            End If
            If remove Then Delete(remotePath)
            result.Transfers.Add(New TransferEventArgs(remotePath))
        Catch ex As Exception
            result.Failures.Add(ex)
        End Try
        Return result
    End Function

    Public Function GetFileInfo(path As String) As RemoteFileInfo
        If _sftp IsNot Nothing Then
            Dim f = _sftp.Get(path)
            Return New RemoteFileInfo(f.Name, f.Length, f.LastWriteTime)
        End If
        If Not _ftp.FileExists(path) Then Throw New FileNotFoundException("Remote file not found.", path)
        Return New RemoteFileInfo(path.Substring(path.LastIndexOf("/"c) + 1), _ftp.GetFileSize(path), _ftp.GetModifiedTime(path))
    End Function

    Public Function FileExists(path As String) As Boolean
        If _sftp IsNot Nothing Then Return _sftp.Exists(path)
        Return _ftp.FileExists(path) OrElse _ftp.DirectoryExists(path)
    End Function

    ''' <summary>Removes a file, or a folder with all it holds.</summary>
    Public Function RemoveFiles(path As String) As RemovalOperationResult
        Dim result As New RemovalOperationResult
        Try
            Log("Remove " & path)
            Delete(path)
        Catch ex As Exception
            result.Failures.Add(ex)
        End Try
        Return result
    End Function

    Public Function ListDirectory(path As String) As RemoteDirectoryInfo
        Dim result As New RemoteDirectoryInfo
        Log("List " & path)
        If _sftp IsNot Nothing Then
            For Each f In _sftp.ListDirectory(path)
                ' WinSCP's listing keeps the ".." parent entry, while this stub drops both "." and
                ' ".." over SFTP.
                If f.Name <> "." AndAlso f.Name <> ".." Then result.Files.Add(New RemoteFileInfo(f.Name, f.Length, f.LastWriteTime))
            Next
        Else
            For Each f In _ftp.GetListing(path)
                result.Files.Add(New RemoteFileInfo(f.Name, f.Size, f.Modified))
            Next
        End If
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _sftp IsNot Nothing Then _sftp.Dispose()
        If _ftp IsNot Nothing Then _ftp.Dispose()
        _sftp = Nothing
        _ftp = Nothing
    End Sub

    Private Sub Delete(path As String)
        If _ftp IsNot Nothing Then
            If _ftp.DirectoryExists(path) Then _ftp.DeleteDirectory(path) Else _ftp.DeleteFile(path)
        ElseIf _sftp.Get(path).IsDirectory Then
            For Each f In _sftp.ListDirectory(path)
                If f.Name <> "." AndAlso f.Name <> ".." Then Delete(f.FullName)
            Next
            _sftp.DeleteDirectory(path)
        Else
            _sftp.DeleteFile(path)
        End If
    End Sub

    Private Sub Log(message As String)
        ' WinSCP writes a detailed debug log there, whereas this stub appends only one timestamped
        ' line per open, transfer, list or removal.
        If Not String.IsNullOrEmpty(DebugLogPath) Then File.AppendAllText(DebugLogPath, DateTime.Now.ToString("s") & " " & message & Environment.NewLine)
    End Sub

    ' Callers may give local paths with backslashes, as the Windows library takes them.
    Private Shared Function LocalName(localPath As String) As String
        Return localPath.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    Private Shared Function SshKeyMatches(expected As String, md5 As String, sha256 As String) As Boolean
        Dim fingerprint As String = expected.Trim().Split(" "c).Last()
        Return String.Equals(fingerprint, md5, StringComparison.OrdinalIgnoreCase) OrElse fingerprint.TrimEnd("="c) = sha256.TrimEnd("="c)
    End Function

    Private Shared Function TlsCertificateMatches(expected As String, certificate As X509Certificate) As Boolean
        Dim hex As String = expected.Replace(":", "")
        Dim hash As Byte() = If(hex.Length = 64, SHA256.Create().ComputeHash(certificate.GetRawCertData()), certificate.GetCertHash())
        Return String.Equals(hex, BitConverter.ToString(hash).Replace("-", ""), StringComparison.OrdinalIgnoreCase)
    End Function
End Class
