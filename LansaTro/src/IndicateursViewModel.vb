''' <summary>
''' The indicators of a ration: those shown, those saved with the calculation and those of the
''' comparison screen.
''' </summary>
Public Class IndicateursViewModel
    Implements ICloneable

    Public Property ListeIndicateur As New List(Of IndicateurCalcul)
    Public Property ListeIndicateurASauvegarder As New List(Of IndicateurCalcul)
    Public Property ListeIndicateurComparaison As New List(Of IndicateurCalcul)

    ''' <summary>
    ''' Gives each indicator shown its value for the step: the milk the calculation option allows
    ''' (PP), the milk price, the step's worked-out indicators and the gauge values
    ''' (IndicateursDonneesViewModel.RenvoieValeurCamambert). Other indicators keep their value.
    ''' </summary>
    Public Sub RemplitListeIndicateurs(etape As EtapeCalcul, prixLitre As Single?, correction As CorrectionViewModel)
        Dim calcul = etape.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul
        For Each indicateur In ListeIndicateur
            Select Case indicateur.Code_indicateur
                Case CodesIndicateurs.PP : indicateur.Valeur = correction.OptionCalcul.RenvoieValeurPP(calcul).GetValueOrDefault
                Case CodesIndicateurs.PrixDuLait : indicateur.Valeur = prixLitre.GetValueOrDefault
                Case CodesIndicateurs.Verilait : indicateur.Valeur = calcul.Verilait
                Case CodesIndicateurs.ECMKGMSI : indicateur.Valeur = calcul.ECMMSI
                Case CodesIndicateurs.BesoinEnEau : indicateur.Valeur = calcul.BesoinEnEau
                Case CodesIndicateurs.PotentielColostral : indicateur.Valeur = calcul.PotentielColostral
                Case CodesIndicateurs.GES : indicateur.Valeur = calcul.CO2
                Case CodesIndicateurs.dNDF : indicateur.Valeur = calcul.DNDF.GetValueOrDefault
                Case CodesIndicateurs.NDFindig : indicateur.Valeur = calcul.NdfIndig.GetValueOrDefault
                Case 1 To 7, 9, 12, 14, 19 To 25, 35, 44, 45, 47 To 51
                    indicateur.Valeur = IndicateursDonneesViewModel.RenvoieValeurCamambert(indicateur.Code_indicateur, etape.Donnees)
            End Select
        Next
    End Sub

    ''' <summary>The milk price indicator (PrixDuLait) of the list when it holds one, else prixLitre as given.</summary>
    Public Function GetPrixLitre(prixLitre As Single?) As Single?
        Dim prix = ListeIndicateur.Where(Function(ind) ind.Code_indicateur = CodesIndicateurs.PrixDuLait).FirstOrDefault
        If IsNothing(prix) Then Return prixLitre
        Return prix.Valeur
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' The indicators of the production for the breed and phase (a row of breed 0 or phase 0 serving
    ''' for all, as IndicateurProductionRepository.GetElement reads them) and those of its comparison
    ''' screen (INDICATEUR_PRODUCTION_COMPARAISON, breed or breed 0), each a line of the calculation.
    ''' </summary>
    Public Sub ChargerListeIndicateurs(codeProduction As Integer, codeRace As Integer, codeCalcul As Integer, codePhase As Integer)
        Dim codes = (From ip As IndicateurProduction In db.IndicateurProduction
                     Where ip.Code_production = codeProduction AndAlso (ip.Code_race = codeRace OrElse ip.Code_race = 0) AndAlso (ip.Code_phase = codePhase OrElse ip.Code_phase = 0)
                     Select ip.Code_indicateur).Distinct().ToList()
        ListeIndicateur = codes.Select(Function(code) New IndicateurCalcul With {.Code_calcul = codeCalcul, .Code_indicateur = code}).ToList()
        Dim codesComparaison = (From ic As IndicateurProductionComparaison In db.IndicateurProductionComparaison
                                Where ic.Code_production = codeProduction AndAlso (ic.Code_race = codeRace OrElse ic.Code_race = 0)
                                Select ic.Code_indicateur).Distinct().ToList()
        ListeIndicateurComparaison = codesComparaison.Select(Function(code) New IndicateurCalcul With {.Code_calcul = codeCalcul, .Code_indicateur = code}).ToList()
    End Sub

    ''' <summary>
    ''' Works out the indicators shown for each step of the calculation (RemplitListeIndicateurs) and
    ''' keeps one line per step and indicator to be saved (INDICATEUR_CALCUL: Code_etape_calcul, Niveau
    ''' 0, not robot). The list shown is left with the values of the last step.
    ''' </summary>
    Public Sub RemplitListeIndicateursCalcul(etapes As List(Of EtapeCalcul), rationBiPhase As Boolean, prixLitre As Single?, correction As CorrectionViewModel)
        ListeIndicateurASauvegarder = New List(Of IndicateurCalcul)
        For Each etape In etapes.Where(Function(e) Not IsNothing(e.Donnees))
            RemplitListeIndicateurs(etape, prixLitre, correction)
            For Each indicateur In ListeIndicateur
                ListeIndicateurASauvegarder.Add(New IndicateurCalcul With {.Code_calcul = indicateur.Code_calcul, .Code_indicateur = indicateur.Code_indicateur, .Code_etape_calcul = etape.Code_etape_calcul, .Niveau = 0, .Robot = False, .Valeur = indicateur.Valeur})
            Next
        Next
    End Sub
End Class
