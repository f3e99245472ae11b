''' <summary>
''' Pairs an indicator code, fixed once by the constructor, with a Single value that can be changed
''' later.
''' </summary>
Public Class CollectionIndicateur
    Public ReadOnly Property CodeIndicateur As Integer
    Public Property Valeur As Single

    Public Sub New(codeIndicateur)
        Me.CodeIndicateur = codeIndicateur
    End Sub
End Class
