''' <summary>
''' Supplies a CalculBesoinsVLFLBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationVLFL
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsVLFLBuilder()
   End Function

End Class
