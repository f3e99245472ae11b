' Empty class with no state; it has only a parameterless constructor.
Namespace Evremex.Model
Public Class ParametresRecette

    Public Sub New()

    End Sub

End Class
End Namespace
