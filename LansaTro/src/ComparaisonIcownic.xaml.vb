' Shows two rations side by side in a window: the principal one from calculation step 4.5 and the
' alternative one from step 4, each drawn into its own set of indicator controls (suffix 1 and 2).
' Init must run before any button handler, because it stores the two rations and the parent
' CalculRation page that the close and validate handlers refresh. The permutation button swaps the
' two rations and redraws both columns, toggling a flag that decides whether Valider is shown and
' whether validation pushes the new order back to the parent. Printing renders the control to a
' 300 dpi PNG in the temp folder and hands that file to ImpressionEtape45.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Public Class ComparaisonIcownic

    Private RationPrincipal As Ration
    Private RationAlternative As Ration
    Private parentPage As CalculRation

    ''' <summary>
    ''' Translates the labels and switches the shared button bar into comparison mode before any
    ''' ration is loaded.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()


        ' Ajoutez any initialization after the InitializeComponent() call.
        TraduireForm(Me)

        ' On initialise les boutons de permutation
        ucBandeauButtons.InitComparaison()
        ucBandeauButtons.MiseAJourAffichageBoutonAction()

    End Sub


    ''' <summary>
    ''' True while the displayed order is the reverse of the order given to Init; it decides whether
    ''' the Valider button is shown and what closing and validating do.
    ''' </summary>
    Private PermutatuionEffectuee As Boolean = False
    ''' <summary>
    ''' Initialisation et Collapsed des autres
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Init(ByVal newRationPrincipal As Ration, ByVal newRationAlternative As Ration, ByVal newParent As CalculRation, Optional ByVal permutation As Boolean = False)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        parentPage = newParent
        RationPrincipal = newRationPrincipal
        RationAlternative = newRationAlternative

        ' Both rations must contain a step with these numbers, otherwise EtapeEnCours is Nothing
        ' and the indicator lists below cannot be filled from its Donnees.
        RationPrincipal.EtapeEnCours = (From et In RationPrincipal.ListeEtapesCalcul Where et.Numero = 4.5 Select et).FirstOrDefault
        RationAlternative.EtapeEnCours = (From et In RationAlternative.ListeEtapesCalcul Where et.Numero = 4 Select et).FirstOrDefault

        newRationPrincipal.RemplitListeIndicateursEconomiques(newRationPrincipal.EtapeEnCours.Donnees)
        newRationAlternative.RemplitListeIndicateursEconomiques(newRationAlternative.EtapeEnCours.Donnees)


        CacherTousLesIndicateurs()


        ' The principal column is filled before the alternative column, and both read
        ' EtapeEnCours, so the steps must be chosen first.
        PositionnerIndicateursPrincipaux()
        PositionnerIndicateursAlternatifs()


    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Either branch passes the ration that was principal when Init ran, because a permutation
        ' moves it into RationAlternative.
        If PermutatuionEffectuee Then
            parentPage.indiBilletBanque.Rafraichit(RationAlternative.EtapeEnCours.Donnees, RationAlternative.CriteresViewModel.ListeCalculCritereEconomique, RationAlternative.Code_production.Value, RationAlternative, True)
        Else
            parentPage.indiBilletBanque.Rafraichit(RationPrincipal.EtapeEnCours.Donnees, RationPrincipal.CriteresViewModel.ListeCalculCritereEconomique, RationPrincipal.Code_production.Value, RationPrincipal, True)
        End If
        ' The control must be hosted directly in a Window, or this cast throws.
        CType(Me.Parent, Window).Close()
    End Sub

    Public Function InitialiserImpression(ByVal fileName As String) As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim fenetreParent = CType(Me.Parent, Window)
        Try

            imgAvecLogo.Visibility = Windows.Visibility.Collapsed
            imgSansLogo.Visibility = Windows.Visibility.Visible

            ' Pumps pending window messages so the logo swap above is processed before the control
            ' is rendered.
            System.Windows.Forms.Application.DoEvents()

            ' The size in device-independent units is scaled from 96 to 300 dpi; for example, a
            ' width of 800 gives 800 * 300 / 96 = 2500 pixels.
            Dim w As Integer = CInt(CInt(Me.ActualWidth) * 300 / 96)
            Dim h As Integer = CInt(CInt(Me.ActualHeight) * 300 / 96)

            Dim dpi As Double = 300
            Dim rtb As RenderTargetBitmap = New RenderTargetBitmap(w, h, dpi, dpi, PixelFormats.Pbgra32)
            rtb.Render(Me)

            'endcode as PNG
            Dim pngEncoder As New PngBitmapEncoder()
            Dim bitmapFrame As BitmapFrame = BitmapFrame.Create(rtb)
            pngEncoder.Frames.Add(bitmapFrame)

            ' FileMode.Create overwrites any earlier snapshot at the same path.
            Using mstream As System.IO.FileStream = System.IO.File.Open(fileName, System.IO.FileMode.Create)
                pngEncoder.Save(mstream)
            End Using

            imgAvecLogo.Visibility = Windows.Visibility.Visible
            imgSansLogo.Visibility = Windows.Visibility.Collapsed

        Catch ex As Exception
            ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try

        ' Returns True once the snapshot is written; a failure is logged and gives False.
        Return True
    End Function

    Private Sub BtnImprimerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick, ucBandeauButtons.BtnImprimerEtape4Click
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Try

            ' The same file name is used for every print, so each print replaces the previous
            ' image.
            Dim chemin As String = REP_TEMP & "/impressionComparaison.png"

            ' InitialiserImpression has already logged its error, so the print is abandoned
            ' without further message.
            If Not InitialiserImpression(chemin) Then Exit Sub

            Dim impr As New ImpressionEtape45
            impr.SetFileName(chemin)
            impr.Imprimer("", True)

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        End Try
    End Sub

    Private Sub BtnPermutationClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnPermutationClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ' On revient à la première version
        Dim rationTemp As Ration = DirectCast(CloneObjet(RationPrincipal), Ration)
        RationPrincipal = DirectCast(CloneObjet(RationAlternative), Ration)
        RationAlternative = DirectCast(CloneObjet(rationTemp), Ration)

        CacherTousLesIndicateurs()
        PositionnerIndicateursPrincipaux()
        PositionnerIndicateursAlternatifs()

        ' Toggling means a second permutation restores the original order and hides Valider again.
        PermutatuionEffectuee = Not PermutatuionEffectuee
        If PermutatuionEffectuee Then
            ucBandeauButtons.AfficherBtnValider()
        Else
            ucBandeauButtons.CacherBtnValider()
        End If

    End Sub

    Private Sub BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Without a permutation, validating simply closes the window.
        If PermutatuionEffectuee Then
            parentPage.ValiderPermutation(RationPrincipal, RationAlternative)

            ' When the parent page was itself opened from another CalculRation, that page is
            ' refreshed with the new principal and its action list reloaded, then the parent's
            ' window is closed before this one.
            If Not (IsNothing(parentPage.parentPage)) Then
                ' La permutation a été faite sur l'écran de choix 
                ' ca veut dire qu'on a choisi la ration Alternative
                ' Mais on ne sait pas si on a validé ou non
                CType(parentPage.parentPage, CalculRation).indiBilletBanque.Rafraichit(RationPrincipal.EtapeEnCours.Donnees, RationPrincipal.CriteresViewModel.ListeCalculCritereEconomique, RationPrincipal.Code_production.Value, RationPrincipal, RationAlternative.EcranRationAlternative Or RationAlternative.EcranPlanRationnement)

                CType(parentPage.parentPage, CalculRation).ChargerListeActionsCalcul()

                CType(parentPage.Parent, Window).Close()
            End If
            CType(Me.Parent, Window).Close()
        Else
            CType(Me.Parent, Window).Close()
        End If


    End Sub
    ''' <summary>
    ''' Fills column 1 from RationPrincipal; PositionnerIndicateursAlternatifs mirrors it for column
    ''' 2, so any change here should be made in both.
    ''' </summary>
    Private Sub PositionnerIndicateursPrincipaux()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ucPPValeur1.Rafraichit(RationPrincipal)
        ucRappelObjectifs1.Rafraichit(RationPrincipal)
        ucVerilait1.Rafraichit(RationPrincipal, Nothing)
        ucEfficacite1.Rafraichit(RationPrincipal, False)
        ucBilanEconomique1.Rafraichit(RationPrincipal, Nothing)

        ' Clearing ItemsSource first makes the grid rebind even when BilanRation is the same
        ' collection reference as before.
        ucProduitRation1.dgBilanRation.ItemsSource = Nothing
        ucProduitRation1.dgBilanRation.ItemsSource = RationPrincipal.BilanRation
        ucProduitRation1.dgRation.ItemsSource = RationPrincipal.EtapeEnCours.Donnees.ListeProduitCumulee
        ' InitialiserEtape45 runs after both grids have their sources.
        ucProduitRation1.InitialiserEtape45(RationPrincipal)

        ' Apports and besoins are computed from the current step's data together with the ration's
        ' correction list.
        ucApportsBesoins1.Rafraichit(RationPrincipal.EtapeEnCours.Donnees, RationPrincipal.CorrectionViewModel.CorrectionsCalcul, RationPrincipal.Code_production.Value, RationPrincipal)

    End Sub

    Private Sub PositionnerIndicateursAlternatifs()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ucPPValeur2.Rafraichit(RationAlternative)
        ucRappelObjectifs2.Rafraichit(RationAlternative)
        ucVerilait2.Rafraichit(RationAlternative, Nothing)
        ucEfficacite2.Rafraichit(RationAlternative, False)
        ucBilanEconomique2.Rafraichit(RationAlternative, Nothing)

        ucProduitRation2.dgBilanRation.ItemsSource = Nothing
        ucProduitRation2.dgBilanRation.ItemsSource = RationAlternative.BilanRation
        ucProduitRation2.dgRation.ItemsSource = RationAlternative.EtapeEnCours.Donnees.ListeProduitCumulee
        ucProduitRation2.InitialiserEtape45(RationAlternative)

        ' Same inputs as the principal column, taken from RationAlternative.
        ucApportsBesoins2.Rafraichit(RationAlternative.EtapeEnCours.Donnees, RationAlternative.CorrectionViewModel.CorrectionsCalcul, RationAlternative.Code_production.Value, RationAlternative)
    End Sub

    Private Sub CacherTousLesIndicateurs()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

    End Sub
End Class
