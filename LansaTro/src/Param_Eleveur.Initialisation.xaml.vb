' Sets up the breeder parameter page and moves it between its list, sheet and atelier screens. The
' constructor translates the form and chooses the visible menu, add-product button and
' empty-programme message from GestionInterfaces.ApplicationJalveLio.Icownic, then calls
' Initialisation to show the breeder list. The Init overloads let each calling page set
' ParentPage, load and select a breeder, then call the same click handlers a user would, so the
' add, edit or read-only path is reused. ChargerEleveur fills the production lists and atelier
' buttons from ViewModel. AjouterEleveur and ModifierEleveur rebuild those lists, check systems,
' ateliers and races in that order, then save. Shared state lives in ViewModel, transfertBase and
' the screen-state values ActionUtilisateur and EcranEnCours.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Navigation

Partial Public Class Param_Eleveur
    Inherits Page

    Private edit As Boolean = False
    Private chargement As Boolean = False
    ''' <summary>
    ''' Shared instance taken from MenuIcownicView.Instance, so hiding its sub-menu in the
    ''' constructor affects the same menu object the rest of the application holds.
    ''' </summary>
    Private menuView As MenuIcownicView = MenuIcownicView.Instance

    Private menuProductionView As New MenuProductionView

    Private view As New ParamEleveurViewModel

    ''' <summary>
    ''' Holds the breeder and atelier being worked on. Initialisation replaces this instance while
    ''' the constructor runs, so only state set after construction survives.
    ''' </summary>
    Private ViewModel As New EleveurViewModel

    Dim intProductionSelectionne As Integer = 0
    Dim intTypeITKSelectionne As Integer = 0
    Dim intRaceITKSelectionne As Integer = 0
    ''' <summary>
    ''' Records whether the archived option was checked the last time ChargerListeCalculs loaded a
    ''' list, in either the atelier or the breeder branch.
    ''' </summary>
    Dim ongletArchive As Boolean = False
    Dim SuppressionCalculModel As New SuppressionCalculModel
    ''' <summary>
    ''' Set to True only by InitITKEpuisette, marking that the page was opened from the ITK or
    ''' landing-net page.
    ''' </summary>
    Dim pageParentITK As Boolean = False

    Private WithEvents navigation As NavigationService

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        TraduireForm(Me)
        Me.ucBandeauButtons.InitEleveur()
        ' The sub-menu is hidden only when the shared menu is already in the breeder state; in
        ' other states it is left as it is.
        If Me.menuView.MenuEtat = MenuEtat.Eleveur Then
            Me.menuView.CacherSousMenu()
        End If

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            ' The two menus are always set to opposite visibilities, so exactly one of them shows
            ' for either value of the flag.
            mnuCaltalin.Visibility = Windows.Visibility.Collapsed
            mnuIcownic.Visibility = Windows.Visibility.Visible
            btnAjouterProduit.Visibility = Windows.Visibility.Visible
        Else
            mnuCaltalin.Visibility = Windows.Visibility.Visible
            mnuIcownic.Visibility = Windows.Visibility.Collapsed
            btnAjouterProduit.Visibility = Windows.Visibility.Collapsed
        End If

        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            ' The same empty-list label gets a different message for each application flag, and
            ' both pass through Traduire so the user sees the current language.
            txtAucunITK.Text = TraitementChaines.Traduire("Aucun programme alimentaire enregistré pour cet atelier !", False, False, "")
        Else
            txtAucunITK.Text = TraitementChaines.Traduire("Aucun Road Book enregistré pour cet atelier !", False, False, "")
        End If

        Me.stkMenuProduction.DataContext = Me.menuProductionView
        ' Must come after InitializeComponent, because Initialisation sets the named controls and
        ' their data sources.
        Initialisation()

    End Sub

    ''' <summary>
    ''' Passed to every ChargerListe call in ChargerEleveur. Only the TranfertBase overload of Init
    ''' sets it, so every other entry path loads with False.
    ''' </summary>
    Private transfertBase As Boolean = False

    ''' <summary>
    ''' Opens a blank sheet in add mode by calling the add-button handler directly, as if the user
    ''' had clicked it.
    ''' </summary>
    Public Sub Init(ByVal page As Param_Produit)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.ParentPage = page
        BtnAjouterClick(Me.ucBandeauButtons, New RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Reloads the list with inactive breeders included (True) and selects the breeder matching the
    ''' given code. If no breeder matches, SelectedItem stays Nothing, the edit handler is not
    ''' called, and the page remains on the list.
    ''' </summary>
    Public Sub Init(ByVal page As EleveursGescom, ByVal elev As Eleveur)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.ParentPage = page
        Me.lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(True)
        Me.lvEleveur.SelectedItem = EleveurViewModel.GetElementByCode(elev.Code_eleveur, -1, -1)
        If Not IsNothing(Me.lvEleveur.SelectedItem) Then
            BtnModifierClick(Me.ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Add mode, as for the product page, but the rations button and tab are hidden after the add
    ''' handler runs, so they stay hidden whatever that handler shows.
    ''' </summary>
    Public Sub Init(ByVal page As PremiereEtapeCalcul)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.ParentPage = page
        BtnAjouterClick(Me.ucBandeauButtons, New RoutedEventArgs)
        Me.btnRation.Visibility = Windows.Visibility.Collapsed
        Me.tabRations.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Selects the passed breeder object itself rather than looking it up by code, enters edit
    ''' mode, then hides the rations button and tab.
    ''' </summary>
    Public Sub Init(ByVal page As PremiereEtapeCalcul, ByVal elev As Eleveur)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.ParentPage = page
        Me.lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(True)
        Me.lvEleveur.SelectedItem = elev
        BtnModifierClick(Me.ucBandeauButtons, New RoutedEventArgs)
        Me.btnRation.Visibility = Windows.Visibility.Collapsed
        Me.tabRations.Visibility = Windows.Visibility.Collapsed
    End Sub
    Public Sub Init(ByVal page As TranfertBase, ByVal elev As Eleveur, ByVal baseATransferer As Boolean)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Stored before either click handler runs, so any list loading done after this sees the
        ' transfer flag.
        transfertBase = baseATransferer
        ParentPage = page
        Me.lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(True)
        Me.lvEleveur.SelectedItem = EleveurViewModel.GetElementByCode(elev.Code_eleveur, -1, -1)
        ' True opens the breeder sheet for display through BtnAfficherFicheClick; False opens it
        ' for editing, as the other overloads do.
        If baseATransferer Then
            BtnAfficherFicheClick(ucBandeauButtons, New RoutedEventArgs)
        Else
            BtnModifierClick(Me.ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    Public Sub Init(ByVal page As LienHeracles, ByVal elev As Eleveur)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.ParentPage = page
        Me.lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(True)
        Me.lvEleveur.SelectedItem = EleveurViewModel.GetElementByCode(elev.Code_eleveur, -1, -1)
        If Not IsNothing(Me.lvEleveur.SelectedItem) Then
            BtnModifierClick(Me.ucBandeauButtons, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Opens the given breeder for editing. When CODE_EPUISETTE_HERACLES is neither empty nor "0",
    ''' it then jumps straight to the atelier screen on the landing-net tab.
    ''' </summary>
    Public Sub Init(ByVal elev As Eleveur)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(True)
        Me.lvEleveur.SelectedItem = elev
        BtnModifierClick(Me.ucBandeauButtons, New RoutedEventArgs)
        If CODE_EPUISETTE_HERACLES <> "" And CODE_EPUISETTE_HERACLES <> "0" Then
            EcranEnCours = EtatEcran.ECRAN_ATELIER
            Dim intCodeAtelier As Integer = 0
            ' Maps the code value to an atelier code. For example, "3" gives Val 3 and atelier
            ' code 1. Values 5, 6 and 7 all give 3. A value outside 1–9 leaves intCodeAtelier at
            ' 0, and what happens then depends on what GetElementByCode(0) returns.
            Select Case Val(CODE_EPUISETTE_HERACLES)
                Case 1
                    intCodeAtelier = 13
                Case 2
                    intCodeAtelier = 5
                Case 3
                    intCodeAtelier = 1
                Case 4
                    intCodeAtelier = 4
                Case 5, 6, 7
                    intCodeAtelier = 3
                Case 8
                    intCodeAtelier = 15
                Case 9
                    intCodeAtelier = 7
            End Select
            ViewModel.AtelierEnCours = AtelierViewModel.GetElementByCode(intCodeAtelier)
            ' If no atelier is found, nothing more is shown, although EcranEnCours has already
            ' been set to ECRAN_ATELIER.
            If Not IsNothing(ViewModel.AtelierEnCours) Then
                AfficheLayout(grdAtelier)
                ChargerGridAtelier()
                ' Values 5 and 6 check optBroutardRepousses, and 7 checks optJB. These three
                ' values share atelier code 3, and the option is what tells them apart. It is set
                ' after ChargerGridAtelier has loaded the grid.
                If (Val(CODE_EPUISETTE_HERACLES) = 5) Or (Val(CODE_EPUISETTE_HERACLES) = 6) Then
                    optBroutardRepousses.IsChecked = True
                End If
                If (Val(CODE_EPUISETTE_HERACLES) = 7) Then
                    optJB.IsChecked = True
                End If
                MiseAJourAffichageBoutonAction()
                tabcrtlAtelier.SelectedItem = tabEpuisettes
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the atelier screen in modification state for the breeder and atelier held by
    ''' ParentPage, then selects the tab matching typePage.
    ''' </summary>
    Public Sub InitITKEpuisette(ByVal page As ITKEpuisette, ByVal typePage As EcranAtelier)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Me.ParentPage = page
        Me.typePageAtelier = typePage
        pageParentITK = True


        ' The breeder is opened through ViewModel and becomes the page DataContext, so bindings on
        ' the sheet point at that breeder before the atelier grid loads.
        Me.DataContext = ViewModel.OpenEleveur(CType(ParentPage.EleveurEnCoursITK, Eleveur))

        AfficheLayout(grdAtelier)

        ' AtelierEnCours must be set before ChargerGridAtelier runs, because the grid is loaded
        ' for the current atelier.
        ViewModel.AtelierEnCours = CType(ParentPage.AtelierEnCoursITK, Atelier)

        ActionUtilisateur = EtatEcran.MODIFICATION
        AfficherEcran(EtatEcran.MODIFICATION)
        EcranEnCours = EtatEcran.ECRAN_ATELIER
        ChargerGridAtelier()
        MiseAJourAffichageBoutonAction()

        ' A typePage value other than these three leaves the atelier tab selection as it was.
        Select Case typePageAtelier
            Case EcranAtelier.ITK
                tabcrtlAtelier.SelectedItem = tabITK
            Case EcranAtelier.Epuisette
                tabcrtlAtelier.SelectedItem = tabEpuisettes
            Case EcranAtelier.Evremex
                tabcrtlAtelier.SelectedItem = tabEvremex
        End Select
    End Sub

    ''' <summary>
    ''' Puts the page in list-consultation state and fills the lookup data for the sheet.
    ''' </summary>
    Private Sub Initialisation()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        AfficheLayout(grdListe)
        txtbTitre.Text = TraitementChaines.Traduire("Liste éleveurs", False, False, "")
        ActionUtilisateur = EtatEcran.CONSULTATION_LISTE
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)
        MiseAJourAffichageBoutonAction()
        ' Inactive breeders are listed only when chkInactifs is checked. The Init overloads reload
        ' the list with True so they can select any breeder.
        lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(chkInactifs.IsChecked)

        ' A fresh view model is created after the list is loaded, so no breeder or atelier carries
        ' over into the sheet.
        ViewModel = New EleveurViewModel
        cboPays.ItemsSource = PaysViewModel.GetListeElements

        cboRegion.ItemsSource = RegionModel.GetListeElements(False)

        chkGrapheCellules.IsChecked = True
        chkGrapheEfficatite.IsChecked = True
        chkGrapheLait.IsChecked = True
        chkGrapheTB.IsChecked = True

        btnEvremex.Visibility = Windows.Visibility.Collapsed

    End Sub

    'Appelée une fois que l'on sait que l'utilisateur a cliqué sur l'onglet calcul
    'Charge les calculs passés ou en cours selon le filtre en cours
    Private Sub ChargerListeCalculs(ByVal estAtelier As Boolean)
        ' With estAtelier True it fills the atelier ration list; otherwise it fills the breeder
        ' calculation list. In both cases it first makes sure one of the two options is checked.
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If estAtelier Then
            ' When neither option is checked, both negations are True and the in-progress option
            ' is forced on. For example, False and False become True and True, and
            ' optCalculsEnCours is checked. If IsChecked is Nothing, the Not gives Nothing,
            ' AndAlso does not give True, and nothing is forced.
            Dim bolCalculsEnCours As Boolean? = Not ucListeCalculsAtelier.optCalculsArchives.IsChecked
            Dim bolCalculsArchives As Boolean? = Not ucListeCalculsAtelier.optCalculsEnCours.IsChecked
            If bolCalculsEnCours AndAlso bolCalculsArchives Then
                ucListeCalculsAtelier.optCalculsEnCours.IsChecked = True
            End If
            ' The archived option decides which rations are loaded. It is read again after the
            ' forcing above, so an empty choice loads in-progress rations.
            ucListeCalculsAtelier.lvCalculs.ItemsSource = ViewModel.ChargerListeRations(ucListeCalculsAtelier.optCalculsArchives.IsChecked)
            ongletArchive = ucListeCalculsAtelier.optCalculsArchives.IsChecked
        Else
            Dim bolCalculsEnCours As Boolean? = Not ucListeCalculs.optCalculsEnCours.IsChecked
            Dim bolCalculsArchives As Boolean? = Not ucListeCalculs.optCalculsArchives.IsChecked
            If bolCalculsEnCours AndAlso bolCalculsArchives Then
                ucListeCalculs.optCalculsEnCours.IsChecked = True
            End If
            ucListeCalculs.lvCalculs.ItemsSource = ViewModel.ChargerListeCalculs(ucListeCalculs.optCalculsArchives.IsChecked)
            ongletArchive = ucListeCalculs.optCalculsArchives.IsChecked
        End If


    End Sub

    ''' <summary>
    ''' Fills the Evremex list and swaps it for the "none" text block when the list comes back
    ''' empty, so only one of the two is visible.
    ''' </summary>
    Public Sub ChargerListeEvremex()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        lvEvremex.ItemsSource = ViewModel.ChargerListeEvremex

        If lvEvremex.Items.Count = 0 Then
            txtAucunEvremex.Visibility = Windows.Visibility.Visible
            lvEvremex.Visibility = Windows.Visibility.Collapsed
        Else
            txtAucunEvremex.Visibility = Windows.Visibility.Collapsed
            lvEvremex.Visibility = Windows.Visibility.Visible
        End If

    End Sub
    ''' <summary>
    ''' Loads the selected breeder into the sheet: name, systems, ateliers, productions and races,
    ''' using the transfer flag. It then builds the atelier buttons and applies the shared-breeder
    ''' and PROJET_DATA rules.
    ''' </summary>
    Private Sub ChargerEleveur()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        txtNomEleveur.Text = ViewModel.GetNomExploitation()
        EcritLog(txtNomEleveur.Text)
        lvSystemes.ItemsSource = ViewModel.ChargerListeSystemeElevage(transfertBase)
        lvAteliers.ItemsSource = ViewModel.ChargerListeAtelier(transfertBase)
        lvProductions.ItemsSource = ViewModel.ChargerListeProduction(transfertBase)
        ' The current races source is passed in, so the new list is built from what the view
        ' already holds.
        lvProdRace.ItemsSource = ViewModel.ChargerListeRaces(lvProdRace.ItemsSource, transfertBase)
        CreerBoutonsAtelier()
        ' A shared breeder hides the grdNonCommun section and makes the name read-only. Otherwise
        ' both are restored, since the same page instance may have shown a shared breeder before.
        If ViewModel.EstEleveurCommun Then
            'On désactive toutes les saisies
            grdNonCommun.Visibility = Windows.Visibility.Collapsed
            txtNom.IsReadOnly = True
        Else
            grdNonCommun.Visibility = Windows.Visibility.Visible
            txtNom.IsReadOnly = False
        End If


        ' When PROJET_DATA is off, the box is cleared as well as disabled, so a stored True cannot
        ' stay shown.
        If PROJET_DATA Then
            chkProjetData.IsEnabled = True
        Else
            chkProjetData.IsChecked = False
            chkProjetData.IsEnabled = False
        End If
        ' Ends by calling the exploitation handler, so the sheet opens on that section.
        BtnExploitationClick(Me, New RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Enables or disables every sheet input together. chkProjetData is enabled only when editing
    ''' is on and PROJET_DATA is set.
    ''' </summary>
    Private Sub ActiverSaisie(ByVal boolAction As Boolean)
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        txtCodeHeracles.IsEnabled = boolAction
        txtNom.IsEnabled = boolAction
        txtPrenom.IsEnabled = boolAction
        txtExploitation.IsEnabled = boolAction
        txtAdresse1.IsEnabled = boolAction
        txtAdresse2.IsEnabled = boolAction
        txtAdresse3.IsEnabled = boolAction
        txtCodePostal.IsEnabled = boolAction
        cboPays.IsEnabled = boolAction
        cboRegion.IsEnabled = boolAction
        txtVille.IsEnabled = boolAction
        txtTelephone.IsEnabled = boolAction
        txtFax.IsEnabled = boolAction
        txtEmail.IsEnabled = boolAction
        chkProspect.IsEnabled = boolAction
        If boolAction And PROJET_DATA Then
            chkProjetData.IsEnabled = True
        Else
            chkProjetData.IsEnabled = False
        End If

        chkInactif.IsEnabled = boolAction
        txtCodeEDE.IsEnabled = boolAction
        txtCodeSiret.IsEnabled = boolAction

        lvSystemes.IsEnabled = boolAction
        lvProductions.IsEnabled = boolAction
        lvAteliers.IsEnabled = boolAction
        lvProdRace.IsEnabled = boolAction

    End Sub

    ''' <summary>
    ''' Returns False without saving as soon as a check fails. The breeder's own fields are checked
    ''' first through Valider(False), then the rebuilt lists.
    ''' </summary>
    Private Function AjouterEleveur() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Not ViewModel.EleveurEnCours.Valider(False) Then Return False
        ' Order matters: ateliers are rebuilt from systems, then productions and races from the
        ' rebuilt ateliers, so each step sees the previous result.
        lvAteliers.ItemsSource = ViewModel.ModifierListeAtelier(lvAteliers.ItemsSource, lvSystemes.ItemsSource)
        lvProductions.ItemsSource = ViewModel.ModifierListeProduction(lvProductions.ItemsSource, lvAteliers.ItemsSource)
        lvProdRace.ItemsSource = ViewModel.ModifierListeRaces(lvProdRace.ItemsSource, lvAteliers.ItemsSource)

        ' The three checks run in order, and only the first failure is reported. Each failure
        ' resets the cursor to an arrow, shows a translated message and opens the tab holding the
        ' faulty list.
        If ViewModel.ValiderSystemes = False Then
            Mouse.OverrideCursor = Cursors.Arrow
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous devez choisir au moins un système d'élevage !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Me.tabcrtlExploitation.SelectedItem = Me.tabProductions
            Me.tabcrtlProduction.SelectedItem = Me.tabProdSystemes
            Return False
        ElseIf ViewModel.ValiderAteliers = False Then
            Mouse.OverrideCursor = Cursors.Arrow
            Me.tabcrtlExploitation.SelectedItem = Me.tabProductions
            Me.tabcrtlProduction.SelectedItem = Me.tabProdAteliers
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous devez choisir au moins un atelier !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        ElseIf ViewModel.ValiderRaces = False Then
            Mouse.OverrideCursor = Cursors.Arrow
            Me.tabcrtlExploitation.SelectedItem = Me.tabProductions
            Me.tabcrtlProduction.SelectedItem = Me.tabProdRaces
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Chaque atelier de cet éleveur doit avoir au moins une race choisie !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        ' The atelier buttons are rebuilt only after a successful save, so they reflect the saved
        ' atelier selection.
        If ViewModel.AjouterElement() Then
            CreerBoutonsAtelier()

        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same checks and flow as AjouterEleveur, except that the breeder fields are not passed
    ''' through Valider, and the lists returned by the three Modifier calls are not assigned back to
    ''' the list views.
    ''' </summary>
    Private Function ModifierEleveur() As Boolean
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        ViewModel.ModifierListeAtelier(lvAteliers.ItemsSource, lvSystemes.ItemsSource)
        ViewModel.ModifierListeProduction(lvProductions.ItemsSource, lvAteliers.ItemsSource)
        ViewModel.ModifierListeRaces(lvProdRace.ItemsSource, lvAteliers.ItemsSource)

        If ViewModel.ValiderSystemes = False Then
            Mouse.OverrideCursor = Cursors.Arrow
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous devez choisir au moins un système d'élevage !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Me.tabcrtlExploitation.SelectedItem = Me.tabProductions
            Me.tabcrtlProduction.SelectedItem = Me.tabProdSystemes
            Return False
        ElseIf ViewModel.ValiderAteliers = False Then
            Mouse.OverrideCursor = Cursors.Arrow
            Me.tabcrtlExploitation.SelectedItem = Me.tabProductions
            Me.tabcrtlProduction.SelectedItem = Me.tabProdAteliers
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous devez choisir au moins un atelier !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        ElseIf ViewModel.ValiderRaces = False Then
            Mouse.OverrideCursor = Cursors.Arrow
            Me.tabcrtlExploitation.SelectedItem = Me.tabProductions
            Me.tabcrtlProduction.SelectedItem = Me.tabProdRaces
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Chaque atelier de cet éleveur doit avoir au moins une race choisie !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If


        If ViewModel.ModifierElement() Then
            CreerBoutonsAtelier()

        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Rebuilds the atelier button column from ViewModel. Each atelier that is both selected and
    ''' Visible gets one button, whose Tag carries the atelier for BtnAtelierConcretClick.
    ''' </summary>
    Private Sub CreerBoutonsAtelier()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim Ateliers As List(Of Atelier) = ViewModel.GetListeAteliers
        ' Clearing first keeps repeated calls after a load, add or save from stacking duplicate
        ' buttons.
        stkAtelier.Children.Clear()
        For Each atelierCourant In Ateliers
            If atelierCourant.Etat.EstSelectionne And atelierCourant.Etat.Visible = Windows.Visibility.Visible Then
                Dim btnAtelier As New Button
                btnAtelier.Tag = atelierCourant
                btnAtelier.Height = 50
                btnAtelier.Margin = New Thickness(45, 3, 0, 3)
                Dim txt As New TextBlock
                ' A fixed 100-wide wrapping text block keeps long translated atelier names within
                ' the 50-high button.
                txt.TextWrapping = TextWrapping.Wrap
                txt.Text = atelierCourant.NomTraduction
                txt.Width = 100
                btnAtelier.Content = txt
                AddHandler btnAtelier.Click, AddressOf BtnAtelierConcretClick
                Me.stkAtelier.Children.Add(btnAtelier)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the sheet straight in add mode, as Init does for the product page, with no parent page.
    ''' </summary>
    Public Sub InitAjoutEleveur()
        EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        BtnAjouterClick(Me.ucBandeauButtons, New RoutedEventArgs)
    End Sub
End Class
