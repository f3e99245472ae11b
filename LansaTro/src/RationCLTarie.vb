''' <summary>
''' Supplies a CalculBesoinsCLTarieBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationCLTarie
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsCLTarieBuilder()
   End Function


End Class
