''' <summary>
''' Declares ProduitGenerique with no members.
''' </summary>
Public Class ProduitGenerique

End Class
