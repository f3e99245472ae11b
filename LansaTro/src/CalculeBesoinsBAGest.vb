''' <summary>
''' Computes needs as offsets from a reference PV of 70 and PP of 5, writing into
''' donneesEnCours.Besoins. When correctionsEnCours.CristalSystem is set, P and Ca use formulas
''' divided by carP and carCa; otherwise they use the offset formulas, with an extra addend when PP
''' is positive.
''' </summary>
Public Class CalculeBesoinsBAGest
    Inherits CalculBesoins


    Public Overrides Sub CalculeMSTI()
        ' Example: PV 80 gives 2.3 + 10 * 0.02 = 2.5, reduced to 1.9 when PP is above zero.
        donneesEnCours.Besoins.MSTI = (2.3 + (criteresEnCours.PV - 70) * 0.02)
        If criteresEnCours.PP > 0 Then
            donneesEnCours.Besoins.MSTI = donneesEnCours.Besoins.MSTI - 0.6
        End If
    End Sub

    Public Overrides Sub CalculeUFL()
        donneesEnCours.Besoins.UFL = (1.22 + (criteresEnCours.PV - 70) * 0.008 + (criteresEnCours.PP - 5) * 0.08)
    End Sub

    Public Overrides Sub CalculeMAT()
        ' At the reference point, PV 70 and PP 5, this gives 129 / 0.66, about 195.5.
        donneesEnCours.Besoins.SystemeProteique.MAT = (129 + (criteresEnCours.PV - 70) * 0.6 + (criteresEnCours.PP - 5) * 11) / 0.66
    End Sub


    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then
            ' Reads MSTIApresCorrectionCS, so the corrected intake must already be computed.
            donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 0.9) / carP
        Else
            donneesEnCours.Besoins.P = (3.5 + (criteresEnCours.PV - 70) * 0.05)
            If criteresEnCours.PP > 0 Then
                ' Example: PP 7 adds 1.7 + 0.35 * 2 = 2.4 to the weight-based P.
                donneesEnCours.Besoins.P = donneesEnCours.Besoins.P + 1.7 + (0.35 * (criteresEnCours.PP - 5))
            End If
        End If
    End Sub

    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.Ca = (0.015 * criteresEnCours.PV + 1.5) / carCa
        Else
            donneesEnCours.Besoins.Ca = (4.5 + (criteresEnCours.PV - 70) * 0.05)
            If criteresEnCours.PP > 0 Then
                donneesEnCours.Besoins.Ca = donneesEnCours.Besoins.Ca + 6.6 + 1.4 * (criteresEnCours.PP - 5)
            End If
        End If
    End Sub
End Class
