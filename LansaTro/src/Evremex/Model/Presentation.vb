Namespace Evremex.Model
''' <summary>
''' A presentation of a mineral formula: its code, name and whether it is shown.
''' </summary>
Public Class Presentation

    Public Property Code As Integer
    Public Property Nom As String
    Public Property Affiche As Boolean

End Class
End Namespace
