''' <summary>
''' Supplies a CalculBesoinsCLDLBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationCLDL
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsCLDLBuilder()
   End Function


End Class
