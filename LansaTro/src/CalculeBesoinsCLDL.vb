''' <summary>
''' Lactation requirements for the CLDL case. Each formula switches on idealSystem for energy and
''' protein, and on CristalSystem for minerals. CalculeBE and CalculeBP feed the inherited
''' CalculeUFL. In the ideal system, CalculAncienMAT reads Besoins.MSTI, so CalculeMSTI must run
''' first. The Cristal branches of P and Ca read MSTIApresCorrectionCS, carP and carCa, which must
''' already be set.
''' </summary>
Public Class CalculeBesoinsCLDL
    Inherits CalculeBesoinsCL

    ''' <summary>
    ''' Calculer MSTI
    ''' </summary>
    Public Overrides Sub CalculeMSTI()
        ' With PV = 60, TB = 35, TP = 31 and PL0 = 3, the milk term is 0, so MSTI = 2.4 × (0.5 +
        ' 0.5 × (1 − e^(−0.6 × SML))). SML = 1 gives 2.4 × 0.7256 ≈ 1.74, and a large SML
        ' approaches 2.4.
        donneesEnCours.Besoins.MSTI = (2.4 + 0.015 * (criteresEnCours.PV - 60) + 0.32 * (criteresEnCours.PL0 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31)) / 0.4 - 3)) * (0.5 + 0.5 * (1 - Math.Exp(-0.6 * GetSml())))
    End Sub


    Public Overrides Function CalculeBE() As Single
        If idealSystem Then
            ' PV = 70 on a Developpe parcours gives 0.79 + 0.10 + 0.3 = 1.19. Unlike the other
            ' lactation classes, the plain branch here subtracts 0.53.
            Return 0.79 + 0.01 * (criteresEnCours.PV - 60) + EffetParcours()
        Else
            Return 0.0384 * Math.Pow(criteresEnCours.PV, 0.75) - 0.53
        End If
    End Function


    Public Overrides Function CalculeBP() As Single
        If idealSystem Then
            Dim bpMales_ As Single

            bpMales_ = criteresEnCours.PctPrimip / 100 * 0.29
            ' The milk term divides by PV, so it is skipped when PV is 0. With TB = 35 and TP =
            ' 31, the bracket is 0.4 + 2.5 / PV, so PV = 60 and PL0 = 2 give about 0.883.
            If Not criteresEnCours.PV = 0 Then
                bpMales_ = bpMales_ + criteresEnCours.PL0 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31) + 2.5 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31)) / 0.4 / criteresEnCours.PV)
            End If

            ' Loss and gain use different rates: GMQ = −100 lowers BP by 0.26, while GMQ = 100
            ' raises it by 0.39.
            If criteresEnCours.GMQ < 0 Then
                bpMales_ = bpMales_ + criteresEnCours.GMQ * 2.6 / 1000
            Else
                bpMales_ = bpMales_ + criteresEnCours.GMQ * 3.9 / 1000
            End If
            Return bpMales_

        Else
            Return (0.0065 * criteresEnCours.TB + 0.1575) * criteresEnCours.PL0
        End If

    End Function


    Public Overrides Function CalculAncienMAT() As Single
        If idealSystem Then
            ' Reads Besoins.MSTI, so CalculeMSTI must run before CalculeMAT.
            Return (160 + 10 * (criteresEnCours.PL0 - 2.5)) * donneesEnCours.Besoins.MSTI + (criteresEnCours.TP - 30) / 0.64 / 0.66 * criteresEnCours.PL0
        Else
            Return 2.5 * Math.Pow(criteresEnCours.PV, 0.75) + criteresEnCours.TP * criteresEnCours.PL0 / 0.64
        End If
    End Function

    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then
            ' The Cristal branch uses PL and the corrected intake, while the plain branch uses
            ' PL0.
            donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 0.95 * criteresEnCours.PL) / carP
        Else
            donneesEnCours.Besoins.P = 0.05 * criteresEnCours.PV + 1.5 * criteresEnCours.PL0
        End If
    End Sub

    Public Overrides Sub CalculeCa()

        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.Ca = (0.67 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.01 * criteresEnCours.PV + 1.25 * criteresEnCours.PL) / carCa
        Else
            donneesEnCours.Besoins.Ca = criteresEnCours.PV * 0.07 + criteresEnCours.PL * 4.7
        End If
    End Sub

End Class
