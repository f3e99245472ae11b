''' <summary>
''' Supplies a CalculBesoinsChBuilder and configures it with the ration's race and Code_niveau.
''' </summary>
Public Class RationChevrettes
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsChBuilder()
   End Function

   Public Overrides Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder
       builder.SetRace(rationEnCours.Code_race)
       builder.SetNiveau(rationEnCours.Code_niveau)
       Return builder
   End Function

   ''' <summary>
   ''' Returning False overrides RationProduction's default of True, marking this ration's criteria
   ''' as not modifiable.
   ''' </summary>
   Public Overrides Function CriteresModifiables() As Boolean
       Return False
   End Function

End Class
