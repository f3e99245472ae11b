''' <summary>
''' Provides a family of CalculeBesoinsVL variants whose formulas use PV, NPV, the stored MSTI and,
''' in the last class, nutrimentsEnCours.BACA, but not PL or GMQ. CalculeBesoinsVLTarie replaces
''' CalculeMAT and CalculeMAEff with direct formulas, so the inherited PMS steps are bypassed. MAT
''' reads the stored MSTI, so CalculeMSTI must run first. CalculeBesoinsVLTarieDebut and
''' CalculeBesoinsVLTarieVelage inherit its UFL and MAT and redefine P and Ca; Velage also replaces
''' MSTI with a formula that depends on BACA.
''' </summary>
Public Class CalculeBesoinsVLTarie
    Inherits CalculeBesoinsVL

    Public Overrides Sub CalculeMSTI()
        donneesEnCours.Besoins.MSTI = 20 / 1000 * criteresEnCours.PV
    End Sub

    Public Overrides Sub CalculeUFL()
        donneesEnCours.Besoins.UFL = criteresEnCours.NPV / 1000
    End Sub

    Public Overrides Sub CalculeMAT()
        ' With PV 700 (MSTI 14 from CalculeMSTI) and NPV 1000, MAT = 14 × 120 × 1000 / 10000 =
        ' 168. The idealSystem flag is not consulted.
        donneesEnCours.Besoins.SystemeProteique.MAT = donneesEnCours.Besoins.MSTI * 120 * criteresEnCours.NPV / 10000

    End Sub

    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem = True Then
            ' In CristalSystem mode the fixed 5.03 takes the place of the PL and GMQ terms of the
            ' lactating variants.
            donneesEnCours.Besoins.P = ((donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 5.03) / carP)
        Else
            donneesEnCours.Besoins.P = 45 / 1000 * criteresEnCours.PV + 6
        End If
    End Sub

    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem = True Then
            'acides phytiques negligeables
            donneesEnCours.Besoins.Ca = ((0.015 * criteresEnCours.PV + 8.86) / carCa)
        Else
            donneesEnCours.Besoins.Ca = (0.06) * criteresEnCours.PV + 20
        End If
    End Sub

    Public Overrides Function CalculAncienMAT() As Single
        Return 0
    End Function

    Public Overrides Sub CalculeMAEff()
        ' MAEff is 65% of MAT, so 168 gives 109.2. The Fixe and 67 fields get the same value
        ' because no PMS coefficient is involved.
        donneesEnCours.Besoins.SystemeProteique.MAEff = 0.65 * donneesEnCours.Besoins.SystemeProteique.MAT
        donneesEnCours.Besoins.SystemeProteique.MAEffFixe = donneesEnCours.Besoins.SystemeProteique.MAEff
        donneesEnCours.Besoins.SystemeProteique.MAEff67 = donneesEnCours.Besoins.SystemeProteique.MAEff
    End Sub
End Class

''' <summary>
''' Differs from CalculeBesoinsVLTarie only in the CristalSystem constants, 4.26 for P and 6.7 for
''' Ca instead of 5.03 and 8.86. The other branches give the same values.
''' </summary>
Public Class CalculeBesoinsVLTarieDebut
    Inherits CalculeBesoinsVLTarie


    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem = True Then

            donneesEnCours.Besoins.P = ((donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 4.26) / carP)
        Else
            donneesEnCours.Besoins.P = 45 / 1000 * criteresEnCours.PV + 6
        End If
    End Sub
    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem = True Then
            donneesEnCours.Besoins.Ca = ((0.015 * criteresEnCours.PV + 6.7) / carCa)
        Else
            donneesEnCours.Besoins.Ca = (0.06) * criteresEnCours.PV + 20
        End If
    End Sub
End Class

Public Class CalculeBesoinsVLTarieVelage
    Inherits CalculeBesoinsVLTarie

    Public Overrides Sub CalculeMSTI()
        'MSTI
        Dim BES_msti_alk As Single
        'Equation Ideal System
        If nutrimentsEnCours.BACA > -50 Then
            BES_msti_alk = 0
        ElseIf nutrimentsEnCours.BACA <= -50 And nutrimentsEnCours.BACA >= -200 Then
            BES_msti_alk = 0.007 * nutrimentsEnCours.BACA + 0.25
        Else
            BES_msti_alk = -1.15
        End If
        donneesEnCours.Besoins.MSTI = 0.0185 * criteresEnCours.PV + BES_msti_alk
    End Sub


    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem = True Then
            donneesEnCours.Besoins.P = ((donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 5.03) / carP)
        Else
            donneesEnCours.Besoins.P = 45 / 1000 * criteresEnCours.PV + 6
        End If
    End Sub

    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem = True Then
            'acides phytiques negligeables

            'Correction avec l'alcalinité, Weiss et Hogue 2011
            If nutrimentsEnCours.BACA >= 50 Then
                donneesEnCours.Besoins.CorrBesCa = 0
            ElseIf nutrimentsEnCours.BACA > 0 Then
                donneesEnCours.Besoins.CorrBesCa = (-0.6 * nutrimentsEnCours.BACA + 30)
            ElseIf nutrimentsEnCours.BACA > -100 Then
                donneesEnCours.Besoins.CorrBesCa = (-0.36 * nutrimentsEnCours.BACA + 30)
            Else : donneesEnCours.Besoins.CorrBesCa = 66
            End If
            ' CorrBesCa is added after the division, so carCa does not scale it. Outside
            ' CristalSystem, CorrBesCa is not updated.
            donneesEnCours.Besoins.Ca = ((0.015 * criteresEnCours.PV + 8.86) / carCa) + donneesEnCours.Besoins.CorrBesCa
        Else
            donneesEnCours.Besoins.Ca = (0.06) * criteresEnCours.PV + 20
        End If
    End Sub


End Class
