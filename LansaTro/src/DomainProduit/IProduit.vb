' Exposes a read-write integer Code, two entity codes, a Location and a ProduitProprietes.
Imports LansaTro.Produits.Model

Namespace DomainProduit
Public Interface IProduit
    Property Code As Integer
    Property Code_entite_1 As Integer
    Property Code_entite_2 As Integer
    Property Location() As EnumsApplication.Location
    Property Proprietes As ProduitProprietes


End Interface
End Namespace
