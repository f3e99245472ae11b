''' <summary>
''' Reads every requirement from BesoinFixeRepository instead of computing it. Each quantity passes
''' its own first key (1, 10, 73, 33 or 31), the same second key 55, and codeRace and codeNiveau.
''' Results therefore change only with those two codes, never with criteresEnCours.
''' </summary>
Public Class CalculeBesoinsCh
    Inherits CalculBesoins


#Region "CalculMSTI"
    Public Overrides Sub CalculeMSTI()
        donneesEnCours.Besoins.MSTI = BesoinFixeRepository.GetBesoin(1, 55, codeRace, codeNiveau)
    End Sub
#End Region

#Region "CalculUFL"
    Public Overrides Sub CalculeUFL()
        donneesEnCours.Besoins.UFL = BesoinFixeRepository.GetBesoin(10, 55, codeRace, codeNiveau)
    End Sub
#End Region

#Region "CalculMAT"
    Public Overrides Sub CalculeMAT()
        donneesEnCours.Besoins.SystemeProteique.MAT = BesoinFixeRepository.GetBesoin(73, 55, codeRace, codeNiveau)
    End Sub
#End Region

#Region "CalculCa"
    Public Overrides Sub CalculeCa()
        donneesEnCours.Besoins.Ca = BesoinFixeRepository.GetBesoin(33, 55, codeRace, codeNiveau)
    End Sub
#End Region

#Region "CalculP"
    Public Overrides Sub CalculeP()
        donneesEnCours.Besoins.P = BesoinFixeRepository.GetBesoin(31, 55, codeRace, codeNiveau)
    End Sub
#End Region

End Class
