''' <summary>
''' Caps UFL at 28.5; values at or below it pass through unchanged.
''' </summary>
Public Class UflPlaffonable
    Implements IUflPlafonne

    Public Function Plafonne(UflValeur As Single) As Single Implements IUflPlafonne.Plafonne
        If (UflValeur > 28.5) Then
            Return 28.5
        Else
            Return UflValeur
        End If
    End Function
End Class
