''' <summary>
''' Holds requirement formulas for two calculator classes, plus three builders that each create one
''' calculator in their constructor and assign it to the inherited calculBesoins. Each override
''' reads inputs from criteresEnCours and correctionsEnCours and writes its result into
''' donneesEnCours.Besoins, except the CLFL functions that return BE, BP and an older MAT value.
''' Several formulas read the stored MSTI: the CristalSystem branches of CalculeP and CLFL's
''' CalculeCa, and CLFL's idealSystem MAT formulas. So CalculeMSTI must run before them. Most CLFL
''' methods switch on idealSystem, and the P and Ca methods switch on CristalSystem.
''' </summary>
Public Class CalculeBesoinsBLTarie
    Inherits CalculBesoins

    Sub New()
    End Sub

    Public Overrides Sub CalculeMSTI()
        ' Example: PV 570 gives 2.3 + 500 × 0.02 = 12.3; with PP above 0 this drops to 11.7.
        donneesEnCours.Besoins.MSTI = 2.3 + (criteresEnCours.PV - 70) * 0.02
        If criteresEnCours.PP > 0 Then
            ' The cut is a flat 0.6 for any positive PP, whatever its size.
            donneesEnCours.Besoins.MSTI = donneesEnCours.Besoins.MSTI - 0.6
        End If
    End Sub

    Public Overrides Sub CalculeUFL()
        ' The PV term uses metabolic weight PV^0.75. For example, PV 600 and PP 0 give 600^0.75 ≈
        ' 121.2, so UFL ≈ 4.0.
        donneesEnCours.Besoins.UFL = 0.033 * criteresEnCours.PV ^ 0.75 + 0.076 * criteresEnCours.PP
    End Sub

    Public Overrides Sub CalculeMAT()
        ' Dividing by 0.66 makes MAT about 1.52 times the weighted sum.
        donneesEnCours.Besoins.SystemeProteique.MAT = (2.23 * (criteresEnCours.PV ^ 0.75) + 13.8 * criteresEnCours.PP) / 0.66
    End Sub

    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then
            ' This branch reads MSTI, so CalculeMSTI must run first; carP must be nonzero.
            donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTI + 0.002 * criteresEnCours.PV + 0.9) / carP
        Else
            ' This branch reads neither MSTI nor carP, so the order of calls doesn't matter here.
            donneesEnCours.Besoins.P = 0.05 * criteresEnCours.PV + 0.33 * criteresEnCours.PP
        End If
    End Sub

    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem Then
            ' carCa must be nonzero.
            donneesEnCours.Besoins.Ca = (0.015 * criteresEnCours.PV + 1.5) / carCa
        Else
            ' For example, PV 600 and PP 0 give 1.0 + 30 = 31.
            donneesEnCours.Besoins.Ca = 1.0 + 0.05 * criteresEnCours.PV + 1.32 * criteresEnCours.PP
        End If
    End Sub
End Class

Public Class CalculBesoinsVLTarieBuilder
    Inherits CalculBesoinsBuilder

    Sub New()
        ' The other builders differ only in which calculator they create.
        calculBesoins = New CalculeBesoinsVLTarie
    End Sub
End Class

Public Class CalculBesoinsCLFLBuilder
    Inherits CalculBesoinsBuilder

    Sub New()
        calculBesoins = New CalculeBesoinsCLFL
    End Sub
End Class

Public Class CalculBesoinsBLTarieBuilder
    Inherits CalculBesoinsBuilder

    Sub New()
        calculBesoins = New CalculeBesoinsBLTarie
    End Sub
End Class

Public Class CalculeBesoinsCLFL
    Inherits CalculeBesoinsCL

    Public Sub New()

    End Sub

    Public Overrides Sub CalculeMSTI()
        ' The last factor runs from 0.5 when GetSml() is 0 towards 1; at 5 it is about 0.975.
        donneesEnCours.Besoins.MSTI = (2.4 + 0.015 * (criteresEnCours.PV - 60) + 0.32 * (criteresEnCours.PL0 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31)) / 0.4 - 3)) * (0.5 + 0.5 * (1 - System.Math.Exp(-0.6 * CDbl(GetSml()))))
    End Sub

    Public Overrides Function CalculeBE() As Single
        If idealSystem Then
            ' effetParcours is added only in this branch.
            CalculeBE = 0.79 + 0.01 * (criteresEnCours.PV - 60) + effetParcours
        Else
            ' For example, PV 600 gives 0.0384 × 121.2 ≈ 4.65.
            CalculeBE = 0.0384 * (criteresEnCours.PV ^ 0.75)
        End If
    End Function

    Public Overrides Function CalculeBP() As Single
        If idealSystem Then
            CalculeBP = (criteresEnCours.PctPrimip / 100) * 0.29

            ' The milk term divides by PV, so it is skipped when PV is 0.
            If criteresEnCours.PV <> 0 Then
                ' The bracketed factor equals 0.4 at TB 35 and TP 31, so the added term reduces to
                ' PL0 × (0.4 + 2.5 / PV).
                CalculeBP = CalculeBP + criteresEnCours.PL0 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31) + 2.5 * (0.4 + 0.0055 * (criteresEnCours.TB - 35) + 0.0033 * (criteresEnCours.TP - 31)) / 0.4 / criteresEnCours.PV)
            End If

            ' A negative GMQ is weighted 2.6 and a positive one 3.9.
            If criteresEnCours.GMQ < 0 Then
                CalculeBP = CalculeBP + (criteresEnCours.GMQ * 2.6) / 1000
            Else
                CalculeBP = CalculeBP + (criteresEnCours.GMQ * 3.9) / 1000
            End If
        Else
            ' This branch uses only TB and PL0 and ignores PV, GMQ and PctPrimip.
            CalculeBP = (0.0065 * criteresEnCours.TB + 0.1575) * criteresEnCours.PL0
        End If
    End Function

    ''' <summary>
    ''' Uses the same two formulas as CalculeMAT but returns the value instead of storing it, so it
    ''' leaves SystemeProteique.MAT untouched.
    ''' </summary>
    Public Overrides Function CalculAncienMAT() As Single
        If idealSystem Then
            Return (160 + 10 * (criteresEnCours.PL0 - 2.5)) * donneesEnCours.Besoins.MSTI + (((criteresEnCours.TP - 30) / 0.64) / 0.66) * criteresEnCours.PL0
        Else
            Return 2.5 * criteresEnCours.PV ^ 0.75 + (criteresEnCours.TP * criteresEnCours.PL0) / 0.64
        End If
    End Function

    Public Overrides Sub CalculeMAT()
        If idealSystem Then
            ' This reads MSTI, so CalculeMSTI must run first.
            donneesEnCours.Besoins.SystemeProteique.MAT = (160 + 10 * (criteresEnCours.PL0 - 2.5)) * donneesEnCours.Besoins.MSTI + (((criteresEnCours.TP - 30) / 0.64) / 0.66) * criteresEnCours.PL0
        Else
            donneesEnCours.Besoins.SystemeProteique.MAT = 2.5 * criteresEnCours.PV ^ 0.75 + (criteresEnCours.TP * criteresEnCours.PL0) / 0.64
        End If
    End Sub

    ''' <summary>
    ''' CalculeP and CalculeCa set both P and Ca with identical formulas, so either call yields both
    ''' values.
    ''' </summary>
    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTI + 0.002 * criteresEnCours.PV + 0.95 * criteresEnCours.PL) / carP
            ' Both carP and carCa must be nonzero here, since each call computes both values.
            donneesEnCours.Besoins.Ca = (0.67 * donneesEnCours.Besoins.MSTI + 0.01 * criteresEnCours.PV + 1.25 * criteresEnCours.PL) / carCa
        Else
            ' Without CristalSystem, neither value reads MSTI, so these results don't depend on
            ' call order.
            donneesEnCours.Besoins.P = 0.05 * criteresEnCours.PV + 1.5 * criteresEnCours.PL0
            donneesEnCours.Besoins.Ca = criteresEnCours.PV * 0.07 + criteresEnCours.PL * 3.8
        End If
    End Sub

    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTI + 0.002 * criteresEnCours.PV + 0.95 * criteresEnCours.PL) / carP
            donneesEnCours.Besoins.Ca = (0.67 * donneesEnCours.Besoins.MSTI + 0.01 * criteresEnCours.PV + 1.25 * criteresEnCours.PL) / carCa
        Else
            donneesEnCours.Besoins.P = 0.05 * criteresEnCours.PV + 1.5 * criteresEnCours.PL0
            donneesEnCours.Besoins.Ca = criteresEnCours.PV * 0.07 + criteresEnCours.PL * 3.8
        End If
    End Sub
End Class
