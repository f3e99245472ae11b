' Grants regional manager rights from a fixed table per location and, where that table refuses,
' asks the wrapped IDroitsAccess, so a location is allowed if this level or any inner level allows
' it. Without a wrapped object both checks return Nothing, that is False, whatever the location.
Namespace Produits.DroitsDAccess
Public Class DroitsResponsableRegional
    Implements IDroitsAccess

    Dim _iDroitsAccess As IDroitsAccess

    Public Sub New(ByVal iDroitsAccess As IDroitsAccess)
        _iDroitsAccess = iDroitsAccess
    End Sub

    Public Function PeutEcrire(ByVal location As EnumsApplication.Location) As Boolean Implements DroitsDAccess.IDroitsAccess.PeutEcrire
        If _iDroitsAccess IsNot Nothing Then
            ' Example: MONDIAL gets False here and takes the wrapped object's answer, while
            ' REGIONAL returns True without consulting it.
            If PeutEcrireRegional(location) = False Then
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
            If PeutLireRegional(location) = False Then
                Return _iDroitsAccess.PeutLire(location)
            Else
                Return True
            End If
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Unlisted location values reach the end without a Return and give False, which means
    ''' delegation.
    ''' </summary>
    Private Function PeutEcrireRegional(ByVal location As EnumsApplication.Location) As Boolean
        Select Case location
            Case EnumsApplication.Location.ELEVEUR
                Return True
            Case EnumsApplication.Location.REGIONAL
                Return True
            Case EnumsApplication.Location.NATIONAL
                Return False
            Case EnumsApplication.Location.MONDIAL
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Reading is refused here only for MONDIAL and unlisted values, and those go to the wrapped
    ''' object.
    ''' </summary>
    Private Function PeutLireRegional(ByVal location As EnumsApplication.Location) As Boolean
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
