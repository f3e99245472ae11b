''' <summary>
''' Base for the calculators whose subclasses fill the shared _base through CalculBase and derive
''' MSTI, UFL and MAT from it. P and Ca both use the CristalSystem formulas, which read
''' MSTIApresCorrectionCS and are skipped when their divisor is zero.
''' </summary>
Public MustInherit Class CalculeBesoinsGE
    Inherits CalculBesoins
    ''' <summary>
    ''' Written by CalculBase and read by the MSTI, UFL and MAT methods.
    ''' </summary>
    Friend _base As Single

    Public MustOverride Sub CalculBase()

    Public Sub AjusterMAT()
        Select Case codeNiveau
            Case Niveau.TRONQUET_FINITION, Niveau.VEAUX_DES_PRAIRIES
                ' Example: GMQ 820 adds 220 / 2.2 = 100 to MAT.
                If criteresEnCours.GMQ > 600 Then
                    donneesEnCours.Besoins.SystemeProteique.MAT = donneesEnCours.Besoins.SystemeProteique.MAT + (criteresEnCours.GMQ - 600) / 2.2
                End If
        End Select

    End Sub

    Public Sub CalculePCrystalSystem()
        ' Leaves P as it was rather than dividing by zero.
        If (carP = 0) Then
            Exit Sub
        End If
        donneesEnCours.Besoins.P = 1.4 * (0.83 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.002 * criteresEnCours.PV _
                    + (1.2 + 19.993986504639256 * criteresEnCours.PV ^ -0.22) * criteresEnCours.GMQ / 1000) / carP
    End Sub

    Public Sub CalculeCrystalSystemCa()
        If (carCa = 0) Then
            Exit Sub
        End If
        donneesEnCours.Besoins.Ca = 1.5 * (0.663 * donneesEnCours.Besoins.MSTIApresCorrectionCS + 0.008 * criteresEnCours.PV _
                       + 42.176156081674655 * (criteresEnCours.PV) ^ -0.22 * criteresEnCours.GMQ / 1000) / carCa
    End Sub

    Public Overrides Sub CalculeP()
        CalculePCrystalSystem()
    End Sub

    Public Overrides Sub CalculeCa()
        CalculeCrystalSystemCa()
    End Sub

End Class
