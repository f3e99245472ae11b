''' <summary>
''' Holds the steps shared by the variants derived from it: MAT and the PMS values of the protein
''' system, the Proficell adjustment, and Lysdi and Metdi. Each subclass supplies CalculAncienMAT. A
''' subclass may also override RenvoiePL, RenvoiePLRationDeBase and CalculMATHorsIdealSystem, which
''' CalculeMAT and CalculePMSCoeff call to get the values for that variant. The fecal term of
''' CalculePMSCoeff and most variants' CalculAncienMAT read Besoins.MSTI, so MSTI has to be computed
''' before CalculeMAT. CalculeMAEff then copies the PMS results.
''' </summary>
Public MustInherit Class CalculeBesoinsVL
    Inherits CalculBesoins

    Public MustOverride Function CalculAncienMAT() As Single

    Public Overrides Sub CalculeMAT()
        If idealSystem = True Then
            'Solution Ideal System
            donneesEnCours.Besoins.SystemeProteique.MAT = CalculAncienMAT()
            ' CoeffPMSVL is a quadratic in PLRationDeBase. At 30 it is 0.306 - 0.6846 + 1.043 ≈
            ' 0.664, so PMSFixe comes out slightly above PMS67, which uses the fixed 0.67.
            Dim CoeffPMSVL As Single = 0.00034 * (RenvoiePLRationDeBase) ^ 2 - 0.02282 * RenvoiePLRationDeBase() + 1.043
            donneesEnCours.Besoins.SystemeProteique.PMS67 = CalculePMSCoeff(0.67)
            donneesEnCours.Besoins.SystemeProteique.PMSFixe = CalculePMSCoeff(CoeffPMSVL)
        Else
            donneesEnCours.Besoins.SystemeProteique.MAT = CalculMATHorsIdealSystem()
        End If
    End Sub
    ''' <summary>
    ''' BES_urine is the only term not divided by coeff, so a smaller coeff raises the other three
    ''' terms and the total. The fecal term needs Besoins.MSTI and Apports.MOND to be filled
    ''' beforehand. Each formula is logged as text just before it is evaluated.
    ''' </summary>
    Private Function CalculePMSCoeff(coeff As Single) As Single
        RationLogger.StartLog("Calcule des besoins PMS")
        RationLogger.EcritLog("BES_urine = 0.312 * criteresEnCours.PV")
        Dim BES_urine As Single = 0.312 * criteresEnCours.PV
        RationLogger.EcritLog("BES_fecal = (donneesEnCours.Besoins.MSTI * (0.5 * (5.7 + 0.074 * donneesEnCours.Apports.MOND))) / coeff")
        Dim BES_fecal As Single = donneesEnCours.Besoins.MSTI * (0.5 * (5.7 + 0.074 * donneesEnCours.Apports.MOND)) / coeff
        RationLogger.EcritLog("BES_phaneres = (0.2 * criteresEnCours.PV ^ 0.6) / coeff")
        Dim BES_phaneres As Single = (0.2 * criteresEnCours.PV ^ 0.6) / coeff
        RationLogger.EcritLog("BES_lait = RenvoiePLRationDeBase() * criteresEnCours.TP / coeff")
        Dim BES_lait As Single = RenvoiePLRationDeBase() * criteresEnCours.TP / coeff
        RationLogger.EcritLog("BES_PMS = Math.Round(BES_urine + BES_fecal + BES_phaneres + BES_lait, 0)")
        ' Math.Round without a mode rounds halves to even, so 1234.5 becomes 1234.
        Dim BES_PMS As Single = Math.Round(BES_urine + BES_fecal + BES_phaneres + BES_lait, 0)
        RationLogger.EndLog()
        Return BES_PMS
    End Function

    Public Overrides Sub CalculeMAEff()
        ' Copies each PMS value into the matching MAEff field. PMS67 and PMSFixe are set only by
        ' the ideal-system branch of CalculeMAT; otherwise they keep whatever they held.
        donneesEnCours.Besoins.SystemeProteique.MAEff = donneesEnCours.Besoins.SystemeProteique.PMS
        donneesEnCours.Besoins.SystemeProteique.MAEff67 = donneesEnCours.Besoins.SystemeProteique.PMS67
        donneesEnCours.Besoins.SystemeProteique.MAEffFixe = donneesEnCours.Besoins.SystemeProteique.PMSFixe
    End Sub

    Public Overridable Function CalculMATHorsIdealSystem() As Single
        Return 95 + 0.5 * criteresEnCours.PV + RenvoiePL() * criteresEnCours.TP / 0.64
    End Function

    Public Overridable Function RenvoiePL() As Single
        Return criteresEnCours.PL
    End Function

    Public Overridable Function RenvoiePLRationDeBase() As Single
        Return criteresEnCours.PLRationDeBase
    End Function

    'Optiphibre : abandon
    'Ajout de 4% a la valeur du MSTI si action prefil active 
    Public Overrides Sub AppliquerActionProficell()
        ' The flag chooses one of two adjustments: subtract 0.45 from UFL, or raise MSTI by 4%.
        ' Either way it edits a value that is already computed, so it must run after CalculeUFL or
        ' CalculeMSTI, and each call applies the adjustment again.
        If PUBLICATION_CDC_OPTIPHIBRE Then
            If actionProficell = True Then
                donneesEnCours.Besoins.UFL -= 0.45
            End If
        Else
            If actionProficell = True Then
                donneesEnCours.Besoins.MSTI *= 1.04
            End If
        End If
    End Sub

    Public Overrides Sub CalculeLysdi()
        Dim BES_lysprotdreponse As Single = CalculerMP()
        donneesEnCours.Besoins.Lysdi = 0.064 * BES_lysprotdreponse + 73.2
    End Sub

    Public Overrides Sub CalculeMedti()
        Dim BES_metprotdreponse As Single = CalculerMP()
        donneesEnCours.Besoins.Metdi = 0.022 * BES_metprotdreponse + 23.6
    End Sub
    ''' <summary>
    ''' Example: PLRationDeBase 30 and TP 32 give 990.72, so Lysdi = 0.064 × 990.72 + 73.2 ≈ 136.6
    ''' and Metdi = 0.022 × 990.72 + 23.6 ≈ 45.4.
    ''' </summary>
    Public Function CalculerMP() As Single
        Return RenvoiePLRationDeBase() * 1.032 * criteresEnCours.TP
    End Function

End Class
