Namespace Evremex.Model
    ''' <summary>A saved Evremex recipe as a list shows it: its code, name and creation date.</summary>
    Public Class RecetteSnapshot
        Public Property Code As Integer
        Public Property Nom As String
        Public Property DateCreation As Date
    End Class
End Namespace
