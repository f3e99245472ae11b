' Shows a crystal-system curve for each trace-element nutrient of a ration's current step, hosted
' directly in a window. Init receives the parent page and the ration, then prepares a nutrient
' list: it sets visibility, applies the ideal-system display order and, when working in fractions,
' converts values to normal format. Only at step 4 or 4.5 does Init show the group and call
' RafraichitCristalSystem, which rebuilds the curve stack. Init must run before the right-click
' handler, because that handler reads rationEnCours.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class RationCrystalSystem
    Inherits Page
    Private rationEnCours As Ration
    Private ParentPage As CalculRation

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitFermer()

    End Sub
    Public Sub Init(page As CalculRation, ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ParentPage = page
        rationEnCours = ration

        Dim listeNutriments As List(Of NutrimentCalcul) = FunctionsApplication.CloneListe(Of NutrimentCalcul)(ration.EtapeEnCours.Donnees.ListeNutrimentsCompleteEtapeEnCours)
        For Each nutr As NutrimentCalcul In listeNutriments
            nutr.Etat.Visible = Visibility.Visible
        Next

        ' The order is applied before fraction adjustment and before the hiding pass below, so
        ' those steps see the reordered list.
        rationEnCours.ChangerOrdreAffichageIdealSystem(listeNutriments)

        'calcul des valeurs au format normal si on travaille en fraction
        If rationEnCours.CodeAtelier = 3 Then
            listeNutriments = GestionDonnees.AjusteNutrimentsFractions(listeNutriments)
        End If

        For Each nutr As NutrimentCalcul In listeNutriments
            ' Nutrients not flagged for display are collapsed only after the earlier pass made
            ' every nutrient visible.
            If Not nutr.NutrimentX.Affiche Then nutr.Etat.Visible = Visibility.Collapsed
        Next

        Dim visibilite As Boolean = False
        ' Any other step number, such as 3 or 5, collapses the group and builds no curves.
        If rationEnCours.EtapeEnCours.Numero = 4 Or rationEnCours.EtapeEnCours.Numero = 4.5 Then
            visibilite = True
        End If

        If visibilite Then
            grpCristalSystem.Visibility = Visibility.Visible
            ' The group is made visible first, but the refresh collapses it again if the
            ' CristalSystem correction is off.
            RafraichitCristalSystem()
        Else
            grpCristalSystem.Visibility = Visibility.Collapsed
        End If

    End Sub
    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' The page must be the direct content of a Window, since Parent is converted to Window
        ' without a check.
        Dim win As Window = Me.Parent
        win.Close()
    End Sub
    Private Sub RafraichitCristalSystem()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If rationEnCours.CorrectionViewModel.CorrectionsCalcul.CristalSystem Then
            grpCristalSystem.Visibility = Visibility.Visible
        Else
            grpCristalSystem.Visibility = Visibility.Collapsed
        End If

        ' Only trace-element nutrients are kept, sorted by display order, and each gets one curve.
        Dim ls As List(Of NutrimentCalcul) = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours
        Dim query = From nutr As NutrimentCalcul In ls
                   Where nutr.NutrimentX.Oligo_element
                   Order By nutr.NutrimentX.Ordre_affichage
                   Select nutr
        Dim listeNutriments = query.ToList

        ' The stack is cleared so that calling the refresh again replaces the curves instead of
        ' adding duplicates.
        stkCystalSystem.Children.Clear()

        ' The shared error flag is reset before the curves are evaluated.
        ERREUR_EVAL = False

        If rationEnCours.CorrectionViewModel.CorrectionsCalcul.CristalSystem Then

            For Each nutClass As NutrimentCalcul In listeNutriments
                Dim courbeSuperView As New CourbeCristalSystem
                courbeSuperView.Margin = New Thickness(0, 0, 0, 0)
                stkCystalSystem.Children.Add(courbeSuperView)
                Dim CourbeView As New CourbeCristalSystemView

                ' The view model is computed from the ration and the nutrient, then bound as the
                ' DataContext of the control already added to the stack.
                CourbeView.Rafraichit(rationEnCours, nutClass, Nothing, -1)
                courbeSuperView.DataContext = CourbeView
            Next
        End If

    End Sub

    Private Sub AppuisMouseEnter(sender As Object, e As Input.MouseEventArgs) Handles stkCystalSystem.MouseEnter
        ' OverrideCursor applies to the whole application, so the leave handler must reset it to
        ' Nothing.
        Mouse.OverrideCursor = Cursors.Help
    End Sub
    Private Sub AppuisMouseLeave(sender As Object, e As Input.MouseEventArgs) Handles stkCystalSystem.MouseLeave
        Mouse.OverrideCursor = Nothing
    End Sub
    Private Sub StkCystalSystemMouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles stkCystalSystem.MouseRightButtonDown
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        FunctionsApplication.AfficheAppui(Appuis.CristalSystem, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub
End Class
