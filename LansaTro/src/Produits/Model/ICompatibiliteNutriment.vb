' Pairs a nutrient name and integer code with a nullable Single value.
Namespace Produits.Model
Public Interface ICompatibiliteNutriment

    Property NomNutriment() As String
    Property CodeNutriment() As Integer
    Property Valeur() As Nullable(Of Single)

End Interface
End Namespace
