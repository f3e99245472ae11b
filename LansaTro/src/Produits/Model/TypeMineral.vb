' Five implicit values, MineralProduit 0 through Aucun 4; MineralProduit is the unassigned value.
Namespace Produits.Model
Public Enum TypeMineral
    MineralProduit
    Evremex
    EmpilementOptions
    MineralALaCarte
    Aucun
End Enum
End Namespace
