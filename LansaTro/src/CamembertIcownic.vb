''' <summary>
''' Gauge of the Icownic ration screens: the Camembert drawing, whose CamembertView picks the
''' Icownic dials and needle.
''' </summary>
Public Class CamembertIcownic
    Inherits Camembert
End Class
