''' <summary>
''' Supplies a CalculBesoinsBL1Builder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationBL1Mois
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsBL1Builder()
   End Function

End Class
