' Combines the greenhouse-gas indicators of a ration fed over two successive weight phases. A
' calculator is built for each phase: phase1 from the first-phase data and phase2 from the
' ration's own data. Enteric methane is the average of the two phases' impacts, each weighted by
' the live-weight span it covers. The ration impact is taken from phase2 alone. When either
' phase's data is missing, the methane results are 0. Borne holds an optional start and end value.
Namespace Rations.Indicateurs.Model

    Public Class Borne

        Public Property Debut() As Nullable(Of Decimal)
        Public Property Fin() As Nullable(Of Decimal)

    End Class

    Public Class IndicateurCO2BEBiPhase
        Inherits IndicateurCO2Production
        Implements IIndicateurCO2

        Public Overrides Property ImpactConcentresRation() As Double Implements IIndicateurCO2.ImpactConcentresRation
        Public Overrides Property ImpactRation() As Double Implements IIndicateurCO2.ImpactRation

        Friend Overrides ReadOnly Property DtoCO2() As dtoIndicateurs
            Get
                Return _DtoCO2
            End Get
        End Property
        Friend ReadOnly Property DtoPremierePhase() As dtoIndicateurs
            Get
                Return _DtoPremierePhase
            End Get
        End Property
        Friend ReadOnly Property DtoDeuxiemePhase() As dtoIndicateurs
            Get
                Return _DtoDeuxiemePhase
            End Get
        End Property

        Private _DtoCO2 As dtoIndicateurs
        Private _DtoPremierePhase As dtoIndicateurs
        Private _DtoDeuxiemePhase As dtoIndicateurs

        Private phase1 As IndicateurCO2BEPhase1
        ''' <summary>
        ''' Both calculators are built once, in the constructor, and keep the data they were given
        ''' there.
        ''' </summary>
        Private phase2 As IndicateurCO2BEPhase2

        ''' <summary>
        ''' The first argument is stored in _DtoCO2 and as the second-phase data. Both DTO fields
        ''' must be set before the phase calculators are built, because phase2 reads
        ''' DtoDeuxiemePhase.
        ''' </summary>
        Public Sub New(ByVal DtoCO2 As dtoIndicateurs, ByVal dtoPremierePhase As dtoIndicateurs)
            Me._DtoCO2 = DtoCO2
            Me._DtoPremierePhase = dtoPremierePhase
            Me._DtoDeuxiemePhase = DtoCO2

            Me.phase1 = New IndicateurCO2BEPhase1(dtoPremierePhase)
            Me.phase2 = New IndicateurCO2BEPhase2(Me.DtoDeuxiemePhase)
        End Sub

        Friend Function CalculerImpactMethaneEnterique() As Double Implements IIndicateurCO2.CalculerImpactMethaneEnterique
            ' Or evaluates both tests, which is harmless here because IsNothing cannot throw.
            If IsNothing(Me.DtoPremierePhase) Or IsNothing(Me.DtoDeuxiemePhase) Then
                ' bande démarrage poids
                Return 0
            Else
                Dim ImpactPhase1 As Double = Me.phase1.CalculerEtapesImpactMethaneEnterique()
                Dim ImpactPhase2 As Double = Me.phase2.CalculerEtapesImpactMethaneEnterique()

                ' The weighting uses three live weights: entry weight, the weight at which the
                ' second phase starts, and exit weight. Exit weight is carcass weight divided by
                ' yield in percent. With yield 0, exit weight falls to 0 rather than dividing by
                ' zero.
                Dim ponderation_pv As Double = Me.DtoPremierePhase.ListeIndicateursEconomiquesPremierePhase.PvDebFinition
                Dim ponderation_seuil_poids_entree As Double = Me.DtoPremierePhase.criteresEconomiquesEnCours.PoidsEntree
                Dim ponderation_seuil_poids_sortie As Double
                If Me.DtoPremierePhase.criteresEconomiquesEnCours.Rendement <> 0 Then
                    ponderation_seuil_poids_sortie = Me.DtoPremierePhase.criteresEconomiquesEnCours.PVcarc / Me.DtoPremierePhase.criteresEconomiquesEnCours.Rendement * 100
                Else
                    ponderation_seuil_poids_sortie = 0
                End If

                Dim total_ponderation As Double = ponderation_seuil_poids_sortie - ponderation_seuil_poids_entree
                ' Each phase is weighted by its share of the total weight range. Example: entry
                ' 300, phase change 500, carcass 350 at yield 50 gives exit 700 and a total of
                ' 400. The result is (impact1×200 + impact2×200)/400, the plain mean of the two
                ' impacts.
                Return (ImpactPhase1 * (ponderation_pv - ponderation_seuil_poids_entree) + ImpactPhase2 * (ponderation_seuil_poids_sortie - ponderation_pv)) / total_ponderation
            End If

        End Function

        Friend Function CalculerImpactPetit() As Double Implements IIndicateurCO2.CalculerImpactPetit
            Return CalculerEtapesImpactPetit()
        End Function

        ''' <summary>
        ''' phase2 holds the ration being calculated (the constructor's first argument), so the
        ''' ration's impact is that phase's.
        ''' </summary>
        Friend Sub CalculerImpactRation() Implements IIndicateurCO2.CalculerImpactRation
            Me.phase2.CalculerImpactRation()
            ' The totals are copied only after phase2 has calculated, so they always reflect that
            ' phase's latest run.
            Me.ImpactRation = Me.phase2.ImpactRation
            Me.ImpactConcentresRation = Me.phase2.ImpactConcentresRation
        End Sub

        Friend Function CalculerIndicateurGlobal(ByVal ImpactMethaneEnterique As Double, ByVal ImpactPetit As Double, ByVal ImpactRation As Double) As Double Implements IIndicateurCO2.CalculerIndicateurGlobal
            Return CalculerEtapesIndicateurGlobal(ImpactMethaneEnterique, ImpactPetit, ImpactRation)
        End Function

        Friend Function CalculerCH4_Production_jour(ByVal CH4_g_jour As Double) As Double
            Logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod)
            If IsNothing(Me.DtoPremierePhase) Or IsNothing(Me.DtoDeuxiemePhase) Then
                Return 0
            Else
                If Me.DtoCO2.GMQPermise = 0 Then
                    ' Ce cas peut arriver si le GMQPermise absolu dépasse 3500 g/j 
                    ' A cause des contraintes dans "RationProduction.calculerQuantiteBouton.CalculerGMQ_perm_Class1"
                    Return 0
                Else
                    ' Converts daily methane in grams to kilograms, multiplies by 27.2, and
                    ' divides by daily gain in kilograms. Example: 200 g/day at a gain of 1000
                    ' g/day gives 0.2×27.2/1 = 5.44.
                    Return ((CH4_g_jour / 1000 * 27.2) / (Me.DtoCO2.GMQPermise / 1000))
                End If

            End If
        End Function

        Friend Overrides Function ConvertirImpactRation(ByVal impactProduits As Double) As Double
            ' Ne plus supprimer svp
            'Do nothing
        End Function

        Function CalculerTauxReduction() As Single
            ' Ne pas supprimer svp
            ' Do nothing
        End Function

    End Class

End Namespace
