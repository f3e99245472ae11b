''' <summary>
''' Fills _base from PV, higher for fattening and pasture calves than for finishing, then derives
''' MSTI, UFL and MAT from it as fractions and protein multiples.
''' </summary>
Public Class CalculeBesoinsGEViande
    Inherits CalculeBesoinsGE


    Public Overrides Sub CalculBase()
        Select Case codeNiveau
            Case Niveau.TAURILLON_ENGRAISSEMENT, Niveau.VEAUX_DES_PRAIRIES
                ' Example: PV 400 gives 0.015 * 400 + 2 = 8, so UFL 6.4 and MAT 8 * 80 / 0.66,
                ' about 969.7.
                _base = (0.015 * criteresEnCours.PV) + 2
            Case Niveau.TAURILLON_FINITION, Niveau.TRONQUET_FINITION
                _base = (0.015 * criteresEnCours.PV) + 1.5
        End Select
    End Sub

    Public Overrides Sub CalculeMSTI()
        CalculBase()
        donneesEnCours.Besoins.MSTI = _base
    End Sub

    Public Overrides Sub CalculeUFL()
        CalculBase()
        Select Case codeNiveau
            Case Niveau.TAURILLON_ENGRAISSEMENT, Niveau.VEAUX_DES_PRAIRIES
                donneesEnCours.Besoins.UFL = _base * 0.8
            Case Niveau.TAURILLON_FINITION, Niveau.TRONQUET_FINITION
                donneesEnCours.Besoins.UFL = _base * 0.75

        End Select
    End Sub

    Public Overrides Sub CalculeMAT()
        ' Uses _base from an earlier CalculBase call; this method does not refresh it.
        Select Case codeNiveau
            Case Niveau.TAURILLON_ENGRAISSEMENT, Niveau.VEAUX_DES_PRAIRIES
                donneesEnCours.Besoins.SystemeProteique.MAT = _base * 80 / 0.66
            Case Niveau.TAURILLON_FINITION, Niveau.TRONQUET_FINITION
                donneesEnCours.Besoins.SystemeProteique.MAT = _base * 75 / 0.66
        End Select
        AjusterMAT()
    End Sub

End Class
