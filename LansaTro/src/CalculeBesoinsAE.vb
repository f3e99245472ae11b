''' <summary>
''' Computes MSTI, UFL, MAT, Ca and P as linear functions of PV and lamb growth GmqAgneaux, writing
''' each into donneesEnCours.Besoins. Ca and P read MSTIApresCorrectionCS, so that corrected intake
''' must be set before they run.
''' </summary>
Public Class CalculeBesoinsAE
    Inherits CalculBesoins


    Public Overrides Sub CalculeMSTI()
        ' Below PV 20 a lower weight coefficient applies; e.g. PV 10 and GmqAgneaux 200 give 0.212
        ' + 0.4 = 0.612.
        If criteresEnCours.PV < 20 Then
            donneesEnCours.Besoins.MSTI = (0.0212 * criteresEnCours.PV) + (0.002 * criteresEnCours.GmqAgneaux)
        Else
            donneesEnCours.Besoins.MSTI = (0.025 * criteresEnCours.PV) + (0.002 * criteresEnCours.GmqAgneaux)
        End If

    End Sub

    Public Overrides Sub CalculeUFL()
        If criteresEnCours.PV < 20 Then
            donneesEnCours.Besoins.UFL = (0.0185 * criteresEnCours.PV) + (0.002 * criteresEnCours.GmqAgneaux)
        Else
            donneesEnCours.Besoins.UFL = (0.02035 * criteresEnCours.PV) + (0.0021 * criteresEnCours.GmqAgneaux)

        End If

    End Sub

    Public Overrides Sub CalculeMAT()
        donneesEnCours.Besoins.SystemeProteique.MAT = (2.4 * criteresEnCours.PV) + (0.4 * criteresEnCours.GmqAgneaux)
    End Sub

    Public Overrides Sub CalculeCa()
        ' The growth term scales with PV to the power -0.28, so heavier animals get less Ca per
        ' unit of GmqAgneaux, and the whole sum is divided by 0.4.
        donneesEnCours.Besoins.Ca = (0.67 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.01 * criteresEnCours.PV _
                    + (20.184378152105662 * criteresEnCours.PV ^ -0.28) * criteresEnCours.GmqAgneaux / 1000) / 0.4
    End Sub


    Public Overrides Sub CalculeP()
        donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV _
                    + (1.2 + 9.538987600772897 * criteresEnCours.PV ^ -0.28) * criteresEnCours.GmqAgneaux / 1000) / 0.65

    End Sub
End Class
