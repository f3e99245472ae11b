''' <summary>
''' Needs formulas for the BL family, built from PV, PLS, PL, TP, GMQ and PctPrimip. UFL is a sum of
''' four terms, and its growth term CalculeBMC is overridden per variant. MAT is built and then
''' scaled by fixed factors, and P and Ca switch formula on the CristalSystem correction. The
''' numbered subclasses differ only in CalculeBMC, while CalculeBesoinsBLpreparationMB derives
''' straight from CalculBesoins with its own PV and PP formulas and NEC table.
''' </summary>
Public MustInherit Class CalculeBesoinsBL
    Inherits CalculBesoins

    Public Overrides Sub CalculeMSTI()
        donneesEnCours.Besoins.MSTI = CSng(0.0285 * criteresEnCours.PV + 0.638 * criteresEnCours.PLS)
    End Sub
    Public Overrides Sub CalculeUFL()

        Dim bme As Single
        Dim bp As Single
        Dim bpriPltr As Single
        Dim bmc As Single

        ' Example: PV 650 gives 650^0.75 ≈ 128.8, so this term is about 4.25. A PctPrimip of 30
        ' adds 0.17 × 0.30 = 0.051.
        bme = CSng(0.033 * criteresEnCours.PV ^ 0.75)
        bp = CalculeBP()
        bpriPltr = CSng(0.17 * criteresEnCours.PctPrimip / 100)
        bmc = CalculeBMC()
        donneesEnCours.Besoins.UFL = CSng(bme + bp + bpriPltr + bmc)

    End Sub
    Public Overridable Function CalculeBMC() As Single
        ' The growth term shrinks as PctPrimip rises; for example, GMQ 500 and PctPrimip 30 give
        ' 0.0056 × 500 × 0.7 = 1.96.
        Return CSng(0.0056 * criteresEnCours.GMQ * (1 - criteresEnCours.PctPrimip / 100))
    End Function
    Public Overrides Sub AppliquerActionExcelflore()
        If actionExcelFlore Then
            ' Subtracts 5% of the CalculeBP term, rather than the fixed 0.45 the base class uses.
            donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL - 0.05 * CalculeBP()
        End If
    End Sub
    Public Overrides Sub CalculeMAT()

        'Calcul du MAT avant correction
        CalculMATAvantCorrections()

        '29/08/2006
        If idealSystem Then
            ' The optional division by 0.66 comes before the dispersion factor. For example, 500
            ' becomes about 757.6, then 984.8 with 1.3 or 1079.5 with 1.425.
            donneesEnCours.Besoins.SystemeProteique.MAT = donneesEnCours.Besoins.SystemeProteique.MAT / 0.66
        End If

        If Not criteresEnCours.Dispersion_elevee Then
            donneesEnCours.Besoins.SystemeProteique.MAT = donneesEnCours.Besoins.SystemeProteique.MAT * 1.3
        Else
            donneesEnCours.Besoins.SystemeProteique.MAT = donneesEnCours.Besoins.SystemeProteique.MAT * 1.425
        End If

    End Sub
    Public Overridable Function CalculeBP() As Single
        Return CSng(0.71 * criteresEnCours.PLS * criteresEnCours.CoefficientHeterogenite)
    End Function
    Public Overridable Sub CalculMATAvantCorrections()
        donneesEnCours.Besoins.SystemeProteique.MAT = CSng(2.5 * criteresEnCours.PV ^ 0.75 + criteresEnCours.PL * criteresEnCours.TP / 0.58)
    End Sub
    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then
            ' Divides by carP from Init and uses MSTIApresCorrectionCS, the capped MSTI stored by
            ' LancerCalcul, rather than the current MSTI.
            donneesEnCours.Besoins.P = CSng((0.3 + 0.905 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 1.5 * criteresEnCours.PL) / carP)
        Else
            donneesEnCours.Besoins.P = CSng(0.05 * criteresEnCours.PV + 2.5 * criteresEnCours.PLS * criteresEnCours.CoefficientHeterogenite)
        End If

    End Sub
    Public Overrides Sub CalculeCa()

        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.Ca = CSng((0.67 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.01 * criteresEnCours.PV + 1.9 * criteresEnCours.PL) / carCa)
        Else
            donneesEnCours.Besoins.Ca = CSng(1 + 0.05 * criteresEnCours.PV + 6.4 * criteresEnCours.PLS * criteresEnCours.CoefficientHeterogenite)
        End If

    End Sub
    Public Overrides Sub AppliquerActionProficell()
        ' PUBLICATION_CDC_OPTIPHIBRE chooses between a fixed 0.08 UFL cut and the base class's 4%
        ' MSTI increase.
        If PUBLICATION_CDC_OPTIPHIBRE Then
            If actionProficell Then
                donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL - 0.08
            End If
        Else
            If actionProficell Then
                donneesEnCours.Besoins.MSTI = CSng(donneesEnCours.Besoins.MSTI * 1.04)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Takes the NEC value from criteresElevageEnCours and maps it through GetEffetNec.
    ''' </summary>
    Public Overridable Function EffetNEC() As Single
        Dim NEC As Single
        NEC = criteresElevageEnCours.NEC
        Return GetEffetNec(NEC)

    End Function

    Public Shared Function GetEffetNec(necValeur As Single) As Single
        Dim effet As Single = 0
        ' Only exact matches count: NEC 1 gives 50, 2 gives 0 and 3 gives -40. Any other value,
        ' including a fractional one, gives 0.
        Select Case necValeur
            Case 1
                effet = 50
            Case 2
                effet = 0
            Case 3
                effet = -40
        End Select
        Return effet
    End Function

