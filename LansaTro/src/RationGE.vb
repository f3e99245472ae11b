''' <summary>
''' Abstract base whose parameter step passes the ration's race and Code_niveau; subclasses choose
''' the builder.
''' </summary>
Public MustInherit Class RationGE
   Inherits RationProduction


   Public Overrides Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder

       builder.SetRace(rationEnCours.Code_race).SetNiveau(rationEnCours.Code_niveau)

       Return builder
   End Function

End Class
