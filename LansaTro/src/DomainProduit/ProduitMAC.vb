' Declares the ProduitMAC class in DomainProduit, with no members.
Namespace DomainProduit
Public Class ProduitMAC

End Class
End Namespace
