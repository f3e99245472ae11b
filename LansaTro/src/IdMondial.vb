''' <summary>
''' Wraps an Id whose user, region and country codes are 0 and whose location is MONDIAL.
''' </summary>
Public Class IdMondial
    Private _id As Id
    Public Sub New(code As Integer)
        Me._id = New Id(code, 0, 0, 0, EnumsApplication.Location.MONDIAL)
    End Sub

    Public ReadOnly Property CodeElement As Integer
        Get
            Return Me._id.CodeElement
        End Get
    End Property

End Class
