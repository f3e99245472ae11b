''' <summary>
''' Prepares the data behind a ration detail view. It uses the same steps as the grouped view:
''' clone, reorder, adjust fractions for workshop code 3, hide and blank, sort, and build the intake
''' table. It then adds an acid rationing table only for the VLDL, VLML and VLFL productions. That
''' table's visibility is stored next to it so the view can show or collapse it.
''' </summary>
Public Class DetailRationView
    Dim rationEnCours As Ration

#Region "Variables"
    Public Property nutrimentsSource As List(Of NutrimentCalcul)
    Public Property tableauAppBes As List(Of TableauApportsBesoins)
    Public Property tableauRationnementAcides As List(Of TableauApportsBesoins)
    Public Property tableauRationnementAcidesVisibility As Windows.Visibility
#End Region

#Region "Initialisations"
    Public Sub Init(ByVal page As CalculRation, ByVal ration As Ration)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        rationEnCours = ration
        Dim ListeNutrimentCalculEnCours As List(Of NutrimentCalcul) = CloneListe(Of NutrimentCalcul)(ration.EtapeEnCours.Donnees.ListeNutrimentsCompleteEtapeEnCours)

        For Each nutriment In ListeNutrimentCalculEnCours
            nutriment.Etat.Visible = Windows.Visibility.Visible
        Next

        rationEnCours.ChangerOrdreAffichageIdealSystem(ListeNutrimentCalculEnCours)
        Dim bouletfrais As Boolean? = rationEnCours.CodeAtelier = 3
        If bouletfrais Then
            'Ajustage nutriments fraction
            ListeNutrimentCalculEnCours = GestionDonnees.AjusteNutrimentsFractions(ListeNutrimentCalculEnCours)
        End If
        For Each nutriment In ListeNutrimentCalculEnCours
            If Not nutriment.NutrimentX.Affiche Then
                nutriment.Etat.Visible = Windows.Visibility.Collapsed
            End If
            If Not nutriment.Correct Then nutriment.ValeurAffichage = Nothing
        Next

        nutrimentsSource = ListeNutrimentCalculEnCours.OrderBy(Function(emp) emp.NutrimentX.Ordre_affichage).ToList()

        tableauAppBes = TableauApportsBesoins.GetTableauApportsBesoins(rationEnCours)

        Dim lstProductions As CodesProductions() = {CodesProductions.VLDL, CodesProductions.VLML, CodesProductions.VLFL}
        ' The production value is cast to CodesProductions and checked against the three allowed
        ' codes.
        If lstProductions.Contains(CType(rationEnCours.Code_production.Value, CodesProductions)) Then
            tableauRationnementAcidesVisibility = Windows.Visibility.Visible
            tableauRationnementAcides = TableauApportsBesoins.GetTableauRationnementAcides(rationEnCours)
        Else
            ' Here tableauRationnementAcides is not reassigned, so it keeps whatever it held
            ' before.
            tableauRationnementAcidesVisibility = Windows.Visibility.Collapsed
        End If
    End Sub
#End Region

End Class
