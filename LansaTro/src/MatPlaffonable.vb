''' <summary>
''' Caps MAT at 5700; values at or below it, negatives included, pass through unchanged.
''' </summary>
Public Class MatPlaffonable
    Implements IMatPlafonne

    Public Function Plafonne(matValeur As Single) As Single Implements IMatPlafonne.Plafonne
        If (matValeur > 5700) Then
            Return 5700
        Else
            Return matValeur
        End If
    End Function
End Class
