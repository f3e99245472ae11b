' Gathers the inputs of an economic indicators computation as public fields: production, economic
' and breeding criteria, nutrients, supplies, needs, corrections, action flags, codes, milk and
' growth figures, and result lists. Each Set method fills one field, so callers can populate the
' object piece by piece in any order, and the fields can also be written directly. Only three
' setters do more than copy their argument: SetNutriments wraps the list in a new Nutriments,
' SetDispersionElevee converts an integer to a Boolean, and SetLaitUFL also derives
' ProductionPermise.
Imports LansaTro.Declarations
Imports LansaTro.WcfServiceIxnotecTest

Public Class dtoIndicateursEconomiques

#Region "Propriétés"
  ''' <summary>
  ''' No constructor is declared, so every reference field here starts as Nothing until its setter
  ''' or a direct write fills it.
  ''' </summary>
  Public criteresEnCours As CriteresProduction
  Public criteresEconomiquesEnCours As CriteresEconomiques
  Public criteresElevageEnCours As CriteresElevage
  Public nutrimentsEnCours As Nutriments
  Public apportsEnCours As ApportsCalcul
  Public besoinsEnCours As BesoinsCalcul
  Public correctionsEnCours As CorrectionsCalcul
  Public idealSystem As Boolean
  ''' <summary>
  ''' The five action flags default to False, and each has its own Set method that copies a Boolean.
  ''' </summary>
  Public actionProficell As Boolean = False
  Public actionExcelFlore As Boolean = False
  Public actionSandibpro As Boolean = False
  Public actionTwinboost As Boolean = False
  Public actionCarnelite As Boolean = False
  ''' <summary>
  ''' Codes start at 0; codeAtelier has no initializer but also defaults to 0.
  ''' </summary>
  Public codeProduction As Integer = 0
  Public codeRace As Integer = 0
  Public codeNiveau As Integer = 0
  Public codeAtelier As Integer
  Public RationBiPhase As Boolean
  Public ActionPlanRationnement As Boolean
  ''' <summary>
  ''' GMQBande is an Integer, unlike the Single GMQ fields below, and SetGMQBande takes an Integer
  ''' as well.
  ''' </summary>
  Public GMQBande As Integer
  Public PremierePhase As Boolean
  Public IsCriteresConduit As Boolean
  Public CoefficientHeterogenite As Single
  ''' <summary>
  ''' Filled by SetDispersionElevee from an integer rather than from a Boolean.
  ''' </summary>
  Public DispersionElevee As Boolean
  ''' <summary>
  ''' ProductionPermise is written only by SetLaitUFL, as the lowest of its three milk inputs;
  ''' writing LaitUFL directly leaves ProductionPermise unchanged.
  ''' </summary>
  Public LaitUFL, ProductionPermise As Single
  Public GMQPermise, GMQPermiseSansAction As Single
  Public GMQCarcasse, GMQAgneaux As Single
  ''' <summary>
  ''' Nullable so that it can hold no price at all; SetPrixLitre accepts Nothing too.
  ''' </summary>
  Public PrixLitre As Nullable(Of Single)
  Public ListeIndicateursEconomiquesPremierePhase As IndicateursEconomiques
  Public ListeProduitCumulee As List(Of ProduitCalcul)
  Public ListeNutrimentsEnCours As List(Of NutrimentsRationEnCours)
  Public listePeriodesEngraissement As PeriodeEngraissementViewModel
#End Region

#Region "Constructeur"
  ''' <summary>
  ''' This region holds setters only, no constructor. The list reference is stored as given, so
  ''' later changes the caller makes to that list show through this field.
  ''' </summary>
  Public Sub SetListeNutrimentsEnCours(listeNutrimentsEnCours As List(Of NutrimentsRationEnCours))
    Me.ListeNutrimentsEnCours = listeNutrimentsEnCours

  End Sub

  Public Sub SetListePeriodesEngraissement(listePeriodesEngraissement As PeriodeEngraissementViewModel)
    Me.listePeriodesEngraissement = listePeriodesEngraissement

  End Sub

  Public Sub SetListeProduitCumulee(listeProduitCumulee As List(Of ProduitCalcul))
    Me.ListeProduitCumulee = listeProduitCumulee

  End Sub

  Public Sub SetPrixLitre(prixLitre As Nullable(Of Single))
    Me.PrixLitre = prixLitre

  End Sub
  Public Sub SetListeIndicateursEconomiquesPremierePhase(listeIndicateursEconomiquesPremierePhase As IndicateursEconomiques)
    Me.ListeIndicateursEconomiquesPremierePhase = listeIndicateursEconomiquesPremierePhase

  End Sub
  Public Sub SetApports(apports As ApportsCalcul)
    Me.apportsEnCours = apports
  End Sub
  Public Sub SetBesoins(besoins As BesoinsCalcul)
    Me.besoinsEnCours = besoins
  End Sub
  ''' <summary>
  ''' Builds a new Nutriments from the given list on each call and replaces any previous object,
  ''' unlike the other setters, which store their argument as is.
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
  ''' CBool maps 0 to False and every other value to True, so 1 and -1 both give True.
  ''' </summary>
  Public Sub SetDispersionElevee(dispersionElevee As Integer)
    Me.DispersionElevee = CBool(dispersionElevee)
  End Sub

  Public Sub SetCoefficientHeterogenite(coefficientHeterogenite As Single)
    Me.CoefficientHeterogenite = coefficientHeterogenite
  End Sub

  Public Sub SetProduction(codeProduction As Integer)
    Me.codeProduction = codeProduction
  End Sub
  Public Sub SetAtelier(codeAtelier As Integer)
    Me.codeAtelier = codeAtelier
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
  ''' Parameter order is UFL, PDIN, PDIE. Callers passing PDIE second still get the same minimum but
  ''' lose the names' meaning.
  ''' </summary>
  Public Sub SetLaitUFL(laitUFL As Single, laitPDIN As Single, laitPDIE As Single)
    Me.LaitUFL = laitUFL
    ' ProductionPermise is the lowest of the three milk figures. For example, UFL 28, PDIN 30 and
    ' PDIE 25 give 25. LaitUFL keeps the UFL value unchanged.
    Me.ProductionPermise = Math.Min(Math.Min(laitUFL, laitPDIE), laitPDIN)
  End Sub

  ''' <summary>
  ''' SetGMQPermise and SetGMQPermiseSansAction fill separate fields; neither one is derived from
  ''' the other here.
  ''' </summary>
  Public Sub SetGMQPermise(gmqPermise As Single)
    Me.GMQPermise = gmqPermise
  End Sub


  Public Sub SetGMQPermiseSansAction(gmqPermiseSansAction As Single)
    Me.GMQPermiseSansAction = gmqPermiseSansAction
  End Sub

  Public Sub SetGMQCarcasse(gmqCarcasse As Single)
    Me.GMQCarcasse = gmqCarcasse
  End Sub

  Public Sub SetGMQAgneaux(gmqAgneaux As Single)
    Me.GMQAgneaux = gmqAgneaux
  End Sub
#End Region
End Class
