''' <summary>
''' The economic indicators of one calculation step (DonneesCalcul.IndicateursEconomiquesDonneesViewModel):
''' the computed results, the first phase's results of a two-phase ration, and the lines shown.
''' </summary>
Public Class IndicateursEconomiquesDonneesViewModel
    Implements ICloneable

    Public Property ListeIndicateursEconomiques As New IndicateursEconomiques
    Public Property ListeIndicateursEconomiquesPremierePhase As IndicateursEconomiques
    Public Property ListeIndicateurEconomique As New List(Of CalculLigneIndicateurEconomique)

    ''' <summary>Replaces the results with those worked out from dto by IndicateurEconomiquesToutAteliers.</summary>
    Public Sub CalculeIndicateursEconomiques(dto As dtoIndicateursEconomiques)
        Dim calcul As New IndicateurEconomiquesToutAteliers
        calcul.Calculer(dto)
        Me.ListeIndicateursEconomiques = calcul.ListeIndicateursEconomiques
    End Sub

    ''' <summary>Gives the lines shown the results of the step's data.</summary>
    Public Sub RemplitListeIndicateursEconomiques(donnees As DonneesCalcul)
        RemplitLignes(ListeIndicateurEconomique, donnees.IndicateursEconomiquesDonneesViewModel.ListeIndicateursEconomiques)
    End Sub

    ''' <summary>Each line (CodesIndicateursEconomiques) takes the result it names; CoutAnimal and CoutKgCroit have none and keep their value.</summary>
    Friend Shared Sub RemplitLignes(lignes As List(Of CalculLigneIndicateurEconomique), resultats As IndicateursEconomiques)
        If IsNothing(lignes) OrElse IsNothing(resultats) Then Exit Sub
        For Each ligne In lignes
            Select Case ligne.Code_ligne_indicateur_economique
                Case CodesIndicateursEconomiques.Cout, CodesIndicateursEconomiques.CoutJour : ligne.Valeur = resultats.Cout
                Case CodesIndicateursEconomiques.CoutKgMs : ligne.Valeur = resultats.CoutKg
                Case CodesIndicateursEconomiques.CoutLitre : ligne.Valeur = resultats.CoutLitre
                Case CodesIndicateursEconomiques.SCA1000l, CodesIndicateursEconomiques.SCAJour : ligne.Valeur = resultats.SCALitre
                Case CodesIndicateursEconomiques.SCAAnimal, CodesIndicateursEconomiques.SCAAnimal2 : ligne.Valeur = resultats.SCAAnimal
                Case CodesIndicateursEconomiques.Duree : ligne.Valeur = resultats.DureeEngraissement
                Case CodesIndicateursEconomiques.GMQBandePredit : ligne.Valeur = resultats.GMQPredit
            End Select
        Next
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copie = DirectCast(Me.MemberwiseClone(), IndicateursEconomiquesDonneesViewModel)
        copie.ListeIndicateursEconomiques = CType(FunctionsApplication.CloneObjet(Me.ListeIndicateursEconomiques), IndicateursEconomiques)
        copie.ListeIndicateursEconomiquesPremierePhase = CType(FunctionsApplication.CloneObjet(Me.ListeIndicateursEconomiquesPremierePhase), IndicateursEconomiques)
        copie.ListeIndicateurEconomique = FunctionsApplication.CloneListe(Of CalculLigneIndicateurEconomique)(Me.ListeIndicateurEconomique)
        Return copie
    End Function
End Class
