''' <summary>
''' Supplies a CalculBesoinsGPBuilder and sets the race, forced single-phase mode and the ration's
''' Plan_rationnement.
''' </summary>
Public Class RationBEGP
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsGPBuilder()
   End Function

   Public Overrides Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder
       builder.SetRace(rationEnCours.Code_race)
       builder.SetRationBiPhase(False).SetActionPlanRationnement(rationEnCours.Plan_rationnement)

       ' GMQ_bande, converted with Val, reaches the builder only while the
       ' PUBLICATION_CDC_NOV_2018 flag is on.
       If Declarations.PUBLICATION_CDC_NOV_2018 Then
           builder.SetGMQBande(Val(rationEnCours.GMQ_bande))
       End If

       Return builder
   End Function


End Class
