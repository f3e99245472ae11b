''' <summary>
''' Supplies a CalculBesoinsBLFLBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationBLFL
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsBLFLBuilder()
   End Function

End Class
