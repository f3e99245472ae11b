''' <summary>
''' Lactation requirements for the CLFLLL case. The formulas match CLDL, except that BE has no −0.53
''' offset and plain-branch Ca uses 3.8 per unit of PL. CalculeP and CalculeCa each compute both P
''' and Ca with identical formulas, so whichever runs last decides both. The Cristal inputs
''' (MSTIApresCorrectionCS, carP and carCa) must be ready before either runs. CalculeBE and
''' CalculeBP feed the inherited UFL sum.
''' </summary>
Public Class CalculeBesoinsCLFLLL
    Inherits CalculeBesoinsCL

    ''' <summary>
    ''' Calculer MSTI
    ''' </summary>
    Public Overrides Sub CalculeMSTI()
        ' Uses the rounded SML from GetSml. With PL0 = 0, PV = 60, TB = 35 and TP = 31, the
        ' bracket is 2.4 − 0.96 = 1.44. The SML factor then scales it by between 0.5 and 1.
        donneesEnCours.Besoins.MSTI = (2.4 + 0.015 * (criteresEnCours.PV - 60) + 0.32 * (criteresEnCours.PL0 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31)) / 0.4 - 3)) * (0.5 + 0.5 * (1 - Math.Exp(-0.6 * GetSml())))
    End Sub

    ''' <summary>
    ''' Calcul de BE
    ''' </summary>
    Public Overrides Function CalculeBE() As Single
        If idealSystem Then
            Return 0.79 + 0.01 * (criteresEnCours.PV - 60) + EffetParcours()
        Else
            ' Outside the ideal system, BE follows metabolic weight: PV = 81 gives 0.0384 × 27 ≈
            ' 1.04.
            Return 0.0384 * Math.Pow(criteresEnCours.PV, 0.75)
        End If
    End Function

    ''' <summary>
    ''' Calcul de BP
    ''' </summary>
    Public Overrides Function CalculeBP() As Single
        If idealSystem Then
            Dim bpMales_ As Single

            bpMales_ = criteresEnCours.PctPrimip / 100 * 0.29
            If Not criteresEnCours.PV = 0 Then
                ' Skipped when PV is 0 to avoid dividing by zero. The corrected milk factor
                ' appears twice, once alone and once scaled by 2.5 / 0.4 / PV.
                bpMales_ = bpMales_ + criteresEnCours.PL0 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31) + 2.5 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31)) / 0.4 / criteresEnCours.PV)
            End If

            ' A negative GMQ is weighted at 2.6 per thousand and a positive one at 3.9; GMQ = 0
            ' adds nothing.
            If criteresEnCours.GMQ < 0 Then
                bpMales_ = bpMales_ + criteresEnCours.GMQ * 2.6 / 1000
            Else
                bpMales_ = bpMales_ + criteresEnCours.GMQ * 3.9 / 1000
            End If
            Return bpMales_

        Else
            ' Independent of PV and TP: TB = 35 gives 0.385 per unit of PL0.
            Return (0.0065 * criteresEnCours.TB + 0.1575) * criteresEnCours.PL0
        End If
    End Function

    Public Overrides Function CalculAncienMAT() As Single
        If idealSystem Then
            ' Needs Besoins.MSTI from CalculeMSTI. With PL0 = 2.5 and TP = 30, it reduces to 160 ×
            ' MSTI.
            Return (160 + 10 * (criteresEnCours.PL0 - 2.5)) * donneesEnCours.Besoins.MSTI + (criteresEnCours.TP - 30) / 0.64 / 0.66 * criteresEnCours.PL0
        Else
            Return 2.5 * Math.Pow(criteresEnCours.PV, 0.75) + criteresEnCours.TP * criteresEnCours.PL0 / 0.64
        End If
    End Function

    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 0.95 * criteresEnCours.PL) / carP
            donneesEnCours.Besoins.Ca = (0.67 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.01 * criteresEnCours.PV + 1.25 * criteresEnCours.PL) / carCa
        Else
            donneesEnCours.Besoins.P = 0.05 * criteresEnCours.PV + 1.5 * criteresEnCours.PL0
            ' Ca scales with PL, while P scales with PL0.
            donneesEnCours.Besoins.Ca = criteresEnCours.PV * 0.07 + criteresEnCours.PL * 3.8
        End If
    End Sub

    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 0.95 * criteresEnCours.PL) / carP
            donneesEnCours.Besoins.Ca = (0.67 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.01 * criteresEnCours.PV + 1.25 * criteresEnCours.PL) / carCa
        Else
            donneesEnCours.Besoins.P = 0.05 * criteresEnCours.PV + 1.5 * criteresEnCours.PL0
            donneesEnCours.Besoins.Ca = criteresEnCours.PV * 0.07 + criteresEnCours.PL * 3.8
        End If
    End Sub

End Class
