' Imports formula rows from an exchange file into a page, matches each formula to a national or
' regional product by formulation code, and lets the user write the formula's nutrient values into
' that product's stored nutrient rows. The file-taking constructors pick the export type and call
' Initialisation, which imports the file, fills source and destination values and loads the
' product grid. Selecting a formula fills the detail grid. Drag-and-drop or the transfer button
' reassigns formulation codes, and the transfer then inserts, updates or deletes nutrient rows via
' db. chkProduitsNationaux decides national versus regional data throughout, and each formula's Ok
' flag decides what is transferred.
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.IO

Namespace Libra.View
Partial Class FormulesLIBRA
    Inherits Page

    ''' <summary>
    ''' Product row from dgProduits that the last drop landed on. DgProduitsDrop sets it while
    ''' DoDragDrop is still running, and DgFormulesMouseMove checks it once that call returns. It is
    ''' typed Object because it holds either a national or a regional product, depending on
    ''' chkProduitsNationaux.
    ''' </summary>
    Private _targetItem As Object
    ''' <summary>
    ''' Formula being dragged. DgFormulesMouseMove captures it before DoDragDrop so that
    ''' DgProduitsDrop knows which formula's code and nutrients to apply to the target product. It
    ''' keeps its last value after a drag ends.
    ''' </summary>
    Private _selectedItem As TableauLibra
    ''' <summary>
    ''' Position where the left button went down on a formula row, or Nothing.
    ''' </summary>
    Private _pointDepartGlisser As Point? = Nothing
    ''' <summary>
    ''' Path of the imported file. Initialisation reads it through LibraController.
    ''' BtnTransfertClick deletes it or rewrites it with only the pending lines, and
    ''' BtnSupprimerClick deletes it.
    ''' </summary>
    Private _nomFichier As String

    ''' <summary>
    ''' Chooses how Fermer leaves the page: True closes the parent window, False navigates to the
    ''' empty page. The field starts True, so the parameterless constructor keeps the closing
    ''' behaviour.
    ''' </summary>
    Private _nouveauFenetre As Boolean = True

    ''' <summary>
    ''' Holds the export type chosen by the constructors and supplies the page header and the
    ''' confirmation messages. BtnTransfertClick also tests its type before touching the file.
    ''' </summary>
    Private _exportController As ExportController = New ExportController

    ''' <summary>
    ''' Constructeur du form
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Cet appel est requis par le concepteur.
        Me.InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub

    ''' <summary>
    ''' Constructeur appelé pour la récupération des produits issus de DOSPF
    ''' </summary>
    ''' <param name="nomFichier">Fichier contenant les produits à récupérer de DOSPF</param>
    ''' <param name="dospf">Indique une récupération depuis DOSPF</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal nomFichier As String, ByVal dospf As Boolean)
        ' Cet appel est requis par le concepteur.
        Me.InitializeComponent()
        ' Stored before Initialisation, which imports this path.
        _nomFichier = nomFichier
        ' This constructor fixes the export type without consulting the base region's exchange
        ' type.
        _exportController.TypeExport = TypeExport.Dospf
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ucBandeauButtons.InitFermer()
        ' The delete button is shown so the user can discard the whole file through
        ' BtnSupprimerClick.
        ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Visible
        GestionTraduction.TraduireForm(Me)
        Me.Title = UsersManager.GetEnteteApplication
        ' Initialisation runs last because it needs the export type for the header text and the
        ' translated controls, and it reads _nomFichier.
        Initialisation()
        ' Marks the page as opened in its own window, so Fermer closes that window.
        _nouveauFenetre = True
    End Sub

    ''' <summary>
    ''' Constructeur appelé pour la récupération des produits issus d'GALDEREX
    ''' </summary>
    ''' <param name="nomFichier">Fichier contenant les produits à récupérer d'GALDEREX</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal nomFichier As String)
        ' Cet appel est requis par le concepteur.
        Me.InitializeComponent()
        _nomFichier = nomFichier

        ' Code_type_echange 2 on the base region selects Galderex; any other value selects Dospf.
        If RegionRepository.GetElementByCode(CODE_REGION_BASE).Code_type_echange = 2 Then
            _exportController.TypeExport = TypeExport.Galderex
        Else
            _exportController.TypeExport = TypeExport.Dospf
        End If

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ucBandeauButtons.InitFermer()
        ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Visible
        GestionTraduction.TraduireForm(Me)
        Me.Title = UsersManager.GetEnteteApplication
        ' Same order as the other constructor: export type first, then translation and title, then
        ' Initialisation.
        Initialisation()
        ' Marks the page as hosted in navigation, so Fermer navigates to the empty page instead of
        ' closing a window.
        _nouveauFenetre = False
    End Sub

    ''' <summary>
    ''' Procédure gérant le remplissage de la grille des formules LIBRA
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Initialisation()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The wait cursor is reset to the arrow at the end of this method, once all matching is
        ' done.
        System.Windows.Input.Mouse.OverrideCursor = Input.Cursors.Wait
        txtbTitre.Text = _exportController.RenvioeEntetePage

        ' National managers are always offered the national-products checkbox. Developers get it
        ' only when the export type is not InGraind. Otherwise it is collapsed, and
        ' ChargerListeProduits, MetAJourCouleursProd and the transfer, which also test this
        ' visibility, fall back to regional data.
        If EST_RESPONSABLE_NATION = True Or (DEVELOPPEUR = True And _exportController.TypeExport <> TypeExport.InGraind) Then
            chkProduitsNationaux.Visibility = Windows.Visibility.Visible
        Else
            chkProduitsNationaux.Visibility = Windows.Visibility.Collapsed
        End If

        ' Imports the file into one TableauLibra per formula. This list instance becomes the grid
        ' source and is the object that every later handler mutates.
        Dim listeFormules As List(Of TableauLibra) = New LansaTro.Libra.Model.LibraController(_nomFichier).ImporterFichier

        dgFormules.ItemsSource = listeFormules

        ' Both lists are loaded once here so the per-formula lookups below run in memory rather
        ' than querying db for each formula. Only rows of the base country (national) or base
        ' region (regional) are kept.
        Dim listeProduits As IList
        Dim listeNutriments As IList
        ' This test reads IsChecked alone; the visibility set above is not consulted here.
        If chkProduitsNationaux.IsChecked = True Then ' Produits Nationaux
            listeProduits = ProduitNationalRepository.GetListeElementsSaufEvremex(-1)
            listeNutriments = (From source In db.NutrimentProduitNational Where source.Code_pays = CODE_PAYS_BASE Select source).ToList
        Else ' Produits Regionaux
            listeProduits = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
            listeNutriments = (From source In db.NutrimentProduitRegional Where source.Code_region = CODE_REGION_BASE Select source).ToList
        End If

        ' For each formula, the first product carrying the same formulation code is its match.
        ' With no match, the formula's nutrients are left untouched.
        For Each rowFormule As TableauLibra In listeFormules
            Dim code_formulation As String = rowFormule.Code_formulation
            Dim produit As Object
            Dim listeProduitNutrimentSource As IList = Nothing

            If chkProduitsNationaux.IsChecked = True Then ' Produits Nationaux
                ' FirstOrDefault means that if several products of the base country share the
                ' code, the first one in list order wins.
                produit = (From source In listeProduits Where source.Code_formulation = code_formulation And source.Code_pays = CODE_PAYS_BASE Select source).FirstOrDefault

                If Not IsNothing(produit) Then
                    ' Narrows the preloaded nutrient rows to those of the matched product, keyed
                    ' on product code plus country.
                    listeProduitNutrimentSource = (From source In listeNutriments Where source.Code_produit_national = CType(produit, ProduitNational).Code_produit_national And source.Code_pays = CType(produit, ProduitNational).Code_pays).ToList
                End If

            Else ' Produits Regionaux
                ' Regional counterpart of the national lookup above: the first product of the base
                ' region with the same code wins.
                produit = (From source In listeProduits Where source.Code_formulation = code_formulation And source.Code_region = CODE_REGION_BASE Select source).FirstOrDefault

                If Not IsNothing(produit) Then
                    ' Narrows the preloaded regional nutrient rows to the matched product, keyed
                    ' on product code plus region.
                    listeProduitNutrimentSource = (From source In listeNutriments Where source.Code_produit_regional = CType(produit, ProduitRegional).Code_produit_regional And source.Code_region = CType(produit, ProduitRegional).Code_region).ToList
                End If

            End If

            If Not IsNothing(produit) Then
                ' Each formula nutrient gets ValeurSource equal to its own imported Valeur, and
                ' ValeurDestination equal to the product's stored value for the same nutrient
                ' code. These give the two comparison columns of the detail grid.
                For Each rowNutriment As Nutriment In rowFormule.ListeNutriments
                    Dim code_nutriment As Integer = rowNutriment.Code_nutriment

                    rowNutriment.ValeurSource = rowNutriment.Valeur

                    ' Recherche valeur destination
                    If Not IsNothing(listeProduitNutrimentSource) Then
                        ' SingleOrDefault expects at most one stored row per nutrient code for the
                        ' product and throws if there are more. When none matches,
                        ' ValeurDestination keeps whatever it held.
                        Dim existingRow = (From source In listeProduitNutrimentSource Where source.Code_nutriment = code_nutriment Select source).SingleOrDefault
                        If Not IsNothing(existingRow) Then
                            rowNutriment.ValeurDestination = existingRow.Valeur
                        End If
                    End If

                Next
            End If
        Next

        ' The product grid and the formula colours are loaded after the values. The detail panel
        ' starts hidden, and the transfer button stays hidden until a formula is ticked.
        ChargerListeProduits()
        MetAJourCouleursProd()
        grdDetails.Visibility = Windows.Visibility.Collapsed
        txtChoisir.Visibility = Windows.Visibility.Visible
        btnTransfert.Visibility = Windows.Visibility.Collapsed
        System.Windows.Input.Mouse.OverrideCursor = Input.Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Evènement associé au click sur la checkbox d'une ligne de la grille des formulations
    ''' </summary>
    ''' <param name="sender">Checkbox</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ClickChkProduit(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' sender is late-bound and expected to be the row's CheckBox. The new state is applied to
        ' the grid's SelectedItem, not to the clicked row's data, so the clicked row must already
        ' be the selected one.
        Dim isChecked As Boolean = CBool(sender.IsChecked)

        If Not IsNothing(dgFormules.SelectedItem) Then
            If isChecked = True Then
                dgFormules.SelectedItem.Ok = True
            Else
                dgFormules.SelectedItem.Ok = False
            End If
        End If

        ' The transfer button is visible exactly when at least one formula has Ok set; the scan
        ' stops at the first one found.
        btnTransfert.Visibility = Windows.Visibility.Collapsed
        For Each row In dgFormules.ItemsSource
            If CBool(row.Ok) = True Then
                btnTransfert.Visibility = Windows.Visibility.Visible
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Evènement associé au click sur le checkbox de la  ligne d'entete
    ''' </summary>
    ''' <param name="sender">Checkbox</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ClickCheckedAll(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' CType expects the grid to be bound to a List(Of TableauLibra), as set by Initialisation
        ' and BtnTransfertClick. A Nothing source skips the whole method.
        Dim listeProduit As List(Of TableauLibra) = CType(dgFormules.ItemsSource, List(Of TableauLibra))

        Dim isChecked As Boolean = CBool(sender.IsChecked)

        If Not IsNothing(listeProduit) Then
            For Each row In listeProduit
                ' Rows with IsEnabled False keep their Ok state, so a header click only toggles
                ' selectable formulas.
                If row.IsEnabled = True Then
                    row.Ok = isChecked
                End If
            Next

            ' Clearing then resetting ItemsSource forces the grid to rebuild its rows from the
            ' changed Ok values.
            dgFormules.ItemsSource = Nothing
            dgFormules.ItemsSource = listeProduit

            ' Same visibility rule as in ClickChkProduit, recomputed after the bulk change.
            btnTransfert.Visibility = Windows.Visibility.Collapsed
            For Each row In dgFormules.ItemsSource
                If CBool(row.Ok) = True Then
                    btnTransfert.Visibility = Windows.Visibility.Visible
                    Exit For
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Evènement associé au clique appuyé puis bougé de la grille
    ''' </summary>
    ''' <param name="sender">grille des formules</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgFormulesPreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgFormules.PreviewMouseLeftButtonDown
        ' A press is a drag candidate only if it lands inside a DataGridRow. Presses on headers or
        ' empty space clear the start point, so MouseMove cannot start a drag from them.
        If FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, UIElement)) Is Nothing Then
            _pointDepartGlisser = Nothing
        Else
            _pointDepartGlisser = e.GetPosition(dgFormules)
        End If
    End Sub

    Private Sub DgFormulesMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles dgFormules.MouseMove
        ' A drag starts only when the left button went down on a formula row and the mouse has
        ' moved beyond the system minimum drag distance.
        If e.LeftButton = Input.MouseButtonState.Pressed AndAlso _pointDepartGlisser.HasValue Then
            'Only once the mouse button is down and has moved do you begin a drag.

            Dim currentPosition As Point = e.GetPosition(dgFormules)
            ' Example: if both minimum drag distances were 4 and the mouse has moved 3 across and
            ' 2 down, both tests are under the threshold and the method waits for more movement. A
            ' move of 5 on either axis starts the drag.
            If Math.Abs(currentPosition.X - _pointDepartGlisser.Value.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(currentPosition.Y - _pointDepartGlisser.Value.Y) < SystemParameters.MinimumVerticalDragDistance Then
                Exit Sub
            End If
            ' Cleared first so one press produces one drag: later moves with the button still down
            ' find no start point.
            _pointDepartGlisser = Nothing
            ' The dragged formula is taken from the grid's SelectedItem, not from the recorded
            ' start point.
            Dim selectedRow As Object = dgFormules.SelectedItem
            _selectedItem = CType(selectedRow, TableauLibra)
            If Not (selectedRow Is Nothing) Then

                ' The row container is the drag source. If the row has no generated container,
                ' ContainerFromItem returns Nothing and no drag starts.
                Dim selectedItem As DataGridRow = DirectCast(dgFormules.ItemContainerGenerator.ContainerFromItem(selectedRow), DataGridRow)
                If selectedItem IsNot Nothing Then
                    Dim dragData As Object = selectedRow
                    ' DoDragDrop blocks until the drop finishes. DgProduitsDrop runs during this
                    ' call and does all the work, so the result here only drives the follow-up
                    ' below.
                    Dim finalDropEffect As DragDropEffects = DragDrop.DoDragDrop(selectedItem, dragData, DragDropEffects.Copy)
                    ' Clears the hand cursor forced by DragSourceGiveFeedback during the drag.
                    Input.Mouse.OverrideCursor = Nothing
                    If finalDropEffect = DragDropEffects.Copy Then
                        If Not _targetItem Is Nothing Then
                            'A Move has been initiated
                            _selectedItem = CType(selectedRow, TableauLibra)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Evènement associé à la vérification coté grille des produits caltalin
    ''' </summary>
    ''' <param name="sender">Grille des produits Caltalin</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgProduitsCaltalinCheckDropTarget(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles dgProduits.DragEnter, dgProduits.DragLeave, dgProduits.DragOver
        ' Over dgProduits, a drag is refused except above a product row. Over a row, the effect
        ' offered by the source is left as is, and marking the event handled keeps the grid from
        ' processing it further.
        If (FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, UIElement)) Is Nothing) Then
            e.Effects = DragDropEffects.None
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Evènement associé à la vérification coté grille des produits "non caltalin"
    ''' </summary>
    ''' <param name="sender">Grille des produits Caltalin non concernés</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgNonProduitsCaltalinCheckDropTarget(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles dgDetails.DragEnter, dgDetails.DragLeave, dgDetails.DragOver
        ' The nutrient detail grid never accepts a drop, whatever part of it the cursor is over.
        e.Effects = DragDropEffects.None
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Evènement associé au drag & drop de la grille des formules sur la grille des produits
    ''' </summary>
    ''' <param name="sender">Grille des produits</param>
    ''' <param name="e">argument de fonction</param>
    ''' <remarks></remarks>
    Private Sub DragSourceGiveFeedback(ByVal sender As Object, ByVal e As System.Windows.GiveFeedbackEventArgs) Handles dgFormules.GiveFeedback
        ' With a Copy effect the default cursors are turned off and the hand cursor is forced. The
        ' override is cleared once DoDragDrop returns.
        e.UseDefaultCursors = Not (e.Effects = DragDropEffects.Copy)
        ' The hand cursor is forced on every feedback event, so it shows during the whole drag.
        ' DgFormulesMouseMove clears the override once DoDragDrop returns, and DgProduitsDrop
        ' resets it to the arrow on a row drop.
        Input.Mouse.OverrideCursor = Input.Cursors.Hand
    End Sub

    ''' <summary>
    ''' Evènement associé au drop de la grille des formules sur la grille des produits
    ''' </summary>
    ''' <param name="sender">Grille des produits</param>
    ''' <param name="e">argument de fonction</param>
    ''' <remarks></remarks>
    Private Sub DgProduitsDrop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles dgProduits.Drop

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' The drop defaults to no effect; Copy is granted only once a target row is found below.
        e.Effects = DragDropEffects.None
        e.Handled = True

        ' Verify that this is a valid drop and then do your dropping stuff
        Dim target As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, UIElement))
        If Not (target Is Nothing) Then
            Input.Mouse.OverrideCursor = Input.Cursors.Arrow
            ' The row's DataContext is the product bound to it, national or regional depending on
            ' how ChargerListeProduits filled the grid.
            _targetItem = target.DataContext

            e.Effects = DragDropEffects.Copy

            If Not IsNothing(_selectedItem) Then
                If Not IsNothing(_targetItem) Then

                    Dim continuer As Boolean = False
                    ' A product that already has a formulation code needs a confirmation naming
                    ' the product before that code is replaced. A product without one is
                    ' reassigned directly.
                    If Not IsNothing(_targetItem.Code_formulation) Then
                        If FunctionsApplication.MsgBox(_targetItem.Nom & " : " & GestionTraduction.Traduire("Confirmez-vous le changement de code formulation de ce produit ?", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
                            continuer = True
                        End If
                    Else
                        continuer = True
                    End If

                    If continuer = True Then

                        '' MAJ Statut de l'ancienne formulation
                        For Each row In dgProduits.ItemsSource
                            If row.Code_formulation = _selectedItem.Code_formulation Then
                                row.Code_formulation = Nothing
                                row.Statut = CByte(2)
                            End If
                        Next

                        ' The target takes the formula's code with Statut 2. SubmitChanges then
                        ' persists the freed products and the target in one call.
                        _targetItem.Code_formulation = _selectedItem.Code_formulation
                        _targetItem.Statut = CByte(2)

                        db.SubmitChanges()

                        Dim listeProduitNutrimentSource As IList = Nothing

                        ' Recherche cellule correspondante dans la grille des nutriments
                        Dim listeNutriments As IList

                        ' Nutrient rows are reloaded after SubmitChanges so the target's stored
                        ' values can be read for the destination column.
                        If chkProduitsNationaux.IsChecked = True Then ' Produits Nationaux
                            listeNutriments = (From source In db.NutrimentProduitNational Where source.Code_pays = CODE_PAYS_BASE Select source).ToList
                        Else
                            listeNutriments = (From source In db.NutrimentProduitRegional Where source.Code_region = CODE_REGION_BASE Select source).ToList
                        End If


                        If chkProduitsNationaux.IsChecked = True Then ' Produits Nationaux
                            If Not IsNothing(_targetItem) Then
                                ' The cast must match the checkbox: a national product when
                                ' checked, a regional one otherwise. CType throws if the bound
                                ' product is of the other kind.
                                listeProduitNutrimentSource = (From source In listeNutriments Where source.Code_produit_national = CType(_targetItem, ProduitNational).Code_produit_national And source.Code_pays = CType(_targetItem, ProduitNational).Code_pays).ToList
                            End If
                        Else
                            If Not IsNothing(_targetItem) Then
                                listeProduitNutrimentSource = (From source In listeNutriments Where source.Code_produit_regional = CType(_targetItem, ProduitRegional).Code_produit_regional And source.Code_region = CType(_targetItem, ProduitRegional).Code_region).ToList
                            End If
                        End If

                        If Not IsNothing(_targetItem) Then
                            ' Same refill as in Initialisation, applied only to the dragged
                            ' formula and now measured against the target product.
                            For Each rowNutriment As Nutriment In _selectedItem.ListeNutriments
                                Dim code_nutriment As Integer = rowNutriment.Code_nutriment

                                rowNutriment.ValeurSource = rowNutriment.Valeur

                                ' Recherche valeur destination
                                If Not IsNothing(listeProduitNutrimentSource) Then
                                    Dim existingRow = (From source In listeProduitNutrimentSource Where source.Code_nutriment = code_nutriment Select source).SingleOrDefault
                                    If Not IsNothing(existingRow) Then
                                        rowNutriment.ValeurDestination = existingRow.Valeur
                                    End If
                                End If

                            Next
                        End If

                        ' Couleur 1 marks the dragged formula as matched. MetAJourCouleursProd
                        ' then recomputes every formula's colour against the reloaded products.
                        _selectedItem.Couleur = 1
                        'MAJ grille formules
                        ChargerListeProduits()
                        MetAJourCouleursProd()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Evènement associé au drop sur la grille caltalin avec l'item ciblé
    ''' </summary>
    ''' <param name="element"></param>
    ''' <returns>Le Datagrid ciblé</returns>
    ''' <remarks></remarks>
    Private Shared Function FindVisualParent(Of T As UIElement)(ByVal element As UIElement) As T
        ' Walks up the visual tree starting with the element itself and returns the first element
        ' of type T. It returns Nothing for a Nothing start, on reaching the root, or when a
        ' parent is not a UIElement, because TryCast then yields Nothing.
        While Not (element Is Nothing)
            Dim correctlyTyped As T = TryCast(element, T)

            If Not correctlyTyped Is Nothing Then
                Return correctlyTyped
            End If

            element = TryCast(VisualTreeHelper.GetParent(element), UIElement)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Evènement associé au clique sur la grille des formulations
    ''' </summary>
    ''' <param name="sender">Grille des formulations</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgFormulesSelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs) Handles dgFormules.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            ' The values of the formula being left were converted in place to the MS basis.
            ' RetablirValeursBrutes puts them back before the newly selected formula is converted,
            ' so a formula is converted only while it is shown.
            If chkMS.IsChecked = True Then
                For Each ancien In e.RemovedItems
                    If TypeOf ancien Is TableauLibra Then RetablirValeursBrutes(CType(ancien, TableauLibra))
                Next
            End If
            ' Pending edits in all three grids are committed before ItemsSource is replaced,
            ' because WPF refuses to refresh a view during an open edit or add transaction.
            RefreshingDataGrid()

            If Not IsNothing(dgFormules.SelectedItem) Then
                grdDetails.Visibility = Windows.Visibility.Visible
                Dim Selecteditem As TableauLibra = CType(dgFormules.SelectedItem, TableauLibra)

                Try
                    ' The detail grid gets a new list sorted by Ordre_affichage, but the Nutriment
                    ' objects are the formula's own. Edits and MS conversions therefore change the
                    ' formula itself.
                    dgDetails.ItemsSource = (From x In Selecteditem.ListeNutriments Order By x.Ordre_affichage).ToList
                Catch ex As Exception
                    ' If assigning the source throws, pending edits are committed once more and
                    ' the assignment is retried. A second failure reaches the outer Catch.
                    RefreshingDataGrid()
                    dgDetails.ItemsSource = (From x In Selecteditem.ListeNutriments Order By x.Ordre_affichage).ToList
                End Try

                ' Rechercher des produits dans la grille produit
                txtChoisir.Visibility = Windows.Visibility.Collapsed
                If chkMS.IsChecked = True Then
                    Dim listeNutriment As List(Of Nutriment) = CType(dgDetails.ItemsSource, List(Of Nutriment))
                    If Not IsNothing(listeNutriment) Then
                        ' The row with Code_nutriment 1 is the MS reference, and every other row
                        ' is divided by it, each column using the MS value from the same column.
                        ' Example: MS Valeur 88 and protein Valeur 17.6 give 17.6 / 88 * 100 = 20.
                        Dim MS As Object = (From nut In dgDetails.ItemsSource Where nut.Code_nutriment = 1).SingleOrDefault
                        If Not IsNothing(MS) Then
                            For Each rowNutriment As Nutriment In listeNutriment
                                If rowNutriment.Code_nutriment <> 1 Then ' Pour ne pas mutiplier la MS par elle-même
                                    If Not IsNothing(rowNutriment.Valeur) Then
                                        rowNutriment.Valeur = (rowNutriment.Valeur / MS.Valeur) * 100
                                    End If
                                    If Not IsNothing(rowNutriment.ValeurSource) Then
                                        rowNutriment.ValeurSource = (rowNutriment.ValeurSource / MS.ValeurSource) * 100
                                    End If
                                    If Not IsNothing(rowNutriment.ValeurDestination) Then
                                        rowNutriment.ValeurDestination = (rowNutriment.ValeurDestination / MS.ValeurDestination) * 100
                                    End If
                                End If
                            Next
                        Else
                            FunctionsApplication.MsgBox(GestionTraduction.Traduire("Pas de MS !!!", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                        End If
                        Try
                            ' Clearing before resetting makes the grid redraw the converted
                            ' values.
                            dgDetails.ItemsSource = Nothing
                            dgDetails.ItemsSource = (From x In listeNutriment Order By x.Ordre_affichage).ToList
                        Catch ex As Exception
                            RefreshingDataGrid()
                            dgDetails.ItemsSource = Nothing
                            dgDetails.ItemsSource = (From x In listeNutriment Order By x.Ordre_affichage).ToList
                        End Try
                    End If
                End If

                'positionnement sur la valeur coche Nationale
                If Not IsNothing(dgProduits.ItemsSource) Then
                    ' Finds the first product in the product grid with the formula's code, selects
                    ' it and scrolls to it. That selection raises DgProduitsSelectionChanged,
                    ' which recomputes this formula's ValeurSource and ValeurDestination from that
                    ' product.
                    Dim GridProduit = (From sourceDestination In dgProduits.ItemsSource Where sourceDestination.Code_formulation = Selecteditem.Code_formulation Select sourceDestination).FirstOrDefault
                    ' Recherche cellule correspondante dans la grille des produits

                    If Not IsNothing(GridProduit) Then
                        dgProduits.SelectedItem = GridProduit
                        dgProduits.ScrollIntoView(dgProduits.SelectedItem)
                    End If

                    ' The source and destination captions are shown only when a matching product
                    ' exists in the product grid.
                    If IsNothing(GridProduit) Then
                        txtValeurDestination.Visibility = Windows.Visibility.Collapsed
                        txtValeurSource.Visibility = Windows.Visibility.Collapsed
                    Else
                        txtValeurDestination.Visibility = Windows.Visibility.Visible
                        txtValeurSource.Visibility = Windows.Visibility.Visible
                    End If
                Else
                    txtValeurDestination.Visibility = Windows.Visibility.Collapsed
                    txtValeurSource.Visibility = Windows.Visibility.Collapsed
                End If
            Else
                grdDetails.Visibility = Windows.Visibility.Collapsed
            End If

        Catch ex As Exception
            ' Any failure in the handler is passed to Logger.ErrorMessage, and the grids stay as
            ' they were at that point.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Remet les valeurs d'une formule quittée sur leur base d'origine (inverse de la conversion MS)
    ''' </summary>
    ''' <param name="formule">Formule quittée</param>
    ''' <remarks></remarks>
    Private Shared Sub RetablirValeursBrutes(ByVal formule As TableauLibra)
        ' Inverse of the MS conversion: each non-MS value is multiplied by the MS value of its
        ' column and divided by 100. Example: 20 with MS 88 gives 20 * 88 / 100 = 17.6. A formula
        ' without an MS row is left unchanged, and a zero MS value leaves that column unchanged.
        Dim MS As Object = (From nut In formule.ListeNutriments Where nut.Code_nutriment = Declarations.CodesNutriments.MS).SingleOrDefault
        If IsNothing(MS) Then Exit Sub
        For Each rowNutriment As Nutriment In formule.ListeNutriments
            If rowNutriment.Code_nutriment <> Declarations.CodesNutriments.MS Then
                If Not IsNothing(rowNutriment.Valeur) AndAlso Val(MS.Valeur) <> 0 Then
                    rowNutriment.Valeur = (rowNutriment.Valeur * MS.Valeur) / 100
                End If
                If Not IsNothing(rowNutriment.ValeurSource) AndAlso Val(MS.ValeurSource) <> 0 Then
                    rowNutriment.ValeurSource = (rowNutriment.ValeurSource * MS.ValeurSource) / 100
                End If
                If Not IsNothing(rowNutriment.ValeurDestination) AndAlso Val(MS.ValeurDestination) <> 0 Then
                    rowNutriment.ValeurDestination = (rowNutriment.ValeurDestination * MS.ValeurDestination) / 100
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Procedure rafraichissant les datagrids
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshingDataGrid()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Each grid's default view is expected to be a ListCollectionView, which WPF creates for
        ' List sources. For any other view the cast fails, the outer Catch logs it, and the loop
        ' moves to the next grid.
        For Each dg In {dgFormules, dgDetails, dgProduits}
            Try
                Dim collectionView = CType(CollectionViewSource.GetDefaultView(dg.ItemsSource), ListCollectionView)
                If Not IsNothing(collectionView) Then
                    Try
                        ' Commits an open cell edit and an unfinished new row, so later
                        ' ItemsSource changes do not meet an open transaction.
                        If (collectionView.IsEditingItem) Then
                            collectionView.CommitEdit()
                        End If
                        If (collectionView.IsAddingNew) Then
                            collectionView.CommitNew()
                        End If
                    Catch ex As Exception
                        GestionApplication.EcritLog(dg.Name)
                        Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
                        Try
                            ' If committing fails, the edit and the new row are cancelled instead,
                            ' which discards the pending input.
                            collectionView.CancelEdit()
                            collectionView.CancelNew()
                        Catch ex1 As Exception
                            Logger.ErrorWithoutMessage(ex1, System.Reflection.MethodBase.GetCurrentMethod)
                        End Try
                    End Try
                End If
            Catch ex As Exception
                Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        Next

    End Sub

