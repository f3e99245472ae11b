Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' Placed inside a Grid, gives that Grid its columns by TypeGrille: "simpleDépendant" is a label
''' column sized on its content, then a value column taking the rest of the width.
''' </summary>
Public Class GridStyles
    Inherits FrameworkElement

    Public Property TypeGrille As String

    Protected Overrides Sub OnVisualParentChanged(oldParent As DependencyObject)
        MyBase.OnVisualParentChanged(oldParent)
        Dim grille = TryCast(VisualParent, Grid)
        If IsNothing(grille) OrElse grille.ColumnDefinitions.Count > 0 Then Exit Sub
        If TypeGrille = "simpleDépendant" Then
            grille.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            grille.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        End If
    End Sub
End Class
