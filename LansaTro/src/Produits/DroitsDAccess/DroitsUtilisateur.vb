' Gives base user rights from fixed tables with no inner object, so it can end a chain of wrapping
' IDroitsAccess classes: writing only at ELEVEUR, reading at every listed location except MONDIAL.
Namespace Produits.DroitsDAccess
Public Class DroitsUtilisateur
    Implements IDroitsAccess


    ''' <summary>
    ''' A location outside the four cases leaves the Select without a Return, so the function yields
    ''' the Boolean default False.
    ''' </summary>
    Public Function PeutEcrire(ByVal location As EnumsApplication.Location) As Boolean Implements DroitsDAccess.IDroitsAccess.PeutEcrire
        Select Case location
            Case EnumsApplication.Location.ELEVEUR
                Return True
            Case EnumsApplication.Location.REGIONAL
                Return False
            Case EnumsApplication.Location.NATIONAL
                Return False
            Case EnumsApplication.Location.MONDIAL
                Return False
        End Select
    End Function

    Public Function PeutLire(ByVal location As EnumsApplication.Location) As Boolean Implements DroitsDAccess.IDroitsAccess.PeutLire
        Select Case location
            Case EnumsApplication.Location.ELEVEUR
                Return True
            Case EnumsApplication.Location.REGIONAL
                Return True
            Case EnumsApplication.Location.NATIONAL
                Return True
            Case EnumsApplication.Location.MONDIAL
                Return False
        End Select
    End Function
End Class
End Namespace
