''' <summary>
''' Supplies a CalculBesoinsBLpreparationMBBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationBLpreparationMB
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsBLpreparationMBBuilder()
   End Function

End Class
