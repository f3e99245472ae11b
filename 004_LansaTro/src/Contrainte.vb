''' <summary>
''' One line of the nutrient constraints of a production and breed (Param_Contraintes).
''' </summary>
Public Class Contrainte
End Class
