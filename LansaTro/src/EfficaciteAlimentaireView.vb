' Holds the display state of a feed-efficiency indicator, which Rafraichit fills from the current
' ration's step data. Rafraichit first hides the block and sets the translated name and a unit
' chosen by the GestionInterfaces.ApplicationJalveLio.Icownic flag. It reads values only when the
' chain from ration to calculated indicator list is non-null. Then the ration's production code
' picks between a VL panel (ECM per intake value) and a BE panel (consumption index and carcass
' daily gain).
Imports System.Windows

Public Class EfficaciteAlimentaireView

#Region "Properties"

    Public Property NomIndicateur As String

    Public Property AfficheEfficacite As Visibility

    Public Property AfficheGMQCarc As Visibility

    Public Property Valeur As Single

    Public Property ValeurIC As Single

    Public Property ValeurGMQCarc As Single

    Public Property UniteMesure As String

    Public Property AfficheVL As Visibility

    Public Property AfficheBE As Visibility

#End Region

#Region "Functions"

    Public Sub Rafraichit(rationEnCours As Ration, detailRation As Boolean)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Starting collapsed keeps the block hidden when data is missing, the production code
        ' matches neither list, or the relevant value is not positive.
        Me.AfficheEfficacite = Visibility.Collapsed
        Me.NomIndicateur = TraitementChaines.Traduire("Efficacité alimentaire")

        If GestionInterfaces.ApplicationJalveLio.Icownic = True Then
            Me.UniteMesure = TraitementChaines.Traduire("kg PL7 / kg de MSI")
        Else
            Me.UniteMesure = TraitementChaines.Traduire("Kg ECM / kg de MSI")
        End If

        If IsNothing(rationEnCours) = False AndAlso IsNothing(rationEnCours.EtapeEnCours) = False AndAlso IsNothing(rationEnCours.EtapeEnCours.Donnees) = False AndAlso IsNothing(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul) = False Then

            ' AfficheVL and AfficheBE are reset only inside this branch, so when any link in the
            ' chain is Nothing they keep their previous values.
            Me.AfficheVL = Visibility.Collapsed
            Me.AfficheBE = Visibility.Collapsed

            Select Case rationEnCours.Code_production
                Case 2, 4, 3, 51, 6, 8, 53, 7, 10, 11, 12, 56
                    Me.AfficheVL = Visibility.Visible
                    ' Valeur is set even for zero or negative input, but the block is shown only
                    ' when the raw ECMMSI value is above zero.
                    Me.Valeur = Arrondi(Val(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.ECMMSI))

                    If Val(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.ECMMSI) > 0 Then
                        Me.AfficheEfficacite = Visibility.Visible
                    End If

                Case 20, 22, 52, 24, 26, 28
                    If detailRation = False Then
                        Me.AfficheBE = Visibility.Visible
                        ' When GMQPermise is not positive, ValeurIC and ValeurGMQCarc keep
                        ' whatever they held before.
                        If rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQPermise > 0 Then
                            ' Format yields a two-decimal string that is converted back to Single,
                            ' so 5.678 becomes "5.68" and then 5.68.
                            Me.ValeurIC = Format(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.IndiceConsommation, "##0.00")
                            ' Math.Round with zero digits rounds midpoints to even, so 812.5 gives
                            ' 812.
                            Me.ValeurGMQCarc = Math.Round(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQCarcasse, 0)

                            Me.AfficheEfficacite = Visibility.Visible
                        Else
                            Me.AfficheEfficacite = Visibility.Collapsed
                        End If

                    Else
                        Me.AfficheEfficacite = Visibility.Collapsed
                    End If

                    ' Runs whatever detailRation is, so GMQ carcass visibility follows only the
                    ' code, and code 26 always hides it.
                    If rationEnCours.Code_production = 26 Then
                        Me.AfficheGMQCarc = Visibility.Collapsed
                    Else
                        Me.AfficheGMQCarc = Visibility.Visible
                    End If
            End Select

        End If
    End Sub

#End Region

End Class
