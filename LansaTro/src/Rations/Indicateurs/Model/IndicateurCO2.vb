' Computes a ration's CO2 indicator and keeps its results. The constructor copies the codes from
' the DTO, loads the band thresholds, and then picks an IIndicateurCO2 calculator from
' codeAtelier. If a calculator was chosen, it runs Calculer straight away. Calculer copies each
' partial impact from that calculator into the nullable properties. The global impact combines the
' three earlier results, so the methane, small-ruminant and ration steps must run before it.
Imports LansaTro.Reporting

Namespace Rations.Indicateurs.Model
    Public Class IndicateurCO2
#Region "Propriétés"
        Public Property ImpactPetit As Nullable(Of Double)
        Public Property ImpactMethaneEnterique As Nullable(Of Double)
        Public Property ImpactConcentresRation As Nullable(Of Double)
        Public Property ImpactRation As Nullable(Of Double)
        Public Property ImpactGlobal As Nullable(Of Double)
        Private Property _dtoCO2 As dtoIndicateurs

        ''' <summary>
        ''' False when GetElement finds no row for this production and race; Bornes is then left
        ''' Nothing.
        ''' </summary>
        Friend ReadOnly Property CO2Present As Boolean
        Friend ReadOnly Property Bornes() As List(Of Borne)
        Friend ReadOnly Property CodeProduction() As Integer
        Friend ReadOnly Property CodeAtelier() As Integer
        Friend ReadOnly Property DeuxiemePhase() As Boolean
        Private ReadOnly Property IndicateurCO2Production() As IIndicateurCO2

        Public Sub New(ByVal dtoCO2 As dtoIndicateurs, ByVal dtoPremierePhase As dtoIndicateurs)
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' CodeProduction and _dtoCO2 must be set before ChargerBornes, which reads both of
            ' them.
            _CodeProduction = dtoCO2.codeProduction
            _CodeAtelier = dtoCO2.codeAtelier
            _dtoCO2 = dtoCO2
            ChargerBornes()
            _DeuxiemePhase = False

            ' Any other codeAtelier leaves IndicateurCO2Production Nothing, so Calculer is not run
            ' and every impact property stays Nothing.
            Select Case dtoCO2.codeAtelier
                Case 1 'Veau Lait
                    _IndicateurCO2Production = New IndicateurCO2VL(dtoCO2)
                Case 5 'Canard Lourd
                    _IndicateurCO2Production = New IndicateurCO2CL(dtoCO2)
                Case 3 'Bovin engraissement
                    If dtoCO2.RationBiPhase Then
                        _IndicateurCO2Production = New IndicateurCO2BEBiPhase(dtoCO2, dtoPremierePhase)
                        ' DeuxiemePhase becomes True only for a two-phase ration whose DTO is not
                        ' flagged as the first phase.
                        If dtoCO2.PremierePhase = False Then
                            _DeuxiemePhase = True
                        End If
                    Else
                        _IndicateurCO2Production = New IndicateurCO2BEUnique(dtoCO2)
                    End If
            End Select
            If Not IsNothing(Me.IndicateurCO2Production) Then
                Calculer()
            End If

        End Sub

        ''' <summary>
        ''' CalculerIndicateurGlobal reads .Value of ImpactMethaneEnterique, ImpactPetit and
        ''' ImpactRation, so those three steps must come first in this order.
        ''' </summary>
        Public Sub Calculer()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            If Not IsNothing(_dtoCO2) Then
                CalculerImpactMethaneEnterique()
                CalculerImpactPetit()
                CalculerImpactRation()
                CalculerIndicateurGlobal()
            End If
        End Sub

        Public Sub CalculerImpactMethaneEnterique()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Me.ImpactMethaneEnterique = IndicateurCO2Production.CalculerImpactMethaneEnterique()
        End Sub

        Private Sub CalculerImpactPetit()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Me.ImpactPetit = IndicateurCO2Production.CalculerImpactPetit()
        End Sub

        Private Sub CalculerImpactRation()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' The ration step fills the calculator's own properties instead of returning a value,
            ' so both are read back after the call.
            IndicateurCO2Production.CalculerImpactRation()
            Me.ImpactRation = IndicateurCO2Production.ImpactRation
            Me.ImpactConcentresRation = IndicateurCO2Production.ImpactConcentresRation
        End Sub

        Private Sub CalculerIndicateurGlobal()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            Me.ImpactGlobal = IndicateurCO2Production.CalculerIndicateurGlobal(Me.ImpactMethaneEnterique.Value, Me.ImpactPetit.Value, Me.ImpactRation.Value)
        End Sub

        Private Sub ChargerBornes()
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            ' Looks the thresholds up by CodeProduction and codeRace; the other three arguments
            ' are fixed.
            Dim ip As IndicateurProduction = IndicateurProductionRepository.GetElement(Me.CodeProduction, _dtoCO2.codeRace, 34, 0, -1)
            If IsNothing(ip) Then
                _CO2Present = False
                Exit Sub
            End If
            _CO2Present = True
            ' Builds five adjoining bands, each starting where the previous one ends: Min to Min2,
            ' Min2 to Min3, Min3 to Max2, Max2 to Max, then from Max with no end. Val turns each
            ' threshold into a number and gives 0 for text that does not begin with digits.
            _Bornes = New List(Of Borne)
            _Bornes.Add(New Borne With {.Debut = Val(ip.Min), .Fin = Val(ip.Min2)})
            _Bornes.Add(New Borne With {.Debut = Val(ip.Min2), .Fin = Val(ip.Min3)})
            _Bornes.Add(New Borne With {.Debut = Val(ip.Min3), .Fin = Val(ip.Max2)})
            _Bornes.Add(New Borne With {.Debut = Val(ip.Max2), .Fin = Val(ip.Max)})
            _Bornes.Add(New Borne With {.Debut = Val(ip.Max), .Fin = Nothing})
        End Sub
#End Region
    End Class

End Namespace
