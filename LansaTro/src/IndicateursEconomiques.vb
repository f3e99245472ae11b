''' <summary>
''' The economic results of a ration: cost of the ration per animal and day, per kg of gain and per
''' litre, income over feed cost per animal and per 1000 litres, predicted gain and fattening time.
''' </summary>
Public Class IndicateursEconomiques
    Implements ICloneable

    Public Property Cout As Single
    Public Property CoutKg As Single
    Public Property CoutLitre As Single
    Public Property SCAAnimal As Single
    Public Property SCALitre As Single
    Public Property GMQPredit As Single
    Public Property DureeEngraissement As Single
    Public Property PvDebFinition As Double

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