End Class

Public Class CalculeBesoinsBL1
    Inherits CalculeBesoinsBL
    Public Overrides Function CalculeBMC() As Single
        ' Adds the NEC effect to GMQ and uses a lower coefficient; for example, GMQ 600, NEC 1 and
        ' PctPrimip 30 give 0.0022 × 650 × 0.7 ≈ 1.0.
        Return CSng(0.0022 * (criteresEnCours.GMQ + EffetNEC()) * (1 - (criteresEnCours.PctPrimip / 100)))
    End Function
End Class

Public Class CalculeBesoinsBL2
    Inherits CalculeBesoinsBL
    Public Overrides Function CalculeBMC() As Single
        ' Same formula as the inherited CalculeBMC.
        Return CSng(0.0056 * criteresEnCours.GMQ * (1 - (criteresEnCours.PctPrimip / 100)))
    End Function
End Class

Public Class CalculeBesoinsBL3
    Inherits CalculeBesoinsBL
    Public Overrides Function CalculeBMC() As Single
        Return CSng(0.0056 * criteresEnCours.GMQ * (1 - (criteresEnCours.PctPrimip / 100)))
    End Function
End Class

Public Class CalculeBesoinsBLFL
    Inherits CalculeBesoinsBL
    Public Overrides Function CalculeBMC() As Single
        Return CSng(0.0056 * criteresEnCours.GMQ * (1 - (criteresEnCours.PctPrimip / 100)))
    End Function
End Class

Public Class CalculeBesoinsBLpreparationMB
    Inherits CalculBesoins
    Public Overrides Sub CalculeMSTI()
        ' Example: PV 100 gives 2.3 + 30 × 0.02 = 2.9, reduced by 0.6 to 2.3 whenever PP is
        ' positive.
        donneesEnCours.Besoins.MSTI = CSng(2.3 + (criteresEnCours.PV - 70) * 0.02)
        If criteresEnCours.PP > 0 Then
            donneesEnCours.Besoins.MSTI = CSng(donneesEnCours.Besoins.MSTI - 0.6) 'bL01-96
        End If
    End Sub
    Public Overrides Sub CalculeUFL()
        ' The NEC term adds 0.0056 × 70 ≈ 0.39 for NEC 1 and nothing otherwise.
        donneesEnCours.Besoins.UFL = CSng(0.033 * criteresEnCours.PV ^ 0.75 + _
                                        0.076 * criteresEnCours.PP + _
                                        0.0056 * EffetNEC())

    End Sub
    Public Overrides Sub CalculeMAT()

        donneesEnCours.Besoins.SystemeProteique.MAT = CSng((2.23 * criteresEnCours.PV ^ 0.75 + _
                                    13.8 * criteresEnCours.PP) / 0.66)
    End Sub
    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.P = CSng((0.3 + 0.905 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 0.9) / carP)
        Else
            donneesEnCours.Besoins.P = CSng(0.05 * criteresEnCours.PV + 0.33 * criteresEnCours.PP)
        End If
    End Sub
    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.Ca = CSng((0.015 * criteresEnCours.PV + 1.5) / carCa)
        Else
            donneesEnCours.Besoins.Ca = CSng(1 + 0.05 * criteresEnCours.PV + 1.32 * criteresEnCours.PP)
        End If
    End Sub
    ''' <summary>
    ''' This class uses its own table rather than GetEffetNec, and only NEC 1 counts, as 70.
    ''' </summary>
    Public Function EffetNEC() As Single
        Dim NEC As Single
        Dim effet As Single = 0

        NEC = criteresElevageEnCours.NEC
        Select Case NEC
            Case 1
                effet = 70
            Case 2
                effet = 0
            Case 3
                effet = 0
        End Select
        EffetNEC = effet

    End Function

End Class
