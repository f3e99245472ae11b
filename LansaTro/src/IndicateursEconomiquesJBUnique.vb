''' <summary>
''' Declares no members of its own; everything comes from IndicateursEconomiquesBovins.
''' </summary>
Public Class IndicateursEconomiquesJBUnique
    Inherits IndicateursEconomiquesBovins


End Class
