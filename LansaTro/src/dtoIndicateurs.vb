''' <summary>
''' Carries everything an indicator's Calculer reads: criteria, nutrients, apports, besoins,
''' corrections, product and nutrient lists, codes and action flags. Callers fill it through the Set
''' methods, which mostly store the argument as given; SetNutriments wraps its list in a new
''' Nutriments and SetLaitUFL also derives ProductionPermise. Fields must be set before an indicator
''' that reads them runs, since the indicators read members of these objects directly.
''' </summary>
Public Class dtoIndicateurs
    Public criteresEnCours As CriteresProduction
    Public criteresEconomiquesEnCours As CriteresEconomiques
    Public criteresElevageEnCours As CriteresElevage
    Public nutrimentsEnCours As Nutriments
    Public donneesEnCours As DonneesCalcul
    ''' <summary>
    ''' An MSTI of 0 here makes the water and ECMMSI indicators skip their divisions.
    ''' </summary>
    Public apportsEnCours As ApportsCalcul
    Public besoinsEnCours As BesoinsCalcul
    ''' <summary>
    ''' Its SystemeProteique picks MAEff or MAT in the lamb indicator.
    ''' </summary>
    Public correctionsEnCours As CorrectionsCalcul
    ''' <summary>
    ''' Chooses LaitUFL over ProductionPermise as the milk figure in the water indicator.
    ''' </summary>
    Public idealSystem As Boolean
    Public actionProficell As Boolean = False
    Public actionExcelFlore As Boolean = False
    Public actionSandibpro As Boolean = False
    Public actionTwinboost As Boolean = False
    Public actionCarnelite As Boolean = False
    Public ActionValoproFib As Boolean = False
    ''' <summary>
    ''' Drives the Select Case branches in the indicators; the default 0 matches none of their Case
    ''' lists.
    ''' </summary>
    Public codeProduction As Integer = 0
    ''' <summary>
    ''' Compared with the Declarations race codes in the CO2 indicator for production codes 20 and
    ''' 52.
    ''' </summary>
    Public codeRace As Integer = 0
    Public codeNiveau As Integer = 0
    Public RationBiPhase As Boolean
    Public ActionPlanRationnement As Boolean
    ''' <summary>
    ''' Kept apart from GMQPermise, which is the value the CO2 indicator divides by.
    ''' </summary>
    Public GMQBande As Integer
    Public PremierePhase As Boolean
    Public Sub SetListeNutrimentsRationEnCours(listeNutrimentsRationEnCours As List(Of NutrimentsRationEnCours))
        Me.ListeNutrimentsRationEnCours = listeNutrimentsRationEnCours
    End Sub
    Public Sub SetListeNutrimentsEtapeEnCours(listeNutrimentsEtapeEnCours As List(Of NutrimentCalcul))
        Me.ListeNutrimentsEtapeEnCours = listeNutrimentsEtapeEnCours
    End Sub
    Public Sub SetListeNutrimentsCompleteEtapeEnCours(listeNutrimentsCompleteEtapeEnCours As List(Of NutrimentCalcul))
        Me.ListeNutrimentsCompleteEtapeEnCours = listeNutrimentsCompleteEtapeEnCours
    End Sub
    ''' <summary>
    ''' Stores the caller's list itself, so later changes to it are seen by the indicators.
    ''' </summary>
    Public Sub SetListeProduitCumulee(listeProduitCumulee As List(Of ProduitCalcul))
        Me.ListeProduitCumulee = listeProduitCumulee
    End Sub
    Public Sub SetApports(apports As ApportsCalcul)
        Me.apportsEnCours = apports
    End Sub
    Public Sub SetBesoins(besoins As BesoinsCalcul)
        Me.besoinsEnCours = besoins
    End Sub
    Public Sub SetDonnees(donnees As DonneesCalcul)
        Me.donneesEnCours = donnees
    End Sub
    ''' <summary>
    ''' Each call builds a new Nutriments from the list; the Balance indicator reads its Lysdi and
    ''' Medti.
    ''' </summary>
    Public Sub SetNutriments(nutriments As List(Of NutrimentCalcul))
        Me.nutrimentsEnCours = New Nutriments(nutriments)
    End Sub
    Public Sub SetCriteres(listeCriteres As CriteresProduction)
        Me.criteresEnCours = listeCriteres
    End Sub
    Public Sub SetCriteresEconomiques(listeCriteresEconomiques As CriteresEconomiques)
        Me.criteresEconomiquesEnCours = listeCriteresEconomiques
    End Sub
    Public Sub SetCriteresElevage(listeCriteresElevage As CriteresElevage)
        Me.criteresElevageEnCours = listeCriteresElevage
    End Sub
    Public Sub SetCorrections(corrections As CorrectionsCalcul)
        Me.correctionsEnCours = corrections
    End Sub
    ''' <summary>
    ''' The Integer is converted to the Boolean field: 0 gives False, any other value True.
    ''' </summary>
    Public Sub SetDispersionElevee(dispersionElevee As Integer)
        Me.DispersionElevee = dispersionElevee
    End Sub
    Public Sub SetCoefficientHeterogenite(coefficientHeterogenite As Single)
        Me.CoefficientHeterogenite = coefficientHeterogenite
    End Sub
    Public Sub SetProduction(codeProduction As Integer)
        Me.codeProduction = codeProduction
    End Sub
    Public Sub SetRace(codeRace As Integer)
        Me.codeRace = codeRace
    End Sub
    Public Sub SetNiveau(codeNiveau As Integer)
        Me.codeNiveau = codeNiveau
    End Sub
    Public Sub SetActionProficell(action As Boolean)
        Me.actionProficell = action
    End Sub
    Public Sub SetActionExcelflore(action As Boolean)
        Me.actionExcelFlore = action
    End Sub
    Public Sub SetActionSandibpro(action As Boolean)
        Me.actionSandibpro = action
    End Sub
    Public Sub SetActionCarnelite(action As Boolean)
        Me.actionCarnelite = action
    End Sub
    Public Sub SetActionTwinboost(action As Boolean)
        Me.actionTwinboost = action
    End Sub
    Public Sub SetIdealSystem(ideal As Boolean)
        Me.idealSystem = ideal
    End Sub
    Public Sub SetIsCriteresConduit(criteresConduit As Boolean)
        Me.IsCriteresConduit = criteresConduit
    End Sub
    Public Sub SetRationBiPhase(RationBiPhase As Boolean)
        Me.RationBiPhase = RationBiPhase
    End Sub
    Public Sub SetGMQBande(gmqBande As Integer)
        Me.GMQBande = gmqBande
    End Sub
    Public Sub SetActionPlanRationnement(ActionPlanRationnement As Boolean)
        Me.ActionPlanRationnement = ActionPlanRationnement
    End Sub
    Public Sub SetPremierePhase(PremierePhase As Boolean)
        Me.PremierePhase = PremierePhase
    End Sub
    ''' <summary>
    ''' LaitUFL feeds the CO2, ECMMSI and water indicators; the water indicator uses
    ''' ProductionPermise instead when idealSystem is False.
    ''' </summary>
    Public Sub SetLaitUFL(laitUFL As Single, laitPDIN As Single, laitPDIE As Single)
        Me.LaitUFL = laitUFL
        ' LaitUFL keeps the energy-allowed milk alone. ProductionPermise keeps the lowest of the
        ' energy, PDIE and PDIN figures. Example: 28, 30 and 26 give 26.
        Me.ProductionPermise = Math.Min(Math.Min(laitUFL, laitPDIE), laitPDIN)
    End Sub
    ''' <summary>
    ''' A zero here makes the CO2 indicator leave CO2 at 0 for production codes 20 and 52.
    ''' </summary>
    Public Sub SetGMQPermise(gmqPermise As Single)
        Me.GMQPermise = gmqPermise
    End Sub
    Public IsCriteresConduit As Boolean
    Public CoefficientHeterogenite As Single
    Public DispersionElevee As Boolean
    Public LaitUFL As Single
    Public ProductionPermise As Single
    Public GMQPermise As Single
    ''' <summary>
    ''' Iterated by the water and CO2 indicators, which read each Quantite_MB and Quantite_MS
    ''' through Val.
    ''' </summary>
    Public ListeProduitCumulee As List(Of ProduitCalcul)
    Public ListeNutrimentsCompleteEtapeEnCours As List(Of NutrimentCalcul)
    Public ListeNutrimentsEtapeEnCours As List(Of NutrimentCalcul)
    ''' <summary>
    ''' At most one row per product with nutrient code 60 may exist, since the CO2 indicator reads
    ''' it with SingleOrDefault.
    ''' </summary>
    Public ListeNutrimentsRationEnCours As List(Of NutrimentsRationEnCours)
    Public ListeNutriments As List(Of NutrimentProduit)
    Public codeAtelier As Integer
    ''' <summary>The first phase's economic indicators and fattening criteria, for the second phase of a two-phase ration.</summary>
    Public ListeIndicateursEconomiquesPremierePhase As IndicateursEconomiques
    Public CriteresEngraissementPremierePhase As PeriodeEngraissementViewModel

End Class
