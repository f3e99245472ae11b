' Computes needs by breed: GMQ is first rewritten from band and two-phase ration settings, then
' MSTI comes from PV, a breed coefficient and GMQ. UFL adds an upkeep share of 93% of base MSTI to
' a growth term, and the Excelflore and Proficell hooks lower UFL by fixed percentages. MAT is 165
' times MSTI, so it needs CalculeMSTI first.
Imports System.Math

Public Class CalculeBesoinsGenVBB
    Inherits CalculBesoins


    Public Overrides Sub CalculeMSTI()
        ' Overwrites criteresEnCours.GMQ, so the later methods of this class work on the
        ' band-adjusted gain rather than the entered one.
        criteresEnCours.GMQ = Ration.RenvoieGMQBande(RationBiPhase, _
                  PremierePhase, _
                  criteresEnCours.GMQ, _
                  GMQBande, _
                  ActionPlanRationnement)
        donneesEnCours.Besoins.MSTI = GetBaseMSTI()
    End Sub

    Public Function GetBaseMSTI() As Single
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            ' Example outside Icownic: PV 100, LIMOUSINE and GMQ 1200 give 0.5 + 8 + 1 = 9.5.
            Return (0.0049 * criteresEnCours.PV) + RenvoieCoeff() + (criteresEnCours.GMQ / 100I - 10I) * 0.5
        Else
            Return (0.005 * criteresEnCours.PV) + RenvoieCoeff() + (criteresEnCours.GMQ / 100I - 10I) * 0.5
        End If
    End Function


    Public Overrides Sub CalculeUFL()
        donneesEnCours.Besoins.UFL = CalculeBE() + CalculeBC()
    End Sub

    ''' <summary>
    ''' Unlisted breeds fall to 9, the same as LANDAISE.
    ''' </summary>
    Private Function RenvoieCoeff()
        Dim coefficient As Single
        Select Case codeRace
            Case LansaTro.CodeRace.BERRICHON_DU_CHER, LansaTro.CodeRace.LIMOUSINE
                coefficient = 8.0#
            Case LansaTro.CodeRace.BLONDE_D_AQUITAINE
                coefficient = 8.5
            Case LansaTro.CodeRace.GASCONNE
                coefficient = 9.5
            Case LansaTro.CodeRace.LANDAISE
                coefficient = 9
            Case LansaTro.CodeRace.PARTHENAISE
                coefficient = 7.5F
            Case Else
                coefficient = 9
        End Select


        Return coefficient
    End Function

    Public Overridable Function CalculeBE() As Single
        Dim be As Single = GetBaseMSTI() * 0.93
        Return be
    End Function

    Public Overridable Function CalculeBC() As Single
        ' Negative for GMQ under 1300; e.g. GMQ 1200 gives -0.5.
        Dim bc As Single = (criteresEnCours.GMQ / 100I - 13I) * 0.5
        Return bc
    End Function

    Public Overrides Sub AppliquerActionExcelflore()
        ' Applies only when MPR is 100 or more, lowering UFL by 5%.
        If actionExcelFlore AndAlso _
            nutrimentsEnCours.MPR >= 100 Then
            donneesEnCours.Besoins.UFL = 0.95 * donneesEnCours.Besoins.UFL
        End If
    End Sub

    Public Overrides Sub AppliquerActionProficell()
        ' Proficell lowers UFL by 5% under PUBLICATION_CDC_OPTIPHIBRE and by 4% otherwise.
        If Declarations.PUBLICATION_CDC_OPTIPHIBRE Then
            If ActionProficell Then
                donneesEnCours.Besoins.UFL = 0.95 * donneesEnCours.Besoins.UFL
            End If
        Else
            If ActionProficell Then
                donneesEnCours.Besoins.UFL = 0.96 * donneesEnCours.Besoins.UFL
            End If
        End If

    End Sub
    Public Overrides Sub CalculeP()
        ' PV <> Nothing means PV is nonzero, and And evaluates both sides without
        ' short-circuiting.
        If correctionsEnCours.CristalSystem And criteresEnCours.PV <> Nothing Then
            donneesEnCours.Besoins.P = (0.83 * donneesEnCours.Besoins.MSTIApresCorrectionCS + (0.002 * criteresEnCours.PV) + _
                             ((1.2 + (19.993986504639256 * (criteresEnCours.PV ^ -0.22))) * criteresEnCours.GMQ / 1000)) / carP

        Else
            ' Without CristalSystem, P is four times the base-intake formula with a fixed
            ' coefficient of 8 in place of the breed one.
            donneesEnCours.Besoins.P = ((0.005 * criteresEnCours.PV) + 8 + ((criteresEnCours.GMQ / 100I - 10I) * 0.5)) * 4.0
        End If

    End Sub

    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem And criteresEnCours.PV <> Nothing Then
            donneesEnCours.Besoins.Ca = (0.663 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.008 * criteresEnCours.PV _
                                       + 42.176156081674655 * (criteresEnCours.PV) ^ -0.22 * criteresEnCours.GMQ / 1000) / carCa
        Else
            donneesEnCours.Besoins.Ca = (0.005 * criteresEnCours.PV + 8 + (criteresEnCours.GMQ / 100I - 10I) * 0.5) * 8.0
        End If
    End Sub

    Public Overrides Sub CalculeMAT()
        donneesEnCours.Besoins.SystemeProteique.MAT = 165 * donneesEnCours.Besoins.MSTI
    End Sub

End Class
