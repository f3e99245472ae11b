' Plain data holder pairing a product code with one nutrient's value and name.
Namespace Evremex.Model
Public Class NutrimentSnapshot

    Public Property CodeProduit As Integer
    Public Property CodeNutriment As Integer
    Public Property Valeur As Nullable(Of Single)
    Public Property Nom As String

    Public Sub New()

    End Sub
End Class
End Namespace
