' Lists the outcomes of validating a product choice: Valide or ProduitVide.
Namespace Produits.ViewModel

    Public Enum ChoixProduitValidation
        Valide
        ProduitVide
    End Enum

End Namespace
