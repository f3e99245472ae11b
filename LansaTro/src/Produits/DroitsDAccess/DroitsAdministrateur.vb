' Grants administrator rights from a fixed table per location and, where that table refuses, takes
' the answer of the wrapped IDroitsAccess, so a location is allowed if this level or any inner
' level allows it. Both public checks need a wrapped object: with none they return Nothing, which
' as a Boolean is False, for every location.
Namespace Produits.DroitsDAccess
Public Class DroitsAdministrateur
    Implements IDroitsAccess

    Dim _iDroitsAccess As IDroitsAccess

    Public Sub New(ByVal iDroitsAccess As IDroitsAccess)
        _iDroitsAccess = iDroitsAccess
    End Sub

    Public Function PeutEcrire(ByVal location As EnumsApplication.Location) As Boolean Implements DroitsDAccess.IDroitsAccess.PeutEcrire
        If _iDroitsAccess IsNot Nothing Then
            ' Example: for NATIONAL with an inner DroitsResponsableRegional wrapping
            ' DroitsUtilisateur, this table says False, the regional table says False, so the
            ' final False comes from DroitsUtilisateur.
            If PeutEcrireAdministrateur(location) = False Then
                Return _iDroitsAccess.PeutEcrire(location)
            Else
                Return True
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function PeutLire(ByVal location As EnumsApplication.Location) As Boolean Implements DroitsDAccess.IDroitsAccess.PeutLire
        If _iDroitsAccess IsNot Nothing Then
            If PeutLireAdministrateur(location) = False Then
                Return _iDroitsAccess.PeutLire(location)
            Else
                Return True
            End If
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' A value outside the four cases reaches the end with no Return and yields the Boolean default
    ''' False, which sends PeutEcrire to the wrapped object.
    ''' </summary>
    Private Function PeutEcrireAdministrateur(ByVal location As EnumsApplication.Location) As Boolean
        Select Case location
            Case EnumsApplication.Location.ELEVEUR
                Return True
            Case EnumsApplication.Location.REGIONAL
                Return False
            Case EnumsApplication.Location.NATIONAL
                Return False
            Case EnumsApplication.Location.MONDIAL
                Return True
        End Select
    End Function
    ''' <summary>
    ''' All four listed locations are granted, so PeutLire delegates only for unlisted values.
    ''' </summary>
    Private Function PeutLireAdministrateur(ByVal location As EnumsApplication.Location) As Boolean
        Select Case location
            Case EnumsApplication.Location.ELEVEUR
                Return True
            Case EnumsApplication.Location.REGIONAL
                Return True
            Case EnumsApplication.Location.NATIONAL
                Return True
            Case EnumsApplication.Location.MONDIAL
                Return True
        End Select
    End Function


End Class
End Namespace