#Region "Gestion du dataGridProduits"
    ''' <summary>
    ''' Procedure de chargement des produits dans la grille des produits caltalin
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChargerListeProduits()

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim listeProduits

        ' The national list is used only when the checkbox is both checked and visible. Every
        ' other case, including a checked but collapsed checkbox, uses the regional list.
        If chkProduitsNationaux.IsChecked = True AndAlso chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
            listeProduits = ProduitNationalRepository.GetListeElements(False, True, True, False)
        Else
            listeProduits = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
        End If

        ' Replaces the previous source, so any product selection in the grid is lost.
        dgProduits.ItemsSource = listeProduits

    End Sub

    ''' <summary>
    ''' Procedure associée au click de la checkbox produit nationaux
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ChkProduitsNationauxClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkProduitsNationaux.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Switching between national and regional products reloads the product grid and recolours
        ' the formulas. The source and destination values already on the formulas are not
        ' recalculated here.
        ChargerListeProduits()
        MetAJourCouleursProd()
    End Sub

    ''' <summary>
    ''' Procedure associée au clique de la grille des produits
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgProduitsMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgProduits.MouseDoubleClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(dgProduits.SelectedItem) Then
            Dim continuer As Boolean = False
            Dim param As New Param_Produit()
            ' The parameter page edits a national product only when the checkbox is visible and
            ' checked; every other case opens it as regional.
            If chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
                If chkProduitsNationaux.IsChecked = True Then
                    param.SetProduit(EnumsApplication.Location.NATIONAL, 0, False)
                    continuer = True
                End If
            End If
            If continuer = False Then
                param.SetProduit(EnumsApplication.Location.REGIONAL, 0, False)
            End If

            ' ShowDialog blocks until the product window closes, and the product grid is not
            ' reloaded afterwards.
            param.Init(Me, dgProduits.SelectedItem)
            Dim nvfenetre As New WindowVide With {.Content = param}
            nvfenetre.ShowDialog()

        End If
    End Sub
