Imports System.Reflection

''' <summary>
''' Beef variant: margins come from live sale value and purchase price instead of milk.
''' </summary>
Public Class IndicateursEconomiquesBR
    Inherits IndicateursEconomiquesBovins

#Region "Méthodes privées"
    ''' <summary>
    ''' Margin per animal: live sale price times PVsortie, minus the purchase price and CoutKg from
    ''' the indicator list, then passed through Arrondi.
    ''' </summary>
    Friend Overrides Function CalculerScaAnimal() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim pvsortie As Single = Me._dtoIndicateursEconomiques.criteresEconomiquesEnCours.PVsortie
        Dim prixVenteVif As Single = Me._dtoIndicateursEconomiques.criteresEconomiquesEnCours.PrixVenteVif
        Dim prixAchatAnimal As Single = Me._dtoIndicateursEconomiques.criteresEconomiquesEnCours.PrixAchatAnimal

        ' e.g. 2.5 × 700 − 1200 − 0.2 = 549.8 before rounding.
        Return FunctionsApplication.Arrondi((prixVenteVif * pvsortie) - prixAchatAnimal - Me._listeIndicateursEconomiques.CoutKg)
    End Function

    ''' <summary>
    ''' This is the same margin as CalculerScaAnimal, spread over DureeEngraissement. The numerator
    ''' is recomputed here rather than taken from CalculerScaAnimal.
    ''' </summary>
    Friend Overrides Function CalculerScaLitre() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim pvsortie As Single = Me._dtoIndicateursEconomiques.criteresEconomiquesEnCours.PVsortie
        Dim prixVenteVif As Single = Me._dtoIndicateursEconomiques.criteresEconomiquesEnCours.PrixVenteVif
        Dim prixAchatAnimal As Single = Me._dtoIndicateursEconomiques.criteresEconomiquesEnCours.PrixAchatAnimal
        ' Uses DureeEngraissement, which Calculer sets before this step. A duration of 0 gives 0
        ' instead of dividing by zero.
        If Me._listeIndicateursEconomiques.DureeEngraissement > 0 Then
            ' Division happens before Arrondi, so the rounding is applied to the quotient. For
            ' example, 549.8 / 333.33 ≈ 1.65 before rounding.
            Return FunctionsApplication.Arrondi(((prixVenteVif * pvsortie) - prixAchatAnimal - Me._listeIndicateursEconomiques.CoutKg) / Me._listeIndicateursEconomiques.DureeEngraissement)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Gives the weight to gain divided by GMQPermise scaled down by 1000. Unlike the two margin
    ''' methods, the result is not passed through Arrondi.
    ''' </summary>
    Friend Overrides Function CalculerDureeEngraissement() As Single
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod)
        Dim pvsortie As Single = Me._dtoIndicateursEconomiques.criteresEconomiquesEnCours.PVsortie
        Dim poids_entree As Single = Me._dtoIndicateursEconomiques.criteresEconomiquesEnCours.PoidsEntree
        Dim gmqPermise As Single = Me._dtoIndicateursEconomiques.GMQPermise
        ' e.g. (700 − 300) / (1200 / 1000) ≈ 333. A GMQPermise of 0 or less gives 0.
        If gmqPermise > 0 Then
            ' If PVsortie is below PoidsEntree, the result is negative. CalculerScaLitre then
            ' returns 0, because it only divides when the duration is above 0.
            Return (pvsortie - poids_entree) / (gmqPermise / 1000)
        Else
            Return 0
        End If

    End Function

#End Region


End Class
