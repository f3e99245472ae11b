''' <summary>
''' Holds a name and an IdNational that the constructor builds from an element code and a country
''' code. Both can later be replaced through Code and Nom.
''' </summary>
Public Class ElementNational
    Private _code As IdNational
    Private _nom As String

    Public Property Code As IdNational
        Get
            Return _code
        End Get
        Set(value As IdNational)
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

    Public Sub New(code As Integer, codePays As Integer, nom As String)
        Me._code = New IdNational(code, codePays)
        Me._nom = nom
    End Sub
End Class
