''' <summary>
''' Supplies the CalculBesoinsCLFLLLBuilder, which RationCLLL shares, and keeps the default
''' parameters.
''' </summary>
Public Class RationCLFL
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsCLFLLLBuilder()
   End Function


End Class
