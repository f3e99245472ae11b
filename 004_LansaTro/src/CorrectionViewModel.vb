''' <summary>
''' The corrections and calculation option of a ration: the corrections it is calculated with,
''' Ideal System, the additive method, and the option (OPTION_CALCUL: 0 standard, 1 Ideal System).
''' </summary>
Public Class CorrectionViewModel
    Implements ICloneable

    Public Property CorrectionsCalcul As New CorrectionsCalcul
    Public Property IdealSystem As Nullable(Of Boolean)
    Public Property MethodeAdditive As Boolean
    Public Property Code_production As Integer

    Private _code_option_calcul As Integer
    ''' <summary>Setting the option code also sets OptionCalcul: 1 Ideal System, any other the standard option.</summary>
    Public Property Code_option_calcul As Integer
        Get
            Return _code_option_calcul
        End Get
        Set(value As Integer)
            _code_option_calcul = value
            If value = 1 Then
                Me.OptionCalcul = New OptionCalculIdealSystem
            Else
                Me.OptionCalcul = New OptionCalculStandard
            End If
        End Set
    End Property

    Public Property OptionCalcul As IOptionCalcul = New OptionCalculStandard

    ''' <summary>
    ''' True when the requirements must first be worked out at mid-lactation (MSTI_ML): only the
    ''' early-lactation Cristal System phosphorus requirement (CalculeBesoinsVLDL) reads them.
    ''' </summary>
    Public Function RecalculBesoinsML() As Boolean
        Return Code_production = CodesProductions.VLDL AndAlso CorrectionsCalcul.CristalSystem
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copie = DirectCast(Me.MemberwiseClone(), CorrectionViewModel)
        copie.CorrectionsCalcul = CType(FunctionsApplication.CloneObjet(Me.CorrectionsCalcul), CorrectionsCalcul)
        Return copie
    End Function

    ''' <summary>
    ''' True when the production's economic criteria hold driving criteria (CRITERE_ECONOMIQUE
    ''' Critere_conduite), which PeriodeEngraissementViewModel.ChargerListes shows apart.
    ''' </summary>
    Public Function IsCriteresConduites() As Boolean
        Return CritereEconomiqueProductionRepository.ChargerListeCriteresEconomiquesByProduction(Code_production, False).Any(Function(c) c.Critere_conduite)
    End Function
End Class
