' Gives the shared product repository base a product data context built by its parameterless
' constructor, with no explicit database file.
Namespace Produits.Repository
    Public Class ProduitRepository
        Inherits ProduitAbstraitRepository

#Region "methode d'acces à la base"

        Friend Overrides Function RenvoieSource() As Database.ProduitDbContext
            Return New Database.ProduitDbContext
        End Function

#End Region

    End Class
End Namespace
