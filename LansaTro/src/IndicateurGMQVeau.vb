''' <summary>
''' Estimates calf GMQ from the apports UFL left after a part tied to PV and the input GMQ, scaled
''' by calf weight and then by a nonzero herd effect.
''' </summary>
Public Class IndicateurGMQVeau
    Inherits CalculeIndicateur
    Private _gmqVeau As Single
    Public Property GMQVeau() As Single
        Get
            Return _gmqVeau
        End Get
        Set(ByVal value As Single)
            _gmqVeau = value
        End Set
    End Property

    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim ET As Single = dtoIndicateurs.criteresElevageEnCours.EffetTroupeau
        Dim PC As Single = dtoIndicateurs.criteresEnCours.PV
        Dim poidsActuel As Single = dtoIndicateurs.criteresEnCours.PoidsVeau
        Dim GMQVeauEntree As Single = dtoIndicateurs.criteresEnCours.GMQ
        Dim GMQVeauSortie As Single
        Dim UFLBilanEntreeVeau As Single = dtoIndicateurs.apportsEnCours.UFL

        If Not poidsActuel = 0 Then
            ' Example: UFL 10, PV 500, GMQ 1000 and weight 100 give (10 − 4 − 4.5) / 0.45 × 10000
            ' / 100 ≈ 333. A zero weight leaves the result at 0, and negatives are clamped to 0.
            GMQVeauSortie = ((UFLBilanEntreeVeau - (PC / 100 * 0.8 + GMQVeauEntree / 1000 * 4.5)) / 0.45) * 100 * 100 / poidsActuel
            If GMQVeauSortie < 0 Then GMQVeauSortie = 0
        End If

        If Not ET = 0 Then
            GMQVeau = GMQVeauSortie * ET
        Else
            GMQVeau = GMQVeauSortie
        End If

    End Sub
End Class
