''' <summary>
''' Supplies a CalculBesoinsVLDLBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationVLDL
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsVLDLBuilder()
   End Function

End Class
