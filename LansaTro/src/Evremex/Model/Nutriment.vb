' Plain data holder for one nutrient value of a formula on a base, with its unit and display
' order.
Namespace Evremex.Model
Public Class Nutriment

    Public Sub New()

    End Sub
    Public Property CodeNutriment As Integer
    Public Property CodeBase As Integer
    Public Property CodeFormule As Integer
    Public Property Nom As String
    Public Property Valeur As Nullable(Of Single)
    Public Property NomUnite As String
    Public Property OrdreAffichage As Integer

End Class
End Namespace
