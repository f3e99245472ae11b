' Two strategy classes compute methane and ration impact indicators, each normalised by the
' permitted production, and both derive from IndicateurCO2Production. Their IIndicateurCO2 entry
' points only delegate to the base class CalculerEtapes methods, which in turn call back the
' overridden hooks here: daily enteric CH4 conversion, young stock CH4 and ration impacts, their
' combination, and the final normalisation. Each class reads all its inputs from the
' dtoIndicateurs given to its constructor. Every division by ProductionPermise is guarded, so zero
' production yields zero.
Namespace Rations.Indicateurs.Model

    ''' <summary>
    ''' Strategy whose young stock correction counts only animals past 12 months at first calving
    ''' and whose normalisation uses a 0.85 factor with a TB/TP correction.
    ''' </summary>
    Public Class IndicateurCO2CL
        Inherits IndicateurCO2Production
        Implements IIndicateurCO2

        Friend Overrides ReadOnly Property DtoCO2 As dtoIndicateurs
        Public Overrides Property ImpactConcentresRation As Double Implements IIndicateurCO2.ImpactConcentresRation
        Public Overrides Property ImpactRation As Double Implements IIndicateurCO2.ImpactRation

        Public Sub New(ByVal DtoCO2 As dtoIndicateurs)
            ' The property is a ReadOnly auto-property, so the constructor writes its backing
            ' field directly.
            _DtoCO2 = DtoCO2
        End Sub

        Friend Function CalculerImpactMethaneEnterique() As Double Implements IIndicateurCO2.CalculerImpactMethaneEnterique
            Return CalculerEtapesImpactMethaneEnterique()
        End Function

        Friend Function CalculerImpactPetit() As Double Implements IIndicateurCO2.CalculerImpactPetit
            Return CalculerEtapesImpactPetit()
        End Function

        Friend Sub CalculerImpactRation() Implements IIndicateurCO2.CalculerImpactRation
            CalculerEtapesImpactConcetresRation()
        End Sub

        Friend Function CalculerIndicateurGlobal(ByVal ImpactMethaneEnterique As Double, ByVal ImpactPetit As Double, ByVal ImpactRation As Double) As Double Implements IIndicateurCO2.CalculerIndicateurGlobal
            Return CalculerEtapesIndicateurGlobal(ImpactMethaneEnterique, ImpactPetit, ImpactRation)
        End Function

        Friend Overrides Function CalculerCH4_Production_jour(ByVal CH4_g_jour As Double) As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' Returning early here avoids the unit conversion below when there is no production.
            If DtoCO2.ProductionPermise = 0 Then
                Return 0
            End If

            Dim ImpactMethaneEnterique As Double

            ' Divides grams by 1000 and scales by 27.2; for example, 400 g/day gives 0.4 * 27.2 =
            ' 10.88.
            ImpactMethaneEnterique = (CH4_g_jour / 1000 * 27.2)

            ' Uses the same normalisation as the young stock total, so both impacts end up on the
            ' same per-production scale.
            Return ConvertirImpactRation(ImpactMethaneEnterique)

        End Function

        Friend Overrides Function CalculerImpactPetitCH4() As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim PctPrimip As Double = DtoCO2.criteresEnCours.PctPrimip / 100

            Dim nbPrimipPlusUnAn As Double = CalculerNb_chtt_plus_1an()

            Dim CH4_g_jour As Double

            ' Example with PctPrimip 30 and AgeVel1 24: the extra count is 0.3, so (0.3 + 0.3) *
            ' 9.6 * 27.2 / 365 ≈ 0.429 per day.
            CH4_g_jour = (PctPrimip + nbPrimipPlusUnAn) * 9.6 * 27.2 / 365

            Return CH4_g_jour

        End Function

        Friend Overrides Function CalculerImpactPetitRation() As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim KgMsPrimi As Double = 0.497

            Dim KgMsPlusGrd As Double = 0.536

            Dim percentPrimi As Double = DtoCO2.criteresEnCours.PctPrimip / 100

            Dim nbPrimipPlusUnAn As Double = CalculerNb_chtt_plus_1an()

            Dim ImpactPetitRation As Double

            ' With the same inputs, 0.497 * 0.3 + 0.536 * 0.3 ≈ 0.310.
            ImpactPetitRation = KgMsPrimi * percentPrimi + KgMsPlusGrd * nbPrimipPlusUnAn

            Return ImpactPetitRation

        End Function

        Friend Overrides Function CalculerImpactPetitKgL(ByVal ImpactPetitCH4 As Double, ByVal ImpactPetitRation As Double) As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            ' ConvertirImpactRation already returns 0 for zero production, so this check only
            ' short-circuits the call.
            If DtoCO2.ProductionPermise = 0 Then
                Return 0
            Else
                Return ConvertirImpactRation(ImpactPetitCH4 + ImpactPetitRation)
            End If

        End Function

        Private Function CalculerNb_chtt_plus_1an() As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim nbPrimipPlusUnAn As Double = 0

            ' Ages under 12 contribute nothing. Beyond that, each 12 units of AgeVel1 above 12
            ' adds one PctPrimip fraction; for example, AgeVel1 30 with PctPrimip 40 gives 18 / 12
            ' * 0.4 = 0.6.
            If DtoCO2.criteresEnCours.AgeVel1 >= 12 Then
                nbPrimipPlusUnAn = (DtoCO2.criteresEnCours.AgeVel1 - 12) / 12 * DtoCO2.criteresEnCours.PctPrimip / 100
            End If

            Return nbPrimipPlusUnAn

        End Function

        Friend Overrides Function ConvertirImpactRation(ByVal impactProduits As Double) As Double

            If DtoCO2.ProductionPermise = 0 Then
                Return 0
            Else
                ' When TB is 35 and TP is 31, the correction equals 0.4 / 0.4, so the divisor is
                ' just ProductionPermise. For example, an impact of 10 with production 1000 gives
                ' 10 * 0.85 / 1000 = 0.0085.
                Return (impactProduits * 0.85) / (DtoCO2.ProductionPermise * (0.4 + 0.0055 * (DtoCO2.criteresEnCours.TB - 35) + 0.0033 * (DtoCO2.criteresEnCours.TP - 31)) / 0.4)
            End If

        End Function

        ''' <summary>
        ''' Forwards to the base class implementation.
        ''' </summary>
        Private Function CalculerTauxReduction() As Single
            Return MyBase.CalculerTauxReduction()
        End Function
    End Class

    ''' <summary>
    ''' Strategy whose young stock correction counts animals past 24 months and which applies a
    ''' reduction rate derived from Apport_3NOP, NDF and MG to enteric methane.
    ''' </summary>
    Public Class IndicateurCO2VL
        Inherits IndicateurCO2Production
        Implements IIndicateurCO2

        Public Overrides Property ImpactConcentresRation As Double Implements IIndicateurCO2.ImpactConcentresRation
        Public Overrides Property ImpactRation As Double Implements IIndicateurCO2.ImpactRation
        Friend Overrides ReadOnly Property DtoCO2 As dtoIndicateurs

        Public Sub New(ByVal DtoCO2 As dtoIndicateurs)
            _DtoCO2 = DtoCO2
        End Sub

        Friend Function CalculerImpactMethaneEnterique() As Double Implements IIndicateurCO2.CalculerImpactMethaneEnterique
            Return CalculerEtapesImpactMethaneEnterique()
        End Function

        Friend Function CalculerImpactPetit() As Double Implements IIndicateurCO2.CalculerImpactPetit
            Return CalculerEtapesImpactPetit()
        End Function

        Friend Sub CalculerImpactRation() Implements IIndicateurCO2.CalculerImpactRation
            CalculerEtapesImpactConcetresRation()
        End Sub

        Friend Function CalculerIndicateurGlobal(ByVal ImpactMethaneEnterique As Double, ByVal ImpactPetit As Double, ByVal ImpactRation As Double) As Double Implements IIndicateurCO2.CalculerIndicateurGlobal
            Return CalculerEtapesIndicateurGlobal(ImpactMethaneEnterique, ImpactPetit, ImpactRation)
        End Function

        Friend Overrides Function CalculerCH4_Production_jour(ByVal CH4_g_jour As Double) As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            If DtoCO2.ProductionPermise = 0 Then
                Return 0
            End If

            Dim ImpactMethaneEnterique As Double = (CH4_g_jour / 1000 * 27.2)

            Dim red As Single = CalculerTauxReduction()

            ' Repeats the ConvertirImpactRation formula with a (1 + red/100) factor in front. For
            ' example, 10.88 with red = -30, production 1000 and TP + TB = 72 gives 0.7 * 10.88 *
            ' 0.74 / (1000 * 72 / 70) ≈ 0.00548.
            Return (1 + (red / 100)) * ImpactMethaneEnterique * 0.74 / (DtoCO2.ProductionPermise * (DtoCO2.criteresEnCours.TP + DtoCO2.criteresEnCours.TB) / 70)

        End Function

        Friend Overrides Function CalculerImpactPetitCH4() As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim PercentPrimi As Double = DtoCO2.criteresEnCours.PctPrimip

            Dim nbGenissePlusDeuxAns As Double = CalculerNb_genisse_plus_2ans()

            ' Adds three per-head annual terms (22.8, 55.8 and 77.7 times the extra count), scales
            ' them by 27.2 and spreads the total over 365 days. For example, PctPrimip 30 and
            ' AgeVel1 36 give 0.3 * 156.3 * 27.2 / 365 ≈ 3.49.
            Return (PercentPrimi / 100 * 22.8 + PercentPrimi / 100 * 55.8 + (nbGenissePlusDeuxAns * 77.7)) * 27.2 / 365

        End Function

        Friend Overrides Function CalculerImpactPetitRation() As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim PercentPrimi As Double = DtoCO2.criteresEnCours.PctPrimip

            Dim nbGenissePlusDeuxAns As Double = CalculerNb_genisse_plus_2ans()

            Dim ImpactPetitRation As Double

            Dim KgMsPrimi As Double = 2.414

            Dim KgMsSecond As Double = 3.377

            Dim KgMsPlusSecond As Double = 3.585

            ' Follows the same three-term weighting as the CH4 computation, with dry matter
            ' weights in place of methane ones. With the same inputs, 0.3 * (2.414 + 3.377 +
            ' 3.585) ≈ 2.81.
            ImpactPetitRation = (PercentPrimi / 100 * KgMsPrimi + PercentPrimi / 100 * KgMsSecond + nbGenissePlusDeuxAns * KgMsPlusSecond)

            Return ImpactPetitRation

        End Function

        Friend Overrides Function CalculerImpactPetitKgL(ByVal ImpactPetitCH4 As Double, ByVal ImpactPetitRation As Double) As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim ImpactPetit As Double = 0

            ' Negative as well as zero production leave the result at 0 here, unlike the equality
            ' test in the other class.
            If DtoCO2.ProductionPermise > 0 Then
                ImpactPetit = ConvertirImpactRation(ImpactPetitCH4 + ImpactPetitRation)
            End If

            Return ImpactPetit

        End Function

        Private Function CalculerNb_genisse_plus_2ans() As Double

            Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

            Dim nbGenissePlusDeuxAns As Double = 0

            ' Ages under 24 give 0; for example, AgeVel1 36 with PctPrimip 30 gives 12 / 12 * 0.3
            ' = 0.3.
            If DtoCO2.criteresEnCours.AgeVel1 >= 24 Then
                nbGenissePlusDeuxAns = (DtoCO2.criteresEnCours.AgeVel1 - 24) / 12 * DtoCO2.criteresEnCours.PctPrimip / 100
            End If

            Return nbGenissePlusDeuxAns

        End Function

        Friend Overrides Function CalculerTauxReduction() As Single

            ' Returning 0 makes the (1 + red/100) factor equal to 1, so methane is left unchanged
            ' when there is no production or no Apport_3NOP.
            If DtoCO2.ProductionPermise = 0 Then
                Return 0
            ElseIf DtoCO2.nutrimentsEnCours.Apport_3NOP = 0 Then
                Return 0
            Else
                ' NDF and MG are divided by 10 before being centred on 32.9 and 4.2. The result is
                ' a percentage, usually negative, applied as 1 + red/100.
                Return -32.4 - 0.282 * (DtoCO2.nutrimentsEnCours.Apport_3NOP - 70.5) + 0.915 * (DtoCO2.nutrimentsEnCours.NDF / 10 - 32.9) + 3.08 * (DtoCO2.nutrimentsEnCours.MG / 10 - 4.2)
            End If
        End Function

        Friend Overrides Function ConvertirImpactRation(ByVal impactProduits As Double) As Double

            If DtoCO2.ProductionPermise = 0 Then
                Return 0
            Else
                ' When TP + TB equals 70, the divisor is exactly ProductionPermise.
                Return impactProduits * 0.74 / (DtoCO2.ProductionPermise * (DtoCO2.criteresEnCours.TP + DtoCO2.criteresEnCours.TB) / 70)
            End If

        End Function

    End Class

End Namespace
