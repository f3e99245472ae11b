' Computes a fibre percentage and the vertical position of an arrow on a three-zone gauge. The
' zone thresholds come from an indicator looked up by production and breed. Rafraichit returns
' True only when the indicator exists and the rounded value is positive.
Imports System.Windows

Public Class FibreView

#Region "Properties"

    Public Property AfficheFibre As Visibility

    Public Property ValeurFibre As Single

    Public Property Valeur As String

    Public Property TopArrow As Single

    Public Property PoucentageZone As Single

#End Region

#Region "functions"

    Public Function Rafraichit(RationEnCours As Ration, Optional donneesEnCours As DonneesCalcul = Nothing) As Boolean
        Dim indicateur As IndicateurProduction
        Dim DNDF As Single
        Dim Top1 As Integer
        Dim Top2 As Integer
        Dim Top3 As Integer

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Callers can pass other calculated data; without it the ration's current step data is
        ' used.
        If IsNothing(donneesEnCours) Then donneesEnCours = RationEnCours.EtapeEnCours.Donnees

        ' With no indicator, only AfficheFibre changes; the other properties keep their old
        ' values.
        indicateur = IndicateurProductionRepository.GetElement(RationEnCours.Code_production, RationEnCours.Code_race, 42, 0, -1)

        If IsNothing(indicateur) Then
            Me.AfficheFibre = Visibility.Collapsed
            Return False
        End If

        DNDF = Val(donneesEnCours.IndicateurDonneesViewModel.ListeIndicateursCalcul.DNDF)
        ' DNDF is a fraction, so 0.347 gives 34.7, which rounds to 35.
        Me.ValeurFibre = Math.Round(DNDF * 100)

        ' Zone heights stacked from the top of the gauge (61, 62, 62, total 185); the arrow's top
        ' falls as the value rises.
        Top1 = 61
        Top2 = 62
        Top3 = 62

        If Me.ValeurFibre > indicateur.Max Then
            ' With Max 40, Max2 30 and value 50: (50-40)/(100-40)=0.167, so TopArrow is
            ' 61-10.2=50.8.
            Me.PoucentageZone = (Me.ValeurFibre - indicateur.Max) / (100 - indicateur.Max)
            Me.TopArrow = Top1 - Top1 * Me.PoucentageZone
        ElseIf Me.ValeurFibre > indicateur.Max2 Then
            Me.PoucentageZone = (Me.ValeurFibre - indicateur.Max2) / (indicateur.Max - indicateur.Max2)
            ' With Max 40, Max2 30 and value 35: 5/10=0.5, so TopArrow is 62+61-31=92.
            Me.TopArrow = Top2 + Top1 - Top2 * Me.PoucentageZone
        Else
            Me.PoucentageZone = Me.ValeurFibre / indicateur.Max2
            ' Value 0 puts the arrow at the bottom, 185.
            Me.TopArrow = Top3 + Top2 + Top1 - Top3 * Me.PoucentageZone
        End If


        Me.Valeur = Me.ValeurFibre & " %"
        ' A zero value still sets the arrow and text but hides the gauge.
        If Me.ValeurFibre > 0 Then
            Me.AfficheFibre = Visibility.Visible
            Return True
        Else
            Me.AfficheFibre = Visibility.Collapsed
            Return False
        End If
    End Function

#End Region

End Class
