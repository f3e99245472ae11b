' Shows the details of one ration in a WPF control. Init takes the calling calculation page and
' the ration, sets a DetailRationView as DataContext, then refreshes each indicator control and
' shows or collapses it and its title according to the ration's indicator lists. Right-click
' handlers on the indicators open a help view through FunctionsApplication.AfficheAppui using the
' ration kept in rationEnCours, so Init must have run first. Printing is two steps:
' InitialiserImpression renders the control to a 300 DPI PNG at fileName, then
' ImpressionDetailRation is given that same path. RafraichitIndiceStructure places a
' recommendation marker and a value bar on a 0 to 2 scale.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class DetailRation2019
    ''' <summary>
    ''' Set only by Init and read by every right-click handler and by RafraichitIndiceStructure; it
    ''' is Nothing before Init, so those members would throw a NullReferenceException if called
    ''' earlier.
    ''' </summary>
    Private rationEnCours As Ration
    Private ParentPage As CalculRation
    ''' <summary>
    ''' Path shared by InitialiserImpression, which writes the PNG, and BtnImprimerClick, which
    ''' hands it to the printing class; each print overwrites the same file.
    ''' </summary>
    Private fileName As String = REP_TEMP & "/impressionDetailRation.png"
#Region "Initialisation de la page"

    Public Sub New()
        ' The form is translated after InitializeComponent so that the named controls already
        ' exist; the button bar is then set up with its close action.
        Me.InitializeComponent()

        ' Insert code required for object creation below this line.
        GestionApplication.TraduireForm(Me)
        ucBandeauButtons.InitFermer()
        ucBandeauButtons.MiseAJourAffichageBoutonAction()

    End Sub

    ''' <summary>
    ''' rationEnCours is assigned before any indicator lookup, because every lookup below reads its
    ''' indicator and step data.
    ''' </summary>
    Public Sub Init(ByVal page As CalculRation, ByVal ration As Ration)

        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Insert code required for object initialization below this line.
        ParentPage = page

        Me.rationEnCours = ration
        Dim view As New DetailRationView()
        view.Init(page, ration)
        Me.DataContext = view
        ' Affichage de l'impact GES (CO2) 
        If indiCO2.Rafraichit(ration) Then
            ' The GES title is shown only when the CO2 control's Rafraichit reports True.
            txtTitreGES.Visibility = Visibility.Visible
        Else
            txtTitreGES.Visibility = Visibility.Collapsed
        End If

        ' Initialisation de l'indice structure

        grdIndiceStructure.Visibility = Visibility.Collapsed

        ' Initialisation de l'indice verilait
        indiVerilait.Rafraichit(Me.rationEnCours, Nothing)


        ' Affichage des Indicateurs qui sont dans la ration (que pour les prairies)
        Dim bIsIndic As Boolean = False

        ' Reused for every lookup below; bIsIndic records whether at least one fat indicator
        ' refreshed successfully and later drives txtTitreMG.
        Dim indicateur As IndicateurCalcul


        ' -- Acide gras non fonctionnels --'
        indicateur = rationEnCours.IndicateurViewModel.ListeIndicateur.Where(Function(liste As IndicateurCalcul) liste.Code_indicateur = 23).Select(Function(liste As IndicateurCalcul) liste).SingleOrDefault()
        ' Code 23 is tried first and code 24 only when 23 is absent, so indiAGIR shows at most one
        ' of the two. SingleOrDefault throws if a code appears more than once in the list.
        If Not IsNothing(indicateur) Then
            ' On doit avoir l'indicateur dans tous les cas, afin de comparer avec la valeur de recommandation
            If indiAGIR.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, Me.rationEnCours, False) Then
                bIsIndic = True
            End If

        Else

            indicateur = rationEnCours.IndicateurViewModel.ListeIndicateur.Where(Function(liste As IndicateurCalcul) liste.Code_indicateur = 24).Select(Function(liste As IndicateurCalcul) liste).SingleOrDefault()

            If Not IsNothing(indicateur) Then
                ' On doit avoir l'indicateur dans tous les cas, afin de comparer avec la valeur de recommandation
                If indiAGIR.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, Me.rationEnCours, False) Then
                    bIsIndic = True
                End If
            Else
                ' Collapsed only when neither code exists; when an indicator is found but
                ' Rafraichit returns False, the visibility is left unchanged and only bIsIndic
                ' stays unset.
                indiAGIR.Visibility = Visibility.Collapsed
            End If
        End If


        ' -- Acide gras pas fonctionnels --'
        indicateur = rationEnCours.IndicateurViewModel.ListeIndicateur.Where(Function(liste As IndicateurCalcul) liste.Code_indicateur = 25).Select(Function(liste As IndicateurCalcul) liste).SingleOrDefault()
        ' indiAGIP depends on code 25 alone, with the same rules as above.
        If Not IsNothing(indicateur) Then
            ' On doit avoir l'indicateur dans tous les cas, afin de comparer avec la valeur de recommandation
            If indiAGIP.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, Me.rationEnCours, False) Then
                bIsIndic = True
            End If

        Else
            indiAGIP.Visibility = Visibility.Collapsed
        End If

        ' -- Matiéres grasses --'
        indicateur = rationEnCours.IndicateurViewModel.ListeIndicateur.Where(Function(liste As IndicateurCalcul) liste.Code_indicateur = 20 Or liste.Code_indicateur = 21).Select(Function(liste As IndicateurCalcul) liste).FirstOrDefault()

        ' FirstOrDefault accepts either code 20 or 21 and takes whichever comes first in list
        ' order, so a list holding 21 then 20 refreshes indiMGR with 21; duplicates do not throw
        ' here.
        If Not IsNothing(indicateur) Then
            If indiMGR.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, Me.rationEnCours) Then
                bIsIndic = True
            End If
        Else
            indiMGR.Visibility = Visibility.Collapsed
        End If

        ' -- Matiéres grasses de passage --'
        indicateur = rationEnCours.IndicateurViewModel.ListeIndicateur.Where(Function(liste As IndicateurCalcul) liste.Code_indicateur = 22).Select(Function(liste As IndicateurCalcul) liste).FirstOrDefault()

        ' indiMGPass depends on code 22, again using FirstOrDefault.
        If Not IsNothing(indicateur) Then
            If indiMGPass.Rafraichit(rationEnCours.EtapeEnCours.Donnees, indicateur.Code_indicateur, Me.rationEnCours) Then
                bIsIndic = True
            End If
        Else
            indiMGPass.Visibility = Visibility.Collapsed
        End If

        ' The fat title is visible when any of AGIR, AGIP, MGR or MGPass refreshed with True.
        If bIsIndic Then
            txtTitreMG.Visibility = Visibility.Visible
        Else
            txtTitreMG.Visibility = Visibility.Collapsed
        End If

        'Optiphibre
        ucOptiPhibre.Visibility = Visibility.Collapsed
        ' Each of these controls is collapsed first and shown only when its Init returns True, so
        ' a False result always leaves it hidden.
        If ucOptiPhibre.Init(Me.rationEnCours, Me.rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul) Then
            ucOptiPhibre.Visibility = Visibility.Visible
        End If

        'BIO'
        ucBIO.Visibility = Visibility.Collapsed
        If ucBIO.Init(Me.rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul) Then
            ucBIO.Visibility = Visibility.Visible
        End If

        'Diagnostic temperature'

        ucTemperature.Visibility = Visibility.Collapsed
        ' The temperature control also receives the breeding criteria, in addition to the step's
        ' calculated indicator list.
        If ucTemperature.Init(Me.rationEnCours.EtapeEnCours.Donnees.IndicateurDonneesViewModel.ListeIndicateursCalcul, Me.rationEnCours.CriteresViewModel.criteresElevage) Then
            ucTemperature.Visibility = Visibility.Visible
        End If

        'Graph acide amine limitant'
        ucGraphAcidesAmines.Rafraichit(Me.rationEnCours)

    End Sub
#End Region

#Region "Indice structure"

    ''' <summary>
    ''' Maps values onto a 0 to 2 scale drawn across grdIndice.Width. With PL 35 the recommendation
    ''' is 1 + 0.008 × 10 = 1.08, or 54% of the width; if the width were 250, the marker would sit
    ''' at 135.
    ''' </summary>
    Public Sub RafraichitIndiceStructure()
        '!! Controle de toutes les propriétés recherchées
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim NivCalcul As Single
        Dim NivRecommand As Single
        Dim indice As Single = rationEnCours.CriteresViewModel.criteresProduction.PL

        Dim PosMini As Single = 0
        Dim PosMaxi As Single = 2
        Dim ProrataDebGrille As Single
        Dim ProrataNivCalcul As Single
        Dim nutriment As NutrimentCalcul

        ' UFL is taken from the current step's nutrients; an absent entry gives 0, and duplicates
        ' make SingleOrDefault throw.
        nutriment = Me.rationEnCours.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours.Where(Function(nutr As NutrimentCalcul) nutr.Code_nutriment = Declarations.CodesNutriments.UFL).Select(Function(nutr As NutrimentCalcul) nutr).SingleOrDefault()
        If Not IsNothing(nutriment) Then
            NivCalcul = nutriment.Valeur
        Else
            NivCalcul = 0
        End If

        ' Val converts the Single through text. At PL 25 the recommendation is exactly 1, and each
        ' PL unit moves it by 0.008.
        NivRecommand = 1 + (0.008) * (Val(indice) - 25)

        ProrataDebGrille = (NivRecommand - PosMini) / (PosMaxi - PosMini)

        Canvas.SetLeft(grdRecommendation, (ProrataDebGrille * grdIndice.Width))

        ' Negative values are clamped to 0 so the bar width cannot be negative.
        NivCalcul = Math.Max(NivCalcul, 0) ' Pour prise en compte aliment modifié.

        ProrataNivCalcul = (NivCalcul - PosMini) / (PosMaxi - PosMini)
        rectValeurIndice.Width = (ProrataNivCalcul * grdIndice.Width)
        ' The bar is capped at 250 whatever the grid width. For example, UFL 2.4 on a 250-wide
        ' grid gives 1.2 × 250 = 300, which is cut to 250; the text still shows 2.4, with at most
        ' two decimals.
        rectValeurIndice.Width = Math.Min(rectValeurIndice.Width, 250)
        txtValeurIndice.Text = Format(NivCalcul, "##0.##")
    End Sub
