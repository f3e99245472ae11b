''' <summary>
''' Holds a name, an Etat and an IdMondial built from a single code, and the constructor always
''' creates a fresh Etat. CodeElement reads the element code through the IdMondial. It returns 0
''' when Code has been set to Nothing, so callers get 0 instead of an exception.
''' </summary>
Public Class ElementMondial
    Private _code As IdMondial
    Private _nom As String
    Private _etat As Etat

    Public Property Code As IdMondial
        Get
            Return _code
        End Get
        Set(value As IdMondial)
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
    Public Property Etat As Etat
        Get
            Return _etat
        End Get
        Set(value As Etat)
            _etat = value
        End Set
    End Property

    Public Sub New(code As Integer, nom As String)
        Me._etat = New Etat
        Me._code = New IdMondial(code)
        Me._nom = nom
    End Sub

    Public ReadOnly Property CodeElement As Integer
        Get
            If Not IsNothing(_code) Then
                Return _code.CodeElement
            Else
                Return 0
            End If
        End Get
    End Property
End Class
