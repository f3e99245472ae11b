''' <summary>
''' The data of one calculation step (or one supplementation level): the products given and
''' cumulated, the step's nutrients, the computed intakes and requirements, and the indicator,
''' economic-indicator and equation-variable view models worked out from them.
''' </summary>
Public Class DonneesCalcul
    Implements ICloneable

    Public Property ListeProduitCalcul As New List(Of ProduitCalcul)
    Public Property ListeProduitCumulee As New List(Of ProduitCalcul)
    Public Property ListeNutrimentsEtapeEnCours As New List(Of NutrimentCalcul)
    Public Property ListeNutrimentsCompleteEtapeEnCours As New List(Of NutrimentCalcul)
    Public Property Apports As New ApportsCalcul
    Public Property Besoins As New BesoinsCalcul
    ''' <summary>True once the requirements have been adjusted (CorrigerBesoins), so the stored MSTI is kept.</summary>
    Public Property ApresAjustement As Boolean
    Public Property IndicateurDonneesViewModel As New IndicateursDonneesViewModel
    Public Property IndicateursEconomiquesDonneesViewModel As New IndicateursEconomiquesDonneesViewModel
    Public Property VariableEquationViewModel As New VariableEquationViewModel

    ''' <summary>
    ''' The lists, intakes, requirements and view models are copied, so changing the copy leaves
    ''' this step as it was.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copie = DirectCast(Me.MemberwiseClone(), DonneesCalcul)
        copie.ListeProduitCalcul = FunctionsApplication.CloneListe(Of ProduitCalcul)(Me.ListeProduitCalcul)
        copie.ListeProduitCumulee = FunctionsApplication.CloneListe(Of ProduitCalcul)(Me.ListeProduitCumulee)
        copie.ListeNutrimentsEtapeEnCours = FunctionsApplication.CloneListe(Of NutrimentCalcul)(Me.ListeNutrimentsEtapeEnCours)
        copie.ListeNutrimentsCompleteEtapeEnCours = FunctionsApplication.CloneListe(Of NutrimentCalcul)(Me.ListeNutrimentsCompleteEtapeEnCours)
        copie.Apports = CType(FunctionsApplication.CloneObjet(Me.Apports), ApportsCalcul)
        copie.Besoins = CType(FunctionsApplication.CloneObjet(Me.Besoins), BesoinsCalcul)
        copie.IndicateurDonneesViewModel = CType(FunctionsApplication.CloneObjet(Me.IndicateurDonneesViewModel), IndicateursDonneesViewModel)
        copie.IndicateursEconomiquesDonneesViewModel = CType(FunctionsApplication.CloneObjet(Me.IndicateursEconomiquesDonneesViewModel), IndicateursEconomiquesDonneesViewModel)
        copie.VariableEquationViewModel = CType(FunctionsApplication.CloneObjet(Me.VariableEquationViewModel), VariableEquationViewModel)
        Return copie
    End Function
End Class
