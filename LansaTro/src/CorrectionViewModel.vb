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

    ''' <summary>Ideal System is offered only in the premium version (VERSION_PREMIUM; UF/PDI otherwise).</summary>
    Public Function IdealSystemDisponible() As Boolean
        Return VERSION_PREMIUM
    End Function

    ''' <summary>
    ''' The protein system follows the option (IdealSystem, else OptionCalcul): the standard option
    ''' counts in PDI; Ideal System in MAT or PMS (RATION_MAT), a ration already on one of them keeping it.
    ''' </summary>
    Public Sub ChargerListeCorrectionsCalcul()
        If Not If(IdealSystem, OptionCalcul.IdealSystem()).GetValueOrDefault Then
            CorrectionsCalcul.SystemeProteique = SystemeProteique.PDINPDIE
        ElseIf CorrectionsCalcul.SystemeProteique = SystemeProteique.PDINPDIE Then
            CorrectionsCalcul.SystemeProteique = If(RATION_MAT, SystemeProteique.MAT, SystemeProteique.PMS)
        End If
    End Sub

    Public Sub ChargerListeCorrections()
        ChargerListeCorrectionsCalcul()
    End Sub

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
