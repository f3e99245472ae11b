''' <summary>
''' Prepares the data behind a ration detail view whose nutrients are split into six groups. Init
''' clones the current step's complete nutrient list and lets the ration reorder it. For workshop
''' code 3 it adjusts fractions, hides nutrients not flagged for display and blanks the values of
''' incorrect ones. It then sorts the list into nutrimentsSource and builds the intake and
''' requirement table. GetListeNutriments then fills one list per block code 2 to 7, each paired
''' with a matching codes property. The group lists hold the same NutrimentCalcul objects as
''' nutrimentsSource, so Init must run before any property is read.
''' </summary>
Public Class DetailRationIcownicView
    Dim rationEnCours As Ration

#Region "Variables"
    Public Property nutrimentsSource As List(Of NutrimentCalcul)
    Public Property tableauAppBes As List(Of TableauApportsBesoins)

    Public Property nutrimentsGeneral As List(Of NutrimentCalcul)
    Public Property nutrimentsProteine As List(Of NutrimentCalcul)
    Public Property nutrimentsGlucides As List(Of NutrimentCalcul)
    Public Property nutrimentsFibre As List(Of NutrimentCalcul)
    Public Property nutrimentsMatiereGrasse As List(Of NutrimentCalcul)
    Public Property nutrimentsMineraux As List(Of NutrimentCalcul)

    Public Property codesGeneral As Integer
    Public Property codesProteine As Integer
    Public Property codesGlucides As Integer
    Public Property codesFibre As Integer
    Public Property codesMatiereGrasse As Integer
    Public Property codesMineraux As Integer
#End Region

#Region "Initialisations"
    Public Sub Init(ByVal page As CalculRation, ByVal ration As Ration)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        rationEnCours = ration
        Dim ListeNutrimentCalculEnCours As List(Of NutrimentCalcul) = CloneListe(Of NutrimentCalcul)(ration.EtapeEnCours.Donnees.ListeNutrimentsCompleteEtapeEnCours)

        For Each nutriment In ListeNutrimentCalculEnCours
            ' Every nutrient starts visible so that only the Affiche check below decides what is
            ' collapsed.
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
            ' An incorrect nutrient keeps its row but shows no value.
            If Not nutriment.Correct Then nutriment.ValeurAffichage = Nothing
        Next

        ' OrderBy is stable, so nutrients with equal Ordre_affichage keep the order left by
        ' ChangerOrdreAffichageIdealSystem.
        nutrimentsSource = ListeNutrimentCalculEnCours.OrderBy(Function(emp) emp.NutrimentX.Ordre_affichage).ToList()

        tableauAppBes = TableauApportsBesoins.GetTableauApportsBesoins(rationEnCours)

        'Pour Tableau IS :
        '2	Energie
        '3	Protéines
        '4	Glucides
        '5	Fibres
        '6	Matières-grasses
        '7	Minéraux

        nutrimentsGeneral = GetListeNutriments(nutrimentsSource, 2)

        nutrimentsProteine = GetListeNutriments(nutrimentsSource, 3)
        nutrimentsGlucides = GetListeNutriments(nutrimentsSource, 4)
        nutrimentsFibre = GetListeNutriments(nutrimentsSource, 5)
        nutrimentsMatiereGrasse = GetListeNutriments(nutrimentsSource, 6)
        nutrimentsMineraux = GetListeNutriments(nutrimentsSource, 7)

        ' These codes repeat the block numbers passed above, so each list stays paired with its
        ' own code.
        codesGeneral = 2
        codesProteine = 3
        codesGlucides = 4
        codesFibre = 5
        codesMatiereGrasse = 6
        codesMineraux = 7

    End Sub
#End Region

#Region "GetListes"
    ''' <summary>
    ''' Returns the nutrients of one block in the order the repository lists their codes, not in
    ''' display order. A code with no match in the source is skipped. SingleOrDefault throws if the
    ''' source holds two entries with the same code.
    ''' </summary>
    Private Function GetListeNutriments(ByVal nutrimentsSource As List(Of NutrimentCalcul), codePave As Integer)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim listeNutriments As List(Of Integer) = PaveNutrimentRepository.GetListeElements(codePave)
        Dim listeNutrimentCalcul As New List(Of NutrimentCalcul)
        For Each nut As Integer In listeNutriments
            Dim aj As NutrimentCalcul = nutrimentsSource.Where(Function(source) source.Code_nutriment = nut).Select(Function(source) source).SingleOrDefault
            If Not IsNothing(aj) Then
                ' Because the object is shared with nutrimentsSource, a nutrient collapsed in Init
                ' shows as visible again there once it belongs to a block.
                aj.Etat.Visible = Windows.Visibility.Visible
                listeNutrimentCalcul.Add(aj)
            End If
        Next
        GetListeNutriments = listeNutrimentCalcul
    End Function
#End Region

End Class
