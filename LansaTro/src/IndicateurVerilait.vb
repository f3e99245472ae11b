''' <summary>
''' Computes a Verilait figure from the allowed production in a dtoIndicateurs. The production is
''' scaled by a coefficient chosen by codeProduction, then divided by 1.033, by a day count and by a
''' factor built from PctPrimip and AgeVel1. The result is kept in a field that the read-only
''' Verilait property exposes, so Calculer must run before Verilait is read.
''' </summary>
Public Class IndicateurVerilait
   Inherits CalculeIndicateur
   ''' <summary>
   ''' Holds the last result of Calculer and keeps it between calls, so a later call that matches no
   ''' case leaves the earlier value in place.
   ''' </summary>
   Private _verilait As Single

   Public Sub New()

   End Sub

   Public ReadOnly Property Verilait As Single
       Get
           Return _verilait
       End Get
   End Property

   Public Overrides Sub Calculer(dtoIndicateurs As dtoIndicateurs)
       logger.EcritFunctionName(Reflection.MethodBase.GetCurrentMethod())

       Dim vproductionPermise As Single
       Dim vpctPrimiparous As Single = dtoIndicateurs.criteresEnCours.PctPrimip
       Dim vageVel1 As Single = dtoIndicateurs.criteresEnCours.AgeVel1

       vproductionPermise = dtoIndicateurs.ProductionPermise
       ' Zero or negative production skips the code lookup and sets the result to 0.
       If vproductionPermise > 0 Then
           ' For example, code 2 with production 1000, PctPrimip 30 and AgeVel1 24 gives a divisor
           ' of 1 + 0.3 × 2 = 1.6. That yields 1000 × 266 / 1.033 / 365 / 1.6 × 0.98 ≈ 432.1.
           Select Case dtoIndicateurs.codeProduction
               Case 2
                   _verilait = vproductionPermise * 266.0 / 1.033 / 365 / (1 + (vpctPrimiparous / 100 * vageVel1 / 12)) * 0.98
               Case 3, 51
                   _verilait = vproductionPermise * 314.0 / 1.033 / 365 / (1 + (vpctPrimiparous / 100 * vageVel1 / 12)) * 0.98
               Case 4
                   _verilait = vproductionPermise * 362.0 / 1.033 / 365 / (1 + (vpctPrimiparous / 100 * vageVel1 / 12)) * 0.98
               Case 6
                   ' Codes 6, 7 and 8 omit the 0.98 factor that codes 2, 3, 51 and 4 apply.
                   _verilait = vproductionPermise * 199.7 / 1.033 / 365 / (1 + (vpctPrimiparous / 100 * vageVel1 / 12))
               Case 7
                   _verilait = vproductionPermise * 243.7 / 1.033 / 365 / (1 + (vpctPrimiparous / 100 * vageVel1 / 12))
               Case 8
                   _verilait = vproductionPermise * 395.0 / 1.033 / 365 / (1 + (vpctPrimiparous / 100 * vageVel1 / 12))
               Case 53
                   ' Code 53 uses code 8's 395 coefficient but divides by 320 days instead of 365.
                   _verilait = vproductionPermise * 395.0 / 1.033 / 320 / (1 + (vpctPrimiparous / 100 * vageVel1 / 12))
               ' Code 5 and any unlisted code assign nothing, so _verilait keeps its previous
               ' value.
               Case 5
           End Select
       Else
           _verilait = 0
       End If

   End Sub

End Class
