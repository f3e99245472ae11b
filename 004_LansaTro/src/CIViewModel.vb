''' <summary>
''' The individual supplementation (CI) of a ration: the products supplemented line by line.
''' </summary>
Public Class CIViewModel

    Public Property ListeProduitsCI As New List(Of ProduitCalcul)

End Class
