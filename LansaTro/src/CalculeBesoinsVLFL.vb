''' <summary>
''' Gives CalculeBesoinsVL the formulas of this variant and writes MSTI, UFL, P and Ca into
''' donneesEnCours.Besoins. MSTI, CalculAncienMAT and the UFL production term are the same as in
''' CalculeBesoinsRobots. The Beta1 exponent, the constant added to maintenance UFL, and the P and
''' Ca coefficients outside CristalSystem differ. AppliqueBeta must follow CalculeMSTI because it
''' scales the stored MSTI.
''' </summary>
Public Class CalculeBesoinsVLFL
    Inherits CalculeBesoinsVL

    Public Overrides Sub CalculeMSTI()
        donneesEnCours.Besoins.MSTI = (criteresEnCours.PV * 0.019 + (criteresEnCours.PLRationDeBase * criteresEnCours.TP / 32 * criteresEnCours.TB / 38 + criteresEnCours.GMQ / 1000 * 10) * 0.3)
    End Sub

    ''' <summary>Applique le beta</summary>
    Public Overrides Sub AppliqueBeta()

        ' With exponent -6.4, 1 - Exp(-6.4) ≈ 0.998, so Beta1 is almost 1 whatever PctPrimip is:
        ' 30 gives about 0.9995.
        Dim Beta1 As Single = (0.6 * criteresEnCours.PctPrimip / 100 + 0.7 * (100 - criteresEnCours.PctPrimip) / 100 + (1 - (0.6 * criteresEnCours.PctPrimip / 100 + 0.7 * (100 - criteresEnCours.PctPrimip) / 100)) * (1 - Math.Exp(-6.4)))

        'Beta2
        Dim Beta2 As Single = CalculBeta2()
        Dim Beta As Single = Beta1 * Beta2

        donneesEnCours.Besoins.MSTI *= Beta
    End Sub

    ''' <summary>Calcule les UFL</summary>
    Public Overrides Sub CalculeUFL()
        'BES_NEM, méthode Browe 1949 
        Dim BES_NEM As Single = 0.041 * (criteresEnCours.PV) ^ 0.75 * 1.1 + 0.74

        'BES_PROD
        Dim BES_PROD As Single = criteresEnCours.PLRationDeBase * (0.192 + 0.00929 * criteresEnCours.TB + 0.00547 * criteresEnCours.TP) / 1.7

        If idealSystem = True Then
            If criteresEnCours.GMQ < 0 Then
                BES_NEM += ((criteresEnCours.GMQ) / 1000) * 3
            Else
                BES_NEM += ((criteresEnCours.GMQ) / 1000) * 4.5
            End If
        End If
        donneesEnCours.Besoins.UFL = BES_NEM + BES_PROD

    End Sub

    Public Overrides Function CalculAncienMAT() As Single
        Dim BES_prod As Single

        ' Reads the stored MSTI, so it must run after CalculeMSTI and AppliqueBeta. With
        ' PLRationDeBase 25 and TP 32 it reduces to 140 × MSTI.
        BES_prod = (140 + 1.5 * (criteresEnCours.PLRationDeBase - 25)) * donneesEnCours.Besoins.MSTI + (criteresEnCours.TP - 32) * 1.56 / 0.66 / 5.5 * criteresEnCours.PLRationDeBase
        Return BES_prod

    End Function
    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem = True Then
            If criteresEnCours.GMQ < 0 Then
                donneesEnCours.Besoins.P = ((donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 0.9 * criteresEnCours.PL) / carP)

            Else
                ' GMQ / 960 equals the GMQ / 1000 / 0.96 used in the other variants. The growth
                ' term is added only when GMQ is non-negative.
                donneesEnCours.Besoins.P = (donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + (1.2 + 19.886722628541406 * criteresEnCours.PV ^ (-0.22)) * (criteresEnCours.GMQ / 960) + 0.9 * criteresEnCours.PL) / carP
            End If

        Else
            ' Outside CristalSystem the PL factor is 1.8, against 1.6 in Robots and 1.4 in VLDL.
            donneesEnCours.Besoins.P = 45 / 1000 * criteresEnCours.PV + 18 / 10 * criteresEnCours.PL
        End If
    End Sub

    ''' <summary>Calcule les besoins en Ca</summary>
    Public Overrides Sub CalculeCa()

        If correctionsEnCours.CristalSystem = True Then
            If criteresEnCours.GMQ < 0 Then
                donneesEnCours.Besoins.Ca = ((31.8 / 1000) * criteresEnCours.PV + (122 / 100) * criteresEnCours.PL) / carCa
            Else
                ' Same shape as CalculeP: the term scaled by PV ^ (-0.22) and GMQ / 960 is added
                ' only for non-negative GMQ, and the sum is divided by carCa.
                donneesEnCours.Besoins.Ca = ((31.8 / 1000) * criteresEnCours.PV + 42.176156081674655 * criteresEnCours.PV ^ (-0.22) * (criteresEnCours.GMQ / 960) + (122 / 100) * criteresEnCours.PL) / carCa
            End If
        Else
            donneesEnCours.Besoins.Ca = (6 / 100) * criteresEnCours.PV + (4.3) * criteresEnCours.PL
        End If

    End Sub
End Class
