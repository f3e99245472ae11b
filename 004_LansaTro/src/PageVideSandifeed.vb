''' <summary>
''' Adds nothing to PageVide; it only gives Sandifeed its own page type.
''' </summary>
Public Class PageVideSandifeed
    Inherits PageVide
End Class
