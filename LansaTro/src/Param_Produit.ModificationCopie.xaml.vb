' Handles three product actions on the product parameter page: deleting the products selected in
' lvProduit, opening the selected product for editing, and filling the product being edited from
' an existing product chosen as a copy source. Each action branches on _ecranProduitEnCours, the
' product level shown (ELEVEUR, REGIONAL, NATIONAL or MONDIAL), and hands data work to ViewModel,
' whose ProduitEnCours is the record the form edits. CopierProduitExistant writes into
' ViewModel.ProduitEnCours, so a product must already be open there, and it fills only controls
' that are still empty. When a breeder-level delete is blocked by calculations, ChargerVerrou
' lists them instead of resetting the screen.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports Ionic.Zip
Imports System.Reflection
Imports System.Windows.Markup

Partial Public Class Param_Produit
    Inherits Page

#Region "Declarations"

    ''' <summary>
    '''  Supprimer les produits sélectionnés dans les listes 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim msg As String
        Dim choix As Integer
        Dim Calculs As List(Of Integer) = Nothing
        Dim message As String = ""

        ' One selected item shows its own name. Otherwise every selected name is listed on its own
        ' line, and the items are cast to the entity class of the current level because lvProduit
        ' holds a different class per level.
        If lvProduit.SelectedItems.Count = 1 Then
            msg = Traduire("Voulez-vous supprimer l'élément sélectionné ?") & vbCrLf & vbCrLf & lvProduit.SelectedItem.Nom
        Else
            msg = Traduire("Voulez-vous supprimer les éléments sélectionnés ?") & vbCrLf & vbCrLf
            Select Case _ecranProduitEnCours
                Case Declarations.Location.ELEVEUR
                    ' Aggregate starts from the question text and appends each Nom plus a newline,
                    ' so two selected items A and B give the question, a blank line, then "A" and
                    ' "B" on separate lines.
                    msg = lvProduit.SelectedItems.Cast(Of Produit)().Aggregate(msg, Function(current, item) current & item.Nom & vbNewLine)
                Case Declarations.Location.REGIONAL
                    msg = lvProduit.SelectedItems.Cast(Of ProduitRegional)().Aggregate(msg, Function(current, item) current & item.Nom & vbNewLine)
                Case Declarations.Location.NATIONAL
                    msg = lvProduit.SelectedItems.Cast(Of ProduitNational)().Aggregate(msg, Function(current, item) current & item.Nom & vbNewLine)
                Case Declarations.Location.MONDIAL
                    msg = lvProduit.SelectedItems.Cast(Of ProduitMondial)().Aggregate(msg, Function(current, item) current & item.Nom & vbNewLine)
            End Select
        End If


        ' Only a Yes answer goes on; No leaves the selection and the screen as they were.
        choix = FunctionsApplication.MsgBox(msg, MsgBoxStyle.YesNo)
        If choix = MsgBoxResult.Yes Then
            ' Stays True unless the user asks to see the blocking calculations; it decides whether
            ' the screen is reset and the host window closed afterwards.
            Dim FichesALAfficher As Boolean = True
            If _ecranProduitEnCours = Location.ELEVEUR Then
                ' At breeder level the call can fill Calculs with the codes of calculations that
                ' use the product, plus explanatory text in message; Calculs still Nothing after
                ' the call means nothing blocked the delete.
                ViewModel.SupprimerProduit(lvProduit.SelectedItems, Calculs, message)
                If Not IsNothing(Calculs) Then
                    FunctionsApplication.MsgBox(message & Traduire("Ce produit est présent dans au moins un calcul, impossible de le supprimer !"), , )
                    If FunctionsApplication.MsgBox(Traduire("Voulez-vous voir la liste des calculs dans lesquels figure ce produit ?"), MsgBoxStyle.YesNo, ) = MsgBoxResult.Yes Then
                        ' The lock panel stays up with the calculation list, and the reset below
                        ' is skipped so the panel is not cleared.
                        BorderVerrou.Visibility = Windows.Visibility.Visible
                        ChargerVerrou(Calculs)
                        FichesALAfficher = False
                    End If
                End If
            Else
                ViewModel.SupprimerProduit(lvProduit.SelectedItems)
            End If
            'SANtest 948 Rafraichir liste si suppression impossible apres verrou sur les fiches
            If FichesALAfficher Then  'INC-7287
                ' After a delete, modification mode drops back to the list view.
                If _ecranEnCours = EtatEcran.MODIFICATION Then
                    AfficherEcran(EtatEcran.CONSULTATION_LISTE)
                End If
                'Remise a zero de la fiche produit, puis de l'ecran
                SetProduit(_ecranProduitEnCours)
                ' The DataContext is cleared so the form no longer binds to the deleted product.
                Me.DataContext = Nothing
                ' When the page is hosted by another page, a TransfertProduits2015 host gets its
                ' product list refreshed, and the window holding this page is closed.
                If Not IsNothing(ParentPage) Then
                    If TypeOf (ParentPage) Is TransfertProduits2015 Then
                        CType(ParentPage, TransfertProduits2015).MAJListeProduits()
                    End If
                    Dim fenetre As Window = Me.Parent
                    fenetre.Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Chargement du produit dans un mode lecture seule ou modifiable
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BtnModifierClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnModifierClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'SAN-61 - Attente affichage du curseur, 19/02/2013
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

        ' Raised for the whole load and lowered just before the cursor is restored.
        _chargementEnCours = True

        ' The object returned by OpenProduit becomes the form's binding source, and
        ' ucParametresMineraux shares it so the mineral parameters edit the same record.
        Me.DataContext = ViewModel.OpenProduit(lvProduit.SelectedItem)
        ucParametresMineraux.DataContext = Me.DataContext

        If EcranProduitEnCours = Location.ELEVEUR AndAlso ViewModel.ProduitEnCours.Regional = True AndAlso IsNothing(rationEnCours) Then
            'Pas besoin de gérer le prix du produit copié à la création d'un produit copié
            ChargerListeNutriments(True)
        Else
            ' Every other case loads nutrients with the default behaviour, including price
            ' handling.
            ChargerListeNutriments()
        End If

        RafraichitCategorie()

        ' Prices load for every level except MONDIAL; the breeder level passes
        ' produitRationSource, which may be Nothing.
        If Not _ecranProduitEnCours = Location.MONDIAL Then
            If _ecranProduitEnCours = Location.ELEVEUR Then
                ViewModel.ChargerPrix(produitRationSource)

                'Plus d'initialisation 'ajouter Sandifeed150 - ANO-633 - 3/4
                If Not IsNothing(produitRationSource) Then
                    ' When opened from a ration, the source product takes its name from
                    ' produitRationSource and the current product from produitRation.
                    ViewModel.ProduitSource.nom_ration = produitRationSource.ProduitCalculInfoX.Nom_produit
                    ViewModel.ProduitEnCours.nom_ration = produitRation.ProduitCalculInfoX.Nom_produit
                End If

            Else
                ViewModel.ChargerPrix()
            End If
        End If

        'SAN-1641 16/01/2014 - /!\ Bidouillage rapide /!\ 
        If Not Nothing Is produitRation AndAlso Not IsNothing(produitRation.ProduitCalculInfoX.IngestibiliteX) Then
            ' With a ration product that carries an ingestibility, the combo selects the
            ' Ingestibilite row with the matching code; SingleOrDefault yields Nothing when no row
            ' matches and throws when several do.
            cboIngestibilite.SelectedItem = (From ing In db.Ingestibilite Where ing.Code_ingestibilite = produitRation.ProduitCalculInfoX.Code_ingestibilite).SingleOrDefault
        Else
            ' Otherwise the product's own ingestibility is selected.
            cboIngestibilite.SelectedItem = ViewModel.ProduitEnCours.IngestibiliteX
        End If

        ' AfficherEcran runs first so the enable settings below are applied after it.
        AfficherEcran(EtatEcran.MODIFICATION)

        ' Breeder products flagged Mineral_carte, or regional copies opened outside a ration, get
        ' limited editing. For example, Regional True, no rationEnCours and Mineral_carte False
        ' takes the second branch: general entry off, but price, price basis, ingestibility and
        ' the product grid stay editable and the nutrient grid is shown read-only.
        If EcranProduitEnCours = Location.ELEVEUR AndAlso ((ViewModel.ProduitEnCours.Regional AndAlso IsNothing(rationEnCours)) OrElse ViewModel.ProduitEnCours.Mineral_carte) Then '#845
            'Le champ prix est disabled lorsque qu'on modifie un produit copié de etablissement pour garder son prix
            If ViewModel.ProduitEnCours.Mineral_carte Then
                ActiverSaisie(False)
                txtPrix.IsEnabled = False
                optMB.IsEnabled = False
                optMS.IsEnabled = False
                cboIngestibilite.IsEnabled = False
                dgNutriments.IsEnabled = False
                dgNutriments.IsReadOnly = False
                grdProduit.IsEnabled = False
            Else
                ActiverSaisie(False)
                txtPrix.IsEnabled = True
                optMB.IsEnabled = True
                optMS.IsEnabled = True
                cboIngestibilite.IsEnabled = True
                dgNutriments.IsEnabled = True
                dgNutriments.IsReadOnly = True
                grdProduit.IsEnabled = True
            End If
        Else
            ' Any other product gets full entry.
            ActiverSaisie(True)
        End If

        txtNom.Focus()

        GererAffichageProduit()

        'SANtest 1217
        lblProduitOrigine.Text = ViewModel.NomProduitOrig
        ' The origin block appears only when the view model reports an origin product name; an
        ' empty name collapses it.
        If Not lblProduitOrigine.Text = "" Then
            grdOrigine.Visibility = Windows.Visibility.Visible
            ' A breeder product whose origin is required gets a "Modifier origine" button and no
            ' copy-from panel, so the origin can be changed but no other source loaded.
            If EcranProduitEnCours = Location.ELEVEUR AndAlso OrigineRequise Then
                chkDesactif.IsEnabled = True
                btnDetacher.Content = Traduire("Modifier origine") 'SANtest 999 Changement de contenu du bouton
                grdCopierDepuis.Visibility = Windows.Visibility.Collapsed ' SAN-39 23/01/2013, 03/10/2014 avec SAN-2186 - Masquage bouton charger
            Else
                btnDetacher.Content = Traduire("Détacher") 'SANtest 999 Changement de contenu du bouton
                grdCopierDepuis.Visibility = Windows.Visibility.Visible
            End If
            'SANtest 912 Pas de detacher si produit regional absent
            If EcranProduitEnCours = Location.ELEVEUR AndAlso ViewModel.ProduitEnCours.Regional Then
                ' A breeder product flagged Regional shows its origin disabled and without the
                ' detach button.
                grdOrigine.IsEnabled = False
                btnDetacher.Visibility = Windows.Visibility.Collapsed
            Else
                btnDetacher.Visibility = Windows.Visibility.Visible
            End If
        Else
            'SANtest 916 Forcage de desactif lors de la modification d'un produit national ou regional obsolete creant un produit local
            If EcranProduitEnCours = Location.ELEVEUR AndAlso ViewModel.ProduitEnCours.Obsolete AndAlso OrigineRequise Then
                ' With no origin, an obsolete breeder product whose origin is required keeps its
                ' deactivation checkbox locked.
                chkDesactif.IsEnabled = False
            End If
            grdOrigine.Visibility = Windows.Visibility.Collapsed
        End If

        lblasterisqueNom.Visibility = Windows.Visibility.Visible
        _chargementEnCours = False

        'SAN-61 - Réaffichage du curseur, 19/02/2013
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Faire une copie d'un produit
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CopierProduitExistant(produitCopie As Object, typeProduitCopie As Location)
        ' produitCopie is typed Object, so each member read below is late-bound and must exist on
        ' the runtime class of the source product, or the call fails at run time.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'SAN-61 - NE PAS SUPPRIMER, LIEE AU 5175 / SAN-54
        If txtNom.Text = "" Then
            ' Each field below is copied only when still empty or unselected, so anything the user
            ' already entered wins over the source.
            txtNom.Text = produitCopie.Nom
        End If

        'Bug #751
        If IsNothing(cboCategorie.SelectedItem) Then
            InitCboCategorie(produitCopie.Code_categorie)
        End If

        '#717
        If IsNothing(cboMarque.SelectedItem) Then
            cboMarque.SelectedItem = produitCopie.MarqueX
        End If

        'Ligne créée par la 5175, 03/10/2014
        If (txtMiniIncorporation.IsVisible And (txtMiniIncorporation.Text = "")) Then
            ' Minimum incorporation is copied only when its box is visible and empty.
            txtMiniIncorporation.Text = produitCopie.Mini_incorporation
        End If

        'SAN 1077, Ligne créée par la 5175, 05/11/2014
        If (IsNothing(cboIngestibilite.SelectedItem)) Then
            cboIngestibilite.SelectedItem = produitCopie.IngestibiliteX
        End If

        ' Unlike the fields above, Cultivable is always overwritten from the source.
        If produitCopie.Cultivable Then
            chkCultivable.IsChecked = True
        Else
            chkCultivable.IsChecked = False
        End If

        ' MsgOui spells out that linking makes this product follow updates to its origin; MsgNon
        ' only recommends yes.
        Dim MsgOui As String = Traduire("Voulez-vous associer ce produit à son origine ? ") & Traduire("(en répondant oui, ce produit sera mis à jour automatiquement si le produit origine l'est)")
        Dim MsgNon As String = Traduire("Voulez-vous associer ce produit à son origine ? ") & Traduire("(<oui> recommandé)")

        ' No origin link is made on the MONDIAL screen, and a breeder source never creates a link.
        If Not _ecranProduitEnCours = Location.MONDIAL Then
            Select Case typeProduitCopie
                Case Location.ELEVEUR

                Case Location.REGIONAL
                    If _ecranProduitEnCours = Location.ELEVEUR Then

                        '#645
                        Dim associerProduit As Boolean = True
                        ' The question is asked only if the product already has a non-zero origin
                        ' code or no origin is required; otherwise the link is made silently. For
                        ' example, Code_produit_orig Nothing with OrigineRequise True links
                        ' without asking.
                        If (Not IsNothing(ViewModel.ProduitEnCours.Code_produit_orig) AndAlso ViewModel.ProduitEnCours.Code_produit_orig <> 0) Or Not OrigineRequise Then
                            If FunctionsApplication.MsgBox(MsgOui, MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                associerProduit = False
                            End If
                        End If
                        If associerProduit Then
                            ' A regional link stores "R", the regional product code and its region
                            ' code.
                            ViewModel.ProduitEnCours.Origine = "R"
                            ViewModel.ProduitEnCours.Code_produit_orig = CType(produitCopie, ProduitRegional).Code_produit_regional
                            ViewModel.ProduitEnCours.Code_entite_orig = CType(produitCopie, ProduitRegional).Code_region
                        End If
                    End If

                Case Location.NATIONAL
                    Dim associerProduit As Boolean = True
                    'Produit copié à partir des produits nationaux, pas de retour possible sur des produits nationaux, pas encore de produit origine
                    If Not ((IsNothing(ViewModel.ProduitEnCours.Code_produit_orig) OrElse Not ViewModel.ProduitEnCours.Code_produit_orig <> 0) AndAlso Not _ecranProduitEnCours = Location.REGIONAL) OrElse Not OrigineRequise Then

                        ' The question is skipped only when the product has no origin yet (Nothing
                        ' or 0), the screen is not REGIONAL and origin is required; so a new
                        ' breeder product with OrigineRequise True links silently, while the
                        ' REGIONAL screen always asks.
                        If FunctionsApplication.MsgBox(MsgNon, MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            associerProduit = False
                        End If
                    End If
                    If _ecranProduitEnCours = Location.REGIONAL Or _ecranProduitEnCours = Location.ELEVEUR Then
                        If associerProduit Then
                            ' A national link stores "N", the national product code and its
                            ' country code.
                            ViewModel.ProduitEnCours.Origine = "N"
                            ViewModel.ProduitEnCours.Code_produit_orig = CType(produitCopie, ProduitNational).Code_produit_national
                            ViewModel.ProduitEnCours.Code_entite_orig = CType(produitCopie, ProduitNational).Code_pays

                        End If
                    End If

                Case Location.MONDIAL
                    'Produit copié à partir des produits mondiaux, pas de retour possible sur des produits mondiaux, pas encore de produit origine
                    If (_ecranProduitEnCours = Location.NATIONAL) Then

                        ' A world source links only on the NATIONAL screen and only after Yes; it
                        ' has no entity, so Code_entite_orig is cleared.
                        If FunctionsApplication.MsgBox(MsgNon, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            ViewModel.ProduitEnCours.Origine = "M"
                            ViewModel.ProduitEnCours.Code_produit_orig = CType(produitCopie, ProduitMondial).Code_produit_mondial
                            ViewModel.ProduitEnCours.Code_entite_orig = Nothing
                        End If
                    End If

            End Select
        End If

        'Chargement des champs du produit copié uniquement quand La source de copie ou la destination de copie porte sur un produit national ou régional
        If Not (typeProduitCopie = Location.MONDIAL Or _ecranProduitEnCours = Location.MONDIAL) Then

            ' Comment, formulation code and margin are copied when visible and empty, and only
            ' when neither the source nor the screen is MONDIAL.
            If txtCommentaire.IsVisible And (txtCommentaire.Text = "") Then txtCommentaire.Text = produitCopie.Conseil_incorporation
            If txtCodeFormulation.IsVisible And (txtCodeFormulation.Text = "") Then txtCodeFormulation.Text = produitCopie.Code_formulation
            If txtMarge.IsVisible And (txtMarge.Text = "") Then txtMarge.Text = produitCopie.Surtaxe

            If Not (typeProduitCopie = Location.NATIONAL Or _ecranProduitEnCours = Location.NATIONAL) Then
                ' Myriade is also skipped whenever the source or the screen is NATIONAL.
                If produitCopie.Myriade Then chkMyriade.IsChecked = True Else chkMyriade.IsChecked = False
            End If
        End If

        'Produit copié à partir des produits régionaux (ou eleveur)
        If (typeProduitCopie = Location.REGIONAL Or typeProduitCopie = Location.ELEVEUR) Then
            ' Compose is taken only from regional or breeder sources.
            If produitCopie.Compose Then chkCompose.IsChecked = True Else chkCompose.IsChecked = False
        End If

        'Pas d'eleveur déjà saisi
        If cboEleveur.IsVisible And IsNothing(cboEleveur.SelectedItem) And typeProduitCopie = Location.ELEVEUR Then
            ' The breeder is filled only on a breeder source with the combo visible and empty, so
            ' the source's EleveurX must be set.
            InitCboEleveur(produitCopie.EleveurX.Code_eleveur)
        End If

        '#712
        If {CodesCategories.Mineral, CodesCategories.ActivateurAlimentaire}.Contains(ViewModel.ProduitEnCours.Code_categorie) Then
            ' For mineral and feed-activator categories, range, objectives and forage types come
            ' from the source whatever the current values are.
            ViewModel.ProduitEnCours.GammeMineralX = produitCopie.GammeMineralX
            ViewModel.ProduitEnCours.ListeObjectifs = produitCopie.ListeObjectifs
            ViewModel.ProduitEnCours.ListeTypesFourrages = produitCopie.ListeTypesFourrages
        End If

        ' Nutrients are loaded for every source type, including MONDIAL.
        ChargerListeNutrimentsProduitCopie(produitCopie, typeProduitCopie)

        If Not (typeProduitCopie = Location.MONDIAL Or _ecranProduitEnCours = Location.MONDIAL) Then

            ' The price basis options and Prix_ms are always overwritten, while Prix_kg is copied
            ' only if the price box is visible and empty; prices then reload with the ration
            ' source at breeder level, as when opening a product.
            If produitCopie.Prix_ms Then
                optMS.IsChecked = True
                ViewModel.ProduitEnCours.Prix_ms = True
            Else
                optMB.IsChecked = True
                ViewModel.ProduitEnCours.Prix_ms = False
            End If

            If txtPrix.IsVisible And (txtPrix.Text = "") Then
                ViewModel.ProduitEnCours.Prix_kg = produitCopie.Prix_kg
                If _ecranProduitEnCours = Location.ELEVEUR Then
                    ViewModel.ChargerPrix(produitRationSource)
                Else
                    ViewModel.ChargerPrix()
                End If
            End If

        End If
        ' Hiding the border ends the copy, whatever the source type.
        UnenabledBorder.Visibility = Windows.Visibility.Hidden

    End Sub

#End Region

    ''' <summary>Lists the calculations that hold the product, in the lock panel.</summary>
    Private Sub ChargerVerrou(codesCalculs As List(Of Integer))
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The calculations matching the given codes are bound to dgCalculs in the lock panel.
        dgCalculs.ItemsSource = CalculRepository.GetListeCalculByCodes(codesCalculs)
    End Sub

End Class
