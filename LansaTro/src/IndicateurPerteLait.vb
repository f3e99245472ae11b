' Estimates milk loss from heat stress using the THI breeding criterion and stores the result in
' the PerteLait property. Above a THI of 70, the loss grows by 0.27 per THI point.
Imports CaltalinSetup


Public Class IndicateurPerteLait
    Inherits CalculeIndicateur
    '------------------------------------------------------------------------------
    ' Indicateur pertes laits
    '------------------------------------------------------------------------------
    Private _perteLait As Single?
    'Get Set
    '------------------------------------------------------------------------------------------------
    Public Property PerteLait() As Single?
        Get
            Return _perteLait
        End Get
        Set(ByVal value As Single?)
            _perteLait = value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    ' Calculation of PerteLait Indicator 
    '----------------------------------------------------------------------------------
    Public Overrides Sub Calculer(ByVal dtoIndicateurs As dtoIndicateurs)
        ' On écrit le functionName si Mode déboguage activé
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Calcul 
        If dtoIndicateurs.criteresElevageEnCours.THI > 70 Then
            ' Rounded to one decimal: THI 78 gives 8 * 0.27 = 2.16, stored as 2.2; a THI of
            ' exactly 70 or below takes the branch that gives 0.
            _perteLait = Math.Round((dtoIndicateurs.criteresElevageEnCours.THI - 70) * 0.27, 1)
        Else
            _perteLait = 0
        End If
    End Sub

End Class
