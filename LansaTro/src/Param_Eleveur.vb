' Opens modal editors for a breeder's records: itineraries (ITK), epuisettes, ration calculations
' and Evremex recipes. Each editor is a control placed in a new WindowVide owned by
' Declarations.MyMainWindow and shown with ShowDialog, and the page passes itself to the control's
' Init. The editor is chosen from ViewModel.AtelierEnCours.Code_atelier, and some cases also read
' the page fields intRaceITKSelectionne, intTypeITKSelectionne and intTypeEpuisetteSelectionne.
' AjouterProduits is the public entry point: it picks an action from ActionUtilisateur,
' EcranEnCours and the selected atelier tab. The ration and Evremex methods reload their lists
' once the dialog closes, and the copy button re-checks the criteria grids to show or hide Save.
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Reflection

Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page


#Region "Sous-Classes"

#Region "Ajout/Modif"

    ''' <summary>
    ''' Builds a new ITK stamped with the base technician and region codes and the source breeder.
    ''' It then opens the creation editor that matches the atelier code. Codes 1 and 6 both use
    ''' VacheLaitiere, and 4 and 7 both use BrebisAllaitante. Any other code opens no dialog.
    ''' </summary>
    Private Sub AjouterITK()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim at As Atelier
        ' The Atelier fetched here is only used by the GenisseDElevage editor in case 2.
        at = AtelierViewModel.GetElementByCode(ViewModel.AtelierEnCours.Code_atelier)
        Dim nouvITK As New ITK
        nouvITK.Code_user = CODE_TECHNICIEN_BASE
        nouvITK.Code_region_user = CODE_REGION_BASE
        nouvITK.EleveurX = ViewModel.EleveurSource

        Select Case ViewModel.AtelierEnCours.Code_atelier
            Case 1
                ' Single() throws unless exactly one TypeITK row has this atelier code, so
                ' ateliers 1, 2, 4, 5, 6 and 7 each need exactly one itinerary type.
                nouvITK.Type_itkX = (From type As TypeITK In Declarations.db.TypeITK _
                                     Where type.Code_atelier = ViewModel.AtelierEnCours.Code_atelier).Single()
                Dim vlWindow As New WindowVide
                Dim vlITK As New LansaTro.Itineraires.VacheLaitiere
                vlITK.Init(nouvITK, LansaTro.Itineraires.State.Creation, Me)
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.Content = vlITK
                ' ShowDialog blocks until the editor window closes; this method reloads nothing
                ' afterwards.
                vlWindow.ShowDialog()
            Case 2
                Dim vlWindow As New WindowVide
                Dim geITK As New LansaTro.Itineraires.GenisseDElevage
                nouvITK.Type_itkX = (From type As TypeITK In Declarations.db.TypeITK _
                                     Where type.Code_atelier = ViewModel.AtelierEnCours.Code_atelier).Single()
                ' The race comes from the page's intRaceITKSelectionne field, not from the new
                ' ITK.
                Dim race As Race = RaceViewModel.GetElementByCode(intRaceITKSelectionne)
                geITK.Init(race, at, nouvITK, LansaTro.Itineraires.State.Creation, Me)
                vlWindow.Content = geITK
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.ShowDialog()
            Case 3
                Dim vlWindow As New WindowVide
                Dim vbITK As New LansaTro.Itineraires.VachesDeBoucherie
                Dim type As TypeITK
                ' Atelier 3 can have several types, so the type is looked up from
                ' intTypeITKSelectionne and passed to Init instead of being set on nouvITK.
                ' Single() throws if that code matches no row.
                type = (From ty As TypeITK In Declarations.db.TypeITK
                        Where ty.Code_type_itk = intTypeITKSelectionne).Single()
                vbITK.Init(type, nouvITK, LansaTro.Itineraires.VachesDeBoucherie.State.Creation, Me)
                vlWindow.Content = vbITK
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.ShowDialog()
            Case 7, 4
                Dim vlITK As New LansaTro.Itineraires.BrebisAllaitante
                Dim vlWindow As New WindowVide
                nouvITK.Type_itkX = (From type As TypeITK In Declarations.db.TypeITK _
                                     Where type.Code_atelier = ViewModel.AtelierEnCours.Code_atelier).Single()
                vlITK.Init(nouvITK, LansaTro.Itineraires.State.Creation, Me)
                vlWindow.Content = vlITK
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.ShowDialog()
            Case 5
                Dim vlITK As New LansaTro.Itineraires.ChevreLaitiere
                Dim vlWindow As New WindowVide
                nouvITK.Type_itkX = (From type As TypeITK In Declarations.db.TypeITK _
                                     Where type.Code_atelier = ViewModel.AtelierEnCours.Code_atelier).Single()
                vlITK.Init(nouvITK, LansaTro.Itineraires.State.Creation, Me)
                vlWindow.Content = vlITK
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.ShowDialog()
            Case 6
                nouvITK.Type_itkX = (From type As TypeITK In Declarations.db.TypeITK _
                                     Where type.Code_atelier = ViewModel.AtelierEnCours.Code_atelier).Single()
                Dim vlWindow As New WindowVide
                Dim vlITK As New LansaTro.Itineraires.VacheLaitiere
                vlITK.Init(nouvITK, LansaTro.Itineraires.State.Creation, Me)
                vlWindow.Content = vlITK
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.ShowDialog()
        End Select
    End Sub

    ''' <summary>
    ''' Opens the selected ITK in Modification state, using the same atelier-to-editor mapping as
    ''' AjouterITK.
    ''' </summary>
    Private Sub ModifierITK()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim at As Atelier
        at = AtelierViewModel.GetElementByCode(ViewModel.AtelierEnCours.Code_atelier)

        ' With no row selected in lvITK the method does nothing.
        If IsNothing(lvITK.SelectedItem) Then Exit Sub
        Dim selectedITK As ITK = CType(lvITK.SelectedItem, ITK)
        ' Loads the type from the ITK's own Code_type_itk when it is missing. FirstOrDefault
        ' leaves it Nothing if no row matches.
        If IsNothing(selectedITK.Type_itkX) Then
            selectedITK.Type_itkX = (From source In Declarations.db.TypeITK
                                    Where source.Code_type_itk = selectedITK.Code_type_itk
                                    Select source).FirstOrDefault()
        End If
        Select Case ViewModel.AtelierEnCours.Code_atelier
            Case 1, 6
                Dim vlWindow As New WindowVide
                Dim vlITK As New LansaTro.Itineraires.VacheLaitiere
                vlITK.Init(selectedITK, LansaTro.Itineraires.State.Modification, Me)
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.Content = vlITK
                vlWindow.ShowDialog()
            Case 4, 7
                Dim biITK As New LansaTro.Itineraires.BrebisAllaitante
                Dim vlWindow As New WindowVide
                biITK.Init(selectedITK, LansaTro.Itineraires.State.Modification, Me)
                vlWindow.Content = biITK
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.ShowDialog()
            Case 2
                Dim vlWindow As New WindowVide
                Dim geITK As New LansaTro.Itineraires.GenisseDElevage
                Dim race As Race = RaceViewModel.GetElementByCode(intRaceITKSelectionne)
                geITK.Init(race, at, selectedITK, LansaTro.Itineraires.State.Modification, Me)
                vlWindow.Content = geITK
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.ShowDialog()
            Case 3
                Dim vbITK As New LansaTro.Itineraires.VachesDeBoucherie
                Dim vlWindow As New WindowVide
                Dim type As TypeITK
                ' As in creation, atelier 3 takes its type from intTypeITKSelectionne rather than
                ' from the selected ITK's Code_type_itk.
                type = (From ty As TypeITK In Declarations.db.TypeITK
                        Where ty.Code_type_itk = intTypeITKSelectionne).Single()
                vbITK.Init(type, selectedITK, LansaTro.Itineraires.VachesDeBoucherie.State.Modification, Me)
                vlWindow.Content = vbITK
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.ShowDialog()
            Case 5
                Dim clITK As New LansaTro.Itineraires.ChevreLaitiere
                Dim vlWindow As New WindowVide
                clITK.Init(selectedITK, LansaTro.Itineraires.State.Modification, Me)
                vlWindow.Content = clITK
                vlWindow.Owner = Declarations.MyMainWindow
                vlWindow.ShowDialog()
        End Select
    End Sub

    ''' <summary>
    ''' Opens AjoutEpuisette in creation mode for the source breeder and an epuisette type chosen
    ''' from the atelier.
    ''' </summary>
    Private Sub AjouterEpuisette()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim vlEpuisette As New Epuisette
        vlEpuisette.Code_eleveur = ViewModel.EleveurSource.Code_eleveur
        Dim nTypeEpuisette As Integer = 0

        ' Atelier 3 uses the type the user selected. Every other atelier takes its single
        ' TypeEpuisette row. SingleOrDefault throws if several rows match, and with none the
        ' Code_type_epuisette access fails on Nothing.
        If ViewModel.AtelierEnCours.Code_atelier = 3 Then
            nTypeEpuisette = intTypeEpuisetteSelectionne
        Else
            nTypeEpuisette = (From type As TypeEpuisette In Declarations.db.TypeEpuisette _
                             Where type.Code_atelier = ViewModel.AtelierEnCours.Code_atelier _
                             Select type).SingleOrDefault.Code_type_epuisette
        End If
        Dim vlWindow As New WindowVide
        Dim ajoutEpuisette As New AjoutEpuisette
        ' The control gets only the breeder code, the type code and the page.
        ajoutEpuisette.AjouterEpuisette(ViewModel.EleveurSource.Code_eleveur, nTypeEpuisette, Me)
        vlWindow.Owner = Declarations.MyMainWindow
        vlWindow.Content = ajoutEpuisette
        vlWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Edits an existing epuisette with the same AjoutEpuisette control used for creation.
    ''' </summary>
    Private Sub ModifierEpuisette(epuisette As Epuisette)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim vlWindow As New WindowVide
        Dim ajoutEpuisette As New AjoutEpuisette
        ajoutEpuisette.ModifierEpuisette(epuisette, Me)
        vlWindow.Owner = Declarations.MyMainWindow
        vlWindow.Content = ajoutEpuisette
        vlWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Opens a new ration calculation. When atelierChoisi is True the current atelier is passed to
    ''' Init; otherwise Nothing is passed.
    ''' </summary>
    Private Sub AjouterRation(Optional atelierChoisi As Boolean = False)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim vlWindow As New WindowVide
        Dim ajoutCalcul As New CalculRation
        If atelierChoisi Then
            ajoutCalcul.Init(ViewModel.EleveurEnCours, Me, ViewModel.AtelierEnCours)
        Else
            ajoutCalcul.Init(ViewModel.EleveurEnCours, Me, Nothing)
        End If

        ' Order matters here: InitCalcul prepares the window, and InitParent runs only after the
        ' control is the window's content, so the control knows its host window.
        vlWindow.InitCalcul()
        vlWindow.Owner = Declarations.MyMainWindow
        vlWindow.Content = ajoutCalcul
        ajoutCalcul.InitParent(vlWindow)
        vlWindow.ShowDialog()
        ' Reloads the calculation list with the same atelier filter flag once the dialog closes.
        ChargerListeCalculs(atelierChoisi)

    End Sub

    ''' <summary>
    ''' Opens AjoutEvremex for the source breeder and current atelier. The list is reloaded after
    ''' the dialog closes, whatever the user did.
    ''' </summary>
    Private Sub AjouterEvremex()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim vlWindow As New WindowVide
        Dim ajoutEvremex As New AjoutEvremex
        ajoutEvremex.Init(ViewModel.EleveurSource, ViewModel.AtelierEnCours, Me)
        vlWindow.Owner = Declarations.MyMainWindow
        vlWindow.Content = ajoutEvremex
        vlWindow.ShowDialog()
        ChargerListeEvremex()
    End Sub
    Private Sub ModifierEvremex(newRecette As EvremexRecette)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Dim vlWindow As New WindowVide
        Dim ajoutEvremex As New AjoutEvremex
        vlWindow.Owner = Declarations.MyMainWindow
        vlWindow.Content = ajoutEvremex
        ' Unlike AjouterEvremex, Init runs here after the control has been placed in the window.
        ajoutEvremex.Init(newRecette, Me)
        vlWindow.ShowDialog()
        ChargerListeEvremex()
    End Sub
    ''' <summary>
    ''' Reopens an existing calculation. conserverNutriments is passed straight to
    ''' CalculRation.Init.
    ''' </summary>
    Private Sub ModifierRation(newCalcul As Calcul, conserverNutriments As Boolean)
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ''1.4.6 ajout préalable d'une variable de version premium (Possibilité d'avoir des - pressurants :XD
        ''Variable VERSION_PREMIUM (Dans Declarations) : False lorsque version UF/PDI, True lorsque version Premium
        If VERSION_PREMIUM = False AndAlso Not IsNothing(newCalcul) AndAlso newCalcul.Code_option_calcul = 1 Then
            MsgBox(TraitementChaines.Traduire("Impossible, vous êtes en version UF/PDI et vous tentez d'ouvrir une ration Ideal System !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return
        End If

        Dim vlWindow As New WindowVide
        Dim ajoutCalcul As New CalculRation
        vlWindow.InitCalcul()
        vlWindow.Owner = Declarations.MyMainWindow
        vlWindow.Content = ajoutCalcul
        ajoutCalcul.Init(newCalcul, conserverNutriments)
        ajoutCalcul.InitParent(vlWindow)
        vlWindow.ShowDialog()
        ' The reload is filtered by atelier only while grdAtelier is visible, matching the flag
        ' AjouterRation uses from the atelier tab.
        ChargerListeCalculs(grdAtelier.Visibility = Windows.Visibility.Visible)
    End Sub

#End Region


    ''' <summary>
    ''' Delegates to the view model's change flag.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        Return ViewModel.ModificationApportee
    End Function

    ''' <summary>
    ''' Lors du clic sur le bouton "Copier les valeurs de reference", copier les valeurs des colonnes références dans les colonnes "Ferme"
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BtnCopierValeurReferenceClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnCopieClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' After copying the reference values into the "Ferme" columns, the three criteria grids
        ' are compared against stored values to decide whether Save is needed.
        CopierCritereProductionReference()
        If ViewModel.ModificationCriteresApportee(dgCriteresTechniques.ItemsSource,
                                                  dgCriteresEconomiques.ItemsSource,
                                                  dgCriteresElevage.ItemsSource) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Surcharged'événement Click sur le bouton "Afficher la fiche" 
    ''' </summary>
    ''' <param name="sender">Object</param>
    ''' <param name="e">RoutedEventArgs</param>
    ''' <remarks></remarks>
    Private Sub BtnAfficherFicheClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())
        ' Nothing happens unless a breeder is selected in lvEleveur.
        If IsNothing(lvEleveur.SelectedItem) Then Exit Sub

        Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

        ' Sets the screen state before loading, so that MiseAJourAffichageBoutonAction sees
        ' CONSULTATION_FICHE on ECRAN_EXPLOITATION.
        ActionUtilisateur = EtatEcran.CONSULTATION_FICHE
        EcranEnCours = EtatEcran.ECRAN_EXPLOITATION

        Me.ActiverSaisie(False)
        ' The DataContext becomes the breeder opened by the view model, and ChargerEleveur then
        ' fills the form from it.
        Me.DataContext = ViewModel.OpenEleveur(CType(lvEleveur.SelectedItem, Eleveur))
        ChargerEleveur()
        AfficheLayout(grdExploitation)

        MiseAJourAffichageBoutonAction()

        ' Input is disabled in consultation, so the required-field asterisks and the exploitation
        ' panel are hidden.
        stkExploitation.Visibility = Windows.Visibility.Collapsed
        lblasterisqueNom.Visibility = Windows.Visibility.Collapsed
        lblasterisqueNomExploitation.Visibility = Windows.Visibility.Collapsed
        lblasterisquePays.Visibility = Windows.Visibility.Collapsed
        lblasterisqueRegion.Visibility = Windows.Visibility.Collapsed

        Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Surcharged'événement Click sur le bouton "Ajouter" 
    ''' </summary>
    ''' <param name="sender">Object</param>
    ''' <param name="e">RoutedEventArgs</param>
    ''' <remarks></remarks>
    Private Sub BtnAjouterClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        AjouterProduits()
    End Sub


    ''' <summary>
    ''' Public entry for the "Ajouter" button. In AJOUT it prepares a blank breeder form. In
    ''' MODIFICATION or RECHERCHE it opens the add dialog for the current screen or tab. Any other
    ''' state only refreshes the submenu.
    ''' </summary>
    Public Sub AjouterProduits()
        Logger.EcritFunctionName(MethodInfo.GetCurrentMethod())


        Select Case ActionUtilisateur
            Case EtatEcran.AJOUT
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                txtbTitre.Text = "Nouveau Eleveur"
                ActionUtilisateur = EtatEcran.AJOUT
                EcranEnCours = EtatEcran.ECRAN_EXPLOITATION
                AfficheLayout(grdExploitation)
                tabcrtlExploitation.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Visible
                tabFiche.IsSelected = True
                ' The DataContext is cleared before the new breeder is assigned, so the bindings
                ' are re-evaluated even if the same object comes back.
                DataContext = Nothing
                DataContext = ViewModel.CreateNewEleveur
                ChargerEleveur()
                ' Input is enabled only after ChargerEleveur has filled the form from the new
                ' breeder.
                ActiverSaisie(True)

                txtNom.Focus()
                lblasterisqueNom.Visibility = Windows.Visibility.Visible
                lblasterisqueNomExploitation.Visibility = Windows.Visibility.Visible
                lblasterisquePays.Visibility = Windows.Visibility.Visible
                lblasterisqueRegion.Visibility = Windows.Visibility.Visible
                tabFiche.IsSelected = True

                MiseAJourAffichageBoutonAction()

                ' The click handlers are called directly with fresh event args, so the
                ' exploitation and fiche panels switch as if the user had clicked them.
                BtnExploitationClick(btnExploitation, New RoutedEventArgs)
                BtnFicheClick(btnFiche, New RoutedEventArgs)
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

            Case EtatEcran.MODIFICATION, EtatEcran.RECHERCHE
                Select Case EcranEnCours
                    Case EtatEcran.ECRAN_ATELIER
                        ' On the atelier screen an action runs only while the tab control is
                        ' visible. The selected tab decides which record is added, and ITK,
                        ' epuisette, Evremex and ration are each checked in turn.
                        If tabcrtlAtelier.Visibility = Windows.Visibility.Visible Then
                            If tabITK.Equals(tabcrtlAtelier.SelectedItem) Then
                                Me.AjouterITK()
                            End If
                            If tabEpuisettes.Equals(tabcrtlAtelier.SelectedItem) Then
                                Me.AjouterEpuisette()
                            End If
                            If tabEvremex.Equals(tabcrtlAtelier.SelectedItem) Then
                                Me.AjouterEvremex()
                            End If
                            If tabRations.Equals(tabcrtlAtelier.SelectedItem) Then
                                ' From the atelier tabs the new ration is tied to the current
                                ' atelier (True). From ECRAN_CALCUL it is created without one.
                                Me.AjouterRation(True)
                            End If
                        End If

                    Case EtatEcran.ECRAN_CALCUL
                        AjouterRation()

                    Case EtatEcran.ECRAN_EVREMEX
                        AjouterEvremex()
                End Select
        End Select
        ' The submenu is refreshed in every state, including when no dialog was opened.
        menuView.AfficherSousMenu()
    End Sub


#End Region
End Class
