''' <summary>
''' The economic indicator lines of a ration: those shown and those saved with the calculation.
''' </summary>
Public Class IndicateursEconomiquesViewModel
    Implements ICloneable

    Public Property ListeIndicateurEconomique As New List(Of CalculLigneIndicateurEconomique)
    Public Property ListeIndicateurEconomiqueASauvegarder As New List(Of CalculLigneIndicateurEconomique)

    ''' <summary>
    ''' The economic lines shown for the production and the ration's phase (typeR: 0 single-phase,
    ''' 1 first phase, 2 second phase), chosen as GestionDonnees.RenvoieElementIndicateurEconomique
    ''' chooses one line: a single-phase ration with a fattening period chosen takes that period's
    ''' lines.
    ''' </summary>
    Public Sub ChargerListeIndicateursEconomiques(typeR As Integer, codeProduction As Integer, codeCalcul As Integer, periodes As PeriodeEngraissementViewModel, rationBiPhase As Boolean)
        Dim codePeriode As Integer = 0
        If Not IsNothing(periodes) AndAlso Not IsNothing(periodes.Donnees) AndAlso Not IsNothing(periodes.ListePeriodesEngraissement) AndAlso periodes.ListePeriodesEngraissement.Count > 0 Then
            codePeriode = periodes.Donnees.CodePeriodeChoisi
        End If
        Dim lignes = (From lg In db.LigneIndicateurEconomiqueProduction
                      Where lg.Code_production = codeProduction And lg.Phase = typeR And (codePeriode = 0 Or typeR <> 0 Or lg.Code_periode = codePeriode)
                      Order By lg.Code_ligne_indicateur_economique).ToList()
        ListeIndicateurEconomique = lignes.Select(Function(lg) New CalculLigneIndicateurEconomique With {.Code_calcul = codeCalcul, .Code_ligne_indicateur_economique = lg.Code_ligne_indicateur_economique}).ToList()
    End Sub

    ''' <summary>Gives the lines shown the results of the step's data.</summary>
    Public Sub RemplitListeIndicateursEconomiques(donnees As DonneesCalcul)
        IndicateursEconomiquesDonneesViewModel.RemplitLignes(ListeIndicateurEconomique, donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques)
    End Sub

    ''' <summary>The lines to save: those shown, valued for each step that has data, as IndicateursViewModel.RemplitListeIndicateursCalcul does.</summary>
    Public Sub RemplitListeIndicateursEconomiquesCalcul(etapes As List(Of EtapeCalcul), rationBiPhase As Boolean, ecranRationAlternative As Boolean)
        ListeIndicateurEconomiqueASauvegarder = New List(Of CalculLigneIndicateurEconomique)
        For Each etape In etapes.Where(Function(e) Not IsNothing(e.Donnees))
            RemplitListeIndicateursEconomiques(etape.Donnees)
            For Each ligne In ListeIndicateurEconomique
                ListeIndicateurEconomiqueASauvegarder.Add(New CalculLigneIndicateurEconomique With {.Code_calcul = ligne.Code_calcul, .Code_ligne_indicateur_economique = ligne.Code_ligne_indicateur_economique, .Code_etape_calcul = etape.Code_etape_calcul, .Niveau = 0, .Robot = False, .Valeur = ligne.Valeur})
            Next
        Next
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
