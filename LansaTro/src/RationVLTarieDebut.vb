''' <summary>
''' Supplies a CalculBesoinsVLTarieDebutBuilder and uses RationVLTarie's phase parameter.
''' </summary>
Public Class RationVLTarieDebut
   Inherits RationVLTarie

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsVLTarieDebutBuilder()
   End Function

End Class
