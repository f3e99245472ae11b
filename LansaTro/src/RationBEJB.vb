''' <summary>
''' Supplies a CalculBesoinsJBBuilder. It passes race, bi-phase mode, rationing plan, first phase
''' and, conditionally, GMQ from the ration.
''' </summary>
Public Class RationBEJB
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsJBBuilder()
   End Function

   Public Overrides Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder
       builder.SetRace(rationEnCours.Code_race)
       ' Bi-phase mode is read from the ration here, whereas BR and GP force it to False.
       builder.SetRationBiPhase(rationEnCours.RationBiPhase).SetActionPlanRationnement(rationEnCours.Plan_rationnement)
       builder.SetPremierePhase(rationEnCours.PremierePhase)

       ' GMQ_bande is converted with Val and applied only when PUBLICATION_CDC_NOV_2018 is set.
       If Declarations.PUBLICATION_CDC_NOV_2018 Then
           builder.SetGMQBande(Val(rationEnCours.GMQ_bande))
       End If

       Return builder
   End Function


End Class
