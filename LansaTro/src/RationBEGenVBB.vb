''' <summary>
''' Abstract base whose parameter step sets the race and Plan_rationnement. Unlike BR or GP, it
''' never touches bi-phase mode.
''' </summary>
Public MustInherit Class RationBEGenVBB
   Inherits RationProduction



   Public Overrides Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder

       builder.SetRace(rationEnCours.Code_race).SetActionPlanRationnement(rationEnCours.Plan_rationnement)

       ' The GMQ setting depends on PUBLICATION_CDC_NOV_2018, as in the other BE rations.
       If Declarations.PUBLICATION_CDC_NOV_2018 Then
           builder.SetGMQBande(Val(rationEnCours.GMQ_bande))
       End If

       Return builder
   End Function


End Class
