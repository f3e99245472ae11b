''' <summary>
''' Caps MSTI at 29.5; e.g. 31.2 becomes 29.5, while 29.5 or less passes through.
''' </summary>
Public Class MstiPlaffonable
    Implements IMstiPlafonne

    Public Function Plafonne(mstiValeur As Single) As Single Implements IMstiPlafonne.Plafonne
        If (mstiValeur > 29.5) Then
            Return 29.5F
        Else
            Return mstiValeur
        End If

    End Function
End Class
