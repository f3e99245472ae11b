' Provides the OptipHibre indicator, whose Calculer ignores the dtoIndicateurs argument, sets the
' value to 10 and then floors it at zero.
Imports CaltalinSetup


Public Class IndicateurOptipHibre
    Inherits CalculeIndicateur
    '------------------------------------------------------------------------------
    ' Indicateur OptipHibre
    '------------------------------------------------------------------------------
    Private _optipHibre As Single
    'Get Set
    '------------------------------------------------------------------------------------------------
    Public ReadOnly Property OptipHibre() As Single
        Get
            ' Returns the value set by the last Calculer call, or 0 before any call.
            Return _optipHibre
        End Get
    End Property

    '----------------------------------------------------------------------------------
    ' Calculation of OptipHibre Indicator 
    '----------------------------------------------------------------------------------
    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        ' On écrit le functionName si Mode déboguage activé
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Calcul 
        _optipHibre = 10
        ' Negative results are clamped to 0, so OptipHibre is never below zero.
        If _optipHibre < 0 Then
            _optipHibre = 0
        End If
    End Sub

End Class
