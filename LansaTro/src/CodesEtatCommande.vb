''' <summary>
''' Three state codes, numbered 1 to 3; 0 matches none of them.
''' </summary>
Public Enum CodesEtatCommande
    RienAFaire = 1
    AAppliquer = 2
    Applique = 3
End Enum
