' Declares the ProduitEvremex class in DomainProduit, with no members.
Namespace DomainProduit
Public Class ProduitEvremex

End Class
End Namespace
