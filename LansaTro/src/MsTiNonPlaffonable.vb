''' <summary>
''' Returns MSTI unchanged, the no-cap choice of IMstiPlafonne.
''' </summary>
Public Class MstiNonPlaffonable
    Implements IMstiPlafonne

    Public Function Plafonne(mstiValeur As Single) As Single Implements IMstiPlafonne.Plafonne
        Return mstiValeur
    End Function
End Class
