''' <summary>
''' Gives CalculeBesoinsVL the formulas of this variant: MSTI without a GMQ term, a Beta1 that stays
''' further below 1, UFL with a GMQ derived from PLRationDeBase, and its own P and Ca coefficients.
''' When niveau is non-zero in the ideal system, CalculeUFL writes that GMQ back into
''' criteresEnCours, so any later reader of GMQ, such as CalculeP, sees the derived value. CalculeP
''' reads MSTI_ML rather than MSTIApresCorrectionCS, and can store a default carP.
''' </summary>
Public Class CalculeBesoinsVLDL
    Inherits CalculeBesoinsVL

    Public Overrides Sub CalculeMSTI()
        donneesEnCours.Besoins.MSTI = criteresEnCours.PV * 0.019 + (criteresEnCours.PLRationDeBase * criteresEnCours.TP / 32 * criteresEnCours.TB / 38) * 0.3
    End Sub
    ''' <summary>Applique le beta</summary>
    Public Overrides Sub AppliqueBeta()

        ' With exponent -0.96, only 1 - Exp(-0.96) ≈ 0.617 of the gap to 1 is closed. PctPrimip 30
        ' gives Beta1 ≈ 0.67 + 0.33 × 0.617 ≈ 0.874.
        Dim Beta1 As Single = (0.6 * criteresEnCours.PctPrimip / 100 + 0.7 * (100 - criteresEnCours.PctPrimip) / 100 + (1 - (0.6 * criteresEnCours.PctPrimip / 100 + 0.7 * (100 - criteresEnCours.PctPrimip) / 100)) * (1 - Math.Exp(-0.96)))

        'Beta2
        Dim Beta2 As Single = CalculBeta2()
        Dim Beta As Single = Beta1 * Beta2
        donneesEnCours.Besoins.MSTI *= Beta
    End Sub

    ''' <summary>Calcule les UFL</summary>
    Public Overrides Sub CalculeUFL()
        'BES_NEM, méthode Browe 1949 
        Dim BES_NEM As Single = 0.041 * (criteresEnCours.PV) ^ 0.75 * 1.1

        'BES_PROD
        Dim BES_PROD As Single = criteresEnCours.PLRationDeBase * (0.192 + 0.00929 * criteresEnCours.TB + 0.00547 * criteresEnCours.TP) / 1.7

        'On ne prend en compte la croissance que pour les animaux en ideal system
        If idealSystem = True Then
            'Le GMQ VLDL est calculé en fonction du niveau de production
            If Not criteresEnCours.niveau = 0 Then
                ' Overwrites the input GMQ. PLRationDeBase 20 gives 150, which adds 0.675 to
                ' BES_NEM; 30 gives -150, which subtracts 0.45. The sign changes at 25.
                criteresEnCours.GMQ = -30 * criteresEnCours.PLRationDeBase + 750
            End If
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

        ' Here 143 and 2 take the place of 140 and 1.5, and the TP term divides by 4.5 instead of
        ' 5.5. At PLRationDeBase 25 and TP 32 the result is 143 × MSTI.
        BES_prod = (143 + 2 * (criteresEnCours.PLRationDeBase - 25)) * donneesEnCours.Besoins.MSTI + (criteresEnCours.TP - 32) * 1.56 / 0.66 / 4.5 * criteresEnCours.PLRationDeBase
        Return BES_prod

    End Function

    Public Overrides Sub CalculeP()

        If correctionsEnCours.CristalSystem = True Then
            ' A zero carP is replaced by 0.7 and stored, so the division below never sees zero and
            ' later reads of carP get 0.7.
            If carP = 0 Then carP = 0.7
            If criteresEnCours.GMQ < 0 Then
                donneesEnCours.Besoins.P = ((donneesEnCours.Besoins.MSTI_ML + 0.002 * criteresEnCours.PV + 0.9 * criteresEnCours.PL) / carP)
            Else
                donneesEnCours.Besoins.P = (donneesEnCours.Besoins.MSTI_ML + 0.002 * criteresEnCours.PV + (1.2 + 19.886722628541406 * criteresEnCours.PV ^ (-0.22)) * (criteresEnCours.GMQ / 1000 / 0.96) + 0.9 * criteresEnCours.PL) / carP
            End If
        Else
            donneesEnCours.Besoins.P = 45 / 1000 * criteresEnCours.PV + 14 / 10 * criteresEnCours.PL
        End If

    End Sub

    ''' <summary>Calcule les besoins en Ca</summary>
    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem = True Then
            ' When carCa is zero, Ca is not assigned and keeps its previous value. Unlike
            ' CalculeP, GMQ plays no part here.
            If Not carCa = 0 Then
                donneesEnCours.Besoins.Ca = (31.8 / 1000 * criteresEnCours.PV + 1.22 * criteresEnCours.PL) / carCa
            End If
        Else
            ' Outside CristalSystem the PL factor is 3, against 3.8 and 4.3 in the Robots and VLFL
            ' classes.
            donneesEnCours.Besoins.Ca = (6) / 100 * criteresEnCours.PV + 3 * criteresEnCours.PL
        End If
    End Sub

End Class
