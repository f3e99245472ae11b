' Shows the current ration's crystal system curves in a WPF control: one curve view per trace
' element, plus a close button and a button that opens a modal dialog. The constructor only
' translates the form and sets up the button bar, so Init must be called with the parent page and
' ration before anything else. Init stores both and runs InitialiserForm. InitialiserForm sets
' nutrient visibility flags, decides whether the curve group is shown and calls
' RafraichitCristalSystem to rebuild the curves. RafraichitBoutons reruns that whole setup.
Imports System.Windows
Imports System.Windows.Input
Imports LansaTro.ModuleRegionalViewModel

Partial Public Class CrystalSystemIcownic

#Region "Loaded Event"
    Dim rationEnCours As Ration
    Private ParentPage As CalculRation
    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        TraduireForm(me)
        ucBandeauButtons.initFermer()

        If EstGestionMineralCarteOptimisationParRationActive() Then 
            ucBandeauButtons.AfficherBtnMineralCarte()
        End If
    End Sub
    ''' <summary>
    ''' Every other handler dereferences rationEnCours, so this must run before the control is used.
    ''' </summary>
    Public Sub Init(ByVal page As CalculRation, byVal ration as Ration)
        ecritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ParentPage = page
        rationEnCours = ration

        initialiserForm()
    End Sub

    Private Sub InitialiserForm()
        Dim listeNutrimentsIdealSystem As List(Of NutrimentCalcul) = CloneListe(rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsCompleteEtapeEnCours)
        Dim grpCrystalSystemVisible As Boolean

        ' Every nutrient is first made visible so that a flag collapsed by an earlier run does not
        ' linger. The loop below then collapses the nutrients whose NutrimentX.affiche is false.
        For Each nutriment As NutrimentCalcul In listeNutrimentsIdealSystem
            nutriment.etat.visible = Visibility.Visible
        Next

        'On applique l ordre d'affichage des nutriments
        rationEnCours.ChangerOrdreAffichageIdealSystem(listeNutrimentsIdealSystem)
        ' Only when CodeAtelier is 3 is the list replaced by the result of
        ' AjusteNutrimentsFractions. The hiding loop then works on that returned list.
        If (rationEnCours.CodeAtelier = 3) Then
            listeNutrimentsIdealSystem = GestionDonnees.AjusteNutrimentsFractions(listeNutrimentsIdealSystem)
        End If

        For Each nutriment As NutrimentCalcul In listeNutrimentsIdealSystem
            If Not nutriment.NutrimentX.affiche Then
                nutriment.etat.visible = Visibility.Collapsed
            End If
        Next


        grpCrystalSystemVisible = False
        ' numero is compared with 4.5, so steps 4 and 4.5 both qualify. RafraichitCristalSystem
        ' can still collapse the group again when the CristalSystem correction is off, so the
        ' group appears only when both conditions hold.
        If rationEnCours.EtapeEnCours.numero = 4 Or rationEnCours.EtapeEnCours.numero = 4.5 Then grpCrystalSystemVisible = True

        If grpCrystalSystemVisible Then
            'conditionne l'affichage de la grille en fonction du cristal système
            grpCristalSystem.Visibility = Visibility.Visible
            RafraichitCristalSystem()
        Else
            grpCristalSystem.Visibility = Visibility.Collapsed
        End If

        If IsNothing(rationEnCours) OrElse IsNothing(rationEnCours.CdcEnCours)  Then
            ' The button is marked as calculated only when the ration has a current CdcEnCours.
            ucBandeauButtons.btnMineralALaCarte.IsCalcule = False
        Else
            ucBandeauButtons.btnMineralALaCarte.IsCalcule = True
        End If
    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' This assumes the control is placed directly as a Window's content; any other parent
        ' makes the cast fail.
        Dim parentWindow As Window = CType(Me.Parent, Window)
        parentWindow.Close()
    End Sub

    Private Sub RafraichitCristalSystem()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (rationEnCours.CorrectionViewModel.CorrectionsCalcul.CristalSystem) Then
            grpCristalSystem.Visibility = Visibility.Visible
        Else
            grpCristalSystem.Visibility = Visibility.Collapsed
        End If

        ' Only trace elements (Oligo_element) from the current step's list are used, not the
        ' complete list, and they are ordered by Ordre_affichage.
        Dim lstNutrSystoleIcownic As List(Of NutrimentCalcul) = rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours.
            Where(Function(nutr) nutr.NutrimentX.Oligo_element).
            OrderBy(Function(emp) emp.NutrimentX.Ordre_affichage).ToList()
        Dim courbeCrystal As CourbeCristalSystemIcownic
        Dim courbeCrystalModele As CourbeCristalSystemView

        'On vide la colonne d'affichage des grilles
        stkCystalSystem.Children.Clear()
        'remise à zéro de la pour éviter le blocage permanant
        ERREUR_EVAL = False
        ' The panel was cleared just above, so repeated refreshes do not stack duplicate curves.
        ' When the correction is off, the panel stays empty.
        If (rationEnCours.CorrectionViewModel.CorrectionsCalcul.CristalSystem) Then
            'Affiche le programme de cristal système
            For Each nutriment As NutrimentCalcul In lstNutrSystoleIcownic
                courbeCrystal = New CourbeCristalSystemIcownic()
                courbeCrystal.Margin = New Thickness(0, 0, 0, 0)
                stkCystalSystem.Children.Add(Courbecrystal)

                courbeCrystalModele = new CourbeCristalSystemView()
                ' Each curve gets its own view model, filled from the ration and the single
                ' nutrient it displays.
                courbeCrystalModele.Rafraichit(rationEnCours, nutriment, Nothing, -1)
                courbeCrystal.DataContext = courbeCrystalModele
            Next
        End If
    End Sub

    Friend Sub RafraichitBoutons()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' This rebuilds the curves as well, not just the buttons.
        initialiserForm()
    End Sub

#End Region

#Region "GestionDesAppuis"

    Private Sub AppuisMouseEnter(sender As Object, e As Input.MouseEventArgs) Handles stkCystalSystem.MouseEnter
        ' OverrideCursor applies application-wide, so MouseLeave must reset it to Nothing.
        Mouse.OverrideCursor = Cursors.Help
    End Sub

    Private Sub AppuisMouseLeave(sender As Object, e As Input.MouseEventArgs) Handles stkCystalSystem.MouseLeave
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub StkCystalSystemMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles stkCystalSystem.MouseRightButtonDown
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' A right-click on the curve panel opens the help for the crystal system topic.
        AfficheAppui(Appuis.CristalSystem, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

#End Region

    Private Sub ucBandeauButtons_BtnMineralCarteClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnMineralCarteClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim pageCDC As New CDC_calcul()
        Dim CDCVM As New CDCCalculViewModel(rationEnCours)
        Dim windowCDC As WindowVide = Nothing

        pagecdc.DataContext = CDCVM
        ' This gives the dialog page a reference back to this control.
        pageCDC.pageBilan = Me

        windowCDC = New WindowVide()
        windowCDC.Owner = CType(Me.Parent, Window)
        windowCDC.Content = pageCDC
        ' ShowDialog blocks until the dialog closes. The owner is this control's parent window.
        windowCDC.ShowDialog()

    End Sub

End Class
