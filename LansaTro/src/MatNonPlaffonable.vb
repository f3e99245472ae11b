''' <summary>
''' Returns MAT unchanged, the no-cap choice of IMatPlafonne.
''' </summary>
Public Class MatNonPlaffonable
    Implements IMatPlafonne

    Public Function Plafonne(matValeur As Single) As Single Implements IMatPlafonne.Plafonne
        Return matValeur
    End Function
End Class
