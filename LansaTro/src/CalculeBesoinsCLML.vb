' Lactation requirements for the CLML case, built on CalculeBesoinsCL. The BE and BP hooks feed
' the inherited UFL sum, while MSTI, the MAT base, P and Ca are written straight into
' donneesEnCours.Besoins. Energy and protein switch on idealSystem, and minerals on CristalSystem.
' CalculeMSTI must precede CalculAncienMAT in the ideal system. The Cristal branches need
' MSTIApresCorrectionCS, carP and carCa already set.
Imports System.Math


Public Class CalculeBesoinsCLML
    Inherits CalculeBesoinsCL

    ''' <summary>
    ''' Calculer MSTI
    ''' </summary>
    Public Overrides Sub CalculeMSTI()
        ' 1 − e^(−0.6 × SML) runs from 0 to 1. Intake is therefore half the bracket value when SML
        ' is 0 and approaches the full value as SML grows.
        donneesEnCours.Besoins.MSTI = (2.4 + 0.015 * (criteresEnCours.PV - 60) + 0.32 * (criteresEnCours.PL0 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31)) / 0.4 - 3)) * (0.5 + 0.5 * (1 - Math.Exp(-0.6 * GetSml())))
    End Sub

    Public Overrides Function CalculeBE() As Single
        If idealSystem Then
            Return 0.79 + 0.01 * (criteresEnCours.PV - 60) + EffetParcours()
        Else
            ' No constant offset here, so BE is 0 when PV is 0.
            Return 0.0384 * Math.Pow(criteresEnCours.PV, 0.75)
        End If
    End Function

    Public Overrides Function CalculeBP() As Single
        If idealSystem Then
            Dim bpMales_ As Single

            bpMales_ = criteresEnCours.PctPrimip / 100 * 0.29
            If Not criteresEnCours.PV = 0 Then
                ' The PV guard avoids dividing by zero and drops the whole milk term in that case.
                bpMales_ = bpMales_ + criteresEnCours.PL0 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31) + 2.5 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31)) / 0.4 / criteresEnCours.PV)
            End If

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
            ' With PL0 = 3.5 and TP = 30, this gives 170 × MSTI, so MSTI must already be computed.
            Return (160 + 10 * (criteresEnCours.PL0 - 2.5)) * donneesEnCours.Besoins.MSTI + (criteresEnCours.TP - 30) / 0.64 / 0.66 * criteresEnCours.PL0
        Else
            Return 2.5 * Math.Pow(criteresEnCours.PV, 0.75) + criteresEnCours.TP * criteresEnCours.PL0 / 0.64
        End If
    End Function

    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 0.95 * criteresEnCours.PL) / carP
        Else
            donneesEnCours.Besoins.P = 0.05 * criteresEnCours.PV + 1.5 * criteresEnCours.PL0
        End If
    End Sub

    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.Ca = (0.67 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.01 * criteresEnCours.PV + 1.25 * criteresEnCours.PL) / carCa
        Else
            ' PV = 600 and PL = 30 give 42 + 126 = 168.
            donneesEnCours.Besoins.Ca = criteresEnCours.PV * 0.07 + criteresEnCours.PL * 4.2
        End If

    End Sub

End Class
