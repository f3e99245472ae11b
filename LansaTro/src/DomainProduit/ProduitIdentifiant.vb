' Groups a product code with user, region and country codes and a Location value, all freely
' settable.
Namespace DomainProduit
Public Class ProduitIdentifiant
    Public Property CodeProduit As Integer
    Public Property CodeUser As Integer
    Public Property CodeRegion As Integer
    Public Property CodePays As Integer
    Public Property Location As EnumsApplication.Location

End Class
End Namespace