#End Region

#Region "Evenements Click"
    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Requires the control to be hosted directly as a Window's content, since Me.Parent is
        ' converted to Window before Close.
        Dim window As Window = Me.Parent
        window.Close()
    End Sub

    Private Sub AppuisMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles indiCO2.MouseEnter
        ' OverrideCursor is application-wide, so the help cursor stays until the matching
        ' MouseLeave handler restores the arrow.
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Help
    End Sub

    Private Sub AppuisMouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles indiCO2.MouseLeave
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
    End Sub

    Private Sub IndiCO2MouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles indiCO2.MouseRightButtonUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Each right-click handler passes the ration's ProductionX and its AtelierX, together with
        ' the Appuis value for that indicator.
        FunctionsApplication.AfficheAppui(Declarations.Appuis.CO2, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)

    End Sub

    Private Sub IndiAGIPMouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles indiAGIP.MouseRightButtonUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Declarations.Appuis.AGIP, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiAGIRMouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles indiAGIR.MouseRightButtonUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Declarations.Appuis.AGIR, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub
    Private Sub IndiBioMouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ucBIO.MouseRightButtonUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Declarations.Appuis.BIO, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
    End Sub

    Private Sub IndiVerilaitMouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles indiVerilait.MouseRightButtonUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        FunctionsApplication.AfficheAppui(Declarations.Appuis.Verilait, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)

    End Sub

    ''' <summary>
    ''' One handler serves six controls; indiCO2 has its own Enter and Leave pair that does the same
    ''' thing.
    ''' </summary>
    Private Sub IndiMGRMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles indiMGPass.MouseEnter, indiAGIR.MouseEnter, indiAGIP.MouseEnter, indiMGR.MouseEnter, indiVerilait.MouseEnter, ucBIO.MouseEnter

        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Help
    End Sub
    Private Sub IndiMGPassMouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles indiVerilait.MouseLeave, indiAGIP.MouseLeave, indiAGIR.MouseLeave, indiMGR.MouseLeave, indiMGPass.MouseLeave, ucBIO.MouseLeave
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

    End Sub
    Private Sub IndiMGRMouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles indiMGR.MouseRightButtonUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Only the MGR and MGPass handlers catch errors and report them through ErrorMessage; in
        ' the other handlers, exceptions leave the method.
        Try
            EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
            FunctionsApplication.AfficheAppui(Declarations.Appuis.MGR, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try
    End Sub
    Private Sub IndiMGPassMouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles indiMGPass.MouseRightButtonUp
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            FunctionsApplication.AfficheAppui(Declarations.Appuis.MGP, Me, rationEnCours.ProductionX, rationEnCours.ProductionX.AtelierX, 0, Nothing)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

#End Region

    Private Sub DgNutrimentsSelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgNutriments.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Every row's EstSelectionne flag is cleared and then only the selected row is set, so at
        ' most one nutrient is flagged. ItemsSource must hold only NutrimentCalcul items.
        For Each nutriment As NutrimentCalcul In dgNutriments.ItemsSource
            nutriment.Etat.EstSelectionne = False
        Next
        If Not IsNothing(dgNutriments.SelectedItem) Then
            DirectCast(dgNutriments.SelectedItem, NutrimentCalcul).Etat.EstSelectionne = True
        End If
    End Sub

    Private Sub BtnImprimerClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try

            ' The PNG must exist before printing; on failure InitialiserImpression has already
            ' logged the error without a message, so printing stops silently.
            If Not InitialiserImpression() Then
                Exit Sub
            End If
            ' Variables
            Dim oImpression As New ImpressionDetailRation()

            ' Démarrage de l'impression
            oImpression.SetFileName(fileName)
            oImpression.Imprimer("", True)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' The cursor is reset to the arrow so that an error cannot leave an overridden cursor
            ' in place.
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        End Try


    End Sub

    Private Sub tbDetailRation_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles tbDetailRation.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Masquage du bouton impression sur l'onglet des nutriments
        If tbDetailRation.SelectedItem.Equals(tabNutriments) Then
            ' The print button is hidden only on the nutrients tab and shown on every other tab.
            ucBandeauButtons.CacherBtnImprimer()
        Else
            ucBandeauButtons.AfficherBtnImprimer()
        End If

    End Sub

    Public Function InitialiserImpression() As Boolean
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim window As Window = Me.Parent
        Try
            ' Sizes are converted from 96 to 300 DPI. ActualWidth 800 gives 800 × 300 / 96 = 2500
            ' pixels, and ActualHeight 655 gives (655 − 55) × 300 / 96 = 1875 pixels.
            Dim WidthImpression As Integer = Math.Round(CInt(Me.ActualWidth) * 300 / 96)
            Dim HeightImpression As Integer = Math.Round((CInt(Me.ActualHeight) - 55) * 300 / 96)
            Dim InitialDPI As Double = 300
            ' Rendering starts at the top-left, so the bitmap covers the full width but leaves out
            ' the bottom 55 units of height.
            Dim RTB As New System.Windows.Media.Imaging.RenderTargetBitmap(WidthImpression, HeightImpression, InitialDPI, InitialDPI, PixelFormats.Pbgra32)

            RTB.Render(Me)

            'save to file
            Dim oEncodeR As New System.Windows.Media.Imaging.PngBitmapEncoder
            Dim bframe As System.Windows.Media.Imaging.BitmapFrame = System.Windows.Media.Imaging.BitmapFrame.Create(RTB)
            oEncodeR.Frames.Add(bframe)

            ' FileMode.Create overwrites any earlier image. Any failure, such as a missing
            ' REP_TEMP directory, is logged without a message and returns False.
            Using fsDestination As System.IO.FileStream = System.IO.File.Open(fileName, IO.FileMode.Create)
                oEncodeR.Save(fsDestination)
            End Using

        Catch ex As Exception
            ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try

        ' Returns True once the image has been written.
        Return True
    End Function
End Class
