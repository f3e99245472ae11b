' Drives the product entry page: it starts a new product, copies an existing product's fields into
' the product being created, and shows or hides the save button as the user edits. Every text box,
' check box and combo handler ends by asking ModificationApportee whether anything differs from
' the saved state. That check compares the ration product pair (produitRation against
' produitRationSource) when a ration product is present, then falls back to the view model.
' ViewModel.ProduitEnCours, the screen state fields (_ecranEnCours, _ecranProduitEnCours) and
' _chargementEnCours are shared by all handlers. BtnAjouterClick must set the new product as
' DataContext before the copy panel can fill it.
Imports LansaTro.Declarations
Imports Ionic.Zip
Imports WinSCP
Imports System.Windows.Media.Animation
Imports System.Deployment.Application
Imports System.Data.Linq.SqlClient

Partial Public Class Param_Produit
    Inherits System.Windows.Controls.Page

    'IMPORTANT :
    'Pour créer un produit, un gpe de produit doit être sélectionné
    'Lors de la création, l'appartenance d'un produit à une marque est optionnelle en base donc la marque n'est pas requise
    Public Sub CopierProduitTechnicien(ByVal produitCopie As Object)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' If the user has already typed a different name, only empty combos are filled so their
        ' choices survive. If the name still equals the source name, the copy is renamed and
        ' category, brand and ingestibility are overwritten.
        Dim bNomModifie As Boolean = True
        'Si le nom n'a pas été modifié, alors on renomme le produit copié
        If txtNom.Text = produitCopie.Nom Then
            bNomModifie = False
        End If

        'Reprise des éléments caractérisant le produit
        'Champs communs
        If bNomModifie Then
            If IsNothing(cboCategorie.SelectedItem) Then InitCboCategorie(produitCopie.Code_categorie)
            If IsNothing(cboMarque.SelectedItem) Then cboMarque.SelectedItem = produitCopie.MarqueX
            If IsNothing(cboIngestibilite.SelectedItem) Then cboIngestibilite.SelectedItem = produitCopie.IngestibiliteX
        Else
            ' Truncates the source name so the name, "_" and the translated suffix total at most
            ' 50 characters. With a 5-character translation, Left keeps 44 characters, giving 44 +
            ' 1 + 5 = 50. Left returns shorter names whole.
            txtNom.Text = Left(produitCopie.Nom, 49 - TraitementChaines.Traduire("COPIE", False, False, "").Length) + "_" + TraitementChaines.Traduire("COPIE", False, False, "")
            InitCboCategorie(produitCopie.Code_categorie)
            cboMarque.SelectedItem = produitCopie.MarqueX
            cboIngestibilite.SelectedItem = produitCopie.IngestibiliteX
        End If

        ' Hidden text boxes are not copied, so fields the current profile cannot see keep their
        ' defaults.
        If txtMiniIncorporation.IsVisible Then txtMiniIncorporation.Text = produitCopie.Mini_incorporation

        If produitCopie.Cultivable Then
            chkCultivable.IsChecked = True
        Else
            chkCultivable.IsChecked = False
        End If
        ' Origin fields go straight to the model rather than through controls, so they are copied
        ' even though grdOrigine is collapsed during creation.
        ViewModel.ProduitEnCours.Origine = produitCopie.Origine
        ViewModel.ProduitEnCours.Code_produit_orig = produitCopie.Code_produit_orig
        ViewModel.ProduitEnCours.Code_entite_orig = produitCopie.Code_entite_orig

        ' Tests the category of the product being edited, not of the source. Mineral range,
        ' objectives and forage types are therefore copied only when the new product already sits
        ' in one of these two categories.
        If {CodesCategories.Mineral, CodesCategories.ActivateurAlimentaire}.Contains(ViewModel.ProduitEnCours.Code_categorie) Then
            ViewModel.ProduitEnCours.GammeMineralX = produitCopie.GammeMineralX

            ViewModel.ProduitEnCours.ListeObjectifs = produitCopie.ListeObjectifs
            ViewModel.ProduitEnCours.ListeTypesFourrages = produitCopie.ListeTypesFourrages
        End If

        If txtCommentaire.IsVisible Then txtCommentaire.Text = produitCopie.Conseil_incorporation
        If txtCodeFormulation.IsVisible Then txtCodeFormulation.Text = produitCopie.Code_formulation
        If txtMarge.IsVisible Then txtMarge.Text = produitCopie.Surtaxe

        If produitCopie.Myriade Then
            chkMyriade.IsChecked = True
        Else
            chkMyriade.IsChecked = False
        End If

        If produitCopie.Compose Then
            chkCompose.IsChecked = True
        Else
            chkCompose.IsChecked = False
        End If

        'Composition du produit uniquement réalisé par le concepteur
        If cboEleveur.IsVisible And IsNothing(cboEleveur.SelectedItem) Then InitCboEleveur(produitCopie.EleveurX.Code_eleveur)

        ' Nutrient values are loaded with the breeder location whatever screen is active.
        ChargerListeNutrimentsProduitCopie(produitCopie, Location.ELEVEUR)

        'Champs spécifiques à l'étude Myriade
        If produitCopie.Prix_ms Then
            ' The radio buttons and the model flag are both set so display and data agree on
            ' dry-matter versus as-fed pricing.
            optMS.IsChecked = True
            ViewModel.ProduitEnCours.Prix_ms = True
        Else
            optMB.IsChecked = True
            ViewModel.ProduitEnCours.Prix_ms = False
        End If

        ' A price already typed by the user is kept. On the breeder screen the price reload is
        ' based on the ration source product.
        If txtPrix.IsVisible And txtPrix.Text = "" Then
            ViewModel.ProduitEnCours.Prix_kg = produitCopie.Prix_kg
            If _ecranProduitEnCours = Location.ELEVEUR Then
                ViewModel.ChargerPrix(produitRationSource)
            Else
                ViewModel.ChargerPrix()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Order matters: the screen state and input mode are set first, then a fresh product becomes
    ''' the page DataContext. Nutrients and category-dependent display are rebuilt on that product.
    ''' Only on the technician screen with origin required is the copy-from-existing panel opened
    ''' over the page.
    ''' </summary>
    Private Sub BtnAjouterClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        AfficherEcran(EtatEcran.AJOUT)

        ActiverSaisie(True)
        txtNom.Focus()
        MiseAJourAffichageBoutonAction()
        btnParamMineraux.Visibility = Windows.Visibility.Collapsed

        'Récupération des informations du produit sélectionné
        Me.DataContext = ViewModel.CreateNewProduit()
        ' The mineral parameters control shares the same new product object, so its edits land on
        ' the product being created.
        ucParametresMineraux.DataContext = Me.DataContext
        ChargerListeNutriments(False, True)

        GererAffichageProduit()

        grdOrigine.Visibility = Windows.Visibility.Collapsed

        lblasterisqueNom.Visibility = Windows.Visibility.Visible

        ' The cursor is restored before the copy panel opens, since that panel waits for user
        ' input.
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

        If EcranProduitEnCours = Location.TECHNICIEN AndAlso OrigineRequise Then
            optCopieProduitExistant.ChargerListeProduit(False)
            optCopieProduitExistant.Visibility = Windows.Visibility.Visible

            ' The border is shown together with the copy panel, and focus goes to the panel's name
            ' box.
            UnenabledBorder.Visibility = Windows.Visibility.Visible
            optCopieProduitExistant.txtNom.Focus()

        End If

    End Sub

    ''' <summary>
    ''' PROJET_DATA forces the origin to be required. Otherwise the base region's flag decides, and
    ''' a missing base region also counts as required.
    ''' </summary>
    Private Sub SetOrigineRequise()
        If PROJET_DATA Then
            OrigineRequise = True
            Exit Sub
        End If

        Dim regionBase As Region = RegionModel.GetElementByCode(CODE_REGION_BASE)

        Dim origineBase As Boolean = True
        If Not IsNothing(regionBase) Then
            origineBase = regionBase.Origine_produit_requise
        End If
        OrigineRequise = origineBase
    End Sub

    Private Sub TxtRechercheLostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Clearing on focus loss makes each search start from an empty prefix.
        Me.txtRecherche.Text = ""
    End Sub

    Private Sub TxtRechercheTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Case-insensitive prefix search: typing "ma" selects the first item whose name starts
        ' with "MA" and scrolls to it. Empty text leaves the current selection untouched, and no
        ' match also leaves it unchanged.
        Dim nom As String = txtRecherche.Text.ToUpper
        If nom = "" Then
            Exit Sub
        End If

        For Each produit In lvProduit.ItemsSource
            If produit.Nom.ToString.ToUpper().StartsWith(nom) Then
                lvProduit.SelectedItem = produit
                lvProduit.ScrollIntoView(produit)
                Exit For
            End If
        Next
    End Sub

    Private Sub TxtNomTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtNom.TextChanged, txtNomRation.TextChanged, txtCommentaire.TextChanged, txtCodeFormulation.TextChanged, txtMiniIncorporation.TextChanged, txtMarge.TextChanged, txtCodeGescom.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Edits made while the page is loading data do not toggle the save button; the other
        ' change handlers have no such guard.
        If _chargementEnCours Then Exit Sub

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub TxtPrixTextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtPrix.TextChanged
        'Récupèration du prix matière sèche car PrixVisible_ms et Prix_ms_Procession ne sont pas modifiés au moment du changement de prix
        If Not IsNothing(produitRation) Then
            ' The ration price is saved on every keystroke before the comparison, so
            ' ModificationApportee sees the new value.
            ViewModel.SauvegarderPrix(True, produitRation, False)
        End If

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' chkMyriade and chkCompose are also handled by their own handlers below, so each click runs
    ''' both.
    ''' </summary>
    Private Sub ChkBilanEcoClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkDesactif.Click, chkCultivable.Click, chkMyriade.Click, chkCompose.Click, chkMineralCarte.Click, chkIndisponible.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub ChkMyriadeClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkMyriade.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Reads the product's flag, not the check box, relying on the binding having already
        ' updated it when the click handler runs.
        If ViewModel.ProduitEnCours.Myriade Then
            btnPrix.Visibility = Windows.Visibility.Visible
        Else
            btnPrix.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub ChkComposeClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkCompose.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If ViewModel.ProduitEnCours.Compose Then
            btnComposition.Visibility = Windows.Visibility.Visible
            ' The dosage button stays hidden on the breeder screen even for composed products.
            If Me._ecranProduitEnCours = Location.ELEVEUR Then
                btnDosages.Visibility = Windows.Visibility.Collapsed
            Else
                btnDosages.Visibility = Windows.Visibility.Visible
            End If
        Else
            btnComposition.Visibility = Windows.Visibility.Collapsed
            btnDosages.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' cboEleveur and cboCategorie each have a second, specific handler that also runs on the same
    ''' change.
    ''' </summary>
    Private Sub CboSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboEleveur.SelectionChanged, cboCategorie.SelectionChanged, cboMarque.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub CboEleveurSelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboEleveur.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If _ecranProduitEnCours <> Location.ELEVEUR Then Exit Sub

        Dim eleveurSelectionne As Eleveur = CType(cboEleveur.SelectedItem, Eleveur)
        If Not IsNothing(eleveurSelectionne) Then
            ' The common-breeder button is hidden when the selected breeder is itself "COMMUN". A
            ' cleared selection leaves the button as it was.
            If eleveurSelectionne.Nom_exploitation = "COMMUN" Then
                btnEleveurCommun.Visibility = Windows.Visibility.Collapsed
            Else
                btnEleveurCommun.Visibility = Windows.Visibility.Visible
            End If
        End If

    End Sub

    Private Sub CboIngestibiliteSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboIngestibilite.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' With a ration product, the ingestibility is stored on its calculation info with the code
        ' kept in step, which the first check of ModificationApportee compares. Without one, it
        ' goes on the current product.
        If Not IsNothing(produitRation) Then
            If Not IsNothing(cboIngestibilite.SelectedItem) Then
                produitRation.ProduitCalculInfoX.IngestibiliteX = CType(cboIngestibilite.SelectedItem, Ingestibilite)
                produitRation.ProduitCalculInfoX.Code_ingestibilite = produitRation.ProduitCalculInfoX.IngestibiliteX.Code_ingestibilite
            End If
        Else

            If Not IsNothing(cboIngestibilite.ItemsSource) AndAlso Not IsNothing(cboIngestibilite.SelectedItem) Then
                ViewModel.ProduitEnCours.IngestibiliteX = cboIngestibilite.SelectedItem
            End If
        End If

        If ModificationApportee() Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub CboCategorieSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboCategorie.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        RafraichitCategorie()

    End Sub
    Private Sub RafraichitCategorie()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(cboCategorie.SelectedItem) Then
            ' The code is read from the product's category rather than from the combo item. Codes
            ' 3, 4, 5 and 10 show the update button, except on the read-only sheet.
            Dim code As Object = ViewModel.ProduitEnCours.CategorieX.Code_categorie
            If code = 3 Or code = 4 Or code = 5 Or code = 10 Then
                If _ecranEnCours <> EtatEcran.CONSULTATION_FICHE Then
                    ucBandeauButtons.AfficherBtnMiseAAjour()
                End If
            Else
                ucBandeauButtons.CacherBtnMiseAAjour()
            End If

            If {CodesCategories.Mineral, CodesCategories.ActivateurAlimentaire}.Contains(code) And Not GestionInterfaces.ApplicationJalveLio.Icownic Then
                btnParamMineraux.Visibility = Windows.Visibility.Visible
            Else
                btnParamMineraux.Visibility = Windows.Visibility.Collapsed
            End If
        Else
            ucBandeauButtons.CacherBtnMiseAAjour()
            btnParamMineraux.Visibility = Windows.Visibility.Collapsed
        End If

        ' Runs for every category change, including a cleared selection, before the ingestibility
        ' panel is decided.
        CacherNutriments()

        If Not IsNothing(cboCategorie.SelectedItem) AndAlso Not IsNothing(ViewModel.ProduitEnCours.CategorieX) Then
            If ViewModel.ProduitEnCours.CategorieX.Ingestibilite Then
                If Not IsNothing(produitRation) AndAlso Not IsNothing(produitRation.ProduitCalculInfoX.IngestibiliteX) Then
                    ' Reselects the ingestibility by looking up the ration's code in the database;
                    ' SingleOrDefault yields Nothing when no row matches.
                    cboIngestibilite.SelectedItem = (From ing In db.Ingestibilite _
                                                         Where ing.Code_ingestibilite = produitRation.ProduitCalculInfoX.Code_ingestibilite _
                                                         Select ing).SingleOrDefault
                Else
                    cboIngestibilite.SelectedItem = ViewModel.ProduitEnCours.IngestibiliteX
                End If
                grdIngestibilite.Visibility = Windows.Visibility.Visible
            Else
                grdIngestibilite.Visibility = Windows.Visibility.Collapsed
            End If
        Else
            grdIngestibilite.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Both consultation states never report a change, so the save button stays hidden there.
        If Me._ecranEnCours = EtatEcran.CONSULTATION_LISTE Or Me._ecranEnCours = EtatEcran.CONSULTATION_FICHE Then
            Return False
        End If
        ' Ingestibility code is compared first, then prices only when the source has a per-kg
        ' price, and finally the view model decides. Assumes produitRationSource is set whenever
        ' produitRation is.
        If Not IsNothing(produitRation) AndAlso Not IsEquals(produitRationSource.ProduitCalculInfoX.Code_ingestibilite, produitRation.ProduitCalculInfoX.Code_ingestibilite) Then
            Return True
        End If
        If Not IsNothing(produitRation) AndAlso Not IsNothing(produitRationSource.ProduitCalculInfoX.Prix_kg) Then
            If Not IsEquals(produitRationSource.ProduitCalculInfoX.Prix_ms, produitRation.ProduitCalculInfoX.Prix_ms) Then
                Return True
            End If
            If Not IsEquals(produitRationSource.ProduitCalculInfoX.Prix_kg, produitRation.ProduitCalculInfoX.Prix_kg) Then
                Return True
            End If
        End If

        Return Me.ViewModel.ModificationApportee
    End Function
End Class
