''' <summary>
''' Holds a proxy host, identifier and password as strings and checks that all three are filled in.
''' The constructor converts its Object arguments with CStr. ValiderDonnees returns False as soon as
''' one value is blank after trimming.
''' </summary>
Public Class ParametresProxyModel

    Private _hoteProxy As String
    Private _idProxy As String
    Private _pwdProxy As String
    Public Property HoteProxy() As String
        Get
            Return _hoteProxy
        End Get
        Set(ByVal value As String)
            _hoteProxy = value
        End Set
    End Property

    Public Property IdProxy() As String
        Get
            Return _idProxy
        End Get
        Set(ByVal value As String)
            _idProxy = value
        End Set
    End Property

    Public Property PwdProxy() As String
        Get
            Return _pwdProxy
        End Get
        Set(ByVal value As String)
            _pwdProxy = value
        End Set
    End Property

    ''' <summary>
    ''' The arguments are typed Object and converted with CStr, so a number arrives as its string
    ''' form.
    ''' </summary>
    Public Sub New(ByVal hote As Object, ByVal id As Object, ByVal pwd As Object)
        _hoteProxy = CStr(hote)
        _idProxy = CStr(id)
        _pwdProxy = CStr(pwd)
    End Sub

    Public Function ValiderDonnees() As Boolean

        ' The Microsoft.VisualBasic Trim returns an empty string for Nothing, so an unset value
        ' fails just like "   ".
        If Trim(_hoteProxy) = "" Then
            Return False
        End If
        If Trim(_idProxy) = "" Then
            Return False
        End If
        If Trim(_pwdProxy) = "" Then
            Return False
        End If
        Return True

    End Function

End Class
