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

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copie = DirectCast(Me.MemberwiseClone(), IndicateursEconomiquesDonneesViewModel)
        copie.ListeIndicateursEconomiques = CType(FunctionsApplication.CloneObjet(Me.ListeIndicateursEconomiques), IndicateursEconomiques)
        copie.ListeIndicateursEconomiquesPremierePhase = CType(FunctionsApplication.CloneObjet(Me.ListeIndicateursEconomiquesPremierePhase), IndicateursEconomiques)
        copie.ListeIndicateurEconomique = FunctionsApplication.CloneListe(Of CalculLigneIndicateurEconomique)(Me.ListeIndicateurEconomique)
        Return copie
    End Function
End Class
