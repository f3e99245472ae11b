' Declares ProduitRepository as a class with no members.
Imports LansaTro.Evremex.Model
Imports LansaTro.Evremex.DAO

Namespace Evremex.Repository

    Public Class ProduitRepository

    End Class
End Namespace
