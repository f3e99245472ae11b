''' <summary>
''' Supplies a CalculBesoinsCLMLBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationCLML
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsCLMLBuilder()
   End Function


End Class
