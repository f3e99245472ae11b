''' <summary>
''' Pairs a name with an Id that the constructor builds from the element, user, region and country
''' codes and a location. Both can later be replaced through the Code and Nom properties.
''' </summary>
Public Class Element
    Private _code As Id
    Private _nom As String

    Public Property Code As Id
        Get
            Return _code
        End Get
        Set(value As Id)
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

    Public Sub New(code As Integer, codeUser As Integer, codeRegion As Integer, codePays As Integer, location As EnumsApplication.Location, nom As String)
        Me._code = New Id(code, codeUser, codeRegion, codePays, location)
        Me._nom = nom

    End Sub
End Class
