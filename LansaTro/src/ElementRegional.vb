''' <summary>
''' Holds a name and an IdRegional that the constructor builds from an element code and a region
''' code. Both can later be replaced through Code and Nom.
''' </summary>
Public Class ElementRegional
    Private _code As IdRegional
    Private _nom As String

    Public Property Code As IdRegional
        Get
            Return _code
        End Get
        Set(value As IdRegional)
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


    Public Sub New(code As Integer, codeRegion As Integer, nom As String)
        Me._code = New IdRegional(code, codeRegion)
        Me._nom = nom
    End Sub
End Class
