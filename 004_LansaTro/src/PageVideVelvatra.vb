''' <summary>
''' Adds nothing to PageVide; it only gives Velvatra its own page type.
''' </summary>
Public Class PageVideVelvatra
    Inherits PageVide
End Class
