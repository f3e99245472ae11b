Namespace Evremex.Model.[Enum]
    ' Statut of the mineral nutrient rows frozen on the server; no value anywhere in the program: chosen past 0 to 3.
    Public Enum Statut As Byte
        congele = 4
    End Enum
End Namespace
