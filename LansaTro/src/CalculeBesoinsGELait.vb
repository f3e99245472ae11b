''' <summary>
''' Fills _base from PV by veal category, with slightly lower constants when the application is
''' Icownic. MSTI takes _base directly, UFL and MAT scale it by category factors, and MAT then
''' passes through AjusterMAT.
''' </summary>
Public Class CalculeBesoinsGELait
    Inherits CalculeBesoinsGE

    Public Overrides Sub CalculBase()
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            Select Case codeNiveau
                Case Niveau.VEAU_DE_LAIT_FINITION, Niveau.VEAU_DE_LAIT_ENGRAISSEMENT
                    ' The / operator divides in floating point; e.g. PV 150 and GMQ 1200 give 3 +
                    ' 1.4 + (12 - 10) * 0.5 = 5.4.
                    _base = (0.02 * criteresEnCours.PV) + 1.4 + (criteresEnCours.GMQ / 100I - 10I) * 0.5
                Case Niveau.VEAU_PREPA_BLANC
                    _base = (0.02 * criteresEnCours.PV) + 1.4
                Case Niveau.VEAU_SEVRE_ROUX
                    ' Other codeNiveau values match no case and leave _base holding its previous
                    ' value.
                    _base = (0.02 * criteresEnCours.PV) + 0.4
            End Select
        Else
            Select Case codeNiveau
                Case Niveau.VEAU_DE_LAIT_FINITION, Niveau.VEAU_DE_LAIT_ENGRAISSEMENT
                    _base = (0.02 * criteresEnCours.PV) + 1.5 + (criteresEnCours.GMQ / 100I - 10I) * 0.5
                Case Niveau.VEAU_PREPA_BLANC
                    _base = (0.02 * criteresEnCours.PV) + 1.5
                Case Niveau.VEAU_SEVRE_ROUX
                    _base = (0.02 * criteresEnCours.PV) + 0.5
            End Select
        End If
    End Sub


    Public Overrides Sub CalculeMSTI()
        CalculBase()
        donneesEnCours.Besoins.MSTI = _base
    End Sub

    Public Overrides Sub CalculeUFL()
        CalculBase()
        Select Case codeNiveau
            Case Niveau.VEAU_DE_LAIT_FINITION, Niveau.VEAU_DE_LAIT_ENGRAISSEMENT
                ' Example: _base 5.4 gives UFL 4.59.
                donneesEnCours.Besoins.UFL = _base * 0.85
            Case Niveau.VEAU_PREPA_BLANC
                donneesEnCours.Besoins.UFL = _base * 0.75
            Case Niveau.VEAU_SEVRE_ROUX
                donneesEnCours.Besoins.UFL = _base * 0.7
        End Select
    End Sub

    Public Overrides Sub CalculeMAT()
        ' CalculeMAT does not call CalculBase, so it relies on _base left by an earlier
        ' CalculeMSTI or CalculeUFL.
        Select Case codeNiveau
            Case Niveau.VEAU_DE_LAIT_FINITION, Niveau.VEAU_DE_LAIT_ENGRAISSEMENT
                donneesEnCours.Besoins.SystemeProteique.MAT = _base * 100 / 0.66
            Case Niveau.VEAU_PREPA_BLANC
                donneesEnCours.Besoins.SystemeProteique.MAT = _base * 80 / 0.66
            Case Niveau.VEAU_SEVRE_ROUX
                donneesEnCours.Besoins.SystemeProteique.MAT = _base * 75 / 0.66
        End Select

        AjusterMAT()
    End Sub




End Class
