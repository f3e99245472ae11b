''' <summary>
''' Code of an entry of the product menu (MenuModele.Code): the level of products it opens. The
''' entries without a level (consultation, management) keep 0.
''' </summary>
Public Enum CodeMenu
    ProduitVide = 0
    Produit = 1
    ProduitRegional = 2
    ProduitNational = 3
    ProduitMondial = 4
End Enum
