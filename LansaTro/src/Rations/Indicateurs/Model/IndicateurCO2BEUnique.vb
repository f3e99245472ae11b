' Calculates CO2 impacts for a single-phase fattening ration. Unlike the two-phase calculators, it
' keeps the base NI taken from criteresEnCours. It divides by GMQPredit from the first-phase
' economic indicators rather than by GMQPermise. Its global indicator is forced to 0 unless the
' chosen period code is 2 or the criteria data are missing.
Namespace Rations.Indicateurs.Model
    Public Class IndicateurCO2BEUnique
        Inherits IndicateurCO2Production
        Implements IIndicateurCO2

#Region "Constructeurs"
        Public Sub New(ByVal DtoCO2 As dtoIndicateurs)
            _DtoCO2 = DtoCO2
        End Sub
#End Region
#Region "Propriétés"
        Private _DtoCO2 As dtoIndicateurs
        Friend Overrides ReadOnly Property DtoCO2() As dtoIndicateurs
            Get
                Return _DtoCO2
            End Get
        End Property
#Region "Concentrés"
        Public Overrides Property ImpactConcentresRation As Double Implements IIndicateurCO2.ImpactConcentresRation
#End Region
#Region "Etapes globales"
        Public Overrides Property ImpactRation As Double Implements IIndicateurCO2.ImpactRation
#End Region
#End Region
#Region "Méthodes"
#Region "Etapes globales"
        Friend Function CalculerImpactMethaneEnterique() As Double Implements IIndicateurCO2.CalculerImpactMethaneEnterique
            Return CalculerEtapesImpactMethaneEnterique()
        End Function
        Friend Function CalculerImpactPetit() As Double Implements IIndicateurCO2.CalculerImpactPetit
            Return CalculerEtapesImpactPetit()
        End Function
        Friend Sub CalculerImpactRation() Implements IIndicateurCO2.CalculerImpactRation
            CalculerEtapesImpactConcetresRation()
        End Sub
        ''' <summary>
        ''' Returns 0 when both the criteria and their Donnees exist and CodePeriodeChoisi is not 2.
        ''' If either of them is Nothing, the normal sum is still computed.
        ''' </summary>
        Friend Function CalculerIndicateurGlobal(ByVal ImpactMethaneEnterique As Double, ByVal ImpactPetit As Double, ImpactRation As Double) As Double Implements IIndicateurCO2.CalculerIndicateurGlobal

            If Not IsNothing(DtoCO2.CriteresEngraissementPremierePhase) AndAlso _
              Not IsNothing(DtoCO2.CriteresEngraissementPremierePhase.Donnees) AndAlso _
              DtoCO2.CriteresEngraissementPremierePhase.Donnees.CodePeriodeChoisi <> 2 Then
                Return 0
            Else
                Return CalculerEtapesIndicateurGlobal(ImpactMethaneEnterique, ImpactPetit, ImpactRation)
            End If

        End Function
#Region "Méthane Entérique"
        ''' <summary>
        ''' Uses the same formula as the other fattening calculators but over GMQPredit. Example:
        ''' 200 with GMQPredit 1000 gives 0.2 × 27.2 / 1 = 5.44. Missing economic indicators, or a
        ''' GMQPredit of zero, give 0.
        ''' </summary>
        Friend Overrides Function CalculerCH4_Production_jour(ByVal CH4_g_jour As Double) As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim Val As Double

            If IsNothing(DtoCO2.ListeIndicateursEconomiquesPremierePhase) Then
                Val = 0
            Else
                If DtoCO2.ListeIndicateursEconomiquesPremierePhase.GMQPredit = 0 Then
                    Val = 0
                Else
                    Val = (CH4_g_jour / 1000) * 27.2 / (DtoCO2.ListeIndicateursEconomiquesPremierePhase.GMQPredit / 1000)
                End If
            End If
            Return Val
        End Function
        ''' <summary>
        ''' Applied to the concentrate and ration totals, with the same Nothing and zero guards as
        ''' the methane conversion.
        ''' </summary>
        Friend Overrides Function ConvertirImpactRation(ByVal impactProduits As Double) As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim Val As Double
            If IsNothing(DtoCO2.ListeIndicateursEconomiquesPremierePhase) Then
                Val = 0
            Else
                If DtoCO2.ListeIndicateursEconomiquesPremierePhase.GMQPredit = 0 Then
                    Val = 0
                Else
                    Val = impactProduits / (DtoCO2.ListeIndicateursEconomiquesPremierePhase.GMQPredit / 1000)
                End If
            End If
            Return Val
        End Function
#End Region
#End Region
#End Region
    End Class
End Namespace
