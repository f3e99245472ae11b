Imports System.Windows.Controls
Imports System.Windows.Data
''' <summary>
''' Editing cell for the Valeur of the nutrient row it sits on; the value is written back on leaving
''' the cell.
''' </summary>
Public Class UtilisationNutriment
    Inherits TextBox

    Public Sub New()
        SetBinding(TextProperty, New Binding("Valeur") With {.Mode = BindingMode.TwoWay})
    End Sub
End Class
