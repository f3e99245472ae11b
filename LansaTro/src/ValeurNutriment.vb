Imports System.Windows.Controls
Imports System.Windows.Data
''' <summary>
''' Cell showing the Valeur of the nutrient row it sits on.
''' </summary>
Public Class ValeurNutriment
    Inherits TextBlock

    Public Sub New()
        SetBinding(TextProperty, New Binding("Valeur"))
    End Sub
End Class
