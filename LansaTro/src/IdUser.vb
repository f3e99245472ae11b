''' <summary>
''' Wraps an Id with location ELEVEUR that carries element, user and region codes, with the country
''' fixed at 0. The three codes are exposed read-only, and no member here replaces the Id after
''' construction.
''' </summary>
Public Class IdUser
    Private _id As Id

    Public Sub New(code As Integer, codeUser As Integer, codeRegion As Integer)
        Me._id = New Id(code, codeUser, codeRegion, 0, EnumsApplication.Location.ELEVEUR)
    End Sub

    Public ReadOnly Property CodeElement As Integer
        Get
            Return Me._id.CodeElement
        End Get
    End Property


    Public ReadOnly Property CodeUser As Integer
        Get
            Return Me._id.CodeUser
        End Get
    End Property

    Public ReadOnly Property CodeRegion As Integer
        Get
            Return Me._id.CodeRegion
        End Get
    End Property

End Class
