' Holds a product's code and name with minimum and maximum quantity bounds.
Imports System.Data.Linq

Public Class ContrainteProduit
    Public Property CodeProduit As Integer
    Public Property NomProduit As String
    Public Property QuantiteMinimum() As Single
    Public Property QuantiteMaximum() As Single
End Class
