''' <summary>
''' Supplies a CalculBesoinsVAGestBuilder and sets only the race from the ration.
''' </summary>
Public Class RationVAGest
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsVAGestBuilder()
   End Function

   Public Overrides Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder
       builder.SetRace(rationEnCours.Code_race)
       Return builder
   End Function

End Class