#End Region

#Region "Transfert de la grille des formules"
    ''' <summary>
    ''' Procedure associée à la procedure de MAJ Lora
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnTransfertClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnTransfert.Click
        Dim msNutriment As Boolean

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Stops immediately if the user declines the export controller's update question.
        If FunctionsApplication.MsgBox(_exportController.RenvoieMessageDemandeMAJ, MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
            Exit Sub
        End If

        Dim nouveauNutriment As Boolean

        ' Warns once if any displayed nutrient has Couleur 2: Yes skips the remaining rows, No
        ' cancels the whole transfer. Only the nutrients of the formula currently in the detail
        ' grid are checked.
        If Not IsNothing(dgDetails.ItemsSource) Then
            For Each data As Nutriment In dgDetails.ItemsSource
                If data.Couleur = 2 Then
                    If FunctionsApplication.MsgBox(GestionTraduction.Traduire("Tous les nutriments ne sont pas renseignés dans ", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant) & NOM_APPLI & ", " & GestionTraduction.Traduire("voulez-vous procéder quand même ?", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                        Exit Sub
                    Else
                        Exit For
                    End If
                End If
            Next
        End If

        Mouse.OverrideCursor = Input.Cursors.Wait

        ' All stored nutrient rows for the base country and base region, plus both product lists,
        ' are loaded once so the loops below look them up in memory.
        Dim listeNutrimentsNationaux = (From nut In db.NutrimentProduitNational Where nut.Code_pays = CODE_PAYS_BASE Select nut).ToList
        Dim listeNutrimentsRegionaux = (From nut In db.NutrimentProduitRegional Where nut.Code_region = CODE_REGION_BASE Select nut).ToList

        Dim listeProduitsRegionaux = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
        Dim listeProduitsNationaux = ProduitNationalRepository.GetListeElementsSaufEvremex(-1)

        ' When a product and a formula are both selected, the transfer first links them, as a drop
        ' would.
        If Not IsNothing(dgProduits.SelectedItem) AndAlso Not IsNothing(dgFormules.SelectedItem) Then
            ' Late-bound comparison of the two codes. When they already match, the Else branch
            ' simply ticks the formula.
            If dgProduits.SelectedItem.Code_formulation <> dgFormules.SelectedItem.Code_formulation Then
                If FunctionsApplication.MsgBox(GestionTraduction.Traduire("Confirmez-vous le changement de code formulation de ce produit ?", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
                    ' Keeps the product's previous code so that, after relinking, the formulas
                    ' that pointed to it can be unticked.
                    Dim code_formulation As String = dgProduits.SelectedItem.Code_formulation
                    ' Frees the formula's code from every grid product holding it, with Statut 2,
                    ' before giving it to the selected product. SubmitChanges then saves all of
                    ' them together.
                    For Each row In dgProduits.ItemsSource
                        If row.Code_formulation = dgFormules.SelectedItem.Code_formulation Then
                            row.Code_formulation = Nothing
                            row.Statut = CByte(2)
                        End If
                    Next
                    dgProduits.SelectedItem.Code_formulation = dgFormules.SelectedItem.Code_formulation
                    dgProduits.SelectedItem.Statut = CByte(2)

                    db.SubmitChanges()

                    Dim listeProduitNutrimentSource As IList = Nothing

                    ' Recherche cellule correspondante dans la grille des nutriments
                    Dim listeNutriments As IList

                    If chkProduitsNationaux.IsChecked = True Then ' Produits Nationaux
                        listeNutriments = (From source In db.NutrimentProduitNational Where source.Code_pays = CODE_PAYS_BASE Select source).ToList
                    Else
                        listeNutriments = (From source In db.NutrimentProduitRegional Where source.Code_region = CODE_REGION_BASE Select source).ToList
                    End If


                    If chkProduitsNationaux.IsChecked = True Then ' Produits Nationaux
                        If Not IsNothing(dgProduits.SelectedItem) Then
                            listeProduitNutrimentSource = (From source In listeNutriments Where source.Code_produit_national = CType(dgProduits.SelectedItem, ProduitNational).Code_produit_national And source.Code_pays = CType(dgProduits.SelectedItem, ProduitNational).Code_pays).ToList
                        End If
                    Else
                        If Not IsNothing(dgProduits.SelectedItem) Then
                            listeProduitNutrimentSource = (From source In listeNutriments Where source.Code_produit_regional = CType(dgProduits.SelectedItem, ProduitRegional).Code_produit_regional And source.Code_region = CType(dgProduits.SelectedItem, ProduitRegional).Code_region).ToList
                        End If
                    End If

                    If Not IsNothing(dgProduits.SelectedItem) Then
                        ' Refills ValeurSource and ValeurDestination of the selected formula
                        ' against the newly linked product, as Initialisation does.
                        For Each rowNutriment In dgFormules.SelectedItem.ListeNutriments
                            Dim code_nutriment As Integer = rowNutriment.Code_nutriment

                            rowNutriment.ValeurSource = rowNutriment.Valeur

                            ' Recherche valeur destination
                            If Not IsNothing(listeProduitNutrimentSource) Then
                                Dim existingRow = (From source In listeProduitNutrimentSource Where source.Code_nutriment = code_nutriment Select source).SingleOrDefault
                                If Not IsNothing(existingRow) Then
                                    rowNutriment.ValeurDestination = existingRow.Valeur
                                End If
                            End If

                        Next
                    End If

                    dgFormules.SelectedItem.Ok = True

                    ' In VB a Nothing string equals an empty string, so a product that had no
                    ' previous code skips this loop. Otherwise, ticked formulas with the old code
                    ' are unticked and are not transferred in this run.
                    If code_formulation <> "" Then

                        ' MAJ des lignes équivalentes dans la grille des formules 
                        For Each row In dgFormules.ItemsSource
                            If row.Code_formulation = code_formulation And row.Ok Then
                                row.Ok = False
                            End If
                        Next

                    End If
                End If
            Else
                dgFormules.SelectedItem.Ok = True
            End If
        End If

        ' Récupération des codes catégories MS
        Dim listeCodeCategoriesMS As List(Of Integer) = (From source In db.Categorie Where source.MS Select source.Code_categorie).ToList

        ' Every ticked formula is applied to every product that carries its code, chosen national
        ' or regional by the same visible-and-checked rule as ChargerListeProduits. A ticked
        ' formula with no such product is unticked, and so remains in the grid afterwards.
        For Each data As TableauLibra In dgFormules.ItemsSource
            If data.Ok = True Then
                Dim code_formulation As String = data.Code_formulation
                Dim listeProduitsSansNutriments
                If chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
                    If chkProduitsNationaux.IsChecked = True Then
                        listeProduitsSansNutriments = (From prod In listeProduitsNationaux Where prod.Code_formulation = code_formulation Select prod).ToList
                    Else
                        listeProduitsSansNutriments = (From prod In listeProduitsRegionaux Where prod.Code_formulation = code_formulation Select prod).ToList
                    End If
                Else
                    listeProduitsSansNutriments = (From prod In listeProduitsRegionaux Where prod.Code_formulation = code_formulation Select prod).ToList
                End If

                If IsNothing(listeProduitsSansNutriments) = False AndAlso listeProduitsSansNutriments.Count > 0 Then

                    Dim code_categorie As Integer
                    For Each rowProd In listeProduitsSansNutriments
                        ' Boucle sur les nutriments de la formule
                        Dim code_produit As Integer
                        If chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
                            If chkProduitsNationaux.IsChecked = True Then
                                ' code_categorie is taken from the product and decides below
                                ' whether a newly created nutrient row is flagged Ms.
                                code_produit = rowProd.Code_produit_national
                                code_categorie = CType(rowProd, ProduitNational).Code_categorie
                            Else
                                code_produit = rowProd.Code_produit_regional
                                code_categorie = CType(rowProd, ProduitRegional).Code_categorie
                            End If
                        Else
                            code_produit = rowProd.Code_produit_regional
                            code_categorie = CType(rowProd, ProduitRegional).Code_categorie
                        End If

                        ' For each formula nutrient, the product's stored row with that nutrient
                        ' code is looked up, and the result leads to an insert, an update or a
                        ' delete.
                        For Each rowFormule As Nutriment In data.ListeNutriments
                            Dim code_nutriment As Integer = rowFormule.Code_nutriment

                            ' Si le code est par défaut (0), cela correspond à la sélection d'un produit sans nutriments stockés
                            If code_nutriment <> 0 Then
                                ' Recherche du nutriment
                                Dim nutriment
                                If chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
                                    If chkProduitsNationaux.IsChecked = True Then
                                        ' SingleOrDefault expects one stored row per product and
                                        ' nutrient code in the preloaded list and throws if there
                                        ' are more.
                                        nutriment = (From nut In listeNutrimentsNationaux Where nut.Code_produit_national = code_produit And nut.Code_nutriment = code_nutriment Select nut).SingleOrDefault
                                    Else
                                        nutriment = (From nut In listeNutrimentsRegionaux Where nut.Code_produit_regional = code_produit And nut.Code_nutriment = code_nutriment Select nut).SingleOrDefault
                                    End If
                                Else
                                    nutriment = (From nut In listeNutrimentsRegionaux Where nut.Code_produit_regional = code_produit And nut.Code_nutriment = code_nutriment Select nut).SingleOrDefault
                                End If

                                If IsNothing(nutriment) Then
                                    nouveauNutriment = True
                                Else
                                    nouveauNutriment = False
                                    ' msNutriment keeps the existing row's Ms flag, so the update
                                    ' below writes it back unchanged.
                                    msNutriment = nutriment.Ms
                                End If

                                ' Si le nutriment n'existe pas encore
                                If nouveauNutriment Then
                                    ' A missing row is created for the product with the base
                                    ' country or region, the formula's value and Statut 1, even
                                    ' when that value is Nothing.
                                    Dim newRow As Object
                                    If chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
                                        If chkProduitsNationaux.IsChecked = True Then
                                            newRow = New NutrimentProduitNational()
                                            newRow.Code_produit_national = code_produit
                                            newRow.Code_pays = CODE_PAYS_BASE
                                        Else
                                            newRow = New NutrimentProduitRegional()
                                            newRow.Code_produit_regional = code_produit
                                            newRow.Code_region = CODE_REGION_BASE
                                        End If
                                    Else
                                        newRow = New NutrimentProduitRegional()
                                        newRow.Code_produit_regional = code_produit
                                        newRow.Code_region = CODE_REGION_BASE
                                    End If

                                    newRow.Code_nutriment = code_nutriment
                                    ' Ms is set only for products whose category is MS-flagged and
                                    ' for nutrient codes other than 1 and 37. And does not
                                    ' short-circuit, so all three tests run.
                                    If listeCodeCategoriesMS.Contains(code_categorie) And newRow.Code_nutriment <> 1 And newRow.Code_nutriment <> 37 Then
                                        newRow.Ms = True
                                    Else
                                        newRow.Ms = False
                                    End If
                                    newRow.Valeur = rowFormule.Valeur
                                    newRow.Statut = CByte(1)
                                    If chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
                                        If chkProduitsNationaux.IsChecked = True Then
                                            ' InsertOnSubmit only queues the row; nothing is
                                            ' written until the single db.SubmitChanges after the
                                            ' loops.
                                            db.NutrimentProduitNational.InsertOnSubmit(newRow)
                                        Else
                                            db.NutrimentProduitRegional.InsertOnSubmit(newRow)
                                        End If
                                    Else
                                        db.NutrimentProduitRegional.InsertOnSubmit(newRow)
                                    End If
                                Else
                                    ' An existing row with a formula value is updated: the old
                                    ' value goes to Valeur_precedente and Statut becomes 2.
                                    ' Example: stored 12.5 and formula 13 give Valeur_precedente
                                    ' 12.5 and Valeur 13.
                                    If Not IsNothing(rowFormule.Valeur) Then

                                        nutriment.Valeur_precedente = nutriment.Valeur
                                        nutriment.Valeur = rowFormule.Valeur
                                        nutriment.Ms = msNutriment
                                        nutriment.Statut = CByte(2)

                                    Else

                                        ' An existing row whose formula value is Nothing is queued
                                        ' for deletion from the matching table.
                                        If chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
                                            If chkProduitsNationaux.IsChecked = True Then
                                                db.NutrimentProduitNational.DeleteOnSubmit(nutriment)
                                            Else
                                                db.NutrimentProduitRegional.DeleteOnSubmit(nutriment)
                                            End If
                                        Else
                                            db.NutrimentProduitRegional.DeleteOnSubmit(nutriment)
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    Next
                Else
                    data.Ok = False
                End If
            End If
        Next

        ' One SubmitChanges saves every queued insert, update and delete from all formulas
        ' together.
        db.SubmitChanges()

        ' Suppression de la grille Formules des produits ayant été mis à jours
        Dim listeFormules = New List(Of TableauLibra)
        ' isAllDone stays True only if every row in the grid is still ticked after the loop.
        ' Unticked rows include formulas the user never ticked as well as those with no matching
        ' product.
        Dim isAllDone As Boolean = True
        For Each data As TableauLibra In dgFormules.ItemsSource
            If data.Ok = False Then ' Les produits mis à Ok = False n'ont pas obtenu la mise à jour de tous les nutriments (Produit non trouvé ou méthode MS BS pas concordante)
                isAllDone = False
                ' Remaining formulas are copied into new TableauLibra objects through CopyFrom,
                ' and the new list becomes the grid source.
                Dim dt As New TableauLibra()
                dt.CopyFrom(data)
                listeFormules.Add(dt)
            End If
        Next

        dgFormules.ItemsSource = listeFormules
        Mouse.OverrideCursor = Input.Cursors.Arrow
        FunctionsApplication.MsgBox(GestionTraduction.Traduire("Récupération terminée", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)

        ' For export types other than InGraind, the source file is reduced to the formulas still
        ' pending: it is deleted when none remain and rewritten otherwise.
        If _exportController.TypeExport <> TypeExport.InGraind Then
            If isAllDone = True Then 'Cas ou tous les produits ont été retrouvés 
                Try
                    ' A failed delete is ignored here.
                    File.Delete(_nomFichier)
                Catch ex As Exception
                    'rien a faire ici, car gere dans recupdospf3
                End Try
            Else ' Réécriture du fichier DOSPF en enlevant les bonnes lignes
                Dim fichierSource As String = _nomFichier
                ' The kept lines go to a temporary file in REPERTOIRE_BASE, which then replaces
                ' the source file.
                Dim fichierTemporaire As String = REPERTOIRE_BASE & "\DOSPF_LIBRA2.TXT"
                ' Both streams use Encoding.Default, so kept lines are written back in the same
                ' code page they were read in.
                Using reader As New StreamReader(fichierSource, System.Text.Encoding.Default)
                    Using writer = New StreamWriter(fichierTemporaire, False, System.Text.Encoding.Default)
                        Do While reader.EndOfStream = False
                            Dim ligne As String = reader.ReadLine
                            ' Empty lines are dropped. Any other line is kept only if its key
                            ' matches the code of a formula still in the grid.
                            If ligne <> "" Then
                                Dim ReadDossier As String
                                Dim aux As Integer = 1
                                ReadDossier = ""
                                ' The key is the text before the first tab. Example: a line made
                                ' of F12, a tab, then data yields F12, and a line with no tab
                                ' yields the whole line. Mid past the end returns an empty string,
                                ' so the non-short-circuit And does not fail on the last pass.
                                While Mid(ligne, aux, 1) <> vbTab And aux <= Len(ligne)
                                    ReadDossier = ReadDossier & Mid(ligne, aux, 1)
                                    aux = aux + 1
                                End While
                                For Each data As TableauLibra In listeFormules
                                    If data.Code_formulation = ReadDossier Then
                                        writer.WriteLine(ligne)
                                        Exit For
                                    End If
                                Next
                            End If
                        Loop
                    End Using
                End Using
                Try
                    ' The temporary file overwrites the source and is then deleted; a failure in
                    ' either step is ignored.
                    File.Copy(fichierTemporaire, fichierSource, True)
                    File.Delete(fichierTemporaire)
                Catch ex As Exception
                    'rien a faire ici, car gere dans recupdospf3
                End Try
            End If
        End If
        ' The button stays hidden until a formula is ticked again through the row or header
        ' checkboxes.
        btnTransfert.Visibility = Windows.Visibility.Collapsed
    End Sub
#End Region

#Region "Actions diverses"

    ''' <summary>
    ''' Procedure changeant l'état de la grille lorsque le checkbox est actionnée (passe de % à MS)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ChkMSClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkMS.Click

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Converts the list currently in the detail grid in place. DgFormulesSelectionChanged
        ' performs the same conversion when another formula is selected while the box is checked.
        Dim listeDetails = dgDetails.ItemsSource

        ' Transformation de la grille par MS
        ' Rechercher des produits dans la grille produit

        If Not IsNothing(listeDetails) Then
            ' Click fires after IsChecked has toggled, so IsChecked below is the new state:
            ' checked converts to the MS basis and unchecked converts back.
            Dim MS As Object = (From nut In dgDetails.ItemsSource Where nut.Code_nutriment = 1).SingleOrDefault
            If Not IsNothing(MS) AndAlso Not IsNothing(MS.Valeur) Then

                For Each rowNutriment As Nutriment In listeDetails
                    ' Pour ne pas mutiplier la MS par elle-même
                    If rowNutriment.Code_nutriment <> 1 Then
                        If chkMS.IsChecked = True Then

                            ' Division by MS: Valeur 17.6 with MS 88 gives 20. A zero MS in a
                            ' column leaves that column unchanged.
                            If Not IsNothing(rowNutriment.Valeur) _
                                    AndAlso Val(MS.Valeur) <> 0 Then
                                rowNutriment.Valeur = (rowNutriment.Valeur / MS.Valeur) * 100
                            End If
                            If Not IsNothing(rowNutriment.ValeurSource) _
                                    AndAlso Val(MS.ValeurSource) <> 0 Then
                                rowNutriment.ValeurSource = (rowNutriment.ValeurSource / MS.ValeurSource) * 100
                            End If
                            If Not IsNothing(rowNutriment.ValeurDestination) _
                                    AndAlso Val(MS.ValeurDestination) <> 0 Then
                                rowNutriment.ValeurDestination = (rowNutriment.ValeurDestination / MS.ValeurDestination) * 100
                            End If
                        Else

                            ' Inverse step: 20 * 88 / 100 returns to 17.6, each column again using
                            ' its own MS value.
                            If Not IsNothing(rowNutriment.Valeur) _
                                    AndAlso Val(MS.Valeur) <> 0 Then
                                rowNutriment.Valeur = (rowNutriment.Valeur * MS.Valeur) / 100
                            End If
                            If Not IsNothing(rowNutriment.ValeurSource) _
                                    AndAlso Val(MS.ValeurSource) <> 0 Then
                                rowNutriment.ValeurSource = (rowNutriment.ValeurSource * MS.ValeurSource) / 100
                            End If
                            If Not IsNothing(rowNutriment.ValeurDestination) _
                                    AndAlso Val(MS.ValeurDestination) <> 0 Then
                                rowNutriment.ValeurDestination = (rowNutriment.ValeurDestination * MS.ValeurDestination) / 100
                            End If

                        End If
                    End If

                Next
            Else
                ' Without an MS row or MS value, nothing is converted, although the checkbox has
                ' already changed state.
                FunctionsApplication.MsgBox(GestionTraduction.Traduire("Pas de MS !!!", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
            End If
            ' Resetting the source redraws the converted values.
            dgDetails.ItemsSource = Nothing
            dgDetails.ItemsSource = listeDetails
        End If
    End Sub

    ''' <summary>
    ''' Procedure effaçant le tableau récupéré de son fichier temporaire
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnSupprimerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick

        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Supprimer le DOSPF1 (Il ne sera plus retransféré !!!!)
        If FunctionsApplication.MsgBox(_exportController.RenvoieMessageConfirmationSuppression(), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
            Exit Sub
        End If

        ' Second confirmation; a No at either prompt stops before anything is deleted.
        If FunctionsApplication.MsgBox(GestionTraduction.Traduire("Vous ne pourrez plus récupérer ces produits (sauf en les redemandant à la formulation).", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant) & vbNewLine & GestionTraduction.Traduire("Voulez-vous continuer ?", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
            Exit Sub
        End If

        ' Deletes the imported file outright, pending formulas included, then leaves the page
        ' through Fermer.
        File.Delete(_nomFichier)
        Fermer()

    End Sub

    ''' <summary>
    ''' Procedure alterant la couleur des lignes de la grille de formules
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MetAJourCouleursProd()

        Dim couleur As Integer
        Dim listeCodeProduit As List(Of Integer)
        ' CType expects the grid to be bound to a List(Of TableauLibra); a Nothing source skips
        ' the colouring.
        Dim listeProduit As List(Of TableauLibra) = CType(dgFormules.ItemsSource, List(Of TableauLibra))

        Dim listeProduitNational As List(Of ProduitNational) = New List(Of ProduitNational)
        Dim listeProduitRegional As List(Of ProduitRegional) = New List(Of ProduitRegional)

        ' The product list is chosen with the same visible-and-checked rule as
        ' ChargerListeProduits.
        If chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
            If chkProduitsNationaux.IsChecked = True Then
                listeProduitNational = ProduitNationalRepository.GetListeElementsSaufEvremex(-1)
            Else
                listeProduitRegional = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
            End If
        Else
            listeProduitRegional = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
        End If

        If Not IsNothing(listeProduit) Then


            For Each Data As TableauLibra In listeProduit

                ' Couleur 1 means at least one product carries the formula's code, and 2 means
                ' none does. Example: a formula whose code no product has gets 2.
                couleur = 1
                Dim code_formulation As String = Data.Code_formulation

                ' Recherche produit 
                If chkProduitsNationaux.Visibility = Windows.Visibility.Visible Then
                    If chkProduitsNationaux.IsChecked = True Then
                        listeCodeProduit = (From prod In listeProduitNational Where prod.Code_formulation = code_formulation Select prod.Code_produit_national).ToList
                    Else
                        listeCodeProduit = (From prod In listeProduitRegional Where prod.Code_formulation = code_formulation Select prod.Code_produit_regional).ToList
                    End If
                Else
                    listeCodeProduit = (From prod In listeProduitRegional Where prod.Code_formulation = code_formulation Select prod.Code_produit_regional).ToList
                End If

                If IsNothing(listeCodeProduit) Or listeCodeProduit.Count = 0 Then
                    couleur = 2
                End If

                Data.Couleur = couleur

            Next

            ' Rebinding makes the grid show the new colours.
            dgFormules.ItemsSource = Nothing
            dgFormules.ItemsSource = listeProduit
        End If
    End Sub

    ''' <summary>
    ''' Fermeture de la page
    ''' </summary>
    ''' <param name="sender">Bouton de fermeture</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Fermer()

    End Sub

    ''' <summary>
    ''' Procedure de fermeture de la page
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Fermer()
        Dim Parent = CType(Me.Parent, System.Windows.Window)
        ' _nouveauFenetre, set by the constructors, chooses between closing the host window and
        ' navigating to the empty page.
        If _nouveauFenetre Then
            Parent.Close()
        Else
            Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If
    End Sub

#End Region

#Region "Datagrid des details"
    ''' <summary>
    ''' evènement associé au double click de la grille des nutriments
    ''' </summary>
    ''' <param name="sender">grille de nutriments</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgDetailsMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgDetails.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Acts only when both a row and a current cell exist; the column's display position
        ' decides what is copied.
        If Not IsNothing(dgDetails.SelectedItem) AndAlso (Not (dgDetails.SelectedItem.Equals(Nothing) Or IsNothing(dgDetails.CurrentCell))) Then
            Dim SelectedItem As Nutriment = CType(dgDetails.SelectedItem, Nutriment)
            If SelectedItem Is Nothing Then
                Exit Sub
            End If

            If Not IsNothing(SelectedItem) Then

                If Not IsNothing(dgDetails.CurrentCell) Then

                    If Not IsNothing(dgDetails.CurrentCell.Column) Then
                        If Not IsNothing(dgDetails.CurrentCell.Column.DisplayIndex) Then ' La Valeur est dans la colonne n°1
                            ' Display index 1 copies ValeurSource into Valeur, index 2 copies
                            ' ValeurDestination, and any other column does nothing. Example:
                            ' double-clicking a destination value of 4.2 sets Valeur to 4.2. The
                            ' index is a display position, so reordering columns changes which
                            ' value is copied.
                            Select Case dgDetails.CurrentCell.Column.DisplayIndex
                                Case 1
                                    SelectedItem.Valeur = SelectedItem.ValeurSource
                                Case 2
                                    SelectedItem.Valeur = SelectedItem.ValeurDestination
                            End Select

                        End If
                    End If

                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Evènement associé au changement de produit dans la grille produits
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgProduitsSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgProduits.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Contrôle si c'est la fin de création d'un nouveau produit. Dans ce cas, on doit uniquement afficher les valeurs destinations remplies
        If Not IsNothing(dgProduits.ItemsSource) Then
            ' The source and destination captions are shown only while a product is selected.
            If IsNothing(dgProduits.SelectedItem) Then
                txtValeurDestination.Visibility = Windows.Visibility.Collapsed
                txtValeurSource.Visibility = Windows.Visibility.Collapsed
            Else
                txtValeurDestination.Visibility = Windows.Visibility.Visible
                txtValeurSource.Visibility = Windows.Visibility.Visible
            End If
        Else
            txtValeurDestination.Visibility = Windows.Visibility.Collapsed
            txtValeurSource.Visibility = Windows.Visibility.Collapsed
        End If

        Dim listeProduitValeurDestination As IList
        Dim itemNutriments
        Dim listeProduitNutrimentDestinationChoisie As IList

        ' Recupération des valeurs des produits france de la version en cours
        If chkProduitsNationaux.IsChecked = True Then ' Produits Nationaux
            Dim listeProduitsNationaux = ProduitNationalRepository.GetListeElementsSaufEvremex(-1)
            ' Stored nutrient rows of the base country (national) or base region (regional) are
            ' loaded fresh on each selection change.
            listeProduitValeurDestination = (From source In db.NutrimentProduitNational Where source.Code_pays = CODE_PAYS_BASE Select source).ToList
        Else ' Produits Régionaux
            Dim listeProduitsRegionaux = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
            listeProduitValeurDestination = (From source In db.NutrimentProduitRegional Where source.Code_region = CODE_REGION_BASE Select source).ToList
        End If

        ' The formula shown in the detail grid receives the values of the newly selected product.
        itemNutriments = dgFormules.SelectedItem
        listeProduitNutrimentDestinationChoisie = Nothing

        Dim sourceDestination = dgProduits.SelectedItem
        'Recherche cellule correspondante dans la grille des nutriments

        If chkProduitsNationaux.IsChecked = True Then ' Produits Nationaux
            If Not IsNothing(sourceDestination) Then
                ' Narrows the stored rows to the selected product, keyed on product code plus
                ' country or region.
                listeProduitNutrimentDestinationChoisie = (From source In listeProduitValeurDestination Where source.Code_produit_national = CType(sourceDestination, ProduitNational).Code_produit_national And source.Code_pays = CType(sourceDestination, ProduitNational).Code_pays).ToList
            End If
        Else ' Produits Régionaux
            If Not IsNothing(sourceDestination) Then
                listeProduitNutrimentDestinationChoisie = (From source In listeProduitValeurDestination Where source.Code_produit_regional = CType(sourceDestination, ProduitRegional).Code_produit_regional And source.Code_region = CType(sourceDestination, ProduitRegional).Code_region).ToList
            End If
        End If

        ' With both a product and a formula selected, each formula nutrient gets ValeurSource
        ' equal to its current Valeur, and ValeurDestination equal to the product's stored value
        ' for the same code. With no product selected, nothing changes.
        If Not IsNothing(sourceDestination) Then
            If Not IsNothing(itemNutriments) AndAlso Not IsNothing(itemNutriments.ListeNutriments) Then

                For Each row In itemNutriments.ListeNutriments
                    Dim code_nutriment As Integer = row.Code_nutriment

                    row.ValeurSource = row.Valeur

                    'Recherche de la valeur destination
                    If Not IsNothing(listeProduitNutrimentDestinationChoisie) Then
                        ' At most one stored row per nutrient code is expected. A missing row
                        ' leaves ValeurDestination as it was.
                        Dim existingRow = (From source In listeProduitNutrimentDestinationChoisie Where source.Code_nutriment = code_nutriment Select source).SingleOrDefault
                        If Not IsNothing(existingRow) Then
                            row.ValeurDestination = existingRow.Valeur
                        End If
                    End If

                Next
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
