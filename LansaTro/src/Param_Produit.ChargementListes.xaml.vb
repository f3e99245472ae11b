' Fills the product page's lists and combo boxes, switches its input fields between read-only and
' editable, and runs the save and close flows of the product form. The loaders that bind a control
' clear its ItemsSource before assigning the new collection, and every loader logs an exception
' instead of rethrowing it. A record is opened through BtnAfficherFicheClick, which binds the
' DataContext and loads nutrients and prices. Saving goes through EnregistrerModifications,
' reached from the save button, from the close prompt or from SauvegarderProduitRation. The shared
' fields _ecranProduitEnCours (location) and _ecranEnCours (screen state) choose the save path,
' while produitRation and produitRationSource carry values between this form and a calculation
' opened by a parent page; BtnFermerClick then refreshes that parent or returns the page to its
' list.
#Region "Imports"

Imports Microsoft.Win32
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Caltalin.SauvegardeWebServices
Imports System.Reflection
Imports System.Data.Linq.SqlClient
Imports System.Data.Linq

#End Region 'Imports

Partial Public Class Param_Produit
    Inherits System.Windows.Controls.Page


    ''' <summary>
    ''' Rebinds the product list from the view model, passing the archived-products option and
    ''' whether every brand is wanted. The close flow calls it with the default False when the page
    ''' is hosted in a WindowVide.
    ''' </summary>
    Public Sub ChargerListeElementNutrimentsImpose(Optional ByVal toutesLesMarques As Boolean = False)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            ' Clearing first makes WPF rebind even when the view model returns the same collection
            ' instance, because assigning an identical reference does not refresh the control.
            Me.lvProduit.ItemsSource = Nothing
            Me.lvProduit.ItemsSource = Me.ViewModel.ChargerListeElementNutrimentsImpose(Me.optProduitsArchives.IsChecked, toutesLesMarques)
        Catch ex As Exception

            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())

        End Try

    End Sub

    ''' <summary>
    ''' Enables or disables every editable control on the form with one flag; the nutrient grid
    ''' takes the inverse, so True makes it editable and False makes it read-only.
    ''' </summary>
    Private Sub ActiverSaisie(boolAction As Boolean)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        txtNom.IsEnabled = boolAction
        txtPrix.IsEnabled = boolAction
        txtCommentaire.IsEnabled = boolAction
        ' The origin text box is collapsed whatever the flag is, so enabling input never shows it.
        txtOrigine.Visibility = Visibility.Collapsed
        txtCodeFormulation.IsEnabled = boolAction
        txtMiniIncorporation.IsEnabled = boolAction
        txtMarge.IsEnabled = boolAction
        cboEleveur.IsEnabled = boolAction
        cboMarque.IsEnabled = boolAction
        cboIngestibilite.IsEnabled = boolAction
        optMB.IsEnabled = boolAction
        optMS.IsEnabled = boolAction
        dgNutriments.IsReadOnly = Not boolAction
        grdProduit.IsEnabled = boolAction
        chkCultivable.IsEnabled = boolAction
        chkDesactif.IsEnabled = boolAction
        btnAjouterCategorie.IsEnabled = boolAction
        txtCodeGescom.IsEnabled = boolAction
        grdOrigine.IsEnabled = boolAction

        ' The copy-from panel follows the flag, so read-only consultation hides it;
        ' BtnAfficherFicheClick can show it again afterwards, depending on the product's origin.
        If Not boolAction Then
            grdCopierDepuis.Visibility = Visibility.Collapsed
        Else
            grdCopierDepuis.Visibility = Visibility.Visible

        End If

        btnAjouterEleveur.IsEnabled = boolAction
        ' Buttons and lists inside the banner and mineral-parameter user controls are switched
        ' here too, so adding a control to those panels means adding it to this list.
        ucBandeauButtons.btnAjouterNutriment.IsEnabled = boolAction
        ucBandeauButtons.btnMiseAJour.IsEnabled = boolAction
        ucParametresMineraux.cboGammeMineral.IsEnabled = boolAction
        ucParametresMineraux.lvObjectifs.IsEnabled = boolAction
        ucParametresMineraux.lvTypes.IsEnabled = boolAction

    End Sub

    Public Sub ChargerListeEleveur()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Me.cboEleveur.ItemsSource = Nothing
            Me.cboEleveur.ItemsSource = EleveurViewModel.GetListeElements(False)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeCategorie()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Me.cboCategorie.ItemsSource = Nothing
            Me.cboCategorie.ItemsSource = CategorieViewModel.GetListeElements(True)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeMarque()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Me.cboMarque.ItemsSource = Nothing
            Me.cboMarque.ItemsSource = ProduitCommunViewModel.ChargerListeMarque()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeIngestibilite()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Me.cboIngestibilite.ItemsSource = Nothing
            Me.cboIngestibilite.ItemsSource = Me.ViewModel.ChargerListeIngestibilite()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeTypeProduit()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Me.cboCopieProduit.ItemsSource = Nothing
            ' The copy source list depends on whether the page is working at ELEVEUR level; any
            ' other location passes False.
            Me.cboCopieProduit.ItemsSource = Me.ViewModel.ChargerListeTypeProduit(Me.EcranProduitEnCours = Declarations.Location.ELEVEUR)
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeGammesMineraux()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Me.ucParametresMineraux.cboGammeMineral.ItemsSource = Nothing
            ' The three mineral lists come straight from ParametresMineralRepository, not from the
            ' view model, and they fill the controls of ucParametresMineraux.
            Me.ucParametresMineraux.cboGammeMineral.ItemsSource = ParametresMineralRepository.ChargerListeGammesMineraux()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeObjectifsMineraux()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Me.ucParametresMineraux.lvObjectifs.ItemsSource = Nothing
            Me.ucParametresMineraux.lvObjectifs.ItemsSource = ParametresMineralRepository.ChargerListeObjectifs()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeTypesFourrages()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            Me.ucParametresMineraux.lvTypes.ItemsSource = Nothing
            Me.ucParametresMineraux.lvTypes.ItemsSource = ParametresMineralRepository.ChargerListeTypesFourrages()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub
    ''' <summary>
    ''' Saves prices first and then adds or updates the product according to _ecranEnCours,
    ''' returning False as soon as the view model reports a failed add or update. The prices are
    ''' saved before that step, so they stay saved even when it then returns False. produitCalcul
    ''' True means the change is for the open calculation only.
    ''' </summary>
    Private Function EnregistrerModifications(Optional ByVal produitCalcul As Boolean = False, Optional ByVal changerProduitsCalcul As Boolean = False) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' At MONDIAL level no price save runs; at ELEVEUR level prices go to produitRation as
        ' well, and any other location uses the parameterless save.
        If _ecranProduitEnCours = Declarations.Location.MONDIAL Then

        ElseIf _ecranProduitEnCours = Declarations.Location.ELEVEUR Then
            ViewModel.SauvegarderPrix(produitCalcul, produitRation, True)

        Else
            ViewModel.SauvegarderPrix()
        End If

        Select Case _ecranEnCours
            Case Declarations.EtatEcran.MODIFICATION

                If _ecranProduitEnCours = Declarations.Location.ELEVEUR Then
                    If ViewModel.ModifierProduit(produitCalcul, produitRation, changerProduitsCalcul) Then

                        ' After a successful ELEVEUR update, the calculation's source product
                        ' receives the new prices, ingestibility and name, but only when both
                        ' ration products are set.
                        If Not IsNothing(produitRation) And Not IsNothing(produitRationSource) Then
                            produitRationSource.ProduitCalculInfoX.Prix_kg = produitRation.ProduitCalculInfoX.Prix_kg
                            produitRationSource.ProduitCalculInfoX.Prix_ms = produitRation.ProduitCalculInfoX.Prix_ms
                            produitRationSource.ProduitCalculInfoX.Code_ingestibilite = produitRation.ProduitCalculInfoX.Code_ingestibilite
                            produitRationSource.ProduitCalculInfoX.Ingestibilite = produitRation.ProduitCalculInfoX.Ingestibilite
                            produitRationSource.ProduitCalculInfoX.Nom_produit = ViewModel.ProduitEnCours.Nom_ration
                        End If

                        ucBandeauButtons.CacherBtnEnregistrer()
                    Else
                        Return False
                    End If

                Else
                    If ViewModel.ModifierProduit(produitCalcul) Then
                        ucBandeauButtons.CacherBtnEnregistrer()
                    Else
                        Return False
                    End If

                End If

            ' A successful add switches the screen to MODIFICATION, so the next save updates the
            ' new record instead of inserting it again.
            Case Declarations.EtatEcran.AJOUT
                If ViewModel.AjouterProduit() Then
                    ucBandeauButtons.CacherBtnEnregistrer()
                    _ecranEnCours = Declarations.EtatEcran.MODIFICATION
                Else
                    Return False
                End If

        End Select
        ' Reached after a successful save, and also for any other screen state, which reloads the
        ' list without saving a product.
        ChargerListeElement(0)

        Return True
    End Function
    ''' <summary>
    ''' Binds the nutrient grid (visu True when opening a record read-only), filters it through
    ''' CacherNutriments, then has the view model reload its forage-type and mineral-objective
    ''' lists. These are view-model loads, separate from the page's own mineral list bindings.
    ''' </summary>
    Private Sub ChargerListeNutriments(Optional ByVal visu As Boolean = False, Optional ByVal ajout As Boolean = False)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            dgNutriments.ItemsSource = Nothing
            dgNutriments.ItemsSource = ViewModel.ChargerListeNutriments(visu, ajout)
            CacherNutriments()

            ChargerListeTypes()
            ChargerListeObjectifs()

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeTypes()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            ViewModel.ChargerListeTypesFourrages()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ChargerListeObjectifs()
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try

            ViewModel.ChargerListeObjectifsMineraux()

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the grid's rows with the view model's filtered version of them, built from the
    ''' current nutrient list and the current product.
    ''' </summary>
    Private Sub CacherNutriments()

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            ' With no source or no rows there is nothing to filter, so the grid is left as it is.
            If IsNothing(dgNutriments.ItemsSource) OrElse dgNutriments.Items.Count = 0 Then Exit Sub
            Dim liste As IEnumerable
            ' The current source is kept in a local before clearing, because ItemsSource is set to
            ' Nothing on the next line and the view model still needs the old rows.
            liste = dgNutriments.ItemsSource

            Me.dgNutriments.ItemsSource = Nothing
            Me.dgNutriments.ItemsSource = Me.ViewModel.CacherNutriments(liste, Me.ViewModel.GetListeNutrimentsEnCours, Me.ViewModel.GetProduitEnCours)

        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    ''' <summary>cache les valeurs pour les produits copiés</summary>
    Private Sub ChargerListeNutrimentsProduitCopie(produit As Object, typeProduit As Declarations.Location)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Try
            dgNutriments.ItemsSource = Nothing
            ' Same bind-then-filter order as ChargerListeNutriments, but the rows come from the
            ' product being copied and its location, and the type and objective lists are not
            ' reloaded.
            dgNutriments.ItemsSource = ViewModel.ChargerListeNutrimentsProduitCopie(produit, typeProduit)
            CacherNutriments()
        Catch ex As Exception
            Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub LvProduitKeyDown(sender As Object, e As KeyEventArgs)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Any key pressed in the product list moves focus to the search box.
        txtRecherche.Focus()

    End Sub

    Private Sub LvProduitSelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        MiseAJourAffichageBoutonAction()

    End Sub

    Private Sub BtnEnregistrerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        'Si le produit a été modifié, le système doit poser la question à l’utilisateur s’il veut uniquement utiliser ces
        'nouvelles valeurs pour son calcul en cours ou s’il veut sauvegarder ces modifications dans un
        'produit dans sa bibliothèque. 

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' The calculation-only or permanent question is asked only at MONDIAL level and only when
        ' the view model reports ration nutrients to save; every other case saves permanently.
        If _ecranProduitEnCours = Declarations.Location.MONDIAL AndAlso CType(ViewModel, ProduitViewModel).NutrimentsRationASauvegarder(produitRationSource, produitRation) Then
            ' Defaults to Yes so that a regional product, which gets only an information message,
            ' is saved for the calculation alone.
            Dim result As MessageBoxResult = MessageBoxResult.Yes

            If Not ViewModel.ProduitEnCours.Regional Then
                result = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous ne valider ces valeurs que pour le calcul en cours (OUI)") & TraitementChaines.Traduire(" ou définitivement (NON) ?"), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
            Else
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Ce produit est issu d'un produit client, les modifications ne seront enregistrées que pour le calcul en cours."))
            End If

            If result = MessageBoxResult.Yes Then
                SauvegardeProduitCalcul = True
                If EnregistrerModifications(True) Then
                    ' The close handler is called with the close button as sender so that it
                    ' follows its close-button branches, such as closing the host window.
                    BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs)
                End If

            ElseIf result = MessageBoxResult.No Then
                SauvegardeProduitCalcul = False
                If SauvegarderProduitRation() Then
                    BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs)
                End If
            Else
                ' Cancel leaves the form open with nothing saved.
                Exit Sub
            End If

        Else
            If SauvegarderProduitRation() Then
                BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Opens the selected product read-only: binds it, loads nutrients, category and prices, shows
    ''' the record screen, then sets ingestibility and the origin area.
    ''' </summary>
    Private Sub BtnAfficherFicheClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnAfficherFicheClick

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        Mouse.OverrideCursor = Cursors.Wait
        ' Set for the duration of the load and cleared at the end; the flag and the wait cursor
        ' are reset only after the last step completes.
        _chargementEnCours = True
        Me.DataContext = ViewModel.OpenProduit(Me.lvProduit.SelectedItem)
        ' The mineral panel shares the product's DataContext, so its bindings follow the same
        ' record.
        ucParametresMineraux.DataContext = Me.DataContext
        ChargerListeNutriments(True)
        RafraichitCategorie()

        If _ecranProduitEnCours = Declarations.Location.MONDIAL Then
        ElseIf _ecranProduitEnCours = Declarations.Location.ELEVEUR Then
            ' At ELEVEUR level prices are loaded from the calculation's source product; at MONDIAL
            ' level no prices are loaded.
            ViewModel.ChargerPrix(produitRationSource)
        Else
            ViewModel.ChargerPrix()
        End If

        AfficherEcran(Declarations.EtatEcran.CONSULTATION_FICHE)
        ' Input is disabled after the screen change, so the fields always end up read-only for
        ' consultation.
        ActiverSaisie(False)
        Me.txtNom.Focus()
        GererAffichageProduit()

        'dans le cas d'un produit issu de la ration, les paramètres auront été modifiés par rapport au produit d'origine : il faut donc aller prendre la valeur, et
        ' force le rechargement de la liste quelle que soit la valeur d'origine
        If Not IsNothing(produitRation) AndAlso Not IsNothing(produitRation.ProduitCalculInfoX.IngestibiliteX) Then
            ' SingleOrDefault gives Nothing when no ingestibility row has that code and throws
            ' when more than one does.
            Me.cboIngestibilite.SelectedItem = (From ing In db.Ingestibilite Where ing.Code_ingestibilite = produitRation.ProduitCalculInfoX.Code_ingestibilite Select ing).SingleOrDefault()
        Else
            Me.cboIngestibilite.SelectedItem = ViewModel.ProduitEnCours.IngestibiliteX()
        End If

        ' Shown by default; it stays visible when the test flag and the date comparison are both
        ' false, and otherwise it is collapsed when the product has no origin name.
        grdOrigine.Visibility = Visibility.Visible

        If VERSION_TEST Or Date.Compare(Date.Now, #7/1/2015#) > 0 Then

            lblProduitOrigine.Text = ViewModel.NomProduitOrig
            If Not lblProduitOrigine.Text = "" Then
                grdOrigine.Visibility = Visibility.Visible

                ' A MONDIAL product that needs an origin keeps its deactivate box enabled despite
                ' ActiverSaisie(False), and the button becomes "Modifier origine" instead of
                ' "Détacher".
                If _ecranProduitEnCours = Declarations.Location.MONDIAL And OrigineRequise Then
                    chkDesactif.IsEnabled = True
                    btnDetacher.Content = TraitementChaines.Traduire("Modifier origine")
                    grdCopierDepuis.Visibility = Visibility.Collapsed
                Else
                    btnDetacher.Content = TraitementChaines.Traduire("Détacher")
                    grdCopierDepuis.Visibility = Visibility.Visible
                End If
            Else
                ' With no origin name, an obsolete MONDIAL product that needs an origin cannot be
                ' reactivated from here.
                If _ecranProduitEnCours = Declarations.Location.MONDIAL AndAlso ViewModel.ProduitEnCours.Obsolete And OrigineRequise Then
                    chkDesactif.IsEnabled = False
                End If

                grdOrigine.Visibility = Visibility.Collapsed
            End If

        End If
        lblasterisqueNom.Visibility = Visibility.Visible
        _chargementEnCours = False
        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Closes or leaves the current screen according to _ecranEnCours and the hosting page, asking
    ''' to save first when there are changes. It returns False when the user cancels, a save fails,
    ''' or the host window was closed from the record screen.
    ''' </summary>
    Private Function BtnFermerClick(sender As Object, e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick

        ' Once _abandonner is True, every call returns True without doing anything until it is
        ' reset; only the WindowVide branches reset it.
        If Not _abandonner Then

            Select Case Me._ecranEnCours
                Case Declarations.EtatEcran.CONSULTATION_FICHE
                    If Not IsNothing(ParentPage) Then
                        If TypeOf (ParentPage) Is WindowVide Then
                            Me._abandonner = False


                            ChargerListeElementNutrimentsImpose()

                            AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                            Me.DataContext = Nothing
                            Return True
                        Else
                            ' Any sender other than the close button only returns to the list; the
                            ' close button closes the host window, which this code takes to be the
                            ' page's Parent.
                            If Not sender.Equals(ucBandeauButtons.btnFermer) Then
                                AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                                MiseAJourAffichageBoutonAction()
                                Return True
                            End If
                            Dim fenetre As Window = Parent
                            fenetre.Close()

                            Return False
                        End If
                    Else

                        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                        MiseAJourAffichageBoutonAction()
                        Return True

                    End If
                Case Declarations.EtatEcran.CONSULTATION_LISTE
                    ' From the list, only the close button leaves the page: it refreshes a
                    ' TransfertProduits2015 parent, then navigates to an empty page or closes the
                    ' window when there is no navigation service.
                    If sender.Equals(ucBandeauButtons.btnFermer) Then

                        If TypeOf (ParentPage) Is TransfertProduits2015 Then
                            CType(Me.ParentPage, TransfertProduits2015).MAJListeProduits()
                        End If

                        If Not IsNothing(Me.NavigationService) Then
                            If GestionInterfaces.ApplicationJalveLio.Icownic Then
                                ' The empty page is ProduitVide when the application's Icownic
                                ' flag is set, and otherwise the page returned by RenvoiePageVide.
                                Me.NavigationService.Navigate(New ProduitVide)
                            Else
                                Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                            End If

                        Else
                            Dim fenetre As Window = Parent
                            fenetre.Close()
                        End If
                    Else
                        Return True
                    End If

                Case Declarations.EtatEcran.MODIFICATION, Declarations.EtatEcran.AJOUT
                    If ModificationApportee() Then

                        ' Read before the dialog and before any save, so the choice below uses the
                        ' state the user edited.
                        Dim nutrimentsModifies As Boolean = ViewModel.NutrimentsModifies
                        Dim result As MessageBoxResult = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?"), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                        If result = MessageBoxResult.Yes Then
                            ' Without a parent page there is no calculation, so Yes always saves
                            ' permanently.
                            If IsNothing(ParentPage) Then
                                If Not SauvegarderProduitRation() Then
                                    Return False
                                End If
                            Else
                                ' With a parent page, changed nutrients lead to a second prompt:
                                ' Yes saves for the calculation only, No saves permanently and
                                ' Cancel aborts the close; unchanged nutrients are saved
                                ' permanently.
                                If nutrimentsModifies Then
                                    result = MessageBox.Show(TraitementChaines.Traduire("Voulez-vous ne valider ces valeurs que pour le calcul en cours (OUI)") & TraitementChaines.Traduire(" ou définitivement (NON) ?"), Declarations.NOM_APPLI_AFFICHAGE, MessageBoxButton.YesNoCancel)
                                    If result = MessageBoxResult.Yes Then
                                        SauvegardeProduitCalcul = True
                                        If Not EnregistrerModifications(True) Then
                                            Return False
                                        End If
                                    ElseIf result = MessageBoxResult.No Then
                                        SauvegardeProduitCalcul = False
                                        If Not SauvegarderProduitRation() Then
                                            Return False
                                        End If
                                    Else
                                        Return False
                                    End If
                                Else
                                    SauvegardeProduitCalcul = False
                                    If Not SauvegarderProduitRation() Then
                                        Return False
                                    End If
                                End If
                            End If

                        ElseIf result = MessageBoxResult.Cancel Then
                            Return False
                        End If

                    End If

                    ' Standalone page: reload the list and go back to it instead of closing
                    ' anything.
                    If IsNothing(ParentPage) Then
                        ChargerListeElement(0)
                        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                        Me.DataContext = Nothing
                        Return True
                    End If

                    ' Set before the parent refreshes below, so calls arriving after this point do
                    ' nothing until the flag is reset.
                    _abandonner = True

                    If TypeOf (ParentPage) Is CalculRation Then

                        Mouse.OverrideCursor = Cursors.Wait
                        Me.ParentPage.RafraichitContenuRation()

                        If Not IsNothing(rationEnCours) Then
                            'traitement pour récupérer le code ingestibilite : utiliser par défautl le produit original, 
                            'et s'il a chargé et modifié un produit de la ration, prendre les valeurs du produit ration
                            Dim codeIngestibilite As Integer
                            ' Example: if the ration product has its own ingestibility object, its
                            ' code wins over the library product's code.
                            If Not IsNothing(produitRation) AndAlso Not IsNothing(produitRation.ProduitCalculInfoX.IngestibiliteX) Then
                                codeIngestibilite = produitRation.ProduitCalculInfoX.IngestibiliteX.Code_ingestibilite
                            Else
                                codeIngestibilite = ViewModel.ProduitEnCours.Code_ingestibilite
                            End If

                            ' The ration list takes its prices from the library product when the
                            ' save was permanent or no ration product was loaded. When the save was for
                            ' the calculation only, it takes prices from produitRation and the name from
                            ' produitRationSource.
                            If Not SauvegardeProduitCalcul OrElse IsNothing(produitRation) Then
                                rationEnCours.RafraichitListeProduits(CType(ViewModel, ProduitViewModel).ProduitEnCours.Code_produit, codeIngestibilite,
                                                                       ViewModel.ProduitEnCours.Prix_ms, ViewModel.ProduitEnCours.prix_kg, ViewModel.ProduitEnCours.Nom)
                            Else
                                rationEnCours.RafraichitListeProduits(CType(ViewModel, ProduitViewModel).ProduitEnCours.Code_produit, codeIngestibilite,
                                                                       produitRation.ProduitCalculInfoX.Prix_ms, produitRation.ProduitCalculInfoX.Prix_kg, produitRationSource.ProduitCalculInfoX.Nom_produit)
                            End If
                            ' For current step codes 11 and 13 only the CI robot level list is
                            ' refreshed; any other step triggers a full recalculation.
                            If rationEnCours.EtapeEnCours.Code_etape_calcul = 11 Or rationEnCours.EtapeEnCours.Code_etape_calcul = 13 Then
                                rationEnCours.CIViewModel.RafraichitListeNiveaxCIRobots()
                            Else
                                rationEnCours.RecalculeTout()

                            End If

                        End If

                        Mouse.OverrideCursor = Cursors.Arrow
                    End If

                    If TypeOf (ParentPage) Is FormulesLIBRA Then

                        CType(Me.ParentPage, FormulesLIBRA).ChargerListeProduits()
                        CType(Me.ParentPage, FormulesLIBRA).MetAJourCouleursProd()

                    End If

                    If TypeOf (ParentPage) Is TransfertProduits2015 Then
                        CType(Me.ParentPage, TransfertProduits2015).MAJListeProduits()
                    End If

                    If TypeOf (ParentPage) Is WindowVide Then
                        Me._abandonner = False

                        ChargerListeElementNutrimentsImpose()

                        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
                        Me.DataContext = Nothing
                        Return True
                    Else
                        ' Only the close button raises ProduitChanged and closes the host window;
                        ' other senders leave it open.
                        If sender.Equals(ucBandeauButtons.btnFermer) Then
                            RaiseEvent ProduitChanged()
                            Dim fenetre As Window = Parent
                            fenetre.Close()
                        End If

                    End If

                    Return True
            End Select
        End If


        Return True
    End Function


    ''' <summary>
    ''' Saves the product for good (not only for the open calculation), as the "NON" answer and the
    ''' screen without a calculation ask.
    ''' </summary>
    Private Function SauvegarderProduitRation() As Boolean
        ' Passing False makes the save permanent: at ELEVEUR level the price save and the update
        ' still receive produitRation, but not as a calculation-only change.
        Return EnregistrerModifications(False)
    End Function

End Class
