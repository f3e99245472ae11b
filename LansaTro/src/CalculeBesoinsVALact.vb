''' <summary>
''' Requirements for the VALact case, proportional to PV and switched by the Icownic flag. MAT is
''' 120 per unit of MSTI, so CalculeMSTI must run before CalculeMAT. Under CristalSystem, P and Ca
''' use the corrected intake MSTIApresCorrectionCS with the divisors carP and carCa. They add a
''' PV-dependent growth term only when GMQ is not negative. Unlike VAGest, each mineral method
''' writes only its own value.
''' </summary>
Public Class CalculeBesoinsVALact
    Inherits CalculBesoins


#Region "Besoins MSTI"
    Public Overrides Sub CalculeMSTI()
        If (GestionInterfaces.ApplicationJalveLio.Icownic) Then
            'Cas Icownic
            donneesEnCours.Besoins.MSTI = 0.0199 * criteresEnCours.PV
        Else
            'Cas Sandifed
            donneesEnCours.Besoins.MSTI = 0.02 * criteresEnCours.PV
        End If
    End Sub
#End Region

#Region "BesoinsUFL"
    Public Overrides Sub CalculeUFL()

        If (GestionInterfaces.ApplicationJalveLio.Icownic) Then
            'Cas Icownic
            donneesEnCours.Besoins.UFL = 0.0144 * criteresEnCours.PV
        Else
            'Cas Sandifed
            donneesEnCours.Besoins.UFL = 0.0145 * criteresEnCours.PV
        End If

    End Sub
#End Region

#Region "Besoins MAT"
    Public Overrides Sub CalculeMAT()
        ' PV = 100 outside Icownic gives MSTI = 2 and MAT = 240.
        donneesEnCours.Besoins.SystemeProteique.MAT = donneesEnCours.Besoins.MSTI * 120

    End Sub
#End Region

#Region "Besoin P"
    Public Overrides Sub CalculeP()

        If correctionsEnCours.CristalSystem Then


            If criteresEnCours.GMQ < 0 Then
                donneesEnCours.Besoins.P = (0.83 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 9) / carP
            Else
                ' Same growth term as VAGest, but with a fixed 9 in place of 5.03.
                donneesEnCours.Besoins.P = (0.83 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + (1.2 + 19.993986504639256 * Math.Pow(criteresEnCours.PV, -0.22)) * criteresEnCours.GMQ / 1000 + 9) / carP
            End If
        Else

            donneesEnCours.Besoins.P = 0.07 * criteresEnCours.PV
        End If
    End Sub
#End Region

#Region "Besoins Ca"
    Public Overrides Sub CalculeCa()

        If correctionsEnCours.CristalSystem Then

            If criteresEnCours.GMQ < 0 Then
                ' For a loss (GMQ < 0), only the intake, PV and fixed 12.5 terms remain.
                donneesEnCours.Besoins.Ca = (0.663 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.008 * criteresEnCours.PV + 12.5) / carCa

            Else
                donneesEnCours.Besoins.Ca = (0.663 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.008 * criteresEnCours.PV + 42.176156081674655 * Math.Pow(criteresEnCours.PV, -0.22) * criteresEnCours.GMQ / 1000 + 12.5) / carCa

            End If

        Else
            ' Without CristalSystem, Ca is 0.12 per unit of PV: PV = 100 gives 12.
            donneesEnCours.Besoins.Ca = 0.12 * criteresEnCours.PV

        End If

    End Sub
#End Region


End Class
