''' <summary>
''' Requirements for the VAGest case, each a proportion of PV. The coefficient set is chosen by
''' GestionInterfaces.ApplicationJalveLio.Icownic and, for MSTI, also by codeRace. CalculeMAT reads
''' MSTI, so CalculeMSTI must run first. Under CristalSystem, CalculeP and CalculeCa both compute P
''' and Ca with identical formulas, so calling either fills both. Without CristalSystem, each writes
''' only its own value.
''' </summary>
Public Class CalculeBesoinsVAGest
    Inherits CalculBesoins

#Region "Besoins MSTI"
    Public Overrides Sub CalculeMSTI()

        ' Only codes 13 and 16 have their own factor; every other code takes the last case. PV =
        ' 200 with code 16 gives 3.38 under Icownic.
        If (GestionInterfaces.ApplicationJalveLio.Icownic) Then
            ' Cas Icownic

            Select Case codeRace
                Case 13
                    donneesEnCours.Besoins.MSTI = 0.0149 * criteresEnCours.PV

                Case 16
                    donneesEnCours.Besoins.MSTI = 0.0169 * criteresEnCours.PV

                Case Else 'Lacic
                    donneesEnCours.Besoins.MSTI = 0.0139 * criteresEnCours.PV

            End Select

        Else
            ' Cas Sandifed
            Select Case codeRace
                ' The same three cases with slightly higher factors: PV = 200 with code 16 gives
                ' 3.4.
                Case 13
                    donneesEnCours.Besoins.MSTI = 0.015 * criteresEnCours.PV

                Case 16
                    donneesEnCours.Besoins.MSTI = 0.017 * criteresEnCours.PV

                Case Else 'Lacic
                    donneesEnCours.Besoins.MSTI = 0.014 * criteresEnCours.PV
            End Select

        End If

    End Sub

#End Region

#Region "Besoins UFL"
    Public Overrides Sub CalculeUFL()
        If (GestionInterfaces.ApplicationJalveLio.Icownic) Then


            donneesEnCours.Besoins.UFL = 0.0114 * criteresEnCours.PV

        Else
            donneesEnCours.Besoins.UFL = 0.0115 * criteresEnCours.PV

        End If


    End Sub
#End Region

#Region "Besoins MAT"
    Public Overrides Sub CalculeMAT()

        ' Continuing the example, MSTI = 3.4 gives MAT = 340.
        donneesEnCours.Besoins.SystemeProteique.MAT = donneesEnCours.Besoins.MSTI * 100


    End Sub
#End Region

#Region "Besoins P"
    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then

            ' A negative GMQ drops the growth term rather than subtracting it, so a loss is
            ' treated like zero gain. Only the intake, PV and fixed 5.03 and 8.86 terms remain.
            If criteresEnCours.GMQ < 0 Then
                donneesEnCours.Besoins.P = (0.83 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 5.03) / carP
                donneesEnCours.Besoins.Ca = (0.015 * criteresEnCours.PV + 8.86) / carCa
            Else

                ' The growth term scales with GMQ / 1000 and shrinks as PV grows through PV^−0.22.
                ' PV = 100 gives 1.2 + 19.994 × 0.363 ≈ 8.46 per unit, so GMQ = 500 adds about
                ' 4.23 before dividing by carP.
                donneesEnCours.Besoins.P = (0.83 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + (1.2 + 19.993986504639256 * Math.Pow(criteresEnCours.PV, -0.22)) * criteresEnCours.GMQ / 1000 + 5.03) / carP
                donneesEnCours.Besoins.Ca = (0.015 * criteresEnCours.PV + 42.176156081674655 * Math.Pow(criteresEnCours.PV, -0.22) * criteresEnCours.GMQ / 1000 + 8.86) / carCa

            End If

        Else
            ' P is 0.06 per unit of PV, and Ca is left to CalculeCa.
            donneesEnCours.Besoins.P = 0.06 * criteresEnCours.PV
        End If
    End Sub
#End Region

#Region "Besoins Ca"
    Public Overrides Sub CalculeCa()

        If correctionsEnCours.CristalSystem Then

            If criteresEnCours.GMQ < 0 Then
                donneesEnCours.Besoins.P = (0.83 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 5.03) / carP
                donneesEnCours.Besoins.Ca = (0.015 * criteresEnCours.PV + 8.86) / carCa
            Else

                donneesEnCours.Besoins.P = (0.83 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + (1.2 + 19.993986504639256 * Math.Pow(criteresEnCours.PV, -0.22)) * criteresEnCours.GMQ / 1000 + 5.03) / carP
                donneesEnCours.Besoins.Ca = (0.015 * criteresEnCours.PV + 42.176156081674655 * Math.Pow(criteresEnCours.PV, -0.22) * criteresEnCours.GMQ / 1000 + 8.86) / carCa

            End If


        Else
            ' Ca is 0.1 per unit of PV, and P keeps whatever CalculeP set.
            donneesEnCours.Besoins.Ca = 0.1 * criteresEnCours.PV
        End If
    End Sub
#End Region


End Class
