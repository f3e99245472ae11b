''' <summary>
''' Economic indicators of the cattle workshops; the beef variants (IndicateursEconomiquesBR,
''' IndicateursEconomiquesJBUnique) derive from it.
''' </summary>
Public Class IndicateursEconomiquesBovins
    Inherits IndicateurEconomiquesToutAteliers
End Class
