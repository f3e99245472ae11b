' Lets the user copy selected products from one catalogue level to another (breeder,
' client/regional, national, world), with the source and destination lists shown side by side.
' Each option button is wired to one source handler, one destination handler and OptChoixChanged.
' Checking an option therefore fills both grids, sets Source and Destination, and updates the
' title. For client-to-client transfers, cboRegion picks regionSource. The forward button gives
' the selected source rows to a BackgroundWorker, which passes each one to
' TransfertProduitModule.TransfertProduit, submits the shared Declarations.db context once and
' then refreshes the destination grid. Unloading the page sets cancel, which stops the worker
' between products.
Imports System.ComponentModel
Imports System.Data.Linq.SqlClient
Imports System.Reflection
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions
Imports System.Windows
Imports System.Windows.Media

Partial Public Class TransfertProduits
    ''' <summary>
    ''' Source and Destination are the location pair set by the checked option; they are passed to
    ''' every transfer and decide how the grids are reloaded and how the product window is opened.
    ''' </summary>
    Private Source As Declarations.Location
    Private Destination As Declarations.Location

    ''' <summary>
    ''' regionSource is the region whose client products are transferred and is passed to
    ''' TransfertProduit; regionDestination stays the user's own base region for the life of the
    ''' page.
    ''' </summary>
    Private regionSource As Region
    Private regionDestination As Region
    ''' <summary>
    ''' Late-bound reference to the source grid's selection, set just before the worker starts and
    ''' read by all three worker handlers.
    ''' </summary>
    Dim listeProduits
    ''' <summary>
    ''' Set only on Unload; the worker checks it before each product, and the completion handler
    ''' then skips all UI work.
    ''' </summary>
    Dim cancel As Boolean = False

    Public Sub New()
        InitializeComponent()
        'Application de la culture courante à tous les controles de l'interface
        GestionApplication.TraduireForm(Me)

        ucBandeauButtons.InitValiderTransfertProduit()

        ' Both regions start as the base region, so a regional load before any combo choice reads
        ' the user's own client products.
        regionDestination = RegionModel.GetElementByCode(Declarations.CODE_REGION_BASE)
        regionSource = regionDestination
        cboRegion.Visibility = Visibility.Collapsed
        grdPatience.Visibility = Visibility.Collapsed

        optNationalRegional.Visibility = Visibility.Collapsed
        optRegionalEleveurs.Visibility = Visibility.Visible
        optNationalEleveurs.Visibility = Visibility.Visible
        ' Checking here raises the Checked handlers of optRegionalEleveurs, so the page opens on a
        ' client-to-breeder transfer with both grids already loaded.
        optRegionalEleveurs.IsChecked = True
        optMondialNational.Visibility = Visibility.Collapsed
        optNationalMondial.Visibility = Visibility.Collapsed
        optEleveursRegional.Visibility = Visibility.Collapsed
        optRegionalRegional.Visibility = Visibility.Collapsed
        ' Options only add visibility by role; an administrator also gets both world/national
        ' directions, while a nation manager gets world-to-national only.
        If Declarations.ADMINISTRATEUR Then
            optMondialNational.Visibility = Visibility.Visible
            optNationalMondial.Visibility = Visibility.Visible
        End If
        If Declarations.EST_RESPONSABLE_NATION Then
            optMondialNational.Visibility = Visibility.Visible
        End If
        If Declarations.EST_RESPONSABLE_REGION Then
            optNationalRegional.Visibility = Visibility.Visible
            optEleveursRegional.Visibility = Visibility.Visible

            ' Other regions the base technician is registered for in Param, excluding the base
            ' region, become the possible sources of a client-to-client transfer.
            Dim listeRegions = (From par In Declarations.db.Param
                               Where par.Code_technicien = Declarations.CODE_TECHNICIEN_BASE AndAlso par.Code_region <> Declarations.CODE_REGION_BASE
                               Select par.RegionX).ToList

            If Not IsNothing(listeRegions) AndAlso listeRegions.Count > 0 Then
                optRegionalRegional.Visibility = Visibility.Visible
                cboRegion.ItemsSource = listeRegions
                ' With a single candidate region, it is preselected and locked. The
                ' SelectionChanged this raises does nothing, because cboRegion is still collapsed.
                If listeRegions.Count = 1 Then
                    cboRegion.SelectedIndex = 0
                    cboRegion.IsEnabled = False
                Else
                    cboRegion.IsEnabled = True
                End If
            Else
                optRegionalRegional.Visibility = Visibility.Collapsed
            End If
        End If

    End Sub

    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Navigation is blocked while the progress overlay is shown, that is, while a transfer is
        ' running.
        If grdPatience.Visibility = Visibility.Collapsed Then NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub


    Private Sub OptSourceEleveurs(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optEleveursRegional.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        dgSource.ItemsSource = ChargerListeProduitsEleveurs()
        Source = Declarations.Location.ELEVEUR
        txtProduitSource.Header = TraitementChaines.Traduire("Produits éleveurs")
        cboRegion.Visibility = Visibility.Collapsed
    End Sub

    Private Sub OptSourceMondial(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optMondialNational.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        dgSource.ItemsSource = ChargerListeProduitsMondiaux()
        Source = Declarations.Location.MONDIAL
        txtProduitSource.Header = TraitementChaines.Traduire("Produits mondiaux")
        cboRegion.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Three options share this source handler; the destination side is set by their other
    ''' handlers, e.g. optNationalMondial also runs OptDestinationMondial.
    ''' </summary>
    Private Sub OptSourceNational(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optNationalRegional.Checked, optNationalEleveurs.Checked, optNationalMondial.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        dgSource.ItemsSource = ChargerListeProduitsNationaux()
        Source = Declarations.Location.NATIONAL
        txtProduitSource.Header = TraitementChaines.Traduire("Produits nationaux")
        cboRegion.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' First loads the clients of regionSource, or of the base region when it is Nothing. For a
    ''' client-to-client option, the code below then replaces the list using the combo's current
    ''' choice.
    ''' </summary>
    Private Sub OptSourceRegional(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optRegionalEleveurs.Checked, optRegionalRegional.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If Not IsNothing(regionSource) Then
            dgSource.ItemsSource = ChargerListeProduitsRegionaux(regionSource.Code_region)
        Else
            dgSource.ItemsSource = ChargerListeProduitsRegionaux()
        End If

        Source = Declarations.Location.REGIONAL
        txtProduitSource.Header = TraitementChaines.Traduire("Produits clients")
        ' Only the client-to-client option needs cboRegion; with no region chosen the source grid
        ' is emptied rather than showing the user's own clients.
        If optRegionalRegional.IsChecked Then
            cboRegion.Visibility = Visibility.Visible
            regionSource = cboRegion.SelectedItem
            If IsNothing(regionSource) Then
                dgSource.ItemsSource = Nothing
            Else
                dgSource.ItemsSource = ChargerListeProduitsRegionaux(regionSource.Code_region)
            End If
            ' A disabled combo means exactly one other region, preselected in the constructor, so
            ' the title can name both regions at once.
            If Not cboRegion.IsEnabled Then
                regionSource = cboRegion.SelectedItem
                dgSource.ItemsSource = ChargerListeProduitsRegionaux(regionSource.Code_region)
                txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits d'un autre client vers votre client ")
                txtbTitre.Text = txtbTitre.Text & " (" & regionSource.Nom & " ---> " & regionDestination.Nom & ")"
                dgSource.ItemsSource = ChargerListeProduitsRegionaux(regionSource.Code_region)
            End If

        End If
    End Sub

    Private Sub OptDestinationEleveurs(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optRegionalEleveurs.Checked, optNationalEleveurs.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Resets regionSource to the user's own region, so a region picked earlier in cboRegion is
        ' not what WorkerDoWork passes for transfers toward breeder products.
        regionSource = regionDestination
        dgDestination.ItemsSource = ChargerListeProduitsEleveurs()
        Destination = Declarations.Location.ELEVEUR
        txtProduitDestination.Header = TraitementChaines.Traduire("Produits éleveurs")
        cboRegion.Visibility = Visibility.Collapsed
    End Sub

    Private Sub OptDestinationMondial(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optNationalMondial.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        dgDestination.ItemsSource = ChargerListeProduitsMondiaux()
        Destination = Declarations.Location.MONDIAL
        txtProduitDestination.Header = TraitementChaines.Traduire("Produits mondiaux")
        cboRegion.Visibility = Visibility.Collapsed
    End Sub
    
    Private Sub OptDestinationNational(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optMondialNational.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        dgDestination.ItemsSource = ChargerListeProduitsNationaux()
        Destination = Declarations.Location.NATIONAL
        txtProduitDestination.Header = TraitementChaines.Traduire("Produits nationaux")
        cboRegion.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The destination of every client-side transfer is the user's own region, so the parameterless
    ''' loader is used; cboRegion is left visible here because optRegionalRegional needs it.
    ''' </summary>
    Private Sub OptDestinationRegional(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optNationalRegional.Checked, optEleveursRegional.Checked, optRegionalRegional.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        dgDestination.ItemsSource = ChargerListeProduitsRegionaux()
        Destination = Declarations.Location.REGIONAL
        txtProduitDestination.Header = TraitementChaines.Traduire("Produits clients")
    End Sub

    ''' <summary>
    ''' Breeder products are those owned by the base technician in the base region, excluding
    ''' obsolete and locally deleted rows, sorted by name; ToList makes a snapshot, so the grid only
    ''' changes when it is reloaded.
    ''' </summary>
    Function ChargerListeProduitsEleveurs() As List(Of Produit)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Return (From prod In Declarations.db.Produit
                Where ((prod.Code_user = Declarations.CODE_TECHNICIEN_BASE AndAlso prod.Code_region_user = Declarations.CODE_REGION_BASE) AndAlso Not prod.Obsolete) AndAlso prod.Statut <> Declarations.STATUT_LOCAL_SUPPRIME
                Select prod
                ).OrderBy(Function(prod) prod.Nom).ToList
    End Function

    ''' <summary>
    ''' Client products of the base region that are not obsolete, sorted by name; used for the
    ''' destination side and as the default source.
    ''' </summary>
    Function ChargerListeProduitsRegionaux() As List(Of ProduitRegional)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Return (From prod In Declarations.db.ProduitRegional
                Where (prod.Code_region = Declarations.CODE_REGION_BASE AndAlso Not prod.Obsolete)
                Select prod
                ).OrderBy(Function(prod) prod.Nom).ToList
    End Function

    ''' <summary>
    ''' Same filter as above, but for any region code; used when the source is another client chosen
    ''' in cboRegion.
    ''' </summary>
    Function ChargerListeProduitsRegionaux(ByVal codeRegion As Integer) As List(Of ProduitRegional)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Return (From prod In Declarations.db.ProduitRegional
                Where (prod.Code_region = codeRegion AndAlso Not prod.Obsolete)
                Select prod
                ).OrderBy(Function(prod) prod.Nom).ToList
    End Function

    ''' <summary>
    ''' National products of the base country that are not obsolete, sorted by name.
    ''' </summary>
    Function ChargerListeProduitsNationaux() As List(Of ProduitNational)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Return (From prod In Declarations.db.ProduitNational
                Where (prod.Code_pays = Declarations.CODE_PAYS_BASE AndAlso Not prod.Obsolete)
                Select prod
                ).OrderBy(Function(prod) prod.Nom).ToList
    End Function

    ''' <summary>
    ''' World products have no country or region filter; only obsolete rows are excluded.
    ''' </summary>
    Function ChargerListeProduitsMondiaux() As List(Of ProduitMondial)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Return (From prod In Declarations.db.ProduitMondial
                Where (Not prod.Obsolete)
                Select prod
                ).OrderBy(Function(prod) prod.Nom).ToList
    End Function

#Region "Gestion OptChoix"

    ''' <summary>
    ''' Runs alongside the source and destination handlers for every option and only sets the title;
    ''' the client-to-client branch also reloads or clears the source grid from the combo.
    ''' </summary>
    Private Sub OptChoixChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optNationalRegional.Checked, optRegionalEleveurs.Checked, optEleveursRegional.Checked, optNationalEleveurs.Checked, optMondialNational.Checked, optNationalMondial.Checked, optRegionalRegional.Checked
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        ' The title shows "source ---> destination" region names, or a translated "to be
        ' determined" text while no region is selected.
        If sender.Equals(optRegionalRegional) Then
            regionSource = cboRegion.SelectedItem
            If Not IsNothing(regionSource) Then
                txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits d'un autre client vers votre client ")
                txtbTitre.Text = txtbTitre.Text & " (" & regionSource.Nom & " ---> " & regionDestination.Nom & ")"
                dgSource.ItemsSource = ChargerListeProduitsRegionaux(regionSource.Code_region)
            Else
                txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits d'un autre client vers votre client ")
                txtbTitre.Text = txtbTitre.Text & TraitementChaines.Traduire(" (à déterminer)")
                dgSource.ItemsSource = Nothing
            End If
        End If
        If sender.Equals(optNationalRegional) Then
            txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits nationaux vers les produits clients")
        End If
        If sender.Equals(optRegionalEleveurs) Then
            txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits clients vers les produits éleveurs")
        End If
        If sender.Equals(optNationalEleveurs) Then
            txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits nationaux vers les produits éleveurs")
        End If
        If sender.Equals(optMondialNational) Then
            txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits mondiaux vers les produits nationaux")
        End If
        If sender.Equals(optNationalMondial) Then
            txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits nationaux vers les produits mondiaux")
        End If
        If sender.Equals(optEleveursRegional) Then
            txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits éleveurs vers les produits clients")
        End If
    End Sub

#End Region

#Region "Transfert vers la droite"

    ''' <summary>
    ''' Bound to the toolbar's Next button; it transfers the selected source rows toward the
    ''' destination grid.
    ''' </summary>
    Private Sub BtnDownClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSuivantClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If dgSource.SelectedItems.Count = 0 Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Sélectionnez d'abord des produits origine !"))
        Else

            Dim worker As BackgroundWorker

            grdPatience.Visibility = Visibility.Visible
            lblProgress.Text = ""
            lblTable.Text = ""
            pbMAJ.Value = 0

            With pbMAJ
                .Minimum = 0
                ' The bar counts products rather than percent: with 5 rows selected, Maximum is 5
                ' and each finished product moves it by one.
                .Maximum = dgSource.SelectedItems.Count
                .Value = 0
            End With

            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf WorkerDoWork
            AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted
            ' The selection is captured in a field because the worker's DoWork handler receives no
            ' argument.
            listeProduits = dgSource.SelectedItems
            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Runs on a background thread; every transfer goes through the shared Declarations.db context
    ''' and is submitted once at the end.
    ''' </summary>
    Private Sub WorkerDoWork(sender As Object, e As DoWorkEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim i As Integer = 0

        ' Called on the worker thread before any Traduire call in the loop builds progress text.
        GestionApplication.ChangerCultureInfo()

        ' Progress 0 resets the bar and label before the first product.
        sender.ReportProgress(0)

        If Not IsNothing(listeProduits) Then

            For Each produit In listeProduits

                ' Rows of any other type are skipped without advancing i, so i counts only
                ' transferred products.
                If TypeOf produit Is Produit Or TypeOf produit Is ProduitRegional Or TypeOf produit Is ProduitNational Or TypeOf produit Is ProduitMondial Then
                    ' When the page has been unloaded, the context is dropped and the method
                    ' leaves before SubmitChanges, so nothing queued in this run is submitted
                    ' here.
                    If cancel Then
                        e.Cancel = True
                        Declarations.db = Nothing
                        Exit Sub
                    End If
                    TransfertProduitModule.TransfertProduit(produit, regionSource, Source, Destination)
                    ' The ProgressPercentage argument carries the running count: after the third
                    ' of 5 products it is 3, matching the bar's Maximum of 5.
                    sender.ReportProgress(i + 1, TraitementChaines.Traduire("Transfert ") & produit.Nom)
                    i += 1
                End If
            Next
            ' A single submit covers all products of this run; a failure here reaches
            ' RunWorkerCompleted as e.Error.
            Declarations.db.SubmitChanges()
        End If


    End Sub

    ''' <summary>
    ''' Runs on the UI thread; the label shows done/total, e.g. "2/4" after the second of four
    ''' products.
    ''' </summary>
    Private Sub WorkerProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        pbMAJ.Value = e.ProgressPercentage

        If Not IsNothing(listeProduits) Then
            lblProgress.Text = pbMAJ.Value & "/" & listeProduits.Count

            If Not IsNothing(e.UserState) Then
                lblTable.Text = e.UserState.ToString
            End If
        End If
    End Sub

    ''' <summary>
    ''' The overlay is always hidden first, so closing works again even after an error.
    ''' </summary>
    Private Sub WorkerRunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        grdPatience.Visibility = Visibility.Collapsed

        ' After an unload, db was set to Nothing by the worker, so the grid reload below must not
        ' run.
        If cancel Then Exit Sub

        If Not IsNothing(e.Error) Then
            Logger.ErrorMessage(e.Error, MethodBase.GetCurrentMethod())
        ElseIf Not IsNothing(listeProduits) AndAlso listeProduits.Count > 0 Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Transfert effectué"))
        End If

        ' The destination grid is reloaded even after an error, so it shows what the database now
        ' holds; the source grid is left as is.
        Select Case Destination
            Case Declarations.Location.ELEVEUR
                dgDestination.ItemsSource = ChargerListeProduitsEleveurs()
            Case Declarations.Location.REGIONAL
                dgDestination.ItemsSource = ChargerListeProduitsRegionaux()
            Case Declarations.Location.NATIONAL
                dgDestination.ItemsSource = ChargerListeProduitsNationaux()
            Case Declarations.Location.MONDIAL
                dgDestination.ItemsSource = ChargerListeProduitsMondiaux()
        End Select

    End Sub

    ''' <summary>
    ''' Opens the selected source product in a modal editor, but only when the click landed in a
    ''' cell.
    ''' </summary>
    Private Sub DgSourceMouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgSource.MouseDoubleClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim _source As DependencyObject
        If IsNothing(dgSource.SelectedItem) Then
            Exit Sub
        End If

        ' A ContentPresenter parent means the click hit cell content, so header and scrollbar
        ' double-clicks are ignored.
        _source = VisualTreeHelper.GetParent(e.OriginalSource)

        If TypeOf (_source) Is System.Windows.Controls.ContentPresenter Then

            Dim prod = dgSource.SelectedItem
            If IsNothing(prod) Then Exit Sub

            Dim WindowProduit As New Param_Produit

            ' Client products carry their own Code_region, which the editor receives; other levels
            ' pass 0. Only this source-side client case passes False as the third argument.
            If Source = Declarations.Location.REGIONAL Then
                WindowProduit.SetProduit(Source, prod.Code_region, False)
            Else
                WindowProduit.SetProduit(Source, 0, True)
            End If

            'Appels les événements, d'ajout ou modification d'un produit
            WindowProduit.Init(Me, prod)

            ' The editor is hosted in a WindowVide owned by the main window, and ShowDialog blocks
            ' until it closes.
            Dim WindowVide As New WindowVide
            WindowVide.Owner = Declarations.MyMainWindow
            WindowVide.Content = WindowProduit
            WindowVide.ShowDialog()

        End If
    End Sub

    ''' <summary>
    ''' Same cell-only double-click rule as the source grid, but opening the destination product;
    ''' the third SetProduit argument is always True here.
    ''' </summary>
    Private Sub DgDestinationMouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgDestination.MouseDoubleClick
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        Dim _source As DependencyObject
        If IsNothing(dgDestination.SelectedItem) Then
            Exit Sub
        End If

        _source = VisualTreeHelper.GetParent(e.OriginalSource)

        If TypeOf (_source) Is System.Windows.Controls.ContentPresenter Then

            Dim prod = dgDestination.SelectedItem
            If IsNothing(prod) Then Exit Sub

            Dim WindowProduit As New Param_Produit
            If Destination = Declarations.Location.REGIONAL Then
                WindowProduit.SetProduit(Destination, prod.Code_region, True)
            Else
                WindowProduit.SetProduit(Destination, 0, True)
            End If

            'Appels les événements, d'ajout ou modification d'un produit
            WindowProduit.Init(Me, prod)

            Dim WindowVide As New WindowVide
            WindowVide.Owner = Declarations.MyMainWindow
            WindowVide.Content = WindowProduit
            WindowVide.ShowDialog()

        End If
    End Sub

    ''' <summary>
    ''' Reacts only while the combo is visible, i.e. for the client-to-client option; changes made
    ''' while it is collapsed, such as in the constructor, are ignored.
    ''' </summary>
    Private Sub CboRegionSelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboRegion.SelectionChanged
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If cboRegion.Visibility = Visibility.Visible Then
            regionSource = cboRegion.SelectedItem
            If Not IsNothing(regionSource) Then
                txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits d'un autre client vers votre client ")
                txtbTitre.Text = txtbTitre.Text & " (" & regionSource.Nom & " ---> " & regionDestination.Nom & ")"
                dgSource.ItemsSource = ChargerListeProduitsRegionaux(regionSource.Code_region)
            Else
                txtbTitre.Text = TraitementChaines.Traduire("Transferts des produits d'un autre client vers votre client ")
                txtbTitre.Text = txtbTitre.Text & TraitementChaines.Traduire(" (à déterminer)")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unload only raises the flag; a running worker stops before its next product, not
    ''' mid-transfer.
    ''' </summary>
    Private Sub TransfertProduitsUnloaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        cancel = True
    End Sub

#End Region

End Class
