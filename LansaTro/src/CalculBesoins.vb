''' <summary>
''' Base class for the needs calculators. It holds the criteria, nutrient and data objects that a
''' builder injects, the per-run flags and the three capping strategies. Subclasses supply the MSTI,
''' UFL, MAT, P and Ca formulas. Every step writes into donneesEnCours.Besoins, so later steps read
''' what earlier ones stored, and the builder's LancerCalcul fixes that order. Init must run first,
''' because the CristalSystem paths of CalculeP and CalculeCa divide by carP and carCa.
''' </summary>
Public MustInherit Class CalculBesoins

    Friend criteresEnCours As CriteresProduction
    Friend criteresEconomiquesEnCours As CriteresEconomiques
    Friend criteresElevageEnCours As CriteresElevage
    Friend nutrimentsEnCours As Nutriments
    Friend donneesEnCours As DonneesCalcul
    Friend correctionsEnCours As CorrectionsCalcul
    ''' <summary>
    ''' Init fills this through Ration.RenvoieCarPCa with code 31, and carCa with code 33. Both stay
    ''' zero until Init runs.
    ''' </summary>
    Friend carP As Single
    Friend carCa As Single
    Friend idealSystem As Boolean

    ''' <summary>
    ''' These default strategies leave values unchanged. The builder's Plafonne methods swap in the
    ''' cappable versions before LancerCalcul applies them.
    ''' </summary>
    Friend plafonneMSTI As IMstiPlafonne = New MstiNonPlaffonable
    Friend plafonneMat As IMatPlafonne = New MatNonPlaffonable
    Friend plafonneUfl As IUflPlafonne = New UflNonPlaffonable

    Friend actionProficell As Boolean = False
    Friend actionExcelFlore As Boolean = False
    Friend actionSandibpro As Boolean = False
    Friend actionTwinboost As Boolean = False
    Friend actionCarnelite As Boolean = False
    Friend codeRace As Integer = 0
    Friend codePhase As Integer = 0
    Friend codeNiveau As Integer = 0
    Friend RationBiPhase As Boolean
    Friend ActionPlanRationnement As Boolean
    Friend GMQBande As Integer
    Friend PremierePhase As Boolean
    ''' <summary>
    ''' Set by the builder's SetDonnees or SetPConc. The JBBR family reads it in CalculE to choose
    ''' e3 and e4.
    ''' </summary>
    Friend pConc As Single
    Friend IsCriteresConduit As Boolean

    Public MustOverride Sub CalculeMSTI()
    Public MustOverride Sub CalculeUFL()
    Public MustOverride Sub CalculeMAT()
    Public MustOverride Sub CalculeP()
    Public MustOverride Sub CalculeCa()

    Public Sub Init()
        CalculCar()
    End Sub
    Public Overridable Sub CalculeMAEff()

        ' MAEff is 65% of MAT, which LancerCalcul has already capped; for example, MAT 1000 gives
        ' 650. The same value goes into MAEff67 and MAEffFixe.
        donneesEnCours.Besoins.SystemeProteique.MAEff = CSng(0.65 * donneesEnCours.Besoins.SystemeProteique.MAT)
        donneesEnCours.Besoins.SystemeProteique.MAEff67 = donneesEnCours.Besoins.SystemeProteique.MAEff
        donneesEnCours.Besoins.SystemeProteique.MAEffFixe = donneesEnCours.Besoins.SystemeProteique.MAEff

    End Sub

    Public Overridable Sub AppliqueBeta()
    End Sub
    Public Overridable Sub AppliquerActionProficell()
        If (actionProficell) Then
            ' This runs after LancerCalcul has capped MSTI and stored MSTIAvantCorrection, so
            ' neither of those includes the 4% increase.
            donneesEnCours.Besoins.MSTI = CSng(donneesEnCours.Besoins.MSTI * 1.04)
        End If
    End Sub
    Public Overridable Sub AppliquerActionExcelflore()
        If (actionExcelFlore) Then
            donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL - 0.45
        End If
    End Sub
    Public Overridable Sub AppliquerActionSandibpro()
        If (actionSandibpro) Then
            donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL - 0.45
        End If
    End Sub
    Public Overridable Sub CalculeLysdi()
        donneesEnCours.Besoins.Lysdi = 0
    End Sub
    Public Overridable Sub CalculeMedti()
        donneesEnCours.Besoins.Metdi = 0
    End Sub

    Public Overridable Sub AppliquerActionTwinboost()

        If actionTwinboost Then
            ' The 0.45 reduction needs both the flag and nutrimentsEnCours.MPR of at least 100.
            If nutrimentsEnCours.MPR >= 100 Then
                donneesEnCours.Besoins.UFL = donneesEnCours.Besoins.UFL - 0.45
            End If
        End If

    End Sub

    Friend Function CalculBeta2() As Single

        ' A zero PctPrimip would divide by zero, so the result falls back to 1. Example with
        ' PctPrimip 25 and AgeVel1 24: 12/0.25 + 24 = 72, and exp(-5.76) ≈ 0.0032, so the result
        ' is about -0.1 + 1.1 × 0.9968 ≈ 0.996.
        If criteresEnCours.PctPrimip <> 0 Then
            CalculBeta2 = CSng(-0.1 + 1.1 * (1 - Math.Exp(-0.08 * (1 / (criteresEnCours.PctPrimip / 100) * 12 + criteresEnCours.AgeVel1))))
        Else
            CalculBeta2 = 1
        End If

    End Function
    Private Sub CalculCar()
        carP = Ration.RenvoieCarPCa(31, donneesEnCours)
        carCa = Ration.RenvoieCarPCa(33, donneesEnCours)
    End Sub
    Friend Overridable Sub CorrigerUFLparGMQ()
    End Sub
End Class
