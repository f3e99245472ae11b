''' <summary>
''' Five menu states, MainMenu through Evremex, numbered 0 to 4 by declaration order.
''' </summary>
Public Enum MenuEtat
    MainMenu
    Eleveur
    Ration
    Produit
    Evremex
End Enum
