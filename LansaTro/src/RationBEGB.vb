''' <summary>
''' Pairs a CalculBesoinsGenVBBBuilder with RationBEGenVBB's race, plan and GMQ settings.
''' </summary>
Public Class RationBEGB
   Inherits RationBEGenVBB

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsGenVBBBuilder()
   End Function


End Class
