''' <summary>
''' Base for indicator calculations: each subclass implements Calculer to work on the dtoIndicateurs
''' it is given.
''' </summary>
Public MustInherit Class CalculeIndicateur

    Public MustOverride Sub Calculer(dtoIndicateurs As dtoIndicateurs)

End Class
