''' <summary>
''' Computes needs from PV offsets around 70 and a threshold on PP of 5, with UFL and MAT driven by
''' the litter's combined growth. RenvoieGmqPortee multiplies per-lamb gain by lamb count, and both
''' formulas measure that product from a reference of 300.
''' </summary>
Public Class CalculeBesoinsBALact
    Inherits CalculBesoins


    ''' <summary>
    ''' Example: GmqAgneaux 200 and NbAgneaux 2 give 400, so the production terms use 400 - 300 =
    ''' 100.
    ''' </summary>
    Private Function RenvoieGmqPortee() As Single

        Dim gmqPortee As Single
        gmqPortee = criteresEnCours.GmqAgneaux _
                                * criteresEnCours.NbAgneaux

        Return gmqPortee
    End Function

    Public Overrides Sub CalculeMSTI()
        donneesEnCours.Besoins.MSTI = (2.3 + (criteresEnCours.PV - 70) * 0.02)
        If criteresEnCours.PP > 5 Then
            donneesEnCours.Besoins.MSTI = donneesEnCours.Besoins.MSTI + 0.35
        End If
    End Sub

    Public Overrides Sub CalculeUFL()

        Dim besoinsEntretien As Single = 0.033 * (criteresEnCours.PV ^ (3 / 4))
        Dim besoinsProduction As Single = 0.95 + (RenvoieGmqPortee() - 300) * 0.0038
        ' This term uses criteresEnCours.GMQ rather than the litter product.
        Dim aliAgneaux As Single = 0.0023 * criteresEnCours.GMQ

        donneesEnCours.Besoins.UFL = besoinsEntretien + besoinsProduction + aliAgneaux

    End Sub

    Public Overrides Sub CalculeMAT()
        donneesEnCours.Besoins.SystemeProteique.MAT = (2.5 * (criteresEnCours.PV ^ 0.75) + 105 + (RenvoieGmqPortee() - 300) * 0.41) / 0.66
    End Sub


    Public Overrides Sub CalculeCa()
        ' PP above 5 adds 6.5 on top of 16 plus the PV offset; CalculeP uses the same cut, with PP
        ' exactly 5 on the lower side.
        If criteresEnCours.PP > 5 Then
            donneesEnCours.Besoins.Ca = 4.5 + (criteresEnCours.PV - 70) * 0.05 + 11.5 + 6.5
        Else
            donneesEnCours.Besoins.Ca = 4.5 + (criteresEnCours.PV - 70) * 0.05 + 11.5
        End If
    End Sub


    Public Overrides Sub CalculeP()
        If criteresEnCours.PP <= 5 Then
            donneesEnCours.Besoins.P = 3.5 + (criteresEnCours.PV - 70) * 0.05 + 4.8
        Else
            donneesEnCours.Besoins.P = 3.5 + (criteresEnCours.PV - 70) * 0.05 + 4.8 + 2.7
        End If
    End Sub
End Class
