' A WPF page that shows an individual supplementation assessment for one ration. Init stores the
' ration, writes the heading, fills one of two indicator layouts, and binds a nutrient list sorted
' by display order to dgNutriments. The GestionInterfaces.ApplicationJalveLio.Icownic flag chooses
' the layout. Each layout walks the ration's indicator list and refreshes the control matched to
' each indicator code. The Close button and the right-click handlers read rationEnCours, which
' Init sets, so Init has to run before the page is used.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Reflection
Imports System.Windows.Media.Effects
Imports System.Windows.Input

Public Class BilanComplementation
    Inherits Page

    ''' <summary>
    ''' Ration passed to Init; both refresh paths and every right-click handler read it.
    ''' </summary>
    Public rationEnCours As Ration


#Region "INITIALISATION"
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ucBandeauButtons.InitFermer()

        ' Runs after InitializeComponent, so the named controls exist when the page is translated.
        GestionApplication.TraduireForm(Me)
    End Sub

    ''' <summary>
    ''' niveauFin defaults to 0, and 0 means a single level rather than a range.
    ''' </summary>
    Public Sub Init(donneesEnCours As DonneesCalcul, ration As Ration, niveau As Single, Optional niveauFin As Single = 0)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        rationEnCours = ration

        ' With niveau 25 and niveauFin 0 the heading ends "25 l"; with niveau 10 and niveauFin 30
        ' it ends "10 - 30 jours". The Single values are formatted with the current culture, so
        ' 12.5 shows as "12,5" under French settings.
        If niveauFin = 0 Then
            lblNiveau.Text = TraitementChaines.Traduire("Bilan complémentation individuelle ", False, False, "") & niveau & " l"
        Else
            lblNiveau.Text = TraitementChaines.Traduire("Bilan complémentation individuelle ", False, False, "") & niveau & " - " & niveauFin & TraitementChaines.Traduire(" jours", False, False, "")
        End If
        ' Only one layout is filled; each refresh method shows its own grid and collapses the
        ' other.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            RafraichitIndicateursIcownic(donneesEnCours)
        Else
            RafraichitIndicateursCaltalin(donneesEnCours)
        End If

        Dim nutriments As List(Of NutrimentCalcul) = CloneListe(donneesEnCours.ListeNutrimentsCompleteEtapeEnCours)

        dgNutriments.Visibility = Visibility.Visible
        ' Runs before the OrderBy at the end of Init, which sorts on NutrimentX.Ordre_affichage.
        rationEnCours.ChangerOrdreAffichageIdealSystem(nutriments)
        ' For CodeAtelier 3 only, the list is replaced by the one AjusteNutrimentsFractions
        ' returns, and later steps use that list.
        If rationEnCours.CodeAtelier = 3 Then
            nutriments = AjusteNutrimentsFractions(nutriments)
        End If
        ' A row is collapsed when NutrimentX.Affiche is false; rows with Affiche true keep
        ' whatever Etat.Visible they already had and are not forced visible.
        For Each nutriment As NutrimentCalcul In nutriments
            If Not nutriment.NutrimentX.Affiche Then
                nutriment.Etat.Visible = Visibility.Collapsed
            End If
        Next
        ' OrderBy is a stable sort, so nutrients with equal Ordre_affichage keep their list order.
        ' ToList gives the grid a fixed list.
        dgNutriments.ItemsSource = nutriments.OrderBy(Function(emp) emp.NutrimentX.Ordre_affichage).ToList
    End Sub

#End Region

