' Declares an empty class with only a parameterless constructor.
Namespace Produits.Model
Public Class VerrouxModel

    Public Sub New()

    End Sub
End Class
End Namespace
