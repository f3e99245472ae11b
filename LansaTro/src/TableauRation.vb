''' <summary>
''' One product row of an itinerary grid: the product and its quantity (as fed) in each column of
''' the grid, empty where the column has none.
''' </summary>
Public Class TableauRation

    Public Property Code_produit As Integer
    Public Property Produit As Produit
    Public Property Ordre As Integer
    Public Property Sevrage As String
    Public Property Quantite1 As Nullable(Of Single)
    Public Property Quantite2 As Nullable(Of Single)
    Public Property Quantite3 As Nullable(Of Single)
    Public Property Quantite4 As Nullable(Of Single)
    Public Property Quantite5 As Nullable(Of Single)
    Public Property Quantite6 As Nullable(Of Single)
    Public Property Quantite7 As Nullable(Of Single)

    ''' <summary>
    ''' Copies every property of the origin row; the product itself is shared. A Nothing origin
    ''' leaves this row unchanged.
    ''' </summary>
    Public Sub CopyFrom(ByVal origin As TableauRation)
        If IsNothing(origin) Then
            Exit Sub
        End If
        For Each pr As Reflection.PropertyInfo In GetType(TableauRation).GetProperties()
            pr.SetValue(Me, pr.GetValue(origin, Nothing), Nothing)
        Next
    End Sub
End Class
