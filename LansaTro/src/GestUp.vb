' Provides a WebClient whose requests carry a configurable timeout, and a holder for the four
' numeric parts of an application version. WebDownload stores the timeout in its Timeout property
' and applies it in GetWebRequest to every request the client creates. Timeout stays 0 until it is
' set directly or through one of the bbc overloads.
Imports System.Threading
Imports System.Net
Imports System.Deployment.Application
Imports ICSharpCode
Imports System.Security.Cryptography
Imports WinSCP
Imports Ionic.Zip
Imports System.Xml 'biblio ajout et lecture xml
Imports System.Data.SqlServerCe
Imports iTextSharp

''' <summary>
''' Web download object.
''' </summary>
Public Class WebDownload : Inherits WebClient

    Public Property Timeout As Integer

    Public Sub bbc()
        Me.Timeout = 60000
    End Sub

    Public Sub bbc(ByVal myTimeout As Integer)
        Me.Timeout = myTimeout
    End Sub

    ''' <summary>
    ''' Each request the base client builds picks up Timeout only when it is positive; for example
    ''' 60000 gives a one-minute limit, while 0 or a negative value keeps the request's default.
    ''' </summary>
    Protected Overrides Function GetWebRequest(ByVal adress As Uri) As System.Net.WebRequest
        Dim Result = MyBase.GetWebRequest(adress)
        If Me.Timeout > 0 Then Result.Timeout = Me.Timeout
        Return Result
    End Function

End Class

Public Class VersionApplicationDetaille
    Private _Major As Integer
    Private _Minor As Integer
    Private _Build As Integer
    Private _Revision As Integer

    ''' <summary>
    ''' Each setter returns early when FunctionsApplication.IsEquals reports the stored and new
    ''' values alike, so only a differing value is written to the backing field.
    ''' </summary>
    Public Property Major As Integer
        Get
            Return _Major
        End Get

        Set(value As Integer)
            If FunctionsApplication.IsEquals(_Major, value) Then Return
            _Major = value
        End Set
    End Property
    Public Property Minor As Integer
        Get
            Return _Minor
        End Get

        Set(value As Integer)
            If FunctionsApplication.IsEquals(_Minor, value) Then Return
            _Minor = value
        End Set
    End Property
    Public Property Build As Integer
        Get
            Return _Build
        End Get

        Set(value As Integer)
            If FunctionsApplication.IsEquals(_Build, value) Then Return
            _Build = value
        End Set
    End Property
    Public Property Revision As Integer
        Get
            Return _Revision
        End Get

        Set(value As Integer)
            If FunctionsApplication.IsEquals(_Revision, value) Then Return
            _Revision = value
        End Set
    End Property
End Class
