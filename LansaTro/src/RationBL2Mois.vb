''' <summary>
''' Supplies a CalculBesoinsBL2Builder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationBL2Mois
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsBL2Builder()
   End Function

End Class
