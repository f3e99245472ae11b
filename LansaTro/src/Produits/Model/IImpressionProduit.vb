' Takes a ProduitMetier through SetProduit; Imprimer here takes no arguments, unlike
' IImpression's.
Namespace Produits.Model
Public Interface IImpressionProduit
    Sub SetProduit(ByVal produit As ProduitMetier)
    Sub Imprimer()
End Interface
End Namespace
