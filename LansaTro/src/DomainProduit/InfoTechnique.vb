' Declares the InfoTechnique class in DomainProduit, with no members.
Namespace DomainProduit
Public Class InfoTechnique

End Class
End Namespace
