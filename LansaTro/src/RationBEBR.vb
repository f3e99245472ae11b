''' <summary>
''' Supplies a CalculBesoinsBRBuilder and configures it with the ration's race. It always forces
''' single-phase mode.
''' </summary>
Public Class RationBEBR
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsBRBuilder()
   End Function

   Public Overrides Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder
       builder.SetRace(rationEnCours.Code_race).SetRationBiPhase(False)

       ' GMQ_bande is passed through Val and set only while PUBLICATION_CDC_NOV_2018 is enabled.
       If Declarations.PUBLICATION_CDC_NOV_2018 Then
           builder.SetGMQBande(Val(rationEnCours.GMQ_bande))
       End If

       Return builder
   End Function

End Class
