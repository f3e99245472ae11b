' Adds national-level rights on top of another IDroitsAccess. Each check answers True when its own
' table allows the location, and otherwise returns whatever the wrapped object answers. Writing is
' allowed for ELEVEUR, REGIONAL and NATIONAL, and reading for those and MONDIAL too; any other
' value goes to the wrapped object.
Namespace Produits.DroitsDAccess
Public Class DroitsResponsableNational
    Implements IDroitsAccess

    Private _iDroitsAccess As IDroitsAccess

    Sub New(ByVal iDroitsAccess As IDroitsAccess)
        _iDroitsAccess = iDroitsAccess
    End Sub
    Public Function PeutEcrire(ByVal location As EnumsApplication.Location) As Boolean Implements IDroitsAccess.PeutEcrire
        ' This check runs before the own table, so with a Nothing inner object every write check
        ' is False, even for NATIONAL.
        If _iDroitsAccess Is Nothing Then Return False
        If Not PeutEcrireNational(location) Then
            Return _iDroitsAccess.PeutEcrire(location)
        End If
        Return True
    End Function

    Public Function PeutLire(ByVal location As EnumsApplication.Location) As Boolean Implements IDroitsAccess.PeutLire
        If _iDroitsAccess Is Nothing Then Return False
        If Not PeutLireNational(location) Then
            Return _iDroitsAccess.PeutLire(location)
        End If
        Return True
    End Function

    Private Function PeutEcrireNational(ByVal location As EnumsApplication.Location) As Boolean
        Select Case location
            Case EnumsApplication.Location.ELEVEUR
                Return True
            Case EnumsApplication.Location.REGIONAL
                Return True
            Case EnumsApplication.Location.NATIONAL
                Return True
            Case EnumsApplication.Location.MONDIAL
                ' MONDIAL is the one location where reading and writing differ here.
                ' PeutEcrire(MONDIAL) takes the wrapped object's answer, while PeutLire(MONDIAL)
                ' returns True without asking it.
                Return False
            Case Else
                Return False

        End Select
    End Function

    Private Function PeutLireNational(ByVal location As EnumsApplication.Location) As Boolean
        Select Case location
            Case EnumsApplication.Location.ELEVEUR
                Return True
            Case EnumsApplication.Location.REGIONAL
                Return True
            Case EnumsApplication.Location.NATIONAL
                Return True
            Case EnumsApplication.Location.MONDIAL
                Return True
            Case Else
                Return False

        End Select
    End Function
End Class
End Namespace
