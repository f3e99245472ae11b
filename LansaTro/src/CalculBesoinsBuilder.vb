''' <summary>
''' Assembles one calculator through chained setters and then runs it. Each derived builder's
''' constructor creates a concrete calculator, and the Set and Action methods write straight into
''' its fields and return the builder. LancerCalcul calls the calculator's steps in a fixed order,
''' capping MSTI, UFL and MAT between them. The widening conversion hands the configured calculator
''' back to callers.
''' </summary>
Public Class CalculBesoinsBuilder

    ''' <summary>
    ''' This stays Nothing until a derived builder's constructor assigns it, and every setter
    ''' dereferences it.
    ''' </summary>
    Friend Property calculBesoins As CalculBesoins

    Public Function SetDonnees(donnees As DonneesCalcul) As CalculBesoinsBuilder
        calculBesoins.donneesEnCours = donnees
        ' When Apports.MSTI is non-zero, pConc is Apports.CC times 100 (CC 0.4 gives 40).
        ' Otherwise it is 100 minus RapportMSFIMSTI (a ratio of 60 gives 40), so SetCriteres must
        ' already have run. A later SetPConc overwrites the result.
        Dim ccMSTI As Single
        If Not calculBesoins.donneesEnCours.Apports.MSTI = 0 Then
            ccMSTI = calculBesoins.donneesEnCours.Apports.CC * 100
        Else
            ccMSTI = 100 - calculBesoins.criteresEnCours.RapportMSFIMSTI
        End If
        calculBesoins.pConc = ccMSTI
        Return Me
    End Function

    Public Function SetNutriments(nutriments As List(Of NutrimentCalcul)) As CalculBesoinsBuilder
        ' Wraps the list in a new Nutriments object. The action steps and CalculE read its MPR,
        ' GLUF and GlFlash values.
        calculBesoins.nutrimentsEnCours = New Nutriments(nutriments)
        Return Me
    End Function

    Public Function SetCriteres(listeCriteres As CriteresProduction) As CalculBesoinsBuilder
        calculBesoins.criteresEnCours = listeCriteres
        Return Me
    End Function

    Public Function SetCriteresEconomiques(listeCriteresEconomiques As CriteresEconomiques) As CalculBesoinsBuilder
        calculBesoins.criteresEconomiquesEnCours = listeCriteresEconomiques
        Return Me
    End Function

    Public Function SetCriteresElevage(listeCriteresElevage As CriteresElevage) As CalculBesoinsBuilder
        calculBesoins.criteresElevageEnCours = listeCriteresElevage
        Return Me
    End Function

    Public Function SetCorrections(corrections As CorrectionsCalcul) As CalculBesoinsBuilder
        calculBesoins.correctionsEnCours = corrections
        Return Me
    End Function

    Public Function SetRace(codeRace As Integer) As CalculBesoinsBuilder
        calculBesoins.codeRace = codeRace
        Return Me
    End Function

    Public Function SetPhase(codePhase As Integer) As CalculBesoinsBuilder
        calculBesoins.codePhase = codePhase
        Return Me
    End Function

    Public Function SetNiveau(codeNiveau As Integer) As CalculBesoinsBuilder
        calculBesoins.codeNiveau = codeNiveau
        Return Me
    End Function

    ''' <summary>
    ''' Replaces the default non-capping strategy. The cap itself is applied only inside
    ''' LancerCalcul or SetPlafonneMSTI.
    ''' </summary>
    Public Function PlafonneMSTI() As CalculBesoinsBuilder
        calculBesoins.plafonneMSTI = New MstiPlaffonable()
        Return Me
    End Function

    Public Function PlafonneMat() As CalculBesoinsBuilder
        calculBesoins.plafonneMat = New MatPlaffonable
        Return Me
    End Function

    Public Function PlafonneUfl() As CalculBesoinsBuilder
        calculBesoins.plafonneUfl = New UflPlaffonable
        Return Me
    End Function

    Public Function ActionProficell(action As Boolean) As CalculBesoinsBuilder
        calculBesoins.actionProficell = action
        Return Me
    End Function

    Public Function ActionExcelflore(action As Boolean) As CalculBesoinsBuilder
        calculBesoins.actionExcelFlore = action
        Return Me
    End Function

    Public Function ActionSandibpro(action As Boolean) As CalculBesoinsBuilder
        calculBesoins.actionSandibpro = action
        Return Me
    End Function

    Public Function ActionTwinboost(action As Boolean) As CalculBesoinsBuilder
        calculBesoins.actionTwinboost = action
        Return Me
    End Function

    Public Function ActionCarnelite(action As Boolean) As CalculBesoinsBuilder
        calculBesoins.actionCarnelite = action
        Return Me
    End Function

    Public Function SetIdealSystem(ideal As Boolean) As CalculBesoinsBuilder
        calculBesoins.idealSystem = ideal
        Return Me
    End Function

    Public Function SetIsCriteresConduit(criteresConduit As Boolean) As CalculBesoinsBuilder
        calculBesoins.IsCriteresConduit = criteresConduit
        Return Me
    End Function
    Public Function SetRationBiPhase(RationBiPhase As Boolean) As CalculBesoinsBuilder
        calculBesoins.RationBiPhase = RationBiPhase
        Return Me
    End Function
    Public Function SetGMQBande(gmqBande As Integer) As CalculBesoinsBuilder
        calculBesoins.GMQBande = gmqBande
        Return Me
    End Function
    Public Function SetActionPlanRationnement(ActionPlanRationnement As Boolean) As CalculBesoinsBuilder
        calculBesoins.ActionPlanRationnement = ActionPlanRationnement
        Return Me
    End Function
    Public Function SetPremierePhase(PremierePhase As Boolean) As CalculBesoinsBuilder
        calculBesoins.PremierePhase = PremierePhase
        Return Me
    End Function
    Public Function SetPConc(pConc As Single) As CalculBesoinsBuilder
        calculBesoins.pConc = pConc
        Return Me
    End Function

    ''' <summary>
    ''' Lets a configured builder be assigned directly to a CalculBesoins variable, and returns the
    ''' same calculator instance the builder holds.
    ''' </summary>
    Public Shared Widening Operator CType(source As CalculBesoinsBuilder) As CalculBesoins
        Return source.calculBesoins
    End Operator

    Public Sub LancerCalcul()
        ' Init computes carP and carCa from donneesEnCours, so SetDonnees must have run. MSTI
        ' comes first because the JBBR CalculE may rewrite criteresEnCours.GMQ and PV, which later
        ' steps read.
        calculBesoins.Init()
        calculBesoins.CalculeMSTI()

        calculBesoins.AppliqueBeta()

        calculBesoins.donneesEnCours.Besoins.MSTI = calculBesoins.plafonneMSTI.Plafonne(calculBesoins.donneesEnCours.Besoins.MSTI)

        ' MSTIAvantCorrection always records the capped value. MSTIApresCorrectionCS is refreshed
        ' only outside an adjustment pass, so during one it keeps the earlier value that the
        ' CristalSystem P and Ca formulas read.
        calculBesoins.donneesEnCours.Besoins.MSTIAvantCorrection = calculBesoins.donneesEnCours.Besoins.MSTI
        If (Not calculBesoins.donneesEnCours.ApresAjustement) Then
            calculBesoins.donneesEnCours.Besoins.MSTIApresCorrectionCS = calculBesoins.donneesEnCours.Besoins.MSTI
        End If
        calculBesoins.CalculeUFL()
        ' These adjustments run in this order on the freshly computed UFL. Some
        ' AppliquerActionProficell versions scale MSTI instead, after MSTI has already been
        ' capped.
        calculBesoins.AppliquerActionProficell()
        calculBesoins.AppliquerActionExcelflore()
        calculBesoins.CorrigerUFLparGMQ()
        calculBesoins.AppliquerActionSandibpro()
        calculBesoins.AppliquerActionTwinboost()

        ' UFL is capped before CalculeMAT, because the JBBR family derives PMS from UFL there.
        calculBesoins.donneesEnCours.Besoins.UFL = calculBesoins.plafonneUfl.Plafonne(calculBesoins.donneesEnCours.Besoins.UFL)
        calculBesoins.CalculeMAT()

        ' CalculeMAEff follows the MAT cap, since the base version takes 65% of the capped MAT.
        calculBesoins.donneesEnCours.Besoins.SystemeProteique.MAT = calculBesoins.plafonneMat.Plafonne(calculBesoins.donneesEnCours.Besoins.SystemeProteique.MAT)

        calculBesoins.CalculeMAEff()
        calculBesoins.CalculeP()
        calculBesoins.CalculeCa()
        calculBesoins.CalculeLysdi()
        calculBesoins.CalculeMedti()
    End Sub

    Public Sub SetPlafonneMSTI()
        ' Re-applies the MSTI strategy to the current value, outside the LancerCalcul sequence.
        calculBesoins.donneesEnCours.Besoins.MSTI = calculBesoins.plafonneMSTI.Plafonne(calculBesoins.donneesEnCours.Besoins.MSTI)
    End Sub

End Class


''' <summary>
''' Each derived builder only chooses which concrete calculator the shared setters and LancerCalcul
''' act on.
''' </summary>
Public Class CalculBesoinsVLTarieDebutBuilder
    Inherits CalculBesoinsBuilder

    Public Sub New()
        MyBase.calculBesoins = New CalculeBesoinsVLTarieDebut()
    End Sub

End Class

Public Class CalculBesoinsVLTarieVelageBuilder
    Inherits CalculBesoinsBuilder

    Public Sub New()
        MyBase.calculBesoins = New CalculeBesoinsVLTarieVelage()
    End Sub

End Class

Public Class CalculBesoinsVLDLBuilder
    Inherits CalculBesoinsBuilder

    Public Sub New()
        MyBase.calculBesoins = New CalculeBesoinsVLDL()
    End Sub

End Class
