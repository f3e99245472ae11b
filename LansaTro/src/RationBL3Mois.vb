''' <summary>
''' Supplies a CalculBesoinsBL3Builder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationBL3Mois
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsBL3Builder()
   End Function

End Class
