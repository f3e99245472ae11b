''' <summary>
''' Holds a name and an IdUser built from element, user and region codes. The Friend CodeElement
''' property reads the element code through that IdUser. It returns 0 instead of failing when Code
''' has been set to Nothing.
''' </summary>
Public Class ElementUser
    Private _code As IdUser
    Private _nom As String

    Public Property Code As IdUser
        Get
            Return _code
        End Get
        Set(value As IdUser)
            _code = value
        End Set
    End Property
    Public Property Nom As String
        Get
            Return _nom
        End Get
        Set(value As String)
            _nom = value
        End Set
    End Property

    Public Sub New(code As Integer, codeUser As Integer, codeRegion As Integer, nom As String)
        Me._code = New IdUser(code, codeUser, codeRegion)
        Me._nom = nom
    End Sub

    Friend ReadOnly Property CodeElement As Integer
        Get
            If Not IsNothing(_code) Then
                Return _code.CodeElement
            Else
                Return 0
            End If
        End Get
    End Property

End Class
