''' <summary>
''' Reuses CalculeBesoinsJBBR entirely, adding no behaviour of its own.
''' </summary>
Public Class CalculeBesoinsBR
    Inherits CalculeBesoinsJBBR


End Class
