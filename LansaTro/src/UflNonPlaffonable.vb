''' <summary>
''' Returns UFL unchanged, the no-cap choice of IUflPlafonne.
''' </summary>
Public Class UflNonPlaffonable
    Implements IUflPlafonne

    Public Function Plafonne(UflValeur As Single) As Single Implements IUflPlafonne.Plafonne
        Return UflValeur
    End Function
End Class
