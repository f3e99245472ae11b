' Answers, per Location, whether writing is allowed and whether reading is allowed, as two
' separate checks.
Imports LansaTro.EnumsApplication
Namespace Produits.DroitsDAccess
Public Interface IDroitsAccess
    Function PeutEcrire(location As EnumsApplication.Location) As Boolean
    Function PeutLire(location As EnumsApplication.Location) As Boolean
End Interface
End Namespace
