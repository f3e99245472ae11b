''' <summary>
''' The product transfer page under the name the home page and the check of products without
''' origin give it.
''' </summary>
Public Class TransfertProduits2015
    Inherits Produits.View.TransfertProduits2023

    Public Sub New(ByVal produitsSansOrigine As Boolean)
        MyBase.New(produitsSansOrigine)
    End Sub
End Class
