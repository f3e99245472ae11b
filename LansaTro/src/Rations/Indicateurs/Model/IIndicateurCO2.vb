Namespace Rations.Indicateurs.Model
    ''' <summary>
    ''' CalculerIndicateurGlobal computes none of its inputs. Callers pass in the results of the
    ''' methane, small-ruminant and concentrate calculations.
    ''' </summary>
    Public Interface IIndicateurCO2
        Property ImpactRation As Double
        Property ImpactConcentresRation As Double

        ''' <summary>
        ''' Calcul l'impact de la fermentation ruminale
        ''' </summary>
        Function CalculerImpactMethaneEnterique() As Double

        ''' <summary>
        ''' Calcul l'impact des petits ruminants
        ''' </summary>
        Function CalculerImpactPetit() As Double

        ''' <summary>
        ''' Calcul l'impact de la ration
        ''' </summary>
        Sub CalculerImpactRation()

        ''' <summary>
        ''' Calcul de l'indicateur global
        ''' </summary>
        Function CalculerIndicateurGlobal(ImpactMethaneEnterique As Double, ImpactPetit As Double, ImpactConcentresRation As Double) As Double
    End Interface
End Namespace