#Region "INDICATEURS CALTALIN"

    ''' <summary>
    ''' Rafraichit tous les modules aves les données en paramètre
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RafraichitIndicateursCaltalin(donneesEnCours As DonneesCalcul)
        grdIcownic.Visibility = Visibility.Collapsed
        grdCaltalin.Visibility = Visibility.Visible
        ' The inputs/needs module and the economic module are refreshed every time, whatever
        ' indicators the ration has.
        ucApportsBesoins.Rafraichit(donneesEnCours, rationEnCours.CorrectionViewModel.CorrectionsCalcul, rationEnCours.Code_production.Value, rationEnCours)
        indiBilletBanque.Rafraichit(donneesEnCours, rationEnCours.CriteresViewModel.ListeCalculCritereEconomique, rationEnCours.Code_production.Value, rationEnCours, True)
        ' Collapses the ten pie charts first, so a chart whose code never appears in
        ' ListeIndicateur stays hidden.
        For Each indicateur As Camembert In {indiGLUF4, indiMAF4, indiGR, indiMGR, indiMGP, indiMPR, indiMPI, indiIdealPro, indiEFFI4, indiEffiMat}
            indicateur.Visibility = Visibility.Collapsed
        Next

        ' Codes with no Case are ignored. If a code appears twice, its control is refreshed twice
        ' and the later entry wins.
        For Each indicateur As IndicateurCalcul In rationEnCours.IndicateurViewModel.ListeIndicateur
            Select Case indicateur.Code_indicateur
                Case 1 'GLUF4
                    indiGLUF4.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 2 'MAF4
                    indiMAF4.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 3 'GR
                    indiGR.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                ' Codes 20 and 21 both feed indiMGR. When both are present, whichever comes later
                ' in the list is what indiMGR shows.
                Case 20, 21 'MG
                    indiMGR.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 22 'MGP
                    indiMGP.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 6 'MPR
                    indiMPR.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 7 'MPI
                    indiMPI.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 12
                    indiIdealPro.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 14
                    indiEFFI4.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 35
                    indiEffiMat.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
            End Select
        Next
    End Sub

#End Region

#Region "INDICATEURS ICOWNIC"
    ''' <summary>
    ''' Cache tous les module
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CacherTousLesIndicateurs()
        ' Collapses controls from both layouts, the Caltalin pie charts and grpApportsBesoins as
        ' well as the Icownic controls. ucEconomique is not in the list, so it keeps the state set
        ' by RafraichitIndicateursIcownic.
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        grpApportsBesoins.Visibility = Visibility.Collapsed
        indiBilletBanque.Visibility = Visibility.Collapsed
        indiGLUF4.Visibility = Visibility.Collapsed
        indiMAF4.Visibility = Visibility.Collapsed
        indiMGR.Visibility = Visibility.Collapsed
        indiMGP.Visibility = Visibility.Collapsed
        indiMPR.Visibility = Visibility.Collapsed
        indiMPI.Visibility = Visibility.Collapsed
        indiGR.Visibility = Visibility.Collapsed
        indiIdealPro.Visibility = Visibility.Collapsed
        indiEffiMat.Visibility = Visibility.Collapsed
        indiEFFI4.Visibility = Visibility.Collapsed
        ucGLFlashIcownic.Visibility = Visibility.Collapsed
        ucGLRumIcownic.Visibility = Visibility.Collapsed
        ucGLPassIcownic.Visibility = Visibility.Collapsed
        ucLysDiIcownic.Visibility = Visibility.Collapsed
        ucMetDiIcownic.Visibility = Visibility.Collapsed
        ucMAFlashIcownic.Visibility = Visibility.Collapsed
        ucMAPassIcownic.Visibility = Visibility.Collapsed
        ucMARumIcownic.Visibility = Visibility.Collapsed
        ucMGPassIcownic.Visibility = Visibility.Collapsed
        ucMGRumIcownic.Visibility = Visibility.Collapsed
        ucBACAIcownic.Visibility = Visibility.Collapsed
        ucRisqueAcidogeneIcownic.Visibility = Visibility.Collapsed
        ucSynchroRuminaleIcownic.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' défini qujel indicateur rafraichir ou cacher selon la ration
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RafraichitIndicateursIcownic(donneesEnCours As DonneesCalcul)
        ' Shows only the Icownic grid, the reverse of the Caltalin path.
        grdIcownic.Visibility = Visibility.Visible
        grdCaltalin.Visibility = Visibility.Collapsed
        ' Refreshed before the hiding step and never hidden by it.
        ucEconomique.Rafraichit(rationEnCours, donneesEnCours)

        ' Must come before the loop; called after it, it would collapse the controls that were
        ' just refreshed.
        CacherTousLesIndicateurs()
        ' The codes map differently here than in the Caltalin path. For example, code 3 refreshes
        ' ucGLPassIcownic here but indiGR there, and code 21 has no Case here.
        For Each indicateur As IndicateurCalcul In rationEnCours.IndicateurViewModel.ListeIndicateur
            Select Case indicateur.Code_indicateur
                Case 1 'GLFlash
                    ucGLFlashIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 47 'GLRum
                    ucGLRumIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 3 'GLPass
                    ucGLPassIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 49 'LysDi
                    ucLysDiIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 48 'MAFlash
                    ucMAFlashIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 6 'MARum
                    ucMARumIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 7 'MAPass
                    ucMAPassIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 50 'MetDi
                    ucMetDiIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 20 'MGRum
                    ucMGRumIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 22 'MGPass
                    ucMGPassIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 51 'BACA
                    ucBACAIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 52 'SR
                    ucSynchroRuminaleIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)
                Case 44 'Risque acidogène
                    ucRisqueAcidogeneIcownic.Rafraichit(donneesEnCours, indicateur.Code_indicateur, rationEnCours, False)

            End Select
        Next

    End Sub
