' Four implicit values, dospflibra 0 through none 3; reordering renumbers them.
Namespace Libra.Model
Public Enum TypeImport
    dospflibra
    dosprlibra
    galderex
    none
End Enum
End Namespace
