''' <summary>
''' Abstract base whose parameter step chains PlafonneMat, PlafonneMSTI and PlafonneUfl on the
''' builder and reads nothing from the ration.
''' </summary>
Public MustInherit Class RationVL
   Inherits RationProduction

   Public Overrides Function InitParametresBuilder(builder As CalculBesoinsBuilder, rationEnCours As Ration) As CalculBesoinsBuilder
       builder.PlafonneMat().PlafonneMSTI().PlafonneUfl()

       Return builder
   End Function
End Class
