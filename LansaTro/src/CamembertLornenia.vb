''' <summary>
''' Gauge of the Lornenia ration screen (CalculRation's ...Lornenia fields): the Camembert drawing.
''' </summary>
Public Class CamembertLornenia
    Inherits Camembert
End Class
