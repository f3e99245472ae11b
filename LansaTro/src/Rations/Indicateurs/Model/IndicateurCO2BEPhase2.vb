' Calculates CO2 impacts for the second phase of a two-phase fattening ration. It has the same
' layout as the first-phase calculator: the interface methods forward to the
' IndicateurCO2Production templates, and the overrides supply NI and a division by GMQPermise. The
' only difference is which criteria period gives the PV. The small-ruminant hooks keep their base
' behaviour, so ImpactPetit is 0.
Namespace Rations.Indicateurs.Model
    Public Class IndicateurCO2BEPhase2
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
        Friend Function CalculerIndicateurGlobal(ByVal ImpactMethaneEnterique As Double, ByVal ImpactPetit As Double, ImpactRation As Double) As Double Implements IIndicateurCO2.CalculerIndicateurGlobal
            Return CalculerEtapesIndicateurGlobal(ImpactMethaneEnterique, ImpactPetit, ImpactRation)
        End Function
#Region "Méthane Entérique"
        ''' <summary>
        ''' Takes the PV of the last period in the first-phase criteria list, where the first-phase
        ''' calculator takes the first. No period, or a PV of zero, gives NI 0.
        ''' </summary>
        Friend Overrides Function CalculerNI() As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim Resultat As Double
            Dim PeriodeEng As PeriodeEngraissement
            PeriodeEng = DtoCO2.CriteresEngraissementPremierePhase.ListePeriodesEngraissement.LastOrDefault

            If IsNothing(PeriodeEng) OrElse Val(PeriodeEng.PV) = 0 Then
                Resultat = 0
            Else
                Resultat = DtoCO2.apportsEnCours.MSTI / PeriodeEng.PV * 100
            End If
            Return Resultat
        End Function
        ''' <summary>
        ''' Example: 150 with GMQPermise 1000 gives 0.15 × 27.2 = 4.08, then 4.08 / 1 = 4.08. A zero
        ''' GMQPermise returns 0 before ConvertirImpactRation is reached.
        ''' </summary>
        Friend Overrides Function CalculerCH4_Production_jour(ByVal CH4_g_jour As Double) As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim Val As Double

            If DtoCO2.GMQPermise = 0 Then
                Val = 0
            Else
                Dim CH4_kg_j_1kggain As Double
                CH4_kg_j_1kggain = (CH4_g_jour / 1000) * 27.2
                Val = ConvertirImpactRation(CH4_kg_j_1kggain)
            End If

            Return Val
        End Function
        ''' <summary>
        ''' Divides by GMQPermise in thousands; for example 3 with GMQPermise 1500 gives 3 / 1.5 =
        ''' 2. A zero GMQPermise gives 0.
        ''' </summary>
        Friend Overrides Function ConvertirImpactRation(ByVal impactProduits As Double) As Double
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Dim Val As Double
            If DtoCO2.GMQPermise = 0 Then
                Val = 0
            Else
                Val = impactProduits / (DtoCO2.GMQPermise / 1000)
            End If

            Return Val
        End Function
#End Region
#End Region
#End Region
    End Class
End Namespace
