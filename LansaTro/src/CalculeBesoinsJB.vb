''' <summary>
''' Concrete JBBR calculator that uses every inherited formula unchanged.
''' </summary>
Public Class CalculeBesoinsJB
    Inherits CalculeBesoinsJBBR
End Class
