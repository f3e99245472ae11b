''' <summary>
''' Adds nothing to PageVide; it only gives Syvatro its own page type.
''' </summary>
Public Class PageVideSyvatro
    Inherits PageVide
End Class
