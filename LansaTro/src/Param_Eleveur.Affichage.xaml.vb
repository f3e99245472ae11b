' Drives the display side of the breeder parameter page: which grid and button panel are visible,
' which commands the shared button banner offers, and how keyboard, radio, navigation and popup
' events feed back into that display. Control usually runs through AfficherEcran, which stores the
' new state in ActionUtilisateur, sets the title and list/card grids, then calls
' MiseAJourAffichageBoutonAction. That method combines ActionUtilisateur, EcranEnCours, the tab
' control visibility and the selected tab to choose a screen kind and the list whose selection and
' items are handed to ucBandeauButtons. Shared page fields such as chargement, navigation,
' transfertBase, ongletArchive and the selected type and race codes connect these handlers to the
' loading and saving code of the class.
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Imports System.Deployment
Imports System.Runtime.CompilerServices

Partial Public Class Param_Eleveur
    Inherits Page

    ''' <summary>
    ''' Dispatches on the grid's Name rather than its reference, so a grid whose name matches no
    ''' case changes no visibility but is still passed on to AfficheButtons. The Atelier and
    ''' Exploitation cases also collapse their tab control, which makes the next button refresh
    ''' report EcranFicheVide until that tab control is shown again.
    ''' </summary>
    Private Sub AfficheLayout(ByVal nomGrid As Grid)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Select Case nomGrid.Name
            Case "grdAtelier"
                LayoutFicheEleveur.Visibility = Windows.Visibility.Visible
                LayoutListeEleveur.Visibility = Windows.Visibility.Collapsed
                grdAtelier.Visibility = Windows.Visibility.Visible
                tabcrtlAtelier.Visibility = Windows.Visibility.Collapsed
                grdEvremex.Visibility = Windows.Visibility.Collapsed
                grdCalculs.Visibility = Windows.Visibility.Collapsed
                grdExploitation.Visibility = Windows.Visibility.Collapsed
                grdListe.Visibility = Windows.Visibility.Collapsed

            ' Unlike the Atelier and Exploitation cases, this case and the Evremex case leave
            ' tabcrtlAtelier and tabcrtlExploitation as they were.
            Case "grdCalculs"
                LayoutFicheEleveur.Visibility = Windows.Visibility.Visible
                LayoutListeEleveur.Visibility = Windows.Visibility.Collapsed
                grdAtelier.Visibility = Windows.Visibility.Collapsed
                grdCalculs.Visibility = Windows.Visibility.Visible
                grdEvremex.Visibility = Windows.Visibility.Collapsed
                grdExploitation.Visibility = Windows.Visibility.Collapsed
                grdListe.Visibility = Windows.Visibility.Collapsed
            Case "grdEvremex"
                LayoutFicheEleveur.Visibility = Windows.Visibility.Visible
                LayoutListeEleveur.Visibility = Windows.Visibility.Collapsed
                grdAtelier.Visibility = Windows.Visibility.Collapsed
                grdEvremex.Visibility = Windows.Visibility.Visible
                grdExploitation.Visibility = Windows.Visibility.Collapsed
                grdCalculs.Visibility = Windows.Visibility.Collapsed
                grdListe.Visibility = Windows.Visibility.Collapsed
            Case "grdExploitation"
                LayoutFicheEleveur.Visibility = Windows.Visibility.Visible
                LayoutListeEleveur.Visibility = Windows.Visibility.Collapsed
                grdAtelier.Visibility = Windows.Visibility.Collapsed
                grdCalculs.Visibility = Windows.Visibility.Collapsed
                grdExploitation.Visibility = Windows.Visibility.Visible
                tabcrtlExploitation.Visibility = Windows.Visibility.Collapsed
                grdEvremex.Visibility = Windows.Visibility.Collapsed
                grdListe.Visibility = Windows.Visibility.Collapsed
            Case "grdListe"
                LayoutFicheEleveur.Visibility = Windows.Visibility.Collapsed
                LayoutListeEleveur.Visibility = Windows.Visibility.Visible
                grdAtelier.Visibility = Windows.Visibility.Collapsed
                grdCalculs.Visibility = Windows.Visibility.Collapsed
                grdExploitation.Visibility = Windows.Visibility.Collapsed
                grdListe.Visibility = Windows.Visibility.Visible
                grdEvremex.Visibility = Windows.Visibility.Collapsed
        End Select
        ' The button panels follow the same grid name, so they always match the grid just shown
        ' for the three names AfficheButtons handles.
        AfficheButtons(nomGrid)
    End Sub

    ''' <summary>
    ''' The calculations grid has neither button panel, so both are collapsed there.
    ''' </summary>
    Private Sub AfficheButtons(ByVal nomCanvas As Grid)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' "grdEvremex" and "grdListe" match no case, so both button panels keep their previous
        ' visibility.
        Select Case nomCanvas.Name
            Case "grdAtelier"
                stkAtelier.Visibility = Windows.Visibility.Visible
                stkExploitation.Visibility = Windows.Visibility.Collapsed
            Case "grdCalculs"
                stkAtelier.Visibility = Windows.Visibility.Collapsed
                stkExploitation.Visibility = Windows.Visibility.Collapsed
            Case "grdExploitation"
                stkAtelier.Visibility = Windows.Visibility.Collapsed
                stkExploitation.Visibility = Windows.Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' Refreshes the banner from the current state. lvEleveur is the default source list;
    ''' calculation, epuisette, ITK and Evremex tabs replace it with their own list so the banner
    ''' sees that list's selection and items.
    ''' </summary>
    Public Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim myEcranEleveur As EcranEleveur

        Dim myListView = lvEleveur
        ' Becomes True only in the single branch that also shows the graph choice panel, so the
        ' banner and that panel stay in step.
        Dim moulinVisible As Boolean = False
        Select Case ActionUtilisateur
            ' Selection mode always shows the breeder list buttons, whatever tab is open.
            Case EtatEcran.SELECTION
                myEcranEleveur = EcranEleveur.EcranListe
            Case EtatEcran.CONSULTATION_LISTE, EtatEcran.CONSULTATION_FICHE
                'MAJ Update ecran actif
                Select Case EcranEnCours
                    Case EtatEcran.ECRAN_EXPLOITATION
                        If tabcrtlExploitation.Visibility = Windows.Visibility.Visible Then
                            ' The two tests are independent; if the selected tab is neither item,
                            ' myEcranEleveur keeps its default value.
                            If tabFiche.Equals(tabcrtlExploitation.SelectedItem) Then
                                myEcranEleveur = EcranEleveur.EcranFicheEleveur
                            End If
                            If tabProductions.Equals(tabcrtlExploitation.SelectedItem) Then
                                myEcranEleveur = EcranEleveur.EcranFicheProduction
                            End If
                        Else
                            myEcranEleveur = EcranEleveur.EcranFicheVide
                        End If

                    Case EtatEcran.ECRAN_ATELIER
                        If tabcrtlAtelier.Visibility = Windows.Visibility.Visible Then
                            ' The tab control has one selected item, so at most one of these tests
                            ' matches and sets both the screen kind and, where relevant, the list.
                            If tabParametres.Equals(tabcrtlAtelier.SelectedItem) Then
                                myEcranEleveur = EcranEleveur.EcranAtelierParametre
                            End If
                            If tabCriteres.Equals(tabcrtlAtelier.SelectedItem) Then
                                myEcranEleveur = EcranEleveur.EcranAtelierCriteres
                            End If
                            If tabRations.Equals(tabcrtlAtelier.SelectedItem) Then
                                myEcranEleveur = EcranEleveur.EcranAtelierCalcul
                                myListView = ucListeCalculsAtelier.lvCalculs
                            End If
                            If tabEpuisettes.Equals(tabcrtlAtelier.SelectedItem) Then
                                myEcranEleveur = EcranEleveur.EcranAtelierEpuisette
                                myListView = lvEpuisettes
                                ' The graph choice is offered only for workshop codes 1, 4 and 5
                                ' with at least two rows; for example code 4 with one row
                                ' collapses the panel and leaves moulinVisible False.
                                If {1, 4, 5}.Contains(ViewModel.AtelierEnCours.Code_atelier) And lvEpuisettes.Items.Count > 1 Then
                                    stcChoixGraphes.Visibility = Windows.Visibility.Visible
                                    moulinVisible = True
                                Else
                                    stcChoixGraphes.Visibility = Windows.Visibility.Collapsed
                                End If
                            End If
                            If tabITK.Equals(tabcrtlAtelier.SelectedItem) Then
                                myEcranEleveur = EcranEleveur.EcranAtelierITK
                                myListView = lvITK
                            End If
                            If tabEvremex.Equals(tabcrtlAtelier.SelectedItem) Then
                                myEcranEleveur = EcranEleveur.EcranAtelierEvremex
                                myListView = lvEvremex
                            End If
                            ' Evremex tab visibility is recomputed on every refresh: collapsed
                            ' unless the publication flag is set and the regional module reports
                            ' Evremex active for the current workshop. This runs after the
                            ' selection test above, so a selected tab hidden here still counts as
                            ' EcranAtelierEvremex for this pass.
                            If Not PUBLICATION_CDC_EVREMEX Then
                                tabEvremex.Visibility = Windows.Visibility.Collapsed
                            Else
                                If ModuleRegionalViewModel.EstEvreMexActive(ViewModel.AtelierEnCours) Then
                                    tabEvremex.Visibility = Windows.Visibility.Visible
                                Else
                                    tabEvremex.Visibility = Windows.Visibility.Collapsed
                                End If
                            End If

                        Else
                            myEcranEleveur = EcranEleveur.EcranFicheVide
                        End If
                    Case EtatEcran.ECRAN_CALCUL
                        ' The calculation screen uses the list of ucListeCalculs, a different
                        ' control from the workshop rations list ucListeCalculsAtelier.
                        myEcranEleveur = EcranEleveur.EcranCalcul
                        myListView = ucListeCalculs.lvCalculs
                    Case EtatEcran.ECRAN_EVREMEX
                End Select
        End Select

        ' If no branch above assigned myEcranEleveur, it keeps the enum's zero value, as with
        ' ECRAN_EVREMEX. SelectedIndex is -1 when nothing is selected.
        ucBandeauButtons.MiseAJourAffichageBoutonAction(EcranEnCours, myListView.SelectedIndex, ActionUtilisateur, myEcranEleveur, myListView.ItemsSource, transfertBase, moulinVisible, ViewModel.EstEleveurCommun())

        ' For both calculation screens the banner's delete, recover and archive buttons are
        ' overridden after the general refresh: all hidden, then with a selected row the archive
        ' tab offers delete and recover, otherwise archive. Example: SelectedIndex 0 with
        ' ongletArchive False leaves only Archiver visible; SelectedIndex -1 leaves all three
        ' hidden.
        If myEcranEleveur = EcranEleveur.EcranAtelierCalcul Or myEcranEleveur = EcranEleveur.EcranCalcul Then
            ucBandeauButtons.CacherBtnSupprimer()
            ucBandeauButtons.CacherBtnRecuperer()
            ucBandeauButtons.CacherBtnArchiver()
            If myListView.SelectedIndex >= 0 Then
                If ongletArchive Then
                    ucBandeauButtons.AfficherBtnSupprimer()
                    ucBandeauButtons.AfficherBtnRecuperer()
                Else
                    ucBandeauButtons.AfficherBtnArchiver()
                End If
            End If
        End If

    End Sub

    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Must be set before the refresh at the end, which reads ActionUtilisateur to choose the
        ' buttons.
        ActionUtilisateur = newEcran
        ' Each listed state sets a translated title and shows either the list or the card grid;
        ' any other state, such as SELECTION, leaves title and grids unchanged but still refreshes
        ' the buttons.
        Select Case ActionUtilisateur
            Case EtatEcran.CONSULTATION_LISTE
                txtbTitre.Text = TraitementChaines.Traduire("Liste éleveurs", False, False, "")
                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Collapsed
            Case EtatEcran.CONSULTATION_FICHE
                ' In card consultation the title depends on transfertBase: False gives the common
                ' breeder title, True the consultation title; both show the card grid.
                If Not transfertBase Then
                    txtbTitre.Text = TraitementChaines.Traduire("Eleveur Commun", False, False, "")
                    grdListe.Visibility = Windows.Visibility.Collapsed
                    grdFiche.Visibility = Windows.Visibility.Visible
                Else
                    txtbTitre.Text = TraitementChaines.Traduire("Consultation fiche éleveur", False, False, "")
                    grdListe.Visibility = Windows.Visibility.Collapsed
                    grdFiche.Visibility = Windows.Visibility.Visible
                End If
            Case EtatEcran.MODIFICATION
                txtbTitre.Text = TraitementChaines.Traduire("Modification éleveur", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
            Case EtatEcran.AJOUT
                txtbTitre.Text = TraitementChaines.Traduire("Nouveau éleveur", False, False, "")
                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
        End Select

        MiseAJourAffichageBoutonAction()
    End Sub

    ''' <summary>
    ''' Disables the four area buttons together; DebloquerBoutons re-enables exactly the same four.
    ''' </summary>
    Private Sub BloquerBoutons()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Collapsed buttons such as btnRation and btnEvremex are disabled as well, so they stay
        ' locked if later shown.
        btnExploitation.IsEnabled = False
        btnAtelier.IsEnabled = False
        btnRation.IsEnabled = False

        btnEvremex.IsEnabled = False
    End Sub

    Private Sub DebloquerBoutons()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        btnExploitation.IsEnabled = True
        btnAtelier.IsEnabled = True
        btnRation.IsEnabled = True

        btnEvremex.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Disables every child of stkAtelier except selectedButton, which keeps its current IsEnabled
    ''' value; IsEnabled is reached through late binding on each child.
    ''' </summary>
    Private Sub BloquerBoutonsAtelier(ByVal selectedButton As Button)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        For Each elt In stkAtelier.Children
            If Not selectedButton.Equals(elt) Then
                elt.IsEnabled = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Re-enables every child of stkAtelier, including any that another method had disabled.
    ''' </summary>
    Private Sub DebloquerBoutonsAtelier()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        For Each elt In stkAtelier.Children
            elt.IsEnabled = True
        Next
    End Sub

    ''' <summary>
    ''' The space bar on a selected row acts as a click on that list; the click handler is called
    ''' with Nothing as its argument. The three handlers below follow the same pattern for their own
    ''' lists.
    ''' </summary>
    Private Sub LvSystemesKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvSystemes.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (e.Key = Input.Key.Space And Not IsNothing(lvSystemes.SelectedItem)) Then
            ListeSystemesClick(Nothing)
        End If
    End Sub

    Private Sub LvAteliersKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvAteliers.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If (e.Key = Input.Key.Space And Not IsNothing(lvAteliers.SelectedItem)) Then
            ListeAteliersClick(Nothing)
        End If
    End Sub

    Private Sub LvProductionsKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvProductions.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If (e.Key = Input.Key.Space And Not IsNothing(lvProductions.SelectedItem)) Then
            ListeProductionsClick(Nothing)
        End If
    End Sub

    Private Sub LvProdRaceKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lvProdRace.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If (e.Key = Input.Key.Space And Not IsNothing(lvProdRace.SelectedItem)) Then
            ListeRacesClick(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs only on Checked, so only the option just checked triggers it. Broutard/repousses gives
    ''' 6, JB gives 7, and any other case, including optGenissesPrim or none checked, gives 10; the
    ''' epuisette list is then reloaded with that code.
    ''' </summary>
    Private Sub OptChoixTypeEpuisetteChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optBroutardRepousses.Checked, optJB.Checked, optGenissesPrim.Checked
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If optBroutardRepousses.IsChecked.GetValueOrDefault Then
            intTypeEpuisetteSelectionne = 6
        ElseIf optJB.IsChecked.GetValueOrDefault Then
            intTypeEpuisetteSelectionne = 7
        Else
            intTypeEpuisetteSelectionne = 10
        End If

        ChargerListeEpuisette()
    End Sub

    ''' <summary>
    ''' Options are tested in a fixed order and the first checked one wins: Vaches 9, Genisses 8, JB
    ''' 7, BR 11; optITKGenissesPrim or none checked falls to 10. The ITK list is reloaded
    ''' afterwards.
    ''' </summary>
    Private Sub OptChoixTypeITKChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optITKJB.Checked, optITKGenisses.Checked, optITKVaches.Checked, optITKGenissesPrim.Checked, optITKBR.Checked
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If optITKVaches.IsChecked.GetValueOrDefault Then
            intTypeITKSelectionne = 9
        ElseIf optITKGenisses.IsChecked.GetValueOrDefault Then
            intTypeITKSelectionne = 8
        ElseIf optITKJB.IsChecked.GetValueOrDefault Then
            intTypeITKSelectionne = 7
        ElseIf optITKBR.IsChecked.GetValueOrDefault Then
            intTypeITKSelectionne = 11
        Else
            intTypeITKSelectionne = 10
        End If

        ChargerListeITK()
    End Sub

    ''' <summary>
    ''' Dairy race gives 11 and any other state gives 12; the race and the type code both feed
    ''' ChargerListeITK, so either change reloads the ITK list.
    ''' </summary>
    Private Sub OptChoixRaceChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optRaceLaitiere.Checked, optRaceAViande.Checked
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If optRaceLaitiere.IsChecked.GetValueOrDefault Then
            intRaceITKSelectionne = 11
        Else
            intRaceITKSelectionne = 12
        End If

        ChargerListeITK()
    End Sub


    ''' <summary>
    ''' Leaving the page runs the close logic first; a False result cancels the navigation. On True
    ''' the WithEvents field is cleared, which detaches this handler so later navigations no longer
    ''' run the close logic.
    ''' </summary>
    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not BtnFermerClick(Me, New System.Windows.RoutedEventArgs()) Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Storing the page's NavigationService in the WithEvents field is what attaches
    ''' NavigationServiceNavigating; if the page is not hosted by a navigation service, the field is
    ''' Nothing and no handler is attached.
    ''' </summary>
    Private Sub ParamAtelierLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        navigation = Me.NavigationService
    End Sub

    ''' <summary>
    ''' Reloads the breeder list, including inactive breeders when the box is checked.
    ''' </summary>
    Private Sub ChkInactifsClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkInactifs.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        lvEleveur.ItemsSource = EleveurViewModel.GetListeElements(chkInactifs.IsChecked.Value)

    End Sub

    ''' <summary>
    ''' Raised by the banner's print model button and used here to open the epuisette graphs. The
    ''' query takes the TypeEpuisette row whose Code_atelier matches the current workshop;
    ''' SingleOrDefault yields Nothing when none matches and throws when several do.
    ''' </summary>
    Private Sub BtnGraphesEpuisetteClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModeleImpressionClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'Charger le bon type d'Epuisette grâce au type sélectionné : FEPC ou FEX ou FEGP
        Dim listeEpuisette = db.TypeEpuisette
        Dim resultEpuisettes As TypeEpuisette = (From type In listeEpuisette Where type.Code_atelier = ViewModel.AtelierEnCours.Code_atelier Select type).SingleOrDefault

        ' Montrer l'écran de résultats
        Dim winInstance As New WindowVide()
        Dim pageinstance As New ResultatsEpuisettes()

        Dim listeTypes As New List(Of Integer)

        Dim numeroGraphe As Integer = 1
        ' Graph numbers follow the checkbox order from 1 to 4; for example Lait and Cellules
        ' checked gives the list {1, 3}.
        For Each ckb As CheckBox In New System.Windows.Controls.CheckBox() {chkGrapheLait, chkGrapheTB, chkGrapheCellules, chkGrapheEfficatite}
            If ckb.IsChecked.GetValueOrDefault Then listeTypes.Add(numeroGraphe)
            numeroGraphe += 1
        Next

        pageinstance.Init(resultEpuisettes, ViewModel.EleveurEnCours, Me, listeTypes)

        ' The results page is shown in a modal window owned by the main window, so this handler
        ' waits until it is closed.
        winInstance.Owner = MyMainWindow
        winInstance.Content = pageinstance
        winInstance.ShowDialog()
    End Sub

    Private Sub TabEpuisettesMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tabEpuisettes.MouseUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

    End Sub

    Private Sub BtnImprimerListeClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim uneImpression As New ImpressionListeEleveur
        uneImpression.Imprimer("", True)

    End Sub

    ''' <summary>
    ''' The banner depends on the selected index of lvEvremex, so every selection change must
    ''' refresh it.
    ''' </summary>
    Private Sub LvRecettesEvremexSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvEvremex.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub LvEvremexesMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvEvremex.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The parent of the clicked visual tells where the double click landed: a ContentPresenter
        ' counts directly, a Grid only when a row is selected; both cases then open modification
        ' as the Modifier button would.
        Dim myParent As DependencyObject = VisualTreeHelper.GetParent(CType(e.OriginalSource, DependencyObject))

        If TypeOf myParent Is ContentPresenter Or _
             (TypeOf myParent Is Grid And (Not IsNothing(lvEvremex.SelectedItem))) Then
            BtnModifierClick(sender, New System.Windows.RoutedEventArgs())
        End If
    End Sub
    Private Sub UcSaisieEnvironnementFermer(ByVal sender As Object, ByVal e As EventArgs) Handles ucSaisieEnvironnement.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisieEnvironnement.Visibility = Windows.Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' The popup is hidden first, then its result is written into the breeding criterion with
    ''' Code_critere 4. When that criterion is absent, SingleOrDefault returns Nothing, setting
    ''' Valeur throws, and the exception is only logged, so the save check below still runs.
    ''' </summary>
    Private Sub UcSaisieEnvironnementValider(ByVal sender As Object, ByVal e As EventArgs) Handles ucSaisieEnvironnement.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisieEnvironnement.Visibility = Windows.Visibility.Collapsed

        Try
            Dim layoutCriterePaille = (From crit In dgCriteresElevage.ItemsSource Where crit.Code_critere = 4 Select crit).SingleOrDefault
            layoutCriterePaille.Valeur = ucSaisieEnvironnement.resultat
        Catch ex As Exception
            'Le critère 4 peut ne pas exister
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        ' Save is offered only if the three criteria grids now differ from the stored values
        ' according to the view model.
        If ViewModel.ModificationCriteresApportee(dgCriteresTechniques.ItemsSource, dgCriteresEconomiques.ItemsSource, dgCriteresElevage.ItemsSource) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
    Private Sub UcSaisiePotentielFermer(ByVal sender As Object, ByVal e As EventArgs) Handles ucSaisiePotentiel.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisiePotentiel.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Same sequence as the environment popup, writing into the breeding criterion with
    ''' Code_critere 5 instead of 4.
    ''' </summary>
    Private Sub UcSaisiePotentielValider(ByVal sender As Object, ByVal e As EventArgs) Handles ucSaisiePotentiel.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        grdSaisiePotentiel.Visibility = Windows.Visibility.Collapsed
        Try
            Dim layoutCriterePaille = (From crit In dgCriteresElevage.ItemsSource Where crit.Code_critere = 5 Select crit).SingleOrDefault
            layoutCriterePaille.Valeur = ucSaisiePotentiel.resultat
        Catch ex As Exception
            'Le critère 5 peut ne pas exister
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        If ViewModel.ModificationCriteresApportee(dgCriteresTechniques.ItemsSource, dgCriteresEconomiques.ItemsSource, dgCriteresElevage.ItemsSource) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' While chargement is True the criteria are being filled in by code, so clicks are ignored and
    ''' the save button is left as it is.
    ''' </summary>
    Private Sub ClickCritereElevage(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not chargement Then
            If ViewModel.ModificationCriteresApportee(dgCriteresTechniques.ItemsSource, dgCriteresEconomiques.ItemsSource, dgCriteresElevage.ItemsSource) Then
                ucBandeauButtons.AfficherBtnEnregistrer()
            Else
                ucBandeauButtons.CacherBtnEnregistrer()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the loading phase so criterion clicks are taken into account. The test reads the
    ''' control's own Visibility, not IsVisible, so a change caused by a parent also clears the flag
    ''' while Visibility stays Visible.
    ''' </summary>
    Private Sub TabcrtlCriteresIsVisibleChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles tabcrtlCriteres.IsVisibleChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If tabcrtlCriteres.Visibility = Windows.Visibility.Visible Then
            chargement = False
        End If
    End Sub

    ''' <summary>
    ''' Each time the production tab control becomes visible, with its own Visibility set to
    ''' Visible, the systems tab is selected again, so it always opens on that tab.
    ''' </summary>
    Private Sub TabcrtlProductionIsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles tabcrtlProduction.IsVisibleChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If tabcrtlProduction.Visibility = Windows.Visibility.Visible Then
            tabcrtlProduction.SelectedItem = tabProdSystemes
        End If
    End Sub

    ''' <summary>
    ''' Permet la validation dans le dataGrid par appui sur Virgule.
    ''' </summary>
    Private Sub MyDataGridKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dgCriteresTechniques.KeyDown, dgCriteresEconomiques.KeyDown, dgCriteresElevage.KeyDown
        ' Navigation keys, F2 and Ctrl combinations keep the default behaviour. Other keys act
        ' only when focus sits on a cell of a template column.
        If EstToucheSansSaisie(e) Then Exit Sub
        ' Only cells of template columns are handled; other cells and elements keep the grid's
        ' default key handling.
        Dim fe As UIElement = Keyboard.FocusedElement

        If TypeOf fe Is DataGridCell AndAlso TypeOf CType(fe, DataGridCell).Column Is DataGridTemplateColumn Then
            ' BeginEdit is late-bound on the sending grid. Starting the edit can move focus, so
            ' the focused element is read again afterwards; that element goes to EnumVisual, then
            ' gets keyboard focus.
            sender.BeginEdit()

            fe = Keyboard.FocusedElement
            EnumVisual(fe, fe)
            Keyboard.Focus(fe)
        End If
    End Sub

End Class
