' Holds the display state for a CO2 indicator. Rafraichit reads the computed CO2 value, compares
' it with the Max and Max2 thresholds of a looked-up production indicator, and sets the visibility
' flags and an arrow level.
Imports System.Windows
Public Class CO2View
    Public Property AfficheCO2 As Visibility
    Public Property ValeurCO2 As Single
    Public Property Valeur As Single
    Public Property TopArrow As Single
    Public Property AfficheValeur As Visibility = Visibility.Collapsed

    Public Function Rafraichit(RationEnCours As Ration, Optional donneesEnCours As DonneesCalcul = Nothing) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' When no data is passed, the current step's data of the ration is used.
        If IsNothing(donneesEnCours) Then donneesEnCours = RationEnCours.EtapeEnCours.Donnees
        Dim ProdSuivante As IndicateurProduction = IndicateurProductionRepository.GetElement(RationEnCours.Code_production.Value, RationEnCours.Code_race.Value, 34, 0, -1)
        If IsNothing(ProdSuivante) Then
            AfficheCO2 = Visibility.Collapsed
            Return False
        Else
            ValeurCO2 = Math.Round(donneesEnCours.IndicateurDonneesViewModel.ListeIndicateursCalcul.CO2, 3)
            Valeur = Math.Round(donneesEnCours.IndicateurDonneesViewModel.ListeIndicateursCalcul.CO2, 3)
            ' Max is tested before Max2, so a value above both gives 2. For example, with Max 5
            ' and Max2 3, a CO2 of 4 gives 1 and 2.5 gives 0.
            If ValeurCO2 > ProdSuivante.Max Then
                TopArrow = 2
            ElseIf ValeurCO2 > ProdSuivante.Max2 Then
                TopArrow = 1
            Else
                TopArrow = 0
            End If
            ' Only administrators get the numeric value made visible.
            If Declarations.ADMINISTRATEUR Then AfficheValeur = Visibility.Visible
            ' The return value tells whether the indicator is shown. A failed lookup, or a rounded
            ' CO2 of zero or less, hides it and returns False.
            If ValeurCO2 > 0 Then
                AfficheCO2 = Visibility.Visible
                Return True
            Else
                AfficheCO2 = Visibility.Collapsed
                Return False
            End If
        End If
    End Function
End Class