#End Region

#Region "Bouton Fermer"

    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' The page must be the direct Content of a Window. Any other kind of parent makes CType
        ' throw, and a parent of Nothing makes Close throw.
        Dim pageparent As Window = CType(Me.Parent, Window)
        pageparent.Close()

    End Sub

#End Region

#Region "Appuis"
    Private Sub AppuisMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles indiIdealPro.MouseEnter, indiGR.MouseEnter, indiGLUF4.MouseEnter, indiMAF4.MouseEnter, indiMGP.MouseEnter, indiMGR.MouseEnter, indiMPI.MouseEnter, indiMPR.MouseEnter, indiEFFI4.MouseEnter
        ' OverrideCursor applies to the whole application, not just this control, until
        ' AppuisMouseLeave clears it. The help cursor covers nine pie charts; indiEffiMat is not
        ' handled.
        Mouse.OverrideCursor = Cursors.Help
    End Sub

    Private Sub AppuisMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles indiIdealPro.MouseLeave, indiGR.MouseLeave, indiGLUF4.MouseLeave, indiMAF4.MouseLeave, indiMGP.MouseLeave, indiMGR.MouseLeave, indiMPI.MouseLeave, indiMPR.MouseLeave, indiEFFI4.MouseLeave
        ' Clears the application-wide cursor override, so each element shows its own cursor
        ' again.
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub IndiGLUF4MouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles indiGLUF4.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Right-click opens the help for GLUF4. Every right-click handler below makes the same
        ' call and differs only in the Appuis member passed.
        AfficheAppui(Appuis.GLUF4, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiMAF4MouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles indiMAF4.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Uses the same production and workshop as the other handlers, both read from
        ' rationEnCours.ProductionX.
        AfficheAppui(Appuis.MAF4, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiEffi4MouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles indiEFFI4.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Handles indiEFFI4 only; indiEffiMat, shown for code 35, has no right-click handler.
        AfficheAppui(Appuis.EFFI4, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiGRMouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles indiGR.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' indiGR shows code 3, and its help is Appuis.GR.
        AfficheAppui(Appuis.GR, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiMGRMouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles indiMGR.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' indiMGR can show either code 20 or code 21, but right-click always opens Appuis.MGR.
        AfficheAppui(Appuis.MGR, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiMGPMouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles indiMGP.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' indiMGP shows code 22, and its help is Appuis.MGP.
        AfficheAppui(Appuis.MGP, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiMPRMouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles indiMPR.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' indiMPR shows code 6, and its help is Appuis.MPR.
        AfficheAppui(Appuis.MPR, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiMPIMouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles indiMPI.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' indiMPI shows code 7, and its help is Appuis.MPI.
        AfficheAppui(Appuis.MPI, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiIdealProMouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles indiIdealPro.MouseRightButtonUp
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        ' indiIdealPro shows code 12. Like the other handlers it passes 0 and Nothing as the last
        ' two arguments. None of these handlers covers the Icownic controls.
        AfficheAppui(Appuis.IdealPro, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub
#End Region

End Class
