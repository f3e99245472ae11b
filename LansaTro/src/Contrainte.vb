''' <summary>
''' One line of the nutrient constraints of a production and breed (Param_Contraintes): the nutrient,
''' then its fixed need at each of the production's levels, in level order.
''' </summary>
Public Class Contrainte
    Public Property Code_nutriment As Integer
    Public Property Nutriment As String
    Public Property Niveau1 As Single?
    Public Property Niveau2 As Single?
    Public Property Niveau3 As Single?
    Public Property Niveau4 As Single?
End Class
