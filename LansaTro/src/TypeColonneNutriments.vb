''' <summary>
''' Four column kinds, Nom=0 through Autre=3, numbered by declaration order.
''' </summary>
Public Enum TypeColonneNutriments
    Nom
    Nutriment
    CheckBox
    Autre
End Enum
