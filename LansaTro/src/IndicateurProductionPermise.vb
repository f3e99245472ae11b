''' <summary>
''' Base of the allowed-production indicators: each variant works out the two members and the two
''' denominators of its equation from the shared dtoIndicateurs.
''' </summary>
Public MustInherit Class IndicateurProductionPermise

    Protected Membre1 As Single
    Protected Membre2 As Single
    Protected Denom1 As Single
    Protected Denom2 As Single

    Public MustOverride Sub CalculerPartiesEquation(dtoIndicateurs As dtoIndicateurs)

End Class
