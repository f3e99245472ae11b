''' <summary>
''' Adds nothing to PageVide; it only gives Elvevan its own page type.
''' </summary>
Public Class PageVideElvevan
    Inherits PageVide

End Class
