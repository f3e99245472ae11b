''' <summary>
''' Wraps an Id with location REGIONAL that carries the element and region codes, with user and
''' country left at 0. Both codes are exposed read-only.
''' </summary>
Public Class IdRegional
    Private _id As Id

    Public Sub New(code As Integer, codeRegion As Integer)
        Me._id = New Id(code, 0, codeRegion, 0, EnumsApplication.Location.REGIONAL)
    End Sub

    Public ReadOnly Property CodeElement As Integer
        Get
            Return Me._id.CodeElement
        End Get
    End Property


    Public ReadOnly Property CodeRegion As Integer
        Get
            Return Me._id.CodeRegion
        End Get
    End Property
End Class
