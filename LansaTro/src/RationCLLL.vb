''' <summary>
''' Supplies the CalculBesoinsCLFLLLBuilder, which RationCLFL shares, and keeps the default
''' parameters.
''' </summary>
Public Class RationCLLL
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsCLFLLLBuilder()
   End Function


End Class
