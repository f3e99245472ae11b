''' <summary>
''' Overrides CalculerPartiesEquation to assign Denom1, Denom2, Membre1 and Membre2 from the current
''' criteria in dtoIndicateurs. Callers read those members afterwards. Membre1 adds 0.033·PV^0.75,
''' 0.17·PctPrimip/100 (PctPrimip 50 gives 0.085) and a GMQ term. That GMQ term uses another
''' formula, including the NEC effect, when codeProduction is 10. Membre1 then takes fixed offsets
''' for the Proficell/ValoproFib, Paturage and Flushing flags. Denom1 is linear in TB and TP, scaled
''' by CoefficientHeterogenite and cut 5% under actionExcelFlore. Denom2 grows with TP, with a
''' larger factor when DispersionElevee is set. idealSystem divides Denom2 and Membre2 by 0.66.
''' </summary>
Public Class IndicateurPPBLPMS
    Inherits IndicateurProductionPermise

    Public Overrides Sub CalculerPartiesEquation(dtoIndicateurs As dtoIndicateurs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim EffetNec, BlUE As Single

        Dim MBL_pemr As Single = 0.17 * dtoIndicateurs.criteresEnCours.PctPrimip / 100 '0.085 majorée de 2X si PBL/PMR > 50% (cf revue Alimentation animal 486 p44 avril 1997)

        Select Case dtoIndicateurs.codeProduction
            Case 10 'cunicole
                Dim effetNecCunicole As Single = CalculeBesoinsBL.GetEffetNec(dtoIndicateurs.criteresElevageEnCours.NEC)
                BlUE = 0.0022 * (dtoIndicateurs.criteresEnCours.GMQ + effetNecCunicole) * (1 - dtoIndicateurs.criteresEnCours.PctPrimip / 100)
            Case Else
                BlUE = 0.0056 * dtoIndicateurs.criteresEnCours.GMQ * (1 - CType(dtoIndicateurs.criteresEnCours.PctPrimip / 100, Single))
        End Select


        Denom1 = 0.71 * dtoIndicateurs.CoefficientHeterogenite * (0.0071 * dtoIndicateurs.criteresEnCours.TB + 0.0043 * dtoIndicateurs.criteresEnCours.TP + 0.2224)
        If Not dtoIndicateurs.DispersionElevee Then
            Denom2 = 1.3 * dtoIndicateurs.criteresEnCours.TP / 0.58
        Else
            Denom2 = 1.425 * dtoIndicateurs.criteresEnCours.TP / 0.58
        End If


        If dtoIndicateurs.idealSystem Then
            Denom2 = Denom2 / 0.66
        End If


        If dtoIndicateurs.actionExcelFlore Then
            Denom1 = 0.95 * Denom1
        End If


        Denom1 = Denom1 + EffetNec


        Membre1 = 0.033 * dtoIndicateurs.criteresEnCours.PV ^ 0.75 + MBL_pemr + BlUE
        If dtoIndicateurs.actionProficell = True Or dtoIndicateurs.ActionValoproFib = True Then
            Membre1 = Membre1 - 0.08
        End If
        If dtoIndicateurs.criteresElevageEnCours.Paturage Then
            Membre1 = Membre1 + 0.08
        End If
        If dtoIndicateurs.criteresElevageEnCours.Flushing Then
            Membre1 = Membre1 + 0.3
        End If

        Membre2 = 2.5 * dtoIndicateurs.criteresEnCours.PV ^ 0.75
        If dtoIndicateurs.idealSystem Then
            Membre2 = Membre2 / 0.66
        End If

    End Sub

End Class
