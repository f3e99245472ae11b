''' <summary>
''' Wraps an Id with location NATIONAL that carries the element and country codes, with user and
''' region set to 0. Both codes are exposed read-only.
''' </summary>
Public Class IdNational
    Private _id As Id

    Public Sub New(code As Integer, codePays As Integer)
        Me._id = New Id(code, 0, 0, codePays, EnumsApplication.Location.NATIONAL)
    End Sub

    Public ReadOnly Property CodeElement As Integer
        Get
            Return Me._id.CodeElement
        End Get
    End Property


    Public ReadOnly Property CodePays As Integer
        Get
            Return Me._id.CodePays
        End Get
    End Property

End Class
