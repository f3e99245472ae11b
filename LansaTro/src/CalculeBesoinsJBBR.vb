''' <summary>
''' Needs formulas for the JBBR family, keyed on codeRace. CalculE derives four shared coefficients,
''' e1 to e4, from PV, GMQ, pConc and a glucose value, and CalculeMSTI combines them. UFL is a
''' maintenance term plus a growth term chosen by race, MAT is a race coefficient times MSTI, and
''' PMS, which CalculeMAEff copies, is derived from UFL. Because CalculE can rewrite
''' criteresEnCours.GMQ and PV, every later step in LancerCalcul sees the adjusted values.
''' </summary>
Public MustInherit Class CalculeBesoinsJBBR
    Inherits CalculBesoins

    ''' <summary>
    ''' Only CalculE sets these, and they are read right after it; they are not reset between runs.
    ''' </summary>
    Friend e1 As Single
    Friend e2 As Single
    Friend e3 As Single
    Friend e4 As Single

    Public Overrides Sub CalculeMSTI()
        Dim coeffMSTI As Single

        CalculE()
        coeffMSTI = RenvoieCoeffMSTI(codeRace)
        ' Example: PV 500, GMQ 1300 and pConc 30 give e1 ≈ 1.975, e2 = -0.1 and e3 = 1. With e4 at
        ' 0, the base is 1.875 × 5 = 9.375 before the race term is added.
        donneesEnCours.Besoins.MSTI = (e1 + e2) * criteresEnCours.PV / 100 * e3 + e4 + coeffMSTI
    End Sub

    Public Shared Function RenvoieCoeffMSTI(codeRace As Single) As Single

        ' Codes not listed, including 13, add nothing.
        Select Case codeRace
            Case 15 'Samse
                Return -0.4
            Case 13 'luangwa
                Return 0
            Case 7
                Return 1
            Case 8
                Return 1
            Case 9, 16, 25, 30
                Return 0.5
            Case 10
                Return -0.4
            Case 21
                Return -0.5
            Case Else
                Return 0
        End Select

    End Function
    Public Shared Function RenvoieGMQ(PV As Single, valeurGMQRef As Single) As Single
        Dim GMQPVCourrant As Single
        ' Fixed offsets apply at or below 330 and at or above 800. In between, the reference is
        ' scaled by a cubic in PV; for example, PV 500 gives about 1.0986 × valeurGMQRef.
        If PV <= 330 Then
            GMQPVCourrant = valeurGMQRef - 130
        Else
            If PV >= 800 Then
                GMQPVCourrant = valeurGMQRef - 150
            Else
                GMQPVCourrant = CSng(valeurGMQRef * (1 + (1.67E-08 * Math.Pow(PV, 3) - 3.07832E-05 * Math.Pow(PV, 2) + 0.0178586315 * PV - 3.2224187071)))
            End If
        End If
        Return GMQPVCourrant
    End Function
    Public Overrides Sub CalculeUFL()

        donneesEnCours.Besoins.UFL = CalculeBE() + CalculeBC()
        ' The extra 0.1 UFL depends on the application-wide Icownic setting, not on the
        ' calculator's flags.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL + 0.1
        End If

    End Sub
    Public Overridable Function CalculeBE() As Single
        Select Case codeRace
            Case 15   'Samsé
                Return CSng(0.00024 * criteresEnCours.PV ^ 1.5 + 0.01084 * criteresEnCours.PV ^ 0.75 + 2.85)
            Case 13 'Luangwa
                Return CSng(0.00024 * criteresEnCours.PV ^ 1.5 + 0.01084 * criteresEnCours.PV ^ 0.75 + 2.85)
            Case 7
                Return CSng(0.00026 * criteresEnCours.PV ^ 1.5 + 0.02168 * criteresEnCours.PV ^ 0.75 - 0.0067 * criteresEnCours.PV + 1.5)
            Case 8
                Return CSng(0.00026 * criteresEnCours.PV ^ 1.5 + 0.02168 * criteresEnCours.PV ^ 0.75 - 0.0067 * criteresEnCours.PV + 1.5)
            Case 9, 16, 25, 30
                Return CSng(0.00026 * criteresEnCours.PV ^ 1.5 + 0.02168 * criteresEnCours.PV ^ 0.75 - 0.0067 * criteresEnCours.PV + 1.3)
            Case 10   'Terborgh
                Return CSng(0.00024 * criteresEnCours.PV ^ 1.5 + 0.01084 * criteresEnCours.PV ^ 0.75 + 2.85)
            Case 21   'Agri
                Return CSng(0.00024 * criteresEnCours.PV ^ 1.5 + 0.01084 * criteresEnCours.PV ^ 0.75 + 3.85)
            Case Else                     ''PIC
                Return CSng(0.00026 * criteresEnCours.PV ^ 1.5 + 0.02168 * criteresEnCours.PV ^ 0.75 - 0.0067 * criteresEnCours.PV + 1.3)
        End Select
    End Function
    Public Overridable Function CalculeBC() As Single
        Dim cBc As Single
        Select Case codeRace
            Case 15 'SAMSE
                ' Growth counts only above GMQ 1000, and any GMQ below 1000 makes the term
                ' negative. Example: GMQ 1400 and PV 500 give 4 × (0.15 - 0.041 + 0.192) ≈ 1.20.
                cBc = criteresEnCours.GMQ / 100 - 10
                Return CSng(cBc * (6.0E-07 * Math.Pow(criteresEnCours.PV, 2) - 8.29E-05 * criteresEnCours.PV + 0.1924))
            Case 13 'Luangwa
                cBc = criteresEnCours.GMQ / 100 - 10
                Return CSng(cBc * (6.0E-07 * Math.Pow(criteresEnCours.PV, 2) - 8.29E-05 * criteresEnCours.PV + 0.1924))
            Case 7
                Return CSng(criteresEnCours.GMQ / 100 * (0.00067 * criteresEnCours.PV + 0.07036))
            Case 8
                Return CSng(criteresEnCours.GMQ / 100 * (0.00067 * criteresEnCours.PV + 0.07036))
            Case 9, 16, 25, 30
                Return CSng(criteresEnCours.GMQ / 100 * (0.00067 * criteresEnCours.PV + 0.07036))
            Case 10 'Terborgh
                cBc = criteresEnCours.GMQ / 100 - 10
                Return CSng(cBc * (6.0E-07 * Math.Pow(criteresEnCours.PV, 2) - 8.29E-05 * criteresEnCours.PV + 0.1924))
            Case 21 'Agri
                cBc = criteresEnCours.GMQ / 100 - 10
                Return CSng(cBc * (6.0E-07 * Math.Pow(criteresEnCours.PV, 2) - 8.29E-05 * criteresEnCours.PV + 0.1924))
            Case Else                     ''PIC
                ' Example: GMQ 1400 and PV 500 give 14 × 0.405 ≈ 5.68.
                Return CSng(criteresEnCours.GMQ / 100 * (0.00067 * criteresEnCours.PV + 0.07036))

        End Select
    End Function
    Public Overrides Sub AppliquerActionExcelflore()
        If actionExcelFlore Then
            ' Unlike the base class, this cuts UFL by 5% rather than 0.45, still only when MPR is
            ' at least 100.
            If nutrimentsEnCours.MPR >= 100 Then
                donneesEnCours.Besoins.UFL = CSng(0.95 * donneesEnCours.Besoins.UFL)
            End If
        End If
    End Sub
    Public Overrides Sub AppliquerActionProficell()

        If PUBLICATION_CDC_OPTIPHIBRE Then
            If actionProficell Then
                ' Reduces UFL by 5% or 4% depending on PUBLICATION_CDC_OPTIPHIBRE; this family
                ' leaves MSTI alone.
                donneesEnCours.Besoins.UFL = 0.95 * donneesEnCours.Besoins.UFL
            End If
        Else
            If actionProficell Then
                donneesEnCours.Besoins.UFL = 0.96 * donneesEnCours.Besoins.UFL
            End If

        End If

    End Sub
    Public Overridable Function RenvoieCoeffPCa() As Single
        Select Case codeRace
            Case 15 'Samsé
                Return 4.4
            Case 13 'Luangwa
                Return 4.8
            Case 7
                Return 5.3
            Case 8
                Return 5.8
            Case 9, 16, 25, 30
                Return 5.3
            Case 10 'Terborgh
                Return 4.4
            Case 21 'Agri
                Return 4.3
            Case Else
                Return 5.3
        End Select
    End Function
    Public Overrides Sub CalculeP()
        ' The PV test keeps PV^(-0.22) away from zero, where it would be infinite. With PV 0 the
        ' fallback formula is used instead.
        If correctionsEnCours.CristalSystem And criteresEnCours.PV <> 0 Then '8/07 - gmq=0 pour les peres
            donneesEnCours.Besoins.P = CSng((0.83 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + (1.2 + 19.993986504639256 * criteresEnCours.PV ^ (-0.22)) * criteresEnCours.GMQ / 1000) / carP)
        Else
            ' In this path Ca uses the same bracket times 8, so Ca is twice P. Example: PV 500,
            ' GMQ 1500 and the default 5.3 give (4 + 5.3 + 0.5) × 4 = 39.2.
            donneesEnCours.Besoins.P = CSng((0.008 * criteresEnCours.PV + RenvoieCoeffPCa() + (criteresEnCours.GMQ / 100 - 13) * 0.25) * 4)
        End If

    End Sub
    Public Overrides Sub CalculeCa()

        If correctionsEnCours.CristalSystem And criteresEnCours.PV <> 0 Then '8/07 -  gmq=0 pour les peres
            donneesEnCours.Besoins.Ca = CSng((0.663 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.008 * criteresEnCours.PV + 42.176156081674655 * criteresEnCours.PV ^ (-0.22) * criteresEnCours.GMQ / 1000) / carCa)
        Else
            donneesEnCours.Besoins.Ca = CSng((0.008 * criteresEnCours.PV + RenvoieCoeffPCa() + (criteresEnCours.GMQ / 100 - 13) * 0.25) * 8)
        End If

    End Sub
    Public Overrides Sub CalculeMAT()

        ' Uses MSTI after LancerCalcul has capped it; CalculePMS then reads the capped UFL.
        donneesEnCours.Besoins.SystemeProteique.MAT = RenvoieCoeffBE() * donneesEnCours.Besoins.MSTI
        CalculePMS()

    End Sub
    Public Overridable Function RenvoieCoeffBE() As Integer
        Select Case codeRace
            Case 15 'Samsé
                Return 165
            Case 13 'Luangwa
                Return 150
            Case 7
                Return 140
            Case 8
                Return 140
            Case 9, 16, 25, 30
                Return 140
            Case 10   'Terborgh 
                Return 165
            Case 21   'Agri 
                Return 165
            Case Else       ''PIC
                Return 140
        End Select
    End Function
    Public Overridable Sub CalculePMS()
        Select Case codeRace
            Case 13, 16
                ' PMS is 106 × UFL for codes 13 and 16 and 110 × UFL otherwise, and both copies
                ' hold the same value.
                donneesEnCours.Besoins.SystemeProteique.PMS = 106 * donneesEnCours.Besoins.UFL
            Case Else
                donneesEnCours.Besoins.SystemeProteique.PMS = 110 * donneesEnCours.Besoins.UFL
        End Select
        donneesEnCours.Besoins.SystemeProteique.PMS67 = donneesEnCours.Besoins.SystemeProteique.PMS
        donneesEnCours.Besoins.SystemeProteique.PMSFixe = donneesEnCours.Besoins.SystemeProteique.PMS
    End Sub
    Public Overrides Sub CalculeMAEff()
        ' Replaces the base rule of 65% of MAT: MAEff takes the PMS values, so CalculePMS must
        ' already have run inside CalculeMAT.
        donneesEnCours.Besoins.SystemeProteique.MAEff = donneesEnCours.Besoins.SystemeProteique.PMS
        donneesEnCours.Besoins.SystemeProteique.MAEff67 = donneesEnCours.Besoins.SystemeProteique.PMS67
        donneesEnCours.Besoins.SystemeProteique.MAEffFixe = donneesEnCours.Besoins.SystemeProteique.PMSFixe
    End Sub

    Friend Sub CalculE()
        Dim gmqValeurRef As Single

        ' Reference value passed to Ration.RenvoiePV, computed as PVcarc divided by Rendement,
        ' times 100.
        gmqValeurRef = criteresEconomiquesEnCours.PVcarc / criteresEconomiquesEnCours.Rendement * 100

        ' Unless IsCriteresConduit is set, GMQ and then PV are replaced from the band settings. PV
        ' is computed from the new GMQ, so this order matters.
        If Not IsCriteresConduit Then
            criteresEnCours.GMQ = Ration.RenvoieGMQBande(RationBiPhase, PremierePhase, criteresEnCours.GMQ, GMQBande, ActionPlanRationnement)
            criteresEnCours.PV = Ration.RenvoiePV(RationBiPhase, PremierePhase, criteresEnCours.PV, criteresEnCours.GMQ, gmqValeurRef, criteresEconomiquesEnCours.PoidsEntree)
        End If

        ' e1 is 2.3 below PV 300, 1.6 above PV 800, and a quadratic in between; for example, PV
        ' 500 gives about 1.975 and PV 300 about 2.294.
        If criteresEnCours.PV < 300 Then
            e1 = 2.3
        Else
            If criteresEnCours.PV > 800 Then
                e1 = 1.6
            Else
                e1 = CSng(1.1816E-06 * Math.Pow(criteresEnCours.PV, 2) - 0.0025424892 * criteresEnCours.PV + 2.9506129497)
            End If
        End If

        '15/07/2008
        If criteresEnCours.PV <= 550 And criteresEnCours.GMQ < 1700 Then
            ' e2 is zero or negative. It is 0.00025 per unit of GMQ below 1700 up to PV 550, and
            ' below 1500 above PV 550; for example, GMQ 1300 at PV 500 gives -0.1.
            e2 = (criteresEnCours.GMQ - 1700) * 0.00025
        Else
            If criteresEnCours.PV > 550 And criteresEnCours.GMQ < 1500 Then
                e2 = (criteresEnCours.GMQ - 1500) * 0.00025
            Else
                e2 = 0
            End If
        End If

        Dim bo As Single

        ' e3 stays 1 when pConc is 35 or less, or PV is outside 300 to 800. Otherwise the PV
        ' polynomial bo is scaled by a weight that rises from near 0 at pConc 35 to 1 at 84.99;
        ' for example, pConc 60 gives 1 - 24.99/50 ≈ 0.5.
        If pConc <= 35 Or criteresEnCours.PV < 300 Or criteresEnCours.PV > 800 Then '(15-12-2006)
            e3 = 1
        Else

            bo = CSng((4.132604099E-11 * Math.Pow(criteresEnCours.PV, 5) - 1.2023751731081E-07 * Math.Pow(criteresEnCours.PV, 4) + 0.000137007424857102 * Math.Pow(criteresEnCours.PV, 3) - 0.0762738970497532 * Math.Pow(criteresEnCours.PV, 2) + 20.6485142179534 * criteresEnCours.PV - 2155.07214947998) / 100)
            If pConc < 85 Then
                e3 = CSng(1 + (1 - (84.99 - pConc) / 50) * bo)
            Else
                e3 = CSng(1 + bo)
            End If
        End If

        Dim valtest As Single

        '15/07/2009
        valtest = nutrimentsEnCours.GLUF
        ' When Icownic is set, GlFlash replaces GLUF as the tested value.
        If GestionInterfaces.ApplicationJalveLio.Icownic = True Then '06/12/2010
            valtest = nutrimentsEnCours.GlFlash
        End If

        ' e4 applies only above 400; for example, pConc 60 and a value of 500 give (-0.0025 -
        ' 0.00125) × 500 + 1.5 = -0.375.
        If valtest > 400 Then  'Valeur du glucose flash
            e4 = CSng((-4.16667E-05 * pConc - 0.00125) * valtest + (0.0166666667 * pConc + 0.5))
        Else
            e4 = 0
        End If

    End Sub


End Class
