''' <summary>
''' Supplies a CalculBesoinsRobotsBuilder and keeps the default, unchanged parameter step.
''' </summary>
Public Class RationVLRobot
   Inherits RationProduction

   Public Overrides Function InitBuilder() As CalculBesoinsBuilder
       Return New CalculBesoinsRobotsBuilder()
   End Function
End Class
