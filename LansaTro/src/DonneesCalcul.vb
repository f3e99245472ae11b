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
    ''' Each variable (a property of VariablesCalcul, named after a VARIABLE_EQUATION row) takes the
    ''' value of the first source holding a property of that name.
    ''' </summary>
    Private Shared Function Variables(ParamArray sources() As Object) As VariablesCalcul
        Dim v As New VariablesCalcul
        For Each p In GetType(VariablesCalcul).GetProperties().Where(Function(x) x.CanWrite)
            Dim nom = p.Name
            Dim source = sources.FirstOrDefault(Function(s) Not IsNothing(s) AndAlso Not IsNothing(s.GetType().GetProperty(nom)))
            If Not IsNothing(source) Then p.SetValue(v, CTypeDynamic(source.GetType().GetProperty(nom).GetValue(source, Nothing), p.PropertyType), Nothing)
        Next
        Return v
    End Function

    ''' <summary>The variables of the phosphorus and calcium requirement equations, each with its CAR (Ration.RenvoieCarPCa).</summary>
    Public Sub RemplitListeVariablesEquation(corrections As CorrectionsCalcul, criteres As CriteresProduction, niveau As Single, codeProduction As Integer?, carP As Single, carCa As Single, codePhase As Integer)
        Dim contexte = New With {.Niveau = niveau, .Code_production = codeProduction, .Code_phase = codePhase}
        Me.VariableEquationViewModel.ListeVariablesP = Variables(New With {.CAR = carP}, contexte, Apports, Besoins, criteres, corrections)
        Me.VariableEquationViewModel.ListeVariablesCa = Variables(New With {.CAR = carCa}, contexte, Apports, Besoins, criteres, corrections)
    End Sub

    ''' <summary>The variables of the indicator limit equations (Min to Max3).</summary>
    Public Sub RemplirVariableEquationIndicateurs(corrections As CorrectionsCalcul, criteres As CriteresProduction)
        Me.VariableEquationViewModel.ListeVariablesIndicateurs = Variables(Apports, Besoins, criteres, corrections)
    End Sub

    ''' <summary>The variables of a nutrient's Cristal System curve; P and Ca (pCa) also get their CAR.</summary>
    Public Sub RemplitVariablesEquationCristal(nutriment As NutrimentCalcul, ration As Ration, pCa As Boolean)
        Dim car As Single = If(pCa, Ration.RenvoieCarPCa(nutriment.Code_nutriment, Me), 0)
        Me.VariableEquationViewModel.ListeVariablesNutrimentCristal = Variables(New With {.CAR = car}, nutriment, Apports, Besoins, ration.CriteresViewModel.criteresProduction, ration.CorrectionViewModel.CorrectionsCalcul)
    End Sub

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
