' A WPF user control for choosing a ration's products. Three search tabs (forages, feeds,
' minerals) sit on the left, and one or more grids of chosen products sit on the right. Either
' Init overload fills the right-hand grids from existing ProduitCalcul entries, then calls
' ChargerListeProduits. That method runs a BackgroundWorker: it collects the chosen codes on the
' UI thread, builds a ChoixProduitViewModel, and its completion handler feeds the tabs. Arrow
' buttons and double clicks move products between the two sides and reorder them. BtnValiderClick
' assembles ListeResultats and raises Valider. Handlers share CodeEtape, rationEnCours, the
' mineral, and which right-hand grids are visible.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ListeProduitsJalvelio


#Region "Declarations"


    ''' <summary>
    ''' Raised by BtnFermerClick with the close button's sender and arguments; Valider is raised
    ''' only after ListeResultats has been built without an exception.
    ''' </summary>
    Public Event Fermer As EventHandler
    Public Event Valider As EventHandler
    ''' <summary>
    ''' Written only by BtnValiderClick. In the single-list branch it is the very list bound to a
    ''' grid, so adding the mineral also adds it to that bound list.
    ''' </summary>
    Public ListeResultats As List(Of ProduitExtended)
    ''' <summary>
    ''' Set to 5 by the breeder overload of Init and to etapeCI by the other overload. The value 11
    ''' hides the forage tab, shows the principal grid when it has items, and caps the chosen
    ''' products at 3.
    ''' </summary>
    Public CodeEtape As Integer = 5

    ''' <summary>
    ''' Set only by the breeder overload of Init; passed to InitProduits on each reload.
    ''' </summary>
    Private _codeEleveur As Integer
    ''' <summary>
    ''' Passed as the fourth argument to InitProduits. The breeder overload empties it. The other
    ''' overload replaces it only when listeCodes is given, so otherwise the previous call's codes
    ''' stay.
    ''' </summary>
    Private listeCodesACacher As List(Of Integer) = New List(Of Integer)
    Private rationEnCours As Ration

    ''' <summary>
    ''' Replaced by a new instance on each ChargerListeProduits call.
    ''' </summary>
    Private worker As New BackgroundWorker
    ''' <summary>
    ''' Mirrors chkEleveurs and is passed to InitProduits, so toggling the box changes what the next
    ''' reload loads.
    ''' </summary>
    Private _afficheEleveurs As Boolean = False

    ''' <summary>
    ''' Rebuilt on the worker thread by WorkerDoWorkMAJ; WorkerRunWorkerCompleted reads its three
    ''' lists once the work is done.
    ''' </summary>
    Private viewModel As New ChoixProduitViewModel

    ''' <summary>
    ''' The one product flagged Mineral_carte. It is kept out of every grid and appended to
    ''' ListeResultats on validation.
    ''' </summary>
    Private _mineral As ProduitExtended = Nothing
    Public Property mineral As ProduitExtended
        Get
            Return _mineral
        End Get
        Set(ByVal value As ProduitExtended)
            ' The setter also drives txtMineral, so assigning Nothing hides the label and
            ' assigning a product shows its Nom_ration.
            _mineral = value
            If IsNothing(_mineral) Then
                txtMineral.Visibility = Windows.Visibility.Collapsed
            Else
                txtMineral.Visibility = Windows.Visibility.Visible
                txtMineral.Text = _mineral.Produit.Nom_ration
            End If
        End Set
    End Property

#End Region

#Region "Initialisation"
    Public Sub New()
        InitializeComponent()

        listeCodesACacher = New List(Of Integer)
        ' Sets the banner to its validate/close layout first, then reveals the add-product button
        ' that this screen also needs.
        ucBandeauButtons.InitValiderFermer()
        ucBandeauButtons.btnAjouterProduit.Visibility = Windows.Visibility.Visible

        ' With the Icownic flag on, the custom-search area of the minerals tab is hidden.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            grdMineraux.grdRecherchePersonnalisee.Visibility = Windows.Visibility.Collapsed
        Else
            grdMineraux.grdRecherchePersonnalisee.Visibility = Windows.Visibility.Visible
        End If

    End Sub
    ''' <summary>
    ''' Breeder variant. Each incoming product gets a display name: the calculation info's
    ''' Nom_produit when it is present and non-empty, otherwise Nom. A Mineral_carte product becomes
    ''' the mineral; if several are flagged, the last one wins. Every other product goes into the
    ''' full list and also into the DAC list (group 2) or the ration list. Example: products of
    ''' group 1, group 2 and a mineral give a two-item full list, one DAC item, one ration item and
    ''' a visible mineral label.
    ''' </summary>
    Public Sub Init(ByVal listeProduits As List(Of ProduitCalcul), ByVal eleveur As Eleveur, ByVal ration As Ration)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        rationEnCours = ration

        tabsProduits.SelectedIndex = 0

        CodeEtape = 5
        _codeEleveur = eleveur.Code_eleveur
        listeCodesACacher = New List(Of Integer)

        Dim listeProduitsToutChoisis As List(Of ProduitExtended) = New List(Of ProduitExtended)
        Dim listeProduitsDAC As List(Of ProduitExtended) = New List(Of ProduitExtended)
        Dim listeProduitsRation As List(Of ProduitExtended) = New List(Of ProduitExtended)

        ' Cleared before the loop so a mineral from an earlier Init does not survive when the new
        ' list has none.
        mineral = Nothing

        If Not IsNothing(listeProduits) Then
            For Each produitCalcul As ProduitCalcul In listeProduits
                Dim produit As ProduitExtended = New ProduitExtended
                produit.Produit = produitCalcul.ProduitX

                If produitCalcul.ProduitX.Mineral_carte Then
                    produit.Produit.Nom_ration = produit.Produit.Nom
                    mineral = produit

                Else

                    If Not IsNothing(produitCalcul.ProduitCalculInfoX) AndAlso
                        produitCalcul.ProduitCalculInfoX.Nom_produit <> "" Then
                        produit.Produit.Nom_ration = produitCalcul.ProduitCalculInfoX.Nom_produit
                    Else
                        produit.Produit.Nom_ration = produit.Produit.Nom
                    End If

                    listeProduitsToutChoisis.Add(produit)

                    ' Val turns the group code into a number before comparing, so both a text "2"
                    ' and a numeric 2 select the DAC list.
                    If Val(produitCalcul.Code_groupe_produit) = 2 Then
                        listeProduitsDAC.Add(produit)
                    Else
                        listeProduitsRation.Add(produit)
                    End If

                End If
            Next
        End If


        ' Semi-complete DAC or robot rations use the split layout: a ration grid plus a DAC grid.
        ' Every other ration type uses the single list. Later handlers choose their branch by
        ' testing these visibilities, so this choice governs the whole screen.
        If Not IsNothing(ration.Code_type_ration) AndAlso
            {CodesTypeRation.RationSemiComleteDAC, CodesTypeRation.RationSemiComleteRobot}.Contains(ration.Code_type_ration) Then
            lvProduitsChoisis.Visibility = Windows.Visibility.Collapsed

            grdDistribution.Visibility = Windows.Visibility.Visible
        Else
            lvProduitsChoisis.Visibility = Windows.Visibility.Visible
            grdDistribution.Visibility = Windows.Visibility.Collapsed
        End If

        ' This overload never uses the principal-step grid.
        lvProduitsEtapePrincipal.Visibility = Windows.Visibility.Collapsed
        lvProduitsChoisis.ItemsSource = listeProduitsToutChoisis
        lvProduitsChoisisRation.ItemsSource = listeProduitsRation
        lvProduitsChoisisDac.ItemsSource = listeProduitsDAC

        ' Called after the ItemsSource assignments because the worker reads the chosen grids to
        ' collect the current codes. RunWorkerAsync returns at once, so the lines below run before
        ' the tabs receive their sources.
        ChargerListeProduits()
        lvProduitsChoisis.SelectedItem = Nothing
        lvProduitsChoisisRation.SelectedItem = Nothing
        lvProduitsChoisisDac.SelectedItem = Nothing

        grdFourages.InitTab()
        grdAliments.InitTab()
        grdMineraux.InitTab()

        grdFourages.txtRecherche.Focus()

    End Sub

    ''' <summary>
    ''' Step variant. Products are de-duplicated by Code_produit, keeping the first occurrence.
    ''' Group-2 products go to the principal list and the rest to listeProduitsDAC. At step 11 with
    ''' at least one group-2 product, they appear in the separate principal grid; otherwise
    ''' everything shows in lvProduitsChoisis. Example: step 11 with A (group 2) and B (group 1)
    ''' shows A in the principal grid and B in lvProduitsChoisis.
    ''' </summary>
    Public Sub Init(ByVal listeProduits As List(Of ProduitCalcul), ByVal etapeCI As Integer, ByVal ration As Ration, Optional ByVal listeCodes As List(Of Integer) = Nothing)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        rationEnCours = ration

        tabsProduits.SelectedIndex = 0

        ' Only the forage and feed tabs are reinitialised in this overload.
        grdFourages.InitTab()
        grdAliments.InitTab()

        CodeEtape = etapeCI

        Dim listeProduitsEtapePrincipal As List(Of ProduitExtended) = New List(Of ProduitExtended)
        Dim listeProduitsDAC As List(Of ProduitExtended) = New List(Of ProduitExtended)
        Dim listeProduitsToutChoisis As List(Of ProduitExtended) = New List(Of ProduitExtended)
        Dim listeCodesAvecProduitsAjoutes As List(Of Integer) = New List(Of Integer)

        ' When no codes are passed, listeCodesACacher keeps its current contents.
        If Not IsNothing(listeCodes) Then
            listeCodesACacher = listeCodes
        End If

        mineral = Nothing

        If Not IsNothing(listeProduits) Then
            For Each produitCalcul As ProduitCalcul In listeProduits
                ' Skips any product whose code has already been added, so a code repeated in
                ' listeProduits shows once.
                If Not listeCodesAvecProduitsAjoutes.Contains(produitCalcul.Code_produit) Then
                    Dim produit As ProduitExtended = New ProduitExtended
                    produit.Produit = produitCalcul.ProduitX

                    If Not IsNothing(produitCalcul.ProduitCalculInfoX) AndAlso
                        produitCalcul.ProduitCalculInfoX.Nom_produit <> "" Then
                        produit.Produit.Nom_ration = produitCalcul.ProduitCalculInfoX.Nom_produit
                    Else
                        produit.Produit.Nom_ration = produit.Produit.Nom
                    End If
                    listeCodesAvecProduitsAjoutes.Add(produitCalcul.Code_produit)
                    listeProduitsToutChoisis.Add(produit) 'listedes produits à afficher

                    ' Compared directly here, without the Val conversion used in the other
                    ' overload.
                    If produitCalcul.Code_groupe_produit = 2 Then
                        listeProduitsEtapePrincipal.Add(produit)
                    Else
                        listeProduitsDAC.Add(produit)
                    End If
                End If
            Next
        End If

        If CodeEtape = 11 AndAlso listeProduitsEtapePrincipal.Count > 0 Then
            lvProduitsEtapePrincipal.Visibility = Windows.Visibility.Visible
            lvProduitsEtapePrincipal.ItemsSource = listeProduitsEtapePrincipal
            lvProduitsChoisis.ItemsSource = listeProduitsDAC
        Else
            lvProduitsEtapePrincipal.Visibility = Windows.Visibility.Collapsed
            ' Setting the principal source to Nothing is what WorkerDoWorkMAJ, BtnRightClick and
            ' BtnValiderClick test to know the principal grid is unused.
            lvProduitsEtapePrincipal.ItemsSource = Nothing
            lvProduitsChoisis.ItemsSource = listeProduitsToutChoisis
        End If


        ChargerListeProduits()

        lvProduitsChoisis.SelectedItem = Nothing
        ' This overload always uses the single-list layout and hides the distribution grid.
        lvProduitsChoisis.Visibility = Windows.Visibility.Visible
        grdDistribution.Visibility = Windows.Visibility.Collapsed

    End Sub

#Region "Backgroundworker"

    ''' <summary>
    ''' Runs on the worker thread. The grids are read inside Dispatcher.Invoke, which waits for the
    ''' UI thread, so listeProduitsActuels is filled before InitProduits runs. In single-list mode
    ''' the codes come from lvProduitsChoisis plus any principal grid, with duplicates removed. In
    ''' split mode they are only the codes present in both grids: ration {1,4,7} and DAC {4,9} give
    ''' {4}. Any exception here reaches WorkerRunWorkerCompleted as e.Error.
    ''' </summary>
    Private Sub WorkerDoWorkMAJ(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ChangerCultureInfo()

        Dim listeProduitsActuels As List(Of Integer)

        Dispatcher.Invoke(New Action(Sub()
        If lvProduitsChoisis.Visibility = Windows.Visibility.Visible Then
            listeProduitsActuels = (From produit As ProduitExtended In lvProduitsChoisis.ItemsSource Select produit.Produit.Code_produit).ToList

            If Not IsNothing(lvProduitsEtapePrincipal.ItemsSource) Then
                listeProduitsActuels.AddRange((From produit As ProduitExtended In lvProduitsEtapePrincipal.ItemsSource Select produit.Produit.Code_produit).ToList)
            End If

            listeProduitsActuels = listeProduitsActuels.Distinct.ToList
        Else
            Dim listeProduitsActuelsRation As List(Of Integer)
            Dim listeProduitsActuelsDac As List(Of Integer)

            listeProduitsActuelsRation = (From produit As ProduitExtended In lvProduitsChoisisRation.ItemsSource Select produit.Produit.Code_produit).ToList
            listeProduitsActuelsDac = (From produit As ProduitExtended In lvProduitsChoisisDac.ItemsSource Select produit.Produit.Code_produit).ToList

            listeProduitsActuels = listeProduitsActuelsRation.Intersect(listeProduitsActuelsDac).ToList
        End If
                                     End Sub))

        ' A fresh view model for each run; the completion handler reads this instance, not the one
        ' created in the field initializer.
        viewModel = New ChoixProduitViewModel
        viewModel.InitProduits(_codeEleveur, _afficheEleveurs, listeProduitsActuels, listeCodesACacher, False, rationEnCours)

    End Sub

    ''' <summary>
    ''' Runs back on the UI thread. LayoutRoot is shown again and the wait cursor cleared on both
    ''' the error path and the success path. At step 11 the forage tab is hidden, its source is left
    ''' unset and the feed tab is selected. The third and fourth SetSource flags differ per tab:
    ''' only minerals pass True third, only forages pass True fourth.
    ''' </summary>
    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        LayoutRoot.Visibility = Windows.Visibility.Visible

        If e.Error IsNot Nothing Then
            Logger.ErrorMessage(e.Error, System.Reflection.MethodBase.GetCurrentMethod())
            System.Windows.Input.Mouse.OverrideCursor = Nothing
            Exit Sub
        End If

        If CodeEtape = 11 Then
            tabFourrages.Visibility = Windows.Visibility.Collapsed
            tabAliments.IsSelected = True
        Else
            tabFourrages.Visibility = Windows.Visibility.Visible

            grdFourages.SetSource(viewModel.listeFourrages, rationEnCours, False, True)
        End If

        grdAliments.SetSource(viewModel.listeAliments, rationEnCours, False, False)
        grdMineraux.SetSource(viewModel.listeMineraux, rationEnCours, True, False)

        System.Windows.Input.Mouse.OverrideCursor = Nothing

    End Sub

    ''' <summary>
    ''' Hides the layout and shows a wait cursor until WorkerRunWorkerCompleted restores both. It
    ''' then starts a new BackgroundWorker with its two handlers attached. The Try only covers
    ''' setting up and starting the worker; errors inside the work arrive through e.Error instead.
    ''' </summary>
    Private Sub ChargerListeProduits()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            LayoutRoot.Visibility = Windows.Visibility.Collapsed
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            ' A new worker is created each time because RunWorkerAsync refuses to start a
            ' BackgroundWorker that is still busy, so reloads can be requested while one is
            ' running.
            worker = Nothing
            worker = New BackgroundWorker With {.WorkerReportsProgress = True}
            AddHandler worker.DoWork, AddressOf WorkerDoWorkMAJ
            AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted

            worker.RunWorkerAsync()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

#End Region


#End Region


#Region "Button Click"

    ''' <summary>
    ''' Returns the selected chosen products to the left side. The display name is reset to Nom.
    ''' Each product goes to the tab its category belongs to: MSFI categories to forages, feed
    ''' categories to feeds, anything else to minerals. In split mode the ration grid is used when
    ''' it has a selection, otherwise the DAC grid. The GotFocus handlers keep only one of those two
    ''' grids selected at a time.
    ''' </summary>
    Private Sub BtnLeftClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLeft.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' bouton flèche gauche qui enlève un produit de la liste de droite. Le produit ne peut etre que dans lvProduitsChoisis ou lvProduitsChoisis dans le cas 
        ' d'une ration semi-complète

        Dim listeProduits As List(Of ProduitExtended)
        Dim listeProduitsLV As DataGrid

        ' The guard tests lvProduitsChoisis even in split mode, where the grid actually emptied is
        ' chosen just below.
        If Not IsNothing(lvProduitsChoisis.SelectedItems) Then
            If grdDistribution.Visibility = Windows.Visibility.Visible Then
                If lvProduitsChoisisRation.SelectedIndex >= 0 Then
                    listeProduitsLV = lvProduitsChoisisRation
                    listeProduits = lvProduitsChoisisRation.ItemsSource
                Else
                    listeProduitsLV = lvProduitsChoisisDac
                    listeProduits = lvProduitsChoisisDac.ItemsSource
                End If
            Else
                listeProduitsLV = lvProduitsChoisis
                listeProduits = lvProduitsChoisis.ItemsSource
            End If


            ' Products are handed back to the tabs before they are removed from the chosen list.
            For Each produit As ProduitExtended In listeProduitsLV.SelectedItems
                produit.Produit.Nom_ration = produit.Produit.Nom

                If CategorieViewModel.ListeCategoriesMSFI.Contains(produit.Produit.Code_categorie) Then
                    grdFourages.AddProduit(produit)
                ElseIf CategorieViewModel.ListeCategoriesAliments.Contains(produit.Produit.Code_categorie) Then
                    grdAliments.AddProduit(produit)
                Else
                    grdMineraux.AddProduit(produit)
                End If
            Next

            'Virer toutes les occurrences du produit dans les listes des produits sélectionnés
            For Each produit In listeProduitsLV.SelectedItems
                ' List.Remove drops only the first matching entry from the bound list.
                listeProduits.Remove(produit)
            Next

            'puis remplir les produits sélectionnés non choisis
            listeProduitsLV.ItemsSource = Nothing

            ' Setting ItemsSource to Nothing just before makes the grid rebuild from the same
            ' list, because a plain List(Of T) raises no change notification of its own.
            listeProduitsLV.ItemsSource = listeProduits
            listeProduitsLV.SelectedItem = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Adds the selected rows of the current tab (index 0, 1 or 2) to the right-hand side. At step
    ''' 11 the count of chosen products, the principal grid included, must be under 3. That count is
    ''' taken before adding, so with 2 chosen a multi-row selection passes. Any failed limit shows
    ''' the 3-product message; the tab filters are reapplied in every case.
    ''' </summary>
    Private Sub BtnRightClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRight.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'boutons flèche droite qui ajoute un produit de la liste de gauche vers la liste de droite

        Dim listeProduitsLV As DataGrid = Nothing

        Select Case tabsProduits.SelectedIndex
            Case 0
                'afficheFourrages
                listeProduitsLV = grdFourages.DgSource
            Case 1
                'afficheAliments
                listeProduitsLV = grdAliments.DgSource
            Case 2
                'afficheMineraux
                listeProduitsLV = grdMineraux.DgSource
        End Select

        Dim produitDejaPresent As Boolean = False
        Dim MaxProduitsDACAtteint As Boolean = False

        'LE PRODUIT EST CLIQUE
        If Not IsNothing(listeProduitsLV.SelectedItems) Then
            Dim nbProduitsChoisis As Integer = 0

            If Not IsNothing(lvProduitsEtapePrincipal.ItemsSource) Then
                nbProduitsChoisis = lvProduitsEtapePrincipal.Items.Count + lvProduitsChoisis.Items.Count
            Else
                nbProduitsChoisis = lvProduitsChoisis.Items.Count
            End If

            ' Or evaluates both sides; the add is allowed at any step other than 11, or at step 11
            ' while fewer than 3 products are chosen.
            If CodeEtape <> 11 Or nbProduitsChoisis < 3 Then
                Dim listeProduitsLVChoisis As DataGrid
                Dim dacEnCours As Boolean = False

                ' In split mode the target depends on whether any selected product's code is
                ' already in the ration grid. If none is, all selected products go to the ration;
                ' if one is, they all go to the DAC, where 3 items already block the add. Example:
                ' product 12 sits in the ration and the user adds 12 again, so it lands in the DAC
                ' and appears in both grids.
                If lvProduitsChoisis.Visibility = Windows.Visibility.Visible Then
                    listeProduitsLVChoisis = lvProduitsChoisis
                Else
                    'en cours de saisie d'un dac
                    produitDejaPresent = False
                    For Each produit As ProduitExtended In listeProduitsLV.SelectedItems
                        For Each produitAAjouter As ProduitExtended In lvProduitsChoisisRation.ItemsSource
                            If produitAAjouter.Produit.Code_produit = produit.Produit.Code_produit Then
                                produitDejaPresent = True
                            End If
                        Next
                    Next

                    If Not produitDejaPresent Then
                        listeProduitsLVChoisis = lvProduitsChoisisRation
                    Else
                        listeProduitsLVChoisis = lvProduitsChoisisDac
                        dacEnCours = True
                        If listeProduitsLVChoisis.Items.Count = 3 Then
                            MaxProduitsDACAtteint = True
                        End If
                    End If

                End If

                If Not MaxProduitsDACAtteint Then
                    Dim listeProduitsACopier As List(Of ProduitExtended) = New List(Of ProduitExtended)

                    If Not IsNothing(listeProduitsLVChoisis.ItemsSource) Then
                        ' The grid's current items form the base list that the selected products
                        ' are appended to.
                        listeProduitsACopier = listeProduitsLVChoisis.ItemsSource.Cast(Of ProduitExtended)()
                    End If

                    For Each produit As ProduitExtended In listeProduitsLV.SelectedItems
                        listeProduitsACopier.Add(produit)
                    Next

                    listeProduitsLVChoisis.ItemsSource = Nothing
                    listeProduitsLVChoisis.ItemsSource = listeProduitsACopier

                    'doublons 
                    Dim listeProduitsSource As List(Of ProduitExtended) = listeProduitsLV.ItemsSource

                    ' In single-list mode the moved products leave the tab's list. In split mode a
                    ' tab entry is removed, by code and in every occurrence, only once its code is
                    ' in both the ration and the DAC. A product added only to the ration therefore
                    ' stays available in the tab for a second add into the DAC.
                    If lvProduitsChoisis.Visibility = Windows.Visibility.Visible Then
                        For Each produit As ProduitExtended In listeProduitsLV.SelectedItems
                            listeProduitsSource.Remove(produit)
                        Next
                    Else
                        For Each produit As ProduitExtended In lvProduitsChoisisRation.ItemsSource
                            produitDejaPresent = False
                            For Each produitAAjouter As ProduitExtended In lvProduitsChoisisDac.ItemsSource
                                If produitAAjouter.Produit.Code_produit = produit.Produit.Code_produit Then
                                    produitDejaPresent = True
                                    Exit For
                                End If
                            Next

                            If produitDejaPresent Then
                                'possible doublons
                                listeProduitsSource.RemoveAll(
                                Function(x)
                                    Return x.Produit.Code_produit = produit.Produit.Code_produit
                                End Function)
                            End If
                        Next
                    End If

                    listeProduitsLV.ItemsSource = Nothing
                    ' Same refresh pattern as for the chosen grid, followed by clearing the
                    ' selection so the next click starts fresh.
                    listeProduitsLV.ItemsSource = listeProduitsSource
                    listeProduitsLV.SelectedItem = Nothing
                End If
            Else
                MaxProduitsDACAtteint = True
            End If
        End If

        If MaxProduitsDACAtteint Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous ne pouvez choisir que 3 produits"))
        End If

        ' Reapplied on all three tabs because their underlying lists may have changed.
        grdFourages.AppliqueFilter()
        grdAliments.AppliqueFilter()
        grdMineraux.AppliqueFilter()

    End Sub

    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        RaiseEvent Fermer(sender, e)

    End Sub

    ''' <summary>
    ''' In split mode the results are clones: ration products with group 1, then the mineral, then
    ''' DAC products with group 2. Otherwise, at step 11 the principal products are marked group 2
    ''' in place and unioned with lvProduitsChoisis, and the mineral is appended. On any exception a
    ''' message is shown and logged, and Valider is not raised.
    ''' </summary>
    Public Sub BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Try
            If grdDistribution.Visibility = Windows.Visibility.Visible Then
                ListeResultats = New List(Of ProduitExtended)
                For Each produit As ProduitExtended In lvProduitsChoisisRation.ItemsSource
                    ListeResultats.Add(CType(produit.Clone, ProduitExtended))
                    ' Last is the clone just added, so only the copy receives the group code, not
                    ' the object shown in the grid.
                    ListeResultats.Last.Code_groupe_produit = 1
                Next

                If mineral IsNot Nothing Then
                    ListeResultats.Add(mineral)
                End If

                For Each produit As ProduitExtended In lvProduitsChoisisDac.ItemsSource
                    ListeResultats.Add(CType(produit.Clone, ProduitExtended))
                    ListeResultats.Last.Code_groupe_produit = 2
                Next

            Else
                If CodeEtape = 11 Then
                    ListeResultats = lvProduitsEtapePrincipal.ItemsSource

                    If Not IsNothing(ListeResultats) Then
                        For Each produit As ProduitExtended In ListeResultats
                            produit.Code_groupe_produit = 2
                        Next

                        ' Union builds a new list, dropping entries that the type's equality
                        ' treats as repeats, with principal products first.
                        ListeResultats = ListeResultats.Union(lvProduitsChoisis.ItemsSource).ToList
                    Else
                        ListeResultats = lvProduitsChoisis.ItemsSource
                    End If
                Else
                    ListeResultats = lvProduitsChoisis.ItemsSource
                End If

                If mineral IsNot Nothing Then
                    ListeResultats.Add(mineral)
                End If

            End If

            RaiseEvent Valider(sender, e)

        Catch ex As Exception
            FunctionsApplication.MsgBox(ex.Message)
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try


    End Sub

    ''' <summary>
    ''' Opens the product parameter screen modally in a WindowVide owned by the main window.
    ''' ShowDialog blocks until it closes, then the lists are reloaded so a newly stored product can
    ''' appear in the tabs.
    ''' </summary>
    Private Sub BtnAjouterProduitClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnAjouterProduitClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'On stocke le produit dans la table représentant la prodcution
        Dim paramProd As Param_Produit = New Param_Produit
        paramProd.SetProduit(Declarations.Location.ELEVEUR, 0, False)
        paramProd.Init(Me)

        Dim windowVide As WindowVide = New WindowVide
        windowVide.Owner = Declarations.MyMainWindow
        windowVide.Content = paramProd

        windowVide.ShowDialog()
        ChargerListeProduits()

    End Sub

    Private Sub ChkObsoletesClick(sender As Object, e As RoutedEventArgs) Handles chkEleveurs.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' The flag is read later by WorkerDoWorkMAJ, so the reload below uses the new checkbox
        ' state.
        _afficheEleveurs = chkEleveurs.IsChecked.Value


        ChargerListeProduits()
    End Sub

    ''' <summary>
    ''' Moves the selected chosen product down one row. If it is already last in the ration grid in
    ''' split mode, it moves to the end of the DAC grid instead, provided the DAC holds fewer than
    ''' 3. Example: ration [A,B,C] with C selected is index 2, and 2+1 is not under 3, so C goes to
    ''' the DAC.
    ''' </summary>
    Private Sub BtnDownClick(sender As Object, e As RoutedEventArgs) Handles btnDown.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim listeProduitsLV As DataGrid = RenvoieListeSource()

        Dim index As Integer = listeProduitsLV.SelectedIndex
        Dim produit As ProduitExtended = CType(listeProduitsLV.SelectedItem, ProduitExtended)
        Dim listeProduits As List(Of ProduitExtended) = listeProduitsLV.ItemsSource

        ' The index is tested only after SelectedItem and ItemsSource are read; with no selection
        ' it is -1 and nothing is changed.
        If index < 0 Then Exit Sub

        If index + 1 < listeProduitsLV.Items.Count Then
            'cas standard - les produits descendent d'une ligne
            listeProduits.RemoveAt(index)
            listeProduits.Insert(index + 1, produit)

            listeProduitsLV.ItemsSource = Nothing
            listeProduitsLV.ItemsSource = listeProduits
            ' Reselecting the moved product keeps the arrows visible so it can be pressed again.
            listeProduitsLV.SelectedItem = produit
        Else
            'cas particulier - on envoie le produit dans le dac
            If grdDistribution.Visibility = Windows.Visibility.Visible AndAlso listeProduitsLV.Equals(lvProduitsChoisisRation) Then
                Dim listeProduitsDac As List(Of ProduitExtended) = lvProduitsChoisisDac.ItemsSource

                If IsNothing(listeProduitsDac) Then
                    listeProduitsDac = New List(Of ProduitExtended)
                End If

                If listeProduitsDac.Count < 3 Then
                    ' The item is added to the DAC before being removed from the ration list, with
                    ' both grids rebuilt.
                    listeProduitsDac.Add(listeProduitsLV.SelectedItem)
                    lvProduitsChoisisDac.ItemsSource = Nothing
                    lvProduitsChoisisDac.ItemsSource = listeProduitsDac

                    listeProduits.RemoveAt(index)
                    listeProduitsLV.ItemsSource = Nothing
                    listeProduitsLV.ItemsSource = listeProduits
                Else
                    FunctionsApplication.MsgBox(TraitementChaines.Traduire("Vous ne pouvez choisir que 3 produits"))
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Mirror of BtnDownClick. At the top of the DAC grid in split mode the product moves to the
    ''' end of the ration grid, with no count limit on that side.
    ''' </summary>
    Private Sub BtnUpClick(sender As Object, e As RoutedEventArgs) Handles btnUp.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())


        Dim listeProduitsLV As DataGrid = RenvoieListeSource()

        Dim index As Integer = listeProduitsLV.SelectedIndex
        Dim produit As ProduitExtended = CType(listeProduitsLV.SelectedItem, ProduitExtended)
        Dim listeProduits As List(Of ProduitExtended) = listeProduitsLV.ItemsSource

        If index < 0 Then Exit Sub

        If index > 0 Then
            'cas standard - les produits montent d'une ligne
            listeProduits.RemoveAt(index)
            listeProduits.Insert(index - 1, produit)

            listeProduitsLV.ItemsSource = Nothing
            listeProduitsLV.ItemsSource = listeProduits
            listeProduitsLV.SelectedItem = produit
        Else

            'cas particulier - on envoie le produit dans la ration prise RV
            If grdDistribution.Visibility = Windows.Visibility.Visible Then
                If listeProduitsLV.Equals(lvProduitsChoisisDac) Then
                    Dim listeProduitsRation As List(Of ProduitExtended) = lvProduitsChoisisRation.ItemsSource

                    If IsNothing(listeProduitsRation) Then
                        listeProduitsRation = New List(Of ProduitExtended)
                    End If

                    listeProduitsRation.Add(listeProduitsLV.SelectedItem)
                    lvProduitsChoisisRation.ItemsSource = Nothing
                    lvProduitsChoisisRation.ItemsSource = listeProduitsRation

                    listeProduits.RemoveAt(index)
                    listeProduitsLV.ItemsSource = Nothing
                    listeProduitsLV.ItemsSource = listeProduits
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Gives the grid the arrows act on: lvProduitsChoisis in single-list mode; in split mode the
    ''' ration grid when it has a selection, otherwise the DAC grid.
    ''' </summary>
    Private Function RenvoieListeSource() As DataGrid
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If lvProduitsChoisis.Visibility = Windows.Visibility.Visible Then
            Return lvProduitsChoisis
        Else
            If Not IsNothing(lvProduitsChoisisRation.SelectedItem) Then
                Return lvProduitsChoisisRation
            Else
                Return lvProduitsChoisisDac
            End If
        End If

    End Function

    ''' <summary>
    ''' Shared by the three chosen grids. The late-bound sender is whichever grid changed, and the
    ''' up and down arrows appear only while it has a selection.
    ''' </summary>
    Private Sub LvProduitsChoisisSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvProduitsChoisis.SelectionChanged,
                                                                                                           lvProduitsChoisisDac.SelectionChanged,
                                                                                                           lvProduitsChoisisRation.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        If Not IsNothing(sender.SelectedItem) Then
            btnDown.Visibility = Windows.Visibility.Visible
            btnUp.Visibility = Windows.Visibility.Visible
        Else
            btnDown.Visibility = Windows.Visibility.Collapsed
            btnUp.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    Private Sub lvProduitsChoisisDac_GotFocus(sender As Object, e As RoutedEventArgs) Handles lvProduitsChoisisDac.GotFocus
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Clearing the other grid's selection makes RenvoieListeSource and BtnLeftClick pick the
        ' focused grid.
        lvProduitsChoisisRation.SelectedItem = Nothing
    End Sub

    Private Sub lvProduitsEtapePrincipal_GotFocus(sender As Object, e As RoutedEventArgs) Handles lvProduitsChoisisRation.GotFocus
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        ' Attached to the ration grid's GotFocus despite its name; it is the counterpart of the
        ' DAC handler above.
        lvProduitsChoisisDac.SelectedItem = Nothing
    End Sub

#End Region


#Region "Double Click"


    ''' <summary>
    ''' A double click whose original element has a Grid parent selects that element's DataContext
    ''' in the sending grid. It then runs BtnLeftClick, sending the product back to its tab.
    ''' </summary>
    Private Sub LvProduitsChoisisMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvProduitsChoisisRation.MouseDoubleClick,
                                                                                                                                     lvProduitsChoisisDac.MouseDoubleClick,
                                                                                                                                     lvProduitsChoisis.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'on enlève l'élement
        Dim dep As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)
        If TypeOf dep Is Grid Then
            sender.SelectedItem = e.OriginalSource.DataContext
            BtnLeftClick(sender, New RoutedEventArgs)
        End If

    End Sub

    ''' <summary>
    ''' BtnRightClick reads the currently selected tab rather than the sender, so the double-clicked
    ''' grid must be the visible one.
    ''' </summary>
    Private Sub LvProduitsEleveurMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles grdFourages.DGMouseDoubleClick, grdAliments.DGMouseDoubleClick, grdMineraux.DGMouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        'on ajoute l'élement
        BtnRightClick(sender, New RoutedEventArgs)
    End Sub

#End Region

End Class
