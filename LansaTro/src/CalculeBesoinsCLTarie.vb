''' <summary>
''' Requirements for the Tarie case, with no milk terms. MSTI and the MAT base depend only on PV.
''' CalculeUFL is replaced by a PV formula plus EffetParcours, so the BP and BE hooks stay at the
''' base 0 and the ExcelFlore action subtracts nothing. CalculeMAT ignores idealSystem and always
''' sets PMS67 and PMSFixe to the same fixed value.
''' </summary>
Public Class CalculeBesoinsCLTarie
    Inherits CalculeBesoinsCL

    ''' <summary>
    ''' Calculer MSTI
    ''' </summary>
    Public Overrides Sub CalculeMSTI()
        donneesEnCours.Besoins.MSTI = 0.5 + 0.015 * criteresEnCours.PV
    End Sub

    Public Overrides Sub CalculeUFL()
        ' The power term follows PV, and the rest is a fixed addition; EffetParcours then adds 0,
        ' 0.15 or 0.3.
        donneesEnCours.Besoins.UFL = 0.0384 * Math.Pow(criteresEnCours.PV, 0.75) + 0.23 + 1.8 * Math.Exp(4.42) / 0.14 * 0.65 / 1760
        donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL + EffetParcours()
    End Sub

    Public Overrides Sub CalculeMAT()
        donneesEnCours.Besoins.SystemeProteique.MAT = CalculAncienMAT()

        Dim c4m As Single = 0.72F

        donneesEnCours.Besoins.SystemeProteique.PMS67 = (0.32 + Math.Exp(4.56705)) / c4m
        donneesEnCours.Besoins.SystemeProteique.PMSFixe = donneesEnCours.Besoins.SystemeProteique.PMS67

    End Sub

    Public Overrides Function CalculAncienMAT() As Single
        ' PV = 16 gives (2.5 × 8 + 16) / 0.66 ≈ 54.5.
        Return (2.5 * Math.Pow(criteresEnCours.PV, 0.75) + criteresEnCours.PV) / 0.66
    End Function

    Public Overrides Sub CalculeP()
        If correctionsEnCours.CristalSystem Then
            donneesEnCours.Besoins.P = (0.3 + 0.905 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV + 1.2) / carP
        Else
            donneesEnCours.Besoins.P = 0.075 * criteresEnCours.PV
        End If
    End Sub

    Public Overrides Sub CalculeCa()
        If correctionsEnCours.CristalSystem Then
            ' Cristal Ca ignores intake and uses PV alone. The plain branch adds 7.7 to 0.07 per
            ' unit of PV.
            donneesEnCours.Besoins.Ca = (0.015 * criteresEnCours.PV + 2) / carCa
        Else
            donneesEnCours.Besoins.Ca = criteresEnCours.PV * 0.07 + 7.7
        End If
    End Sub
End Class
