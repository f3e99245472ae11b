''' <summary>
''' Abstract base whose parameter step passes only the ration's Code_phase to SetPhase; subclasses
''' choose the builder.
''' </summary>
Public MustInherit Class RationVLTarie
   Inherits RationProduction

   Public Overrides Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder
       builder.SetPhase(rationEnCours.Code_phase)
       Return builder
   End Function

End Class
