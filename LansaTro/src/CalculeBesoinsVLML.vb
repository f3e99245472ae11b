''' <summary>
''' Medium yielders. Same intake, beta and energy rules as the robot class.
''' </summary>
Public Class CalculeBesoinsVLML
    Inherits CalculeBesoinsVL

    Public Overrides Sub CalculeMSTI()
        ' At the reference contents TP 32 and TB 38 the milk term equals PL, so PV 650, PL 30 and
        ' GMQ 0 give 12.35 + 30 × 0.3 = 21.35. AppliqueBeta later scales this value, so this must
        ' run first.
        donneesEnCours.Besoins.MSTI = (criteresEnCours.PV * 0.019 + (criteresEnCours.PLRationDeBase * criteresEnCours.TP / 32 * criteresEnCours.TB / 38 + criteresEnCours.GMQ / 1000 * 10) * 0.3)
    End Sub

    Public Overrides Function CalculAncienMAT() As Single
        Dim BES_prod As Single

        ' Reads the MSTI already stored in Besoins, so its result depends on whether it runs
        ' before or after AppliqueBeta. With PL 25 and TP 32 only the first term remains: 140 ×
        ' MSTI.
        BES_prod = (140 + 1.5 * (criteresEnCours.PLRationDeBase - 25)) * donneesEnCours.Besoins.MSTI + (criteresEnCours.TP - 32) * 1.56 / 0.66 / 5.5 * criteresEnCours.PLRationDeBase
        Return BES_prod

    End Function
    ''' <summary>Applique le beta</summary>
    Public Overrides Sub AppliqueBeta()
        ' Same exponent as the robot class. At 30 % primiparous, Beta1 ≈ 0.989.
        Dim Beta1 As Single = (0.6 * criteresEnCours.PctPrimip / 100 + 0.7 * (100 - criteresEnCours.PctPrimip) / 100 + (1 - (0.6 * criteresEnCours.PctPrimip / 100 + 0.7 * (100 - criteresEnCours.PctPrimip) / 100)) * (1 - Math.Exp(-3.36)))


        'Beta2
        Dim Beta2 As Single = CalculBeta2()
        ' The combined factor is the product of the primiparous share term and the base-class
        ' Beta2.
        Dim Beta As Single = Beta1 * Beta2


        ' Scales MSTI in place, so a second call would apply Beta again.
        donneesEnCours.Besoins.MSTI *= Beta
    End Sub

    ''' <summary>Calcule les UFL</summary>
    Public Overrides Sub CalculeUFL()
        'BES_NEM, méthode Browe 1949 
        Dim BES_NEM As Single = 0.041 * (criteresEnCours.PV) ^ 0.75 * 1.1 + 0.08


        'BES_PROD
        Dim BES_PROD As Single = (criteresEnCours.PLRationDeBase * (0.192 + 0.00929 * criteresEnCours.TB + 0.00547 * criteresEnCours.TP)) / 1.7

        ' A growth term is added only when idealSystem is set. Loss uses a smaller coefficient
        ' than gain: GMQ −500 subtracts 1.5 and GMQ +500 adds 2.25.
        If idealSystem = True Then
            If criteresEnCours.GMQ < 0 Then
                BES_NEM += ((criteresEnCours.GMQ) / 1000) * 3
            Else
                BES_NEM += ((criteresEnCours.GMQ) / 1000) * 4.5
            End If
        End If

        donneesEnCours.Besoins.UFL = BES_NEM + BES_PROD
    End Sub

    Public Overrides Sub CalculeP()
        ' The Cristal branch starts from MSTIApresCorrectionCS rather than MSTI and divides the
        ' summed needs by carP.
        If correctionsEnCours.CristalSystem = True Then
            If criteresEnCours.GMQ < 0 Then
                ' With negative GMQ the growth term is left out.
                donneesEnCours.Besoins.P = (((donneesEnCours.Besoins.MSTIApresCorrectionCS) + (0.002 * criteresEnCours.PV) + (0.9 * criteresEnCours.PL)) / carP)
            Else
                ' A zero PV or carP gives P = 0 instead of an infinite quotient.
                If Not criteresEnCours.PV = 0 Then
                    If Not carP = 0 Then
                        ' Growth term: (1.2 + 19.8867 × PV^−0.22) × GMQ / 1000 / 0.96, added to
                        ' the MSTI, PV and PL terms.
                        donneesEnCours.Besoins.P = (((donneesEnCours.Besoins.MSTIApresCorrectionCS) + (0.002 * criteresEnCours.PV) + (1.2 + 19.886722628541406 * criteresEnCours.PV ^ (-0.22)) * criteresEnCours.GMQ / 1000 / 0.96 + (0.9 * criteresEnCours.PL)) / carP)

                    Else
                        donneesEnCours.Besoins.P = 0
                    End If
                Else
                    donneesEnCours.Besoins.P = 0
                End If
            End If
        Else
            ' Without Cristal, PV 600 and PL 30 give 27 + 48 = 75.
            donneesEnCours.Besoins.P = 45 / 1000 * criteresEnCours.PV + (16 / 10) * criteresEnCours.PL
        End If
    End Sub

    ''' <summary>Calcule les besoins en Ca</summary>
    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem = True Then
            If criteresEnCours.GMQ < 0 Then
                ' As for P, negative GMQ drops the growth term.
                donneesEnCours.Besoins.Ca = ((31.8 / 1000) * criteresEnCours.PV + (122 / 100) * criteresEnCours.PL) / carCa
            Else
                ' A zero PV or carCa gives Ca = 0 instead of an infinite quotient.
                If Not criteresEnCours.PV = 0 Then
                    If Not carCa = 0 Then
                        ' The growth term has the same PV^−0.22 and /0.96 form as in CalculeP.
                        donneesEnCours.Besoins.Ca = ((31.8 / 1000) * criteresEnCours.PV + 42.176156081674655 * criteresEnCours.PV ^ (-0.22) * criteresEnCours.GMQ / 1000 / 0.96 + (122 / 100) * criteresEnCours.PL) / carCa
                    Else
                        donneesEnCours.Besoins.Ca = 0
                    End If
                Else
                    donneesEnCours.Besoins.Ca = 0
                End If
            End If
        Else
            ' Example with PV 650 and PL 30: 39 + 114 = 153.
            donneesEnCours.Besoins.Ca = (6) / 100 * criteresEnCours.PV + (3.8) * criteresEnCours.PL
        End If
    End Sub
End Class
