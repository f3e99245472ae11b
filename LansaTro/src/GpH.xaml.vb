''' <summary>
''' GpH of the ration: a cursor on the scale between the Min and Max of its indicator.
''' </summary>
Public Class GpH

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Rafraichit(ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim vue As New GpHView
        vue.Rafraichit(ration)
        Me.DataContext = vue
    End Sub

End Class

''' <summary>
''' What the GpH panel shows, worked out from the ration as the printed GpH panel does.
''' </summary>
Public Class GpHView

    Private Const LargeurEchelle As Single = 200

    Public Property Affiche As Visibility = Visibility.Collapsed
    Public Property AfficheEchelle As Visibility = Visibility.Collapsed
    Public Property Titre As String
    Public Property Valeur As String
    Public Property ValeurMin As String
    Public Property ValeurMax As String
    Public Property PositionCurseur As Single

    Public Sub Rafraichit(ByVal ration As Ration)
        ' No indicator for this production and breed: nothing is shown.
        Dim indicateur = IndicateurProductionRepository.GetElement(ration.Code_production, ration.Code_race, Declarations.CodesIndicateurs.GPH, 0, -1)
        If IsNothing(indicateur) Then Exit Sub

        Dim minValue As Single = Math.Round(Val(indicateur.Min), 2)
        Dim maxValue As Single = Math.Round(Val(indicateur.Max), 2)
        Dim valeurGpH As Single = ration.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GpH

        Titre = TraitementChaines.Traduire("Valeur GpH", False, False, "")
        ValeurMin = Format(minValue, "0.0#")
        ValeurMax = Format(maxValue, "0.0#")
        Affiche = Visibility.Visible
        If valeurGpH < minValue - 0.001 Or valeurGpH > maxValue Or maxValue <= minValue Then
            ' Outside the scale only the number is shown; administrators see two decimals.
            Valeur = Format(valeurGpH, If(Declarations.ADMINISTRATEUR, "0.0#", "0.0"))
        Else
            Valeur = Format(valeurGpH, "0.00")
            PositionCurseur = LargeurEchelle * (valeurGpH - minValue) / (maxValue - minValue)
            AfficheEchelle = Visibility.Visible
        End If
    End Sub

End Class
