' Plain data holder identifying a product by code, name, Gescom code, formula and base.
Namespace Evremex.Model
Public Class ProduitSnapshot

    Public Property CodeProduit As Integer
    Public Property Nom As String
    Public Property CodeGescom As String
    Public Property CodeFormule As Integer
    Public Property CodeBase As Integer

    Public Sub New()

    End Sub
End Class
End Namespace
