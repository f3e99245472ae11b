''' <summary>
''' Supplies a CalculBesoinsVLTarieVelageBuilder and uses RationVLTarie's phase parameter.
''' </summary>
Public Class RationVLTarieVelage
   Inherits RationVLTarie

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsVLTarieVelageBuilder()
   End Function

End Class
