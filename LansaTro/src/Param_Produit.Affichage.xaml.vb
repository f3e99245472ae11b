' Handles the display side of the product parameter page. GererAffichage sets the read-only flag
' _visualisation from the product location and the user's role, then shows or hides whole grids
' for that location. GererAffichageProduit adjusts the detail sheet for the current
' ViewModel.ProduitEnCours. MiseAJourAffichageBoutonAction rebuilds the button strip from
' _ecranEnCours, _visualisation, CatInconnu and the list selection. AfficherEcran sets
' _ecranEnCours, switches between list and sheet and calls it last, so GererAffichage has to run
' before the buttons are rebuilt. The click handlers open editors in a modal WindowVide and reload
' the affected list once it closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Linq
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports WinSCP
Imports Ionic.Zip
Imports System.Windows.Threading
Imports iTextSharp.text.html
Partial Public Class Param_Produit
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Gère l'affichage de la page en fonction du type d'utilisateur
    ''' </summary>
    Private Sub GererAffichage()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)


        ' Picks read-only mode from the location being edited and the user's role. Breeder
        ' products are always editable; regional ones need a region manager; national ones an
        ' administrator or a national manager; world ones only an administrator. For example, a
        ' non-manager on the regional screen gets _visualisation True. Any other location value
        ' leaves the flag as it was.
        Select Case _ecranProduitEnCours 'location
            Case Declarations.Location.ELEVEUR
                _visualisation = False
            Case Declarations.Location.REGIONAL
                If Declarations.EST_RESPONSABLE_REGION Then
                    _visualisation = False
                Else
                    _visualisation = True
                End If

            Case Declarations.Location.NATIONAL
                If Declarations.ADMINISTRATEUR Or Declarations.EST_RESPONSABLE_NATION Then
                    _visualisation = False
                Else
                    _visualisation = True
                End If
            Case Declarations.Location.MONDIAL
                If Declarations.ADMINISTRATEUR Then
                    _visualisation = False
                Else
                    _visualisation = True
                End If
        End Select

        'Surtaxe
        grdSurtaxe.Visibility = Windows.Visibility.Collapsed
        'Rubriques associées au produit
        Select Case _ecranProduitEnCours

            ' grdProduit is disabled here, but the _visualisation block further down runs
            ' afterwards. ELEVEUR always sets _visualisation False, so that block re-enables the
            ' grid; the order of the two blocks decides its final state.
            Case Declarations.Location.ELEVEUR
                grdCodeFormulation.Visibility = Windows.Visibility.Visible
                grdMiniIncorporation.Visibility = Windows.Visibility.Visible
                grdEleveur.Visibility = Windows.Visibility.Visible
                chkDesactif.IsEnabled = True
                grdProduit.IsEnabled = False
                chkCompose.IsEnabled = False
                chkMyriade.IsEnabled = False
                ' At breeder level the add-nutriment button is enabled only for administrators.
                ' MiseAJourAffichageBoutonAction separately decides whether it is visible.
                ucBandeauButtons.btnAjouterNutriment.IsEnabled = False
                If Declarations.ADMINISTRATEUR Then
                    ucBandeauButtons.btnAjouterNutriment.IsEnabled = True
                End If
                grdCodeGescom.Visibility = Windows.Visibility.Collapsed

            Case Declarations.Location.REGIONAL
                grdCodeFormulation.Visibility = Windows.Visibility.Visible
                grdMiniIncorporation.Visibility = Windows.Visibility.Visible
                chkDesactif.IsEnabled = True
                chkMyriade.IsEnabled = True
                chkCompose.IsEnabled = True
                grdSurtaxe.Visibility = Windows.Visibility.Visible
                grdEleveur.Visibility = Windows.Visibility.Collapsed
                grdCodeGescom.Visibility = Windows.Visibility.Visible

            Case Declarations.Location.NATIONAL
                grdCodeFormulation.Visibility = Windows.Visibility.Visible
                grdMiniIncorporation.Visibility = Windows.Visibility.Visible
                chkDesactif.IsEnabled = False
                chkMyriade.IsEnabled = False
                chkCompose.IsEnabled = False
                grdSurtaxe.Visibility = Windows.Visibility.Collapsed
                grdEleveur.Visibility = Windows.Visibility.Collapsed
                grdCodeGescom.Visibility = Windows.Visibility.Visible
            ' The world level hides the most: formulation code, minimum incorporation, price,
            ' composed-product and GESCOM grids. Of the four locations, only this one also
            ' collapses the Myriade checkbox itself rather than just disabling it.
            Case Declarations.Location.MONDIAL
                grdCodeFormulation.Visibility = Windows.Visibility.Collapsed
                grdMiniIncorporation.Visibility = Windows.Visibility.Collapsed
                chkDesactif.IsEnabled = False
                chkMyriade.IsEnabled = False
                chkMyriade.Visibility = Windows.Visibility.Collapsed
                chkCompose.IsEnabled = False
                grdSurtaxe.Visibility = Windows.Visibility.Collapsed
                grdPrix.Visibility = Windows.Visibility.Collapsed
                grdEleveur.Visibility = Windows.Visibility.Collapsed
                grdCompose.Visibility = Windows.Visibility.Collapsed
                grdCodeGescom.Visibility = Windows.Visibility.Collapsed
        End Select


        ' One flag drives both the product grid and nutrient editing. For example, a regional user
        ' who is not a region manager gets a disabled grid and a read-only nutrient DataGrid.
        If _visualisation = False Then
            grdProduit.IsEnabled = True
            dgNutriments.IsReadOnly = False
        Else
            grdProduit.IsEnabled = False
            dgNutriments.IsReadOnly = True
        End If

        ' Or evaluates both operands. The add-category button is hidden for every
        ' non-administrator, and for administrators too when the Icownic flag is set. This method
        ' never makes it visible again.
        If Declarations.ADMINISTRATEUR = False Or Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            btnAjouterCategorie.Visibility = Windows.Visibility.Collapsed
        End If
        ' Runs after every location-based visibility setting above.
        CacherBoutonsAjouter()

    End Sub

    ''' <summary>
    ''' Tailors the detail sheet to the product being shown. It reads Prix_ms, Myriade, Compose and
    ''' Regional from ViewModel.ProduitEnCours, so that product must be set before this is called.
    ''' </summary>
    Private Sub GererAffichageProduit()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' When adding, the ingestibility grid is left untouched. In other states it follows the
        ' category's Ingestibilite flag, and it keeps its previous state when the product has no
        ' category.
        If _ecranEnCours = Declarations.EtatEcran.AJOUT Then
            chkDesactif.Visibility = Windows.Visibility.Collapsed
            If _ecranProduitEnCours = Declarations.Location.ELEVEUR Then
                grdEleveur.Visibility = Windows.Visibility.Visible
                grdCompose.Visibility = Windows.Visibility.Collapsed
            Else
                grdEleveur.Visibility = Windows.Visibility.Collapsed
                grdCompose.Visibility = Windows.Visibility.Collapsed
            End If
        Else
            chkDesactif.Visibility = Windows.Visibility.Collapsed
            If Information.IsNothing(ViewModel.ProduitEnCours.CategorieX) = False Then
                If ViewModel.ProduitEnCours.CategorieX.Ingestibilite Then
                    grdIngestibilite.Visibility = Windows.Visibility.Visible
                Else
                    grdIngestibilite.Visibility = Windows.Visibility.Collapsed
                End If
            End If
        End If
        ' Resets the name and breeder controls to editable before the checks below restrict them.
        ' This stops one product's locks from carrying over to the next product displayed.
        txtNom.IsEnabled = True
        cboEleveur.IsEnabled = True
        btnAjouterEleveur.IsEnabled = True
        stkNomRation.Visibility = Windows.Visibility.Collapsed
        stkRappelNom.Visibility = Windows.Visibility.Collapsed
        stkNomProduit.Visibility = Windows.Visibility.Visible
        ' When modifying a breeder product that is in use or regional, the breeder choice is
        ' locked. A regional product also locks its name. Otherwise, when produitRationSource is
        ' set, the name panel is swapped for the ration-name panel, which shows the source
        ' product's name.
        If _ecranProduitEnCours = Declarations.Location.ELEVEUR And _ecranEnCours = Declarations.EtatEcran.MODIFICATION Then
            If ViewModel.ProduitUtilise Or ViewModel.ProduitEnCours.Regional Then
                If ViewModel.ProduitEnCours.Regional Then

                    txtNom.IsEnabled = False

                Else
                    txtNom.IsEnabled = True
                    If Information.IsNothing(produitRationSource) = False Then
                        stkNomRation.Visibility = Windows.Visibility.Visible
                        stkRappelNom.Visibility = Windows.Visibility.Visible
                        stkNomProduit.Visibility = Windows.Visibility.Collapsed
                        txtNomRation.Text = produitRationSource.ProduitCalculInfoX.Nom_produit
                    End If

                End If
                cboEleveur.IsEnabled = False
                btnAjouterEleveur.IsEnabled = False
            End If
            ' The copy button appears only in the test version and only when no ration is in
            ' progress.
            If Information.IsNothing(rationEnCours) = False Or Declarations.VERSION_TEST = False Then
                btnCopierProduitEleveur.Visibility = Windows.Visibility.Collapsed
            Else
                btnCopierProduitEleveur.Visibility = Windows.Visibility.Visible
            End If
        Else
            btnCopierProduitEleveur.Visibility = Windows.Visibility.Collapsed
            cboEleveur.IsEnabled = True
            btnAjouterEleveur.IsEnabled = True
        End If
        If _ecranProduitEnCours = Declarations.Location.ELEVEUR Then
            ' SelectedItem is resolved late-bound, so Nom_exploitation is looked up at run time;
            ' AndAlso stops that lookup when nothing is selected. The common-breeder button is
            ' hidden when the chosen breeder is already the one named COMMUN.
            If Information.IsNothing(cboEleveur.SelectedItem) = False AndAlso cboEleveur.SelectedItem.Nom_exploitation = "COMMUN" Then
                btnEleveurCommun.Visibility = Windows.Visibility.Collapsed
            Else
                btnEleveurCommun.Visibility = Windows.Visibility.Visible
            End If
        Else
            btnEleveurCommun.Visibility = Windows.Visibility.Collapsed
        End If

        ' This parses as (_ecranProduitEnCours = MONDIAL) = False, so it is true for every
        ' location except world. The world level has its price grid collapsed. Elsewhere, Prix_ms
        ' selects the MS option and False selects MB.
        If _ecranProduitEnCours = Declarations.Location.MONDIAL = False Then
            If ViewModel.ProduitEnCours.Prix_ms Then
                optMS.IsChecked = True
            Else
                optMB.IsChecked = True
            End If
        End If
        ' At breeder and regional level the price button follows Myriade and the composition
        ' button follows Compose. The dosage button is shown only for composed breeder products;
        ' at other levels all three are hidden.
        If _ecranProduitEnCours = Declarations.Location.ELEVEUR Or _ecranProduitEnCours = Declarations.Location.REGIONAL Then
            If ViewModel.ProduitEnCours.Myriade Then
                btnPrix.Visibility = Windows.Visibility.Visible
            Else
                btnPrix.Visibility = Windows.Visibility.Collapsed
            End If
            If ViewModel.ProduitEnCours.Compose Then
                btnComposition.Visibility = Windows.Visibility.Visible
                If _ecranProduitEnCours = Declarations.Location.ELEVEUR Then
                    btnDosages.Visibility = Windows.Visibility.Visible
                Else
                    btnDosages.Visibility = Windows.Visibility.Collapsed
                End If
            Else
                btnComposition.Visibility = Windows.Visibility.Collapsed
                btnDosages.Visibility = Windows.Visibility.Collapsed
            End If
        Else
            btnPrix.Visibility = Windows.Visibility.Collapsed
            btnComposition.Visibility = Windows.Visibility.Collapsed
            btnDosages.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Starts from an empty strip and adds buttons back according to the screen state. It must be
    ''' called again after anything that changes _ecranEnCours, _visualisation, CatInconnu or the
    ''' list selection.
    ''' </summary>
    Private Sub MiseAJourAffichageBoutonAction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ucBandeauButtons.CacherTousLesBoutonsAction()

        Select Case _ecranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                If CatInconnu = False Then
                    ucBandeauButtons.AfficherBtnAfficheListe()
                Else
                    ucBandeauButtons.CacherBtnAfficheListe()
                End If
                ' With a selection, an editable screen offers modify, delete and add, while a
                ' read-only screen only offers viewing the sheet.
                If lvProduit.SelectedIndex <> -1 Then
                    If Information.IsNothing(lvProduit.SelectedItem) = False Then
                        Dim produit As Produit = Nothing
                        If EcranProduitEnCours = Declarations.Location.ELEVEUR Then
                            produit = lvProduit.SelectedItem
                        End If
                        If _visualisation = False Then
                            ucBandeauButtons.AfficherBtnModifier()
                            If EcranProduitEnCours = Declarations.Location.ELEVEUR Then
                                ' Breeder products that are obsolete or flagged Mineral_carte open
                                ' as a sheet instead of in edit mode: the modify button is swapped
                                ' for the view-sheet button.
                                If (Information.IsNothing(produit) = False AndAlso produit.Obsolete) Or produit.Mineral_carte Then
                                    ucBandeauButtons.AfficherBtnAfficheFiche()
                                    ucBandeauButtons.CacherBtnModifier()

                                End If
                            End If
                            ' For breeder products this choice can be overridden by the selection
                            ' check further down.
                            ucBandeauButtons.AfficherBtnSupprimer()
                            ' Adding a product requires that products here carry nutrients
                            ' (produitsSansNutriments False) and that the category is known.
                            If produitsSansNutriments = False And CatInconnu = False Then
                                ucBandeauButtons.AfficherBtnAjouterProduit()
                            End If
                        Else
                            ucBandeauButtons.AfficherBtnAfficheFiche()
                        End If
                        ucBandeauButtons.AfficherBtnFermer()

                        If EcranProduitEnCours = Declarations.Location.ELEVEUR Then
                            If IsProduitExportable(produit) And CatInconnu = False Then
                                ucBandeauButtons.AfficherBtnExport()
                            End If

                            If produit.Mineral_carte Then
                                ucBandeauButtons.AfficherBtnLibra()
                            End If

                        End If
                    End If
                Else
                    ' With nothing selected, only add (under the same conditions as above) and
                    ' close are offered.
                    If _visualisation = False And produitsSansNutriments = False And CatInconnu = False Then
                        ucBandeauButtons.AfficherBtnAjouterProduit()

                    End If

                    ucBandeauButtons.AfficherBtnFermer()
                End If
                If CatInconnu = False Then
                    ucBandeauButtons.AfficherBtnImprimer()
                End If
                ' The delete tooltip switches to the plural wording when several rows are
                ' selected.
                If lvProduit.SelectedItems.Count > 1 Then
                    ucBandeauButtons.btnSupprimer.ToolTip = Traitementchaines.Traduire("Supprimer les produits sélectionnés", False, False, "")
                Else
                    ucBandeauButtons.btnSupprimer.ToolTip = Traitementchaines.Traduire("Supprimer le produit sélectionné", False, False, "")
                End If
                ' For breeder products, delete is offered when at least one selected product is
                ' not regional; a Regional with no value counts as not regional. For example,
                ' selecting one regional and one breeder product shows delete. Selecting only
                ' regional products, or none, hides it.
                If EcranProduitEnCours = Declarations.Location.ELEVEUR Then
                    Dim produitSupprimable As Boolean = False
                    For Each produitSelectionne As Produit In lvProduit.SelectedItems
                        If Not produitSelectionne.Regional.GetValueOrDefault() Then
                            produitSupprimable = True
                        End If
                    Next
                    If produitSupprimable Then
                        ucBandeauButtons.AfficherBtnSupprimer()
                    Else
                        ucBandeauButtons.CacherBtnSupprimer()
                    End If
                End If
            ' Viewing a single sheet offers print and close. For breeder products it also offers
            ' export when exportable, and Libra for Mineral_carte products.
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                ucBandeauButtons.AfficherBtnImprimer()
                ucBandeauButtons.AfficherBtnFermer()
                If EcranProduitEnCours = Declarations.Location.ELEVEUR Then
                    If IsProduitExportable(ViewModel.ProduitEnCours) And CatInconnu = False Then
                        ucBandeauButtons.AfficherBtnExport()
                    End If
                    If ViewModel.ProduitEnCours.Mineral_carte Then
                        ucBandeauButtons.AfficherBtnLibra()
                    End If
                End If


            ' When adding, the add-nutriment button appears only for administrators outside
            ' application startup. Export is checked against the product being created.
            Case Declarations.EtatEcran.AJOUT
                ucBandeauButtons.AfficherBtnFermer()

                If Declarations.ADMINISTRATEUR And Declarations.DEMARRAGE_EN_COURS = False Then
                    ucBandeauButtons.AfficherBtnAjouterNutriment()
                Else
                    ucBandeauButtons.CacherBtnAjouterNutriment()
                End If
                If EcranProduitEnCours = Declarations.Location.ELEVEUR Then
                    If IsProduitExportable(ViewModel.ProduitEnCours) And CatInconnu = False Then
                        ucBandeauButtons.AfficherBtnExport()
                    End If
                End If
            ' Modification refreshes the category before placing delete. Delete is offered only
            ' when the page has no parent page or its parent is a TransfertProduits2015. Regional
            ' breeder products are never deletable from here.
            Case Declarations.EtatEcran.MODIFICATION
                ucBandeauButtons.btnSupprimer.ToolTip = Traitementchaines.Traduire("Supprimer le produit sélectionné", False, False, "")

                ucBandeauButtons.AfficherBtnImprimer()
                If Declarations.ADMINISTRATEUR And Declarations.DEMARRAGE_EN_COURS = False And CatInconnu = False Then
                    ucBandeauButtons.AfficherBtnAjouterNutriment()
                Else
                    ucBandeauButtons.CacherBtnAjouterNutriment()
                End If
                RafraichitCategorie()

                If Information.IsNothing(ParentPage) = True OrElse TypeOf (ParentPage) Is TransfertProduits2015 Then
                    ucBandeauButtons.AfficherBtnSupprimer()
                    If EcranProduitEnCours = Declarations.Location.ELEVEUR AndAlso ViewModel.ProduitEnCours.Regional Then
                        ucBandeauButtons.CacherBtnSupprimer()
                    End If
                End If
                ucBandeauButtons.AfficherBtnFermer()
                If EcranProduitEnCours = Declarations.Location.ELEVEUR Then
                    If IsProduitExportable(ViewModel.ProduitEnCours) And CatInconnu = False Then
                        ucBandeauButtons.AfficherBtnExport()
                    End If
                    If ViewModel.ProduitEnCours.Mineral_carte Then
                        ucBandeauButtons.AfficherBtnLibra()
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Has no declared return type, so it returns a Boolean boxed as Object, which callers combine
    ''' with And. A missing, regional or obsolete product is not exportable. A Regional or Obsolete
    ''' with no value is treated as False by If and does not block export.
    ''' </summary>
    Private Function IsProduitExportable(produit As Produit)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If Information.IsNothing(produit) Then
            Return False
        End If
        If produit.Regional Then
            Return False
        End If
        If produit.Obsolete Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stores the new state first, because MiseAJourAffichageBoutonAction at the end reads
    ''' _ecranEnCours. The four titles are chosen by location, then the one matching the state is
    ''' passed through Traduire again when displayed.
    ''' </summary>
    Private Sub AfficherEcran(newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        _ecranEnCours = newEcran
        Dim txtRationListe As String = ""
        Dim txtRationQuestion As String = ""
        Dim txtRationModification As String = ""
        Dim txtRationAjouter As String = ""

        ucBandeauButtons.CacherBtnArchiver()
        Select Case _ecranProduitEnCours
            Case Declarations.Location.ELEVEUR

                txtRationListe = Traitementchaines.Traduire("Gestion des produits éleveur", False, False, "")
                txtRationQuestion = Traitementchaines.Traduire("Fiche produit éleveur", False, False, "")
                txtRationModification = Traitementchaines.Traduire("Modification produit éleveur", False, False, "")
                txtRationAjouter = Traitementchaines.Traduire("Ajout produit éleveur", False, False, "")
                ' The archive button is shown only for breeder products. The sheet, modification
                ' and add states hide it again, so in practice it stays only on the breeder list.
                ucBandeauButtons.AfficherBtnArchiver()


            Case Declarations.Location.REGIONAL

                txtRationListe = Traitementchaines.Traduire("Gestion des produits clients", False, False, "")
                txtRationQuestion = Traitementchaines.Traduire("Fiche produit client", False, False, "")
                txtRationModification = Traitementchaines.Traduire("Modification produit client", False, False, "")
                txtRationAjouter = Traitementchaines.Traduire("Ajout produit client", False, False, "")


            Case Declarations.Location.NATIONAL
                txtRationListe = Traitementchaines.Traduire("Gestion des produits nationaux", False, False, "")
                txtRationQuestion = Traitementchaines.Traduire("Fiche produit national", False, False, "")
                txtRationModification = Traitementchaines.Traduire("Modification produit national", False, False, "")
                txtRationAjouter = Traitementchaines.Traduire("Ajout produit national", False, False, "")

            Case Declarations.Location.MONDIAL
                txtRationListe = Traitementchaines.Traduire("Gestion des produits mondiaux", False, False, "")
                txtRationQuestion = Traitementchaines.Traduire("Fiche produit mondial", False, False, "")
                txtRationModification = Traitementchaines.Traduire("Modification produit mondial", False, False, "")
                txtRationAjouter = Traitementchaines.Traduire("Ajout produit mondial", False, False, "")
        End Select
        ' The sheet tooltip is the default; only the list state replaces it with the list wording.
        ucBandeauButtons.btnImprimer.ToolTip = Traitementchaines.Traduire("Imprimer la fiche produit", False, False, "")
        Select Case _ecranEnCours
            Case Declarations.EtatEcran.CONSULTATION_LISTE
                ucBandeauButtons.btnImprimer.ToolTip = Traitementchaines.Traduire("Imprimer la liste des produits", False, False, "")
                txtbTitre.Text = Traitementchaines.Traduire(txtRationListe, False, False, "")

                grdListe.Visibility = Windows.Visibility.Visible
                grdFiche.Visibility = Windows.Visibility.Collapsed

                ' In list mode the search box receives focus so typing filters straight away.
                txtRecherche.Focus()


            Case Declarations.EtatEcran.CONSULTATION_FICHE
                txtbTitre.Text = Traitementchaines.Traduire(txtRationQuestion, False, False, "")

                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
                ucBandeauButtons.CacherBtnArchiver()
            Case Declarations.EtatEcran.MODIFICATION
                txtbTitre.Text = Traitementchaines.Traduire(txtRationModification, False, False, "")

                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
                ucBandeauButtons.CacherBtnArchiver()


            Case Declarations.EtatEcran.AJOUT
                txtbTitre.Text = Traitementchaines.Traduire(txtRationAjouter, False, False, "")

                grdListe.Visibility = Windows.Visibility.Collapsed
                grdFiche.Visibility = Windows.Visibility.Visible
                ucBandeauButtons.CacherBtnArchiver()

        End Select
        ' The button strip is rebuilt last so it matches the state and title set above.
        MiseAJourAffichageBoutonAction()
    End Sub
    ''' <summary>
    ''' Opens the breeder editor modally; ShowDialog blocks until it closes. The breeder list is
    ''' then reloaded, and the product's breeder is fetched again by code to reselect it in the
    ''' combo. Failures in that reselection are logged and not rethrown.
    ''' </summary>
    Private Sub BtnAjouterEleveurClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAjouterEleveur.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim param As New Param_Eleveur
        param.Init(Me)
        Dim wProduit As New WindowVide()
        wProduit.Content = param
        wProduit.Owner = Declarations.MyMainWindow
        wProduit.ShowDialog()
        ChargerListeEleveur()
        Try
            Dim code As Integer? = ViewModel.ProduitEnCours.Code_eleveur
            If IsNothing(code) = False Then
                ViewModel.ProduitEnCours.EleveurX = EleveurViewModel.GetElementByCode(code.Value, -1, -1)
                InitCboEleveur(ViewModel.ProduitEnCours.EleveurX.Code_eleveur)

            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Same modal pattern for categories. After reloading, the product's category is looked up in
    ''' the database. Single expects exactly one category with that code, and this step has no error
    ''' handling.
    ''' </summary>
    Private Sub BtnAjouterCategorieClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAjouterCategorie.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim param As New Param_Categorie_Produit
        param.Init(Me)
        Dim wCategorie As New WindowVide()
        wCategorie.Content = param
        wCategorie.Owner = Declarations.MyMainWindow
        wCategorie.ShowDialog()
        ChargerListeCategorie()
        Dim idCategorie As Integer = ViewModel.ProduitEnCours.Code_categorie
        If Information.IsNothing(ViewModel.ProduitEnCours.Code_categorie) = False Then
            ViewModel.ProduitEnCours.CategorieX = (From cat In Declarations.db.Categorie Where cat.Code_categorie = idCategorie Select cat).Single
            InitCboCategorie(ViewModel.ProduitEnCours.ProduitX.Code_categorie)
        End If

    End Sub

    ''' <summary>
    ''' The nutrient editor is always opened at world level, whatever the location of the current
    ''' product. The nutrient list is reloaded when the editor closes.
    ''' </summary>
    Private Sub BtnAjouterNutrimentClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterNutrimentClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Dim param As New Param_Nutriment(Declarations.Location.MONDIAL)
        param.Init(Me)
        Dim wNutriment As New WindowVide()
        wNutriment.Content = param
        wNutriment.Owner = Declarations.MyMainWindow
        wNutriment.ShowDialog()
        ChargerListeNutriments(False, False)
    End Sub
    ''' <summary>
    ''' Clears ItemsSource before assigning the result of ViewModel.AjouteNutriment. This forces the
    ''' DataGrid to rebind even if the same collection instance comes back. The category is
    ''' refreshed afterwards.
    ''' </summary>
    Public Sub AjouteNutriment(nutriment As Nutriment)

        Try
            dgNutriments.ItemsSource = Nothing
            dgNutriments.ItemsSource = ViewModel.AjouteNutriment(nutriment)
            RafraichitCategorie()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' On failure, pending inserts and deletes are discarded so a half-added nutrient does
            ' not stay in the database context.
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub
    ''' <summary>
    ''' Acts only when the double-click lands on an element whose visual parent is a
    ''' ContentPresenter, as row content does, and only if a row is selected. It then repeats the
    ''' strip's decision: modify when the modify button is visible, otherwise open the sheet.
    ''' </summary>
    Private Sub LvProduitMouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Information.IsNothing(lvProduit.SelectedItem) Then
            Return
        End If
        Dim depList As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)
        If TypeOf (depList) Is ContentPresenter Then
            If Information.IsNothing(lvProduit.SelectedItem) Then
                Return
            Else
                If ucBandeauButtons.btnModifier.Visibility = Windows.Visibility.Visible Then
                    BtnModifierClick(sender, New RoutedEventArgs)

                Else
                    BtnAfficherFicheClick(sender, New RoutedEventArgs)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggling the obsolete filter reloads the list with arguments 0 and False.
    ''' </summary>
    Private Sub ChkObsoleteClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChargerListeElement(0, False)
    End Sub
    ''' <summary>
    ''' Same reload as the checkbox handler, for the option-button form of the obsolete filter.
    ''' </summary>
    Private Sub OptObsolete(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ChargerListeElement(0, False)
    End Sub
End Class
