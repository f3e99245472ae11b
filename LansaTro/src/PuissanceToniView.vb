' Builds the display values for a growth panel from a Ration. It derives the daily gain (GMQ) and
' live weight (PV) to show, then compares that gain with the permitted gain from the current
' step's calculated indicators. It exposes formatted texts, a warning brush and visibility flags
' as properties. Rafraichit does all the work and keeps the ration in rationEnCours; it needs the
' ration's criteria and current step data to be filled in.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Media

Public Class PuissanceToniView

    Private rationEnCours As Ration

    Public Property TextGMQPermise As String
    Public Property TextIC As String
    Public Property TextGMQCarc As String
    Public Property TextGMQ As String
    Public Property TextPV As String

    Public Property Affiche As Visibility
    Public Property AfficheLogoCynobex As Visibility = Visibility.Collapsed
    Public Property AfficheLogoSyvatro As Visibility = Visibility.Collapsed

    Public Property Couleur As SolidColorBrush

    Public Sub Rafraichit(newRation As Ration)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)


        ' The colour is reset to black on every refresh so that an earlier red warning does not
        ' carry over.
        Couleur = New SolidColorBrush(Colors.Black)
        rationEnCours = newRation

        Dim GMQ As Single = newRation.CriteresViewModel.criteresProduction.GMQ
        Dim pv As Single = newRation.CriteresViewModel.criteresProduction.PV
        Dim PVCarc As Single
        Dim PoidsEntree As Single = newRation.CriteresViewModel.criteresEconomiques.PoidsEntree
        Dim Rendement As Single = newRation.CriteresViewModel.criteresEconomiques.Rendement
        Dim PVCarcasse As Single = newRation.CriteresViewModel.criteresEconomiques.PVcarc

        ' Converts carcass weight back to live weight, reading the yield as a percentage; for
        ' example, PVcarc 90 with Rendement 75 gives 120.
        PVCarc = PVCarcasse / Rendement * 100

        ' When the conduct criteria apply, the entered values are kept. Otherwise gain and weight
        ' are recomputed from the phase and rationing plan, and the gain must come first because
        ' RenvoiePV takes it as an input.
        If rationEnCours.CorrectionViewModel.IsCriteresConduites Then
            GMQ = rationEnCours.CriteresViewModel.criteresProduction.GMQ
            pv = rationEnCours.CriteresViewModel.criteresProduction.PV
        Else
            GMQ = Ration.RenvoieGMQBande(rationEnCours.RationBiPhase, rationEnCours.PremierePhase, GMQ, rationEnCours.GMQ_bande, rationEnCours.Plan_rationnement)
            pv = Ration.RenvoiePV(rationEnCours.RationBiPhase, rationEnCours.PremierePhase, pv, GMQ, PVCarc, PoidsEntree)
        End If
        '--- Indicateur GMQ, PV, IC, GMQ carc
        '---
        If Math.Abs(GMQ - rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQPermise) > 100 Then
            ' The warning is red when the shown gain differs from the permitted gain by more than
            ' 100 in either direction; for example, 850 against 720 gives a gap of 130.
            Couleur = DirectCast(Application.Current.FindResource("ColorRed"), SolidColorBrush)
        End If

        ' The "##0" format rounds to a whole number with no thousands separator.
        TextGMQPermise = Format(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQPermise, "##0")
        TextIC = Traduire("IC sec : ") & FunctionsApplication.Arrondi(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.IndiceConsommation)
        TextGMQCarc = Traduire("GMQ carc : ") & Format(rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQCarcasse, "##0")
        TextGMQ = Traduire("GMQ : ") & Format(GMQ, "##0")
        TextPV = Traduire("PV : ") & Format(pv, "##0")


        '---
        '--- Logo Syvatro ou Cynobex
        '---
        If LOGO_SOCIETE = "SYVATRO" Then
            ' These flags are only ever set to Visible here; their Collapsed starting value comes
            ' from the property initialisers.
            AfficheLogoSyvatro = Visibility.Visible
        Else
            AfficheLogoCynobex = Visibility.Visible
        End If

        '---
        '--- Gestion de l'affichage
        '---
        If rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul.GMQPermise <= 0 Then
            Affiche = Visibility.Collapsed
        Else
            Affiche = Visibility.Visible
        End If

    End Sub
End Class
