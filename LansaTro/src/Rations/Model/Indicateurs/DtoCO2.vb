' Holds a fixed set of ration and production values as ReadOnly public fields that only the
' constructor can set, so changing a value means building a new instance. Most of the values are
' nullable and may be absent. CodeProduction and the three GMQ values are plain numbers and always
' carry a value.
Namespace Rations.Model.Indicateurs

    Public Class DtoCO2
        Public ReadOnly criteresEnCours As CriteresProduction
        Public ReadOnly criteresEconomiquesEnCours As CriteresEconomiques
        Public ReadOnly criteresElevageEnCours As CriteresElevage

        ''' <summary>
        ''' Nullable(Of Double) and Double? are the same type; Nothing marks a value the caller did
        ''' not supply.
        ''' </summary>
        Public ReadOnly ApportMSTI As Nullable(Of Double)
        Public ReadOnly PV As Nullable(Of Double)
        Public ReadOnly PV_millieu_engraissement As Nullable(Of Double)
        Public ReadOnly PV_fin_engraissement As Nullable(Of Double)
        Public ReadOnly PConc As Nullable(Of Double)
        Public ReadOnly ApportMM_gkg As Nullable(Of Double)
        Public ReadOnly dMO_ration As Nullable(Of Double)
        Public ReadOnly ApportMG As Nullable(Of Double)
        Public ReadOnly PLpermise As Nullable(Of Double)
        Public ReadOnly TP As Nullable(Of Double)
        Public ReadOnly TB As Nullable(Of Double)
        Public ReadOnly CodeProduction As Integer
        Public ReadOnly GMQ_bande_predit As Double
        Public ReadOnly GMQ1Phase As Double
        Public ReadOnly GMQ2Phase As Double
        Public ReadOnly Apport_3NOP As Double?
        Public ReadOnly Apport_NDF As Double?

        ''' <summary>
        ''' Arguments are taken by position, in the same order as the fields. Many of them share the
        ''' Double type, so swapping two of them still compiles without error.
        ''' </summary>
        Public Sub New(ByVal ApportMSTI As Nullable(Of Double),
                       ByVal PV As Nullable(Of Double),
                       ByVal PV_millieu_engraissement As Nullable(Of Double),
                       ByVal PV_fin_engraissement As Nullable(Of Double),
                       ByVal PConc As Nullable(Of Double),
                       ByVal ApportMM_gkg As Nullable(Of Double),
                       ByVal dMO_ration As Nullable(Of Double),
                       ByVal ApportMG As Nullable(Of Double),
                       ByVal PLpermise As Nullable(Of Double),
                       ByVal TP As Nullable(Of Double),
                       ByVal TB As Nullable(Of Double),
                       ByVal CodeProduction As Integer,
                       ByVal GMQ_bande_predit As Double,
                       ByVal GMQ1Phase As Double,
                       ByVal GMQ2Phase As Double,
                       ByVal Apport_3NOP As Double?,
                       ByVal Apport_NDF As Double?)
            ' Me is needed because each parameter has the same name as its field; without it the
            ' parameter would be assigned to itself and the field would keep its default.
            Me.ApportMSTI = ApportMSTI
            Me.PV = PV
            Me.PV_millieu_engraissement = PV_millieu_engraissement
            Me.PV_fin_engraissement = PV_fin_engraissement
            Me.PConc = PConc
            Me.ApportMM_gkg = ApportMM_gkg
            Me.dMO_ration = dMO_ration
            Me.ApportMG = ApportMG
            Me.PLpermise = PLpermise
            Me.TP = TP
            Me.TB = TB
            Me.CodeProduction = CodeProduction
            Me.GMQ_bande_predit = GMQ_bande_predit
            Me.GMQ1Phase = GMQ1Phase
            Me.GMQ2Phase = GMQ2Phase
            Me.Apport_3NOP = Apport_3NOP
            Me.Apport_NDF = Apport_NDF
        End Sub

    End Class

End Namespace
