''' <summary>
''' Computes Balance as the ratio of the current nutrients' Lysdi to Medti, or 0 when Medti is 0,
''' replacing any earlier value on each call. Example: Lysdi 6.6 and Medti 2.2 give 3.
''' </summary>
Public Class IndicateurBalance
    Inherits CalculeIndicateur

    Private _balance As Single
    Public Property Balance() As Single
        Get
            Return _balance
        End Get
        Set(ByVal value As Single)
            _balance = value
        End Set
    End Property

    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim leLysine As Single = dtoIndicateurs.nutrimentsEnCours.Lysdi
        Dim leMethio As Single = dtoIndicateurs.nutrimentsEnCours.Medti

        If leMethio = 0 Then
            Balance = 0
        Else
            Balance = leLysine / leMethio
        End If


    End Sub
End Class
