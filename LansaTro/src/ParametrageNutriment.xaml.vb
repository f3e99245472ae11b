''' <summary>
''' Declares the class with no code-behind members of its own.
''' </summary>
Public Class ParametrageNutriment

End Class
