' Empty class with no state beyond a parameterless constructor.
Namespace Evremex.Model
Public Class Recette

    Public Sub New()

    End Sub

End Class
End Namespace
