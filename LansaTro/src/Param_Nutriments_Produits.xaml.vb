' Shows every product of one location (ELEVEUR, REGIONAL, NATIONAL or MONDIAL) as an editable grid
' of nutrient values, prices and codes, and writes changes back as SQL statements. Init stores the
' parent page and location. PageLoaded then builds the columns, queries the products and their
' nutrient rows, and starts a BackgroundWorker. The worker turns each product into two matching
' ExpandoObject rows: one bound to the grid and one kept as the last loaded or saved snapshot.
' Edits, pastes and imports recompute each row's Complet flag and compare the two lists to show or
' hide the Save button. Saving issues UPDATE, INSERT or DELETE per changed field and copies saved
' values into the snapshot, closing offers to save pending changes, and export and import exchange
' tab-separated text matched by product name.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Navigation

Partial Public Class Param_Nutriments_Produits
    Inherits Page


    ''' <summary>
    ''' Page to return to on close or cancel. Init sets it, and it stays Nothing when Init receives
    ''' a page of another type. BtnFermerClick replaces it with a fresh Param_Produit when a
    ''' navigation service hosts this page.
    ''' </summary>
    Private ParentPage As Param_Produit

    ''' <summary>
    ''' Its Navigating event is handled by NavigationServiceNavigating, which sets this field to
    ''' Nothing once a close is accepted, unhooking the handler.
    ''' </summary>
    Dim WithEvents navigation As NavigationService


    ''' <summary>
    ''' Location chosen in Init. It selects the columns, the product and nutrient queries, the key
    ''' copied into Code_produit, and the table suffix and filters of every SQL statement. Init has
    ''' to have run before Loaded for the intended location to be used.
    ''' </summary>
    Private _quelProduit As Declarations.Location

    ''' <summary>
    ''' Initialise les éléments de la page
    ''' </summary>
    ''' <param name="page"></param>
    ''' <remarks></remarks>
    Public Sub Init(page As Param_Produit, quoi As Declarations.Location)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Only stores its arguments; the grid is built later in PageLoaded, which reads both
        ' fields.
        Me.ParentPage = page
        Me._quelProduit = quoi

    End Sub

    ''' <summary>From the product list: the table loads the location's products itself, so only the location is kept.</summary>
    Public Sub Init(page As Page, quoi As Declarations.Location, produits As List(Of Produits.Model.ProduitMetier), archives As Boolean, mineraux As Boolean, horsEuro As Boolean)
        ' TryCast yields Nothing when page is not a Param_Produit, so ParentPage stays Nothing and
        ' neither closing nor a cancelled load navigates back. The product list, archive, mineral
        ' and currency arguments are not used.
        Init(TryCast(page, Param_Produit), quoi)
    End Sub

    ''' <summary>
    ''' Retourne un event à mettre dans les page children
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnBrowseBack() As System.Windows.Input.ExecutedRoutedEventHandler
        Return Nothing
    End Function


    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Runs the same close logic as the Fermer button, with the page itself as sender. A False
        ' result cancels the navigation; True lets it proceed and clears the field so later
        ' navigations are no longer intercepted.
        Dim result As Boolean = BtnFermerClick(Me, New Windows.RoutedEventArgs)
        If result <> True Then
            e.Cancel = True
        Else
            navigation = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Rows bound to the grid and edited in place, one ExpandoObject per product in listeProd
    ''' order. It stays Nothing until the worker builds the first row.
    ''' </summary>
    Dim listeResultatsEnCours As IList = Nothing

    ''' <summary>
    ''' Snapshot rows built with the same keys, in the same order, holding the last loaded or saved
    ''' values. LigneModifie, EnregistrerLigne and ModificationApportee pair these with the grid
    ''' rows by index, so both lists must keep the same length and order.
    ''' </summary>
    Dim listeResultatsSource As IList = Nothing

    'Liste des produits à récupérer
    Dim listeProd As IList

    'Liste de toutes les valeures nutriments
    Dim sourceNutriments As IList
    ''' <summary>
    ''' One pair of nutrient code and binding name (the translated name with spaces as underscores)
    ''' per nutrient column. Saving uses it to turn a row key back into a code, and import uses it
    ''' to turn a code into a row key.
    ''' </summary>
    Dim listeCodesNutriments As IList = Nothing


#Region "Chargement des données"

    ''' <summary>
    ''' Builds the rows off the UI thread. A new instance is created on each Loaded, and the loading
    ''' panel's close button cancels it.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' Set to True by the loading panel's close button so that MouseLeave stops putting the wait
    ''' cursor back.
    ''' </summary>
    Private fermeture As Boolean = False 'Indique si la fenêtre de chargement est fermée
    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        InitializeComponent()
        TraduireForm(Me)
        ' With Icownic the band offers validate and close, otherwise only close. Export and import
        ' are always shown, and Save starts hidden until VerifierModifications finds a change.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            ucBandeauButtons.InitValiderFermer()
        Else
            ucBandeauButtons.InitFermer()
        End If

        ucBandeauButtons.btnExport.Visibility = Windows.Visibility.Visible
        ucBandeauButtons.btnImport.Visibility = Windows.Visibility.Visible

        ucBandeauButtons.CacherBtnEnregistrer()

    End Sub
    ''' <summary>
    ''' Créer la colonne du Datagrid
    ''' </summary>
    ''' <param name="nom"></param>
    ''' <param name="bindingPath"></param>
    ''' <param name="typeColonne">Renvoi soit un DataGridColumnCode pour avoir le code du nutriment et un datagridColumn pour avoir le nom du produit</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreerColumn(nom As String, bindingPath As String, typeColonne As TypeColonneNutriments) As DataGridColumn
        ' The column is held as Object and configured through late binding. Either a check box
        ' column or a text column is created, depending on typeColonne, and both expose Header,
        ' CellStyle, IsReadOnly and Binding.
        Try
            Dim colonne As Object
            If typeColonne = TypeColonneNutriments.CheckBox Then
                colonne = New DataGridCheckBoxColumn
            Else
                colonne = New DataGridTextColumn
            End If
            colonne.Header = nom
           Select Case typeColonne
               Case TypeColonneNutriments.Nutriment
                   ' Nutrient cells bind to the row key "Nutriment" plus the name, as WorkerDoWork
                   ' builds it; PropertyChanged pushes each change of the cell's value to the row.
                   Dim bindingCellule As New Binding("Nutriment" & bindingPath)
                   bindingCellule.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

                   'Gestion de la Bindingpath & de l'apparence
                   Dim styleCellule As Windows.Style = colonne.CellStyle
                   'On rajoute le style à la collone correspondant au nutriment, afin de le mettre en rouge lorsqu'on ajoute une nouvelle donnée
                   Dim dataTriggerValeurNulle As New DataTrigger()
                   ' First trigger: a light red background when the cell value is the empty
                   ' string, which is how WorkerDoWork stores a nutrient the product has no value
                   ' for.
                   Dim bindingValeurNulle As New Binding("Nutriment" & bindingPath)
                   bindingValeurNulle.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                   dataTriggerValeurNulle.Binding = bindingValeurNulle
                   dataTriggerValeurNulle.Value = ""
                   Dim setterCouleurRouge As New Setter
                   setterCouleurRouge.Property = Control.BackgroundProperty
                   setterCouleurRouge.Value = Me.FindResource("ColorLightRedTransfert")
                   dataTriggerValeurNulle.Setters.Add(setterCouleurRouge)

                   'On applique le style correspondant à la colonne, à la ligne lorsque locked est True
                   Dim dataTriggerIsReadOnly As New DataTrigger()
                   ' Second trigger: a grey background when the matching IsReadOnly key holds
                   ' "True". WorkerDoWork stores that key as the text "True" or "False", so the
                   ' trigger compares text.
                   Dim bindingIsReadOnly As New Binding("IsReadOnly" & bindingPath)
                   bindingIsReadOnly.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                   dataTriggerIsReadOnly.Binding = bindingIsReadOnly
                   dataTriggerIsReadOnly.Value = "True"
                   Dim setterCouleurGrey As New Setter
                   setterCouleurGrey.Property = Control.BackgroundProperty
                   setterCouleurGrey.Value = Me.FindResource("ColorLightGrey")
                   dataTriggerIsReadOnly.Setters.Add(setterCouleurGrey)

                   If IsNothing(styleCellule) Then
                       styleCellule = New System.Windows.Style

                   End If
                   styleCellule.TargetType = GetType(DataGridCell)
                   styleCellule.BasedOn = Me.FindResource("DataGridCellStyleNutriment")
                   ' The grey trigger is added after the red one, so when both match (a locked
                   ' empty cell) the later trigger's grey background is the one shown.
                   styleCellule.Triggers.Add(dataTriggerValeurNulle)
                   styleCellule.Triggers.Add(dataTriggerIsReadOnly)
                   colonne.CellStyle = styleCellule

                   colonne.Binding = bindingCellule
               Case TypeColonneNutriments.Nom
                   ' Product name column, bound straight to Nom_produit and read only.
                   Dim bindingCellule As New Binding(bindingPath)
                   bindingCellule.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                   colonne.CellStyle = Me.FindResource("DataGridCellStyleNom")
                   colonne.IsReadOnly = True
                   colonne.Binding = bindingCellule
               Case TypeColonneNutriments.CheckBox

                   ' Check box column, used for PrixMs and left editable.
                   Dim bindingCellule As New Binding(bindingPath)
                   bindingCellule.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                   colonne.CellStyle = Me.FindResource("DataGridCellStyleAutre")
                   colonne.IsReadOnly = False
                   colonne.Binding = bindingCellule
               Case TypeColonneNutriments.Autre
                   ' Any other editable text column, such as Code_gescom or PrixKg.
                   Dim bindingCellule As New Binding(bindingPath)
                   bindingCellule.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                   colonne.CellStyle = Me.FindResource("DataGridCellStyleAutre")
                   colonne.IsReadOnly = False
                   colonne.Binding = bindingCellule
           End Select

            Return colonne
        Catch ex As Exception
            ' On any failure the error is logged and Nothing is returned instead of a column.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Evènement au chargement de la page, lance le worker
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PageLoaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The wait cursor stays until WorkerRunWorkerCompleted, or a cancel, restores the arrow.
        Mouse.OverrideCursor = Cursors.Wait


        dgNutriment.Columns.Clear()
        dgNutriment.ItemsSource = Nothing
        ' Loaded fires again when the page is shown again, so the lists are rebuilt from empty.
        listeCodesNutriments = Nothing
        listeResultatsEnCours = Nothing
        listeResultatsSource = Nothing

        ' Column order here is name, Code GESCOM, Prix ms, Prix / kg, then nutrients. It matches
        ' the order of those keys in each row, and ExtractionProduit relies on that to keep header
        ' and values aligned.
        dgNutriment.Columns.Add(CreerColumn(TraitementChaines.Traduire("Nom du produit", False, False, ""), "Nom_produit", TypeColonneNutriments.Nom))

        ' Code GESCOM appears only for NATIONAL and REGIONAL, and the prices for every location
        ' except MONDIAL. WorkerDoWork uses the same two tests to decide which keys each row gets.
        If _quelProduit = Declarations.Location.NATIONAL Or _quelProduit = Declarations.Location.REGIONAL Then
            dgNutriment.Columns.Add(CreerColumn(TraitementChaines.Traduire("Code GESCOM", False, False, ""), "Code_gescom", TypeColonneNutriments.Autre))
        End If

        If _quelProduit <> Declarations.Location.MONDIAL Then
            dgNutriment.Columns.Add(CreerColumn(TraitementChaines.Traduire("Prix ms", False, False, ""), "PrixMs", TypeColonneNutriments.CheckBox))
            dgNutriment.Columns.Add(CreerColumn(TraitementChaines.Traduire("Prix / kg", False, False, ""), "PrixKg", TypeColonneNutriments.Autre))
        End If

        ' Nutrients in display order. WorkerDoWork fetches the same list again, so the nutrient
        ' keys of each row follow the column order.
        Dim liste As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage(False)

        For Each item As Nutriment In liste
            Dim nom As String = item.NomTraduction
            ' The name becomes part of a binding path, so spaces are replaced by underscores. For
            ' example, a translated name "A B" gives the cell key "NutrimentA_B" and the lock key
            ' "IsReadOnlyA_B".
            Dim nomBinding = Replace(item.NomTraduction, " ", "_")
            dgNutriment.Columns.Add(CreerColumn(nom, nomBinding, TypeColonneNutriments.Nutriment))

            ' The first pair starts the list through CreateListFromSingle, and every later pair is
            ' appended to it.
            If IsNothing(listeCodesNutriments) Then
                listeCodesNutriments = CreateListFromSingle(New With {.Code_nutriment = item.Code_nutriment, .Nom_nutriment = nomBinding})
            Else

                listeCodesNutriments.Add(New With {.Code_nutriment = item.Code_nutriment, .Nom_nutriment = nomBinding})
            End If
        Next

        pbMAJ.Value = 0
        ' Products and all their nutrient rows are read here on the UI thread, once per location,
        ' so the worker only filters lists already in memory.
        Select Case _quelProduit
            Case Declarations.Location.MONDIAL 'mondial

                listeProd = BaseRepository.ProduitMondialRepository.GetListeElements(False, False)
                'Récupère toutes les valeures nutriments
                sourceNutriments = (From nutrProd In Declarations.db.NutrimentProduitMondial Select nutrProd).ToList()

            Case Declarations.Location.NATIONAL 'national

                ' NATIONAL: non-obsolete products of CODE_PAYS_BASE sorted by name, with the
                ' nutrient rows of the same country.
                listeProd = (From prod In Declarations.db.ProduitNational Where prod.Obsolete = False And prod.Code_pays = CODE_PAYS_BASE Order By prod.Nom).ToList()
                'Récupère toutes les valeures nutriments

                sourceNutriments = (From nutrProd In Declarations.db.NutrimentProduitNational Where nutrProd.Code_pays = CODE_PAYS_BASE Select nutrProd).ToList()

            Case Declarations.Location.REGIONAL
                ' REGIONAL: the products and nutrient rows of CODE_REGION_BASE.
                listeProd = ProduitRegionalRepository.GetListeElementsParam(False, Declarations.CODE_REGION_BASE, True, False)
                sourceNutriments = (From nutrProd In Declarations.db.NutrimentProduitRegional Where nutrProd.Code_region = CODE_REGION_BASE Select nutrProd).ToList()
            Case Else
                ' Every other location, ELEVEUR included, takes products of the current technician
                ' and region. They must not be obsolete, not Mineral_carte, not of Statut 3 and
                ' not Regional. Nutrient rows are joined to those products on product, user and
                ' region.
                listeProd = (From prod In Declarations.db.Produit Where prod.Obsolete = False And prod.Mineral_carte = False And prod.Statut <> 3 And prod.Code_user = CODE_TECHNICIEN_BASE And prod.Code_region_user = CODE_REGION_BASE And prod.Regional.GetValueOrDefault = False Order By prod.Nom).ToList()
                'Récupère toutes les valeures nutriments
                sourceNutriments = (From nutrProd In Declarations.db.NutrimentProduit, prod As Produit In Declarations.db.Produit Where nutrProd.Code_user = CODE_TECHNICIEN_BASE And nutrProd.Code_region_user = CODE_REGION_BASE And prod.Regional.GetValueOrDefault = False And nutrProd.Code_produit = prod.Code_produit And nutrProd.Code_region_user = prod.Code_region_user And nutrProd.Code_user = prod.Code_user Select nutrProd).ToList()


        End Select


        ' The bar counts products, so WorkerDoWork reports a count of rows built rather than a
        ' percentage.
        With pbMAJ
            .Minimum = 0
            .Maximum = listeProd.Count
            .Value = 0
        End With

        grdChargement.Visibility = Visibility.Visible
        lblPatience.Visibility = Visibility.Visible

        ' A new worker per load, with the three handlers attached to this instance only.
        worker = New BackgroundWorker
        worker.WorkerReportsProgress = True
        worker.WorkerSupportsCancellation = True
        AddHandler worker.DoWork, AddressOf WorkerDoWork
        AddHandler worker.ProgressChanged, AddressOf WorkerProgressChanged
        AddHandler worker.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted
        worker.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Code exécuté lors du RunWorkerAsync de la BackgroundWorker
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub WorkerDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Called first on the worker thread, before any row value is rounded or stored.
        ChangerCultureInfo()
        Try
            ' Links between categories and nutrients; a product's nutrients are the links whose
            ' Code_categorie equals the product's.
            Dim listeCategories As List(Of NutrimentCategorie) = NutrimentCategorieRepository.GetListeElements()

            Dim listeNutriment As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage(False)

            ' The index runs from 0 to count minus 1. With no products the body never runs and
            ' both result lists stay Nothing.
            Dim nbProd As Integer = listeProd.Count - 1
            For index As Integer = 0 To nbProd
                Dim produitEnCours = listeProd.Item(index)


                'Créer une liste des nutriment pour cette catégorie

                Dim listeCodesNutrimentCategorie As List(Of Integer)

                ' Codes of the nutrients linked to this product's category. They decide both the
                ' Complet flag and which nutrient cells stay editable.
                listeCodesNutrimentCategorie = (From source As NutrimentCategorie In listeCategories Where source.Code_categorie = produitEnCours.Code_categorie Select source.Code_nutriment).ToList

                ' Two separate ExpandoObjects receive the same values, so editing the grid row
                ' leaves the snapshot untouched until a save copies values across.
                Dim newLigneEnCours As Object = New Dynamic.ExpandoObject
                Dim newLigneSource As Object = New Dynamic.ExpandoObject

                newLigneEnCours.Nom_produit = produitEnCours.Nom

                ' Code_produit holds the key field of the location's product table;
                ' EnregistrerLigne reads it back for every WHERE clause and insert.
                Select Case _quelProduit
                    Case Declarations.Location.ELEVEUR
                        newLigneEnCours.Code_produit = produitEnCours.Code_produit
                        newLigneSource.Code_produit = produitEnCours.Code_produit
                    Case Declarations.Location.REGIONAL
                        newLigneEnCours.Code_produit = produitEnCours.Code_produit_regional
                        newLigneSource.Code_produit = produitEnCours.Code_produit_regional
                    Case Declarations.Location.NATIONAL
                        newLigneEnCours.Code_produit = produitEnCours.Code_produit_national
                        newLigneSource.Code_produit = produitEnCours.Code_produit_national
                    Case Declarations.Location.MONDIAL
                        newLigneEnCours.Code_produit = produitEnCours.Code_produit_mondial
                        newLigneSource.Code_produit = produitEnCours.Code_produit_mondial

                End Select

                ' Complet starts True and turns False below when a category nutrient has no stored
                ' value.
                newLigneEnCours.Complet = True
                newLigneSource.Nom_produit = produitEnCours.Nom
                newLigneSource.Complet = True

                newLigneEnCours.Code_categorie = produitEnCours.Code_categorie
                newLigneSource.Code_categorie = produitEnCours.Code_categorie

                Dim listeNutrimentsProduits As IList

                ' This product's nutrient rows are filtered out of sourceNutriments by the same
                ' location key.
                Select Case _quelProduit

                    Case Declarations.Location.MONDIAL
                        listeNutrimentsProduits = (From nutrProd In sourceNutriments Where nutrProd.Code_produit_mondial = produitEnCours.Code_produit_mondial).ToList
                    Case Declarations.Location.NATIONAL
                        listeNutrimentsProduits = (From nutrProd In sourceNutriments Where nutrProd.Code_produit_national = produitEnCours.Code_produit_national).ToList

                    Case Declarations.Location.REGIONAL
                        listeNutrimentsProduits = (From nutrProd In sourceNutriments Where nutrProd.Code_produit_regional = produitEnCours.Code_produit_regional).ToList

                    Case Else
                        listeNutrimentsProduits = (From nutrProd In sourceNutriments Where nutrProd.Code_produit = produitEnCours.Code_produit).ToList

                End Select

                If _quelProduit = Declarations.Location.NATIONAL Or _quelProduit = Declarations.Location.REGIONAL Then

                    newLigneEnCours.Code_gescom = produitEnCours.Code_gescom
                    newLigneSource.Code_gescom = produitEnCours.Code_gescom

                End If

                If _quelProduit <> Declarations.Location.MONDIAL Then

                    ' With Prix_ms set, the stored price is shown unchanged; otherwise it is
                    ' scaled by the product's dry matter value.
                    If CBool(produitEnCours.Prix_ms) = True Then
                        produitEnCours.Prix_affichage = Val(produitEnCours.Prix_kg)

                    Else

                        ' Takes the value of the nutrient whose code is CodesNutriments.MS;
                        ' MSProduit stays 0 when the product has none.
                        Dim MSProduit As Single = 0
                        If Not IsNothing(listeNutrimentsProduits) Then
                            For Each nutrimentMs In listeNutrimentsProduits
                                If nutrimentMs.Code_nutriment = CodesNutriments.MS Then
                                    MSProduit = Val(nutrimentMs.Valeur)
                                    Exit For
                                End If
                            Next

                        End If
                        ' Example: Prix_kg 0.25 and MS 80 give 0.25 × 80 / 100 = 0.20 shown. When
                        ' the price or MS is 0, Prix_affichage keeps whatever value the product
                        ' already held. EnregistrerLigne divides the same way back before storing.
                        If Val(produitEnCours.Prix_kg) <> 0 And Val(MSProduit) <> 0 Then
                            produitEnCours.Prix_affichage = Val(produitEnCours.Prix_kg) * MSProduit / 100

                        End If
                    End If


                    ' The PrixMs and PrixKg keys exist only outside MONDIAL, matching the columns
                    ' built in PageLoaded.
                    newLigneEnCours.PrixMs = produitEnCours.Prix_ms
                    newLigneSource.PrixMs = produitEnCours.Prix_ms

                    newLigneEnCours.PrixKg = produitEnCours.Prix_affichage
                    newLigneSource.PrixKg = produitEnCours.Prix_affichage

                End If


                ' Every nutrient gets one Nutriment key and one IsReadOnly key, in display order,
                ' whether or not the product has a value for it.
                For Each nutrimentCourant As Nutriment In listeNutriment

                    Dim valeurNutrimentProduit As String = ""

                    ' Nothing when the product has no row for this nutrient. Two rows for the same
                    ' nutrient make SingleOrDefault throw; the Catch below logs it and the loop
                    ' ends there.
                    Dim nutrimentDuProduit = (From nutrProd In listeNutrimentsProduits Where nutrProd.code_nutriment = nutrimentCourant.Code_nutriment).SingleOrDefault

                    If Not IsNothing(nutrimentDuProduit) Then


                        ' Arrondi's result becomes the cell text. A missing value stays as the
                        ' empty string, which turns the cell red.
                        valeurNutrimentProduit = Arrondi(nutrimentDuProduit.Valeur)

                    Else 'Si la nutriment n'existe pas pour le produit
                        'Selon la catégorie

                        If listeCodesNutrimentCategorie.Contains(nutrimentCourant.Code_nutriment) Then
                            ' Only a missing nutrient that belongs to the product's category makes
                            ' the row incomplete; a missing nutrient outside it does not.
                            newLigneEnCours.Complet = False
                            newLigneSource.Complet = False
                        End If

                    End If

                    Dim valeurNutriment = Replace(nutrimentCourant.NomTraduction, " ", "_")
                    ' Keys are added through IDictionary because their names come from data. The
                    ' same key and value go into both rows, and two nutrients whose names give the
                    ' same key would make Add throw.
                    CType(newLigneEnCours, IDictionary(Of String, Object)).Add("Nutriment" & valeurNutriment, valeurNutrimentProduit)
                    CType(newLigneSource, IDictionary(Of String, Object)).Add("Nutriment" & valeurNutriment, valeurNutrimentProduit)

                    'Vérifie si on doit verrouiller les cellules
                    Dim isReadOnly As String
                    ' A nutrient outside the product's category is locked. Assigning the Boolean
                    ' to a String stores "True" or "False", which BeginningEdit,
                    ' VerifierTableNutriments and the grey trigger all compare as text.
                    Dim ispresent As Boolean = False
                    For Each element In listeCodesNutrimentCategorie
                        If element = nutrimentCourant.Code_nutriment Then
                            ispresent = True
                            Exit For
                        End If
                    Next
                    If ispresent = True Then
                        isReadOnly = False
                    Else
                        isReadOnly = True
                    End If

                    CType(newLigneEnCours, IDictionary(Of String, Object)).Add("IsReadOnly" & valeurNutriment, isReadOnly)
                    CType(newLigneSource, IDictionary(Of String, Object)).Add("IsReadOnly" & valeurNutriment, isReadOnly)

                Next


                ' The first row starts each list. The grid does not see the lists until
                ' WorkerRunWorkerCompleted binds them.
                If IsNothing(listeResultatsEnCours) Then
                    listeResultatsEnCours = CreateListFromSingle(newLigneEnCours)
                Else

                    listeResultatsEnCours.Add(newLigneEnCours)
                End If

                If IsNothing(listeResultatsSource) Then
                    listeResultatsSource = CreateListFromSingle(newLigneSource)
                Else

                    listeResultatsSource.Add(newLigneSource)
                End If
                ' The progress value is the number of rows built so far, and the state is the text
                ' shown on the loading panel.
                sender.ReportProgress(index + 1, TraitementChaines.Traduire("Récupération ", False, False, "") & produitEnCours.Nom)

                ' Cancellation is checked only after each product, so the row just built stays in
                ' both lists.
                If worker.CancellationPending Then
                    e.Cancel = True
                    Return
                End If

            Next


        Catch ex As Exception
            ' Any exception ends the loop after logging. The worker still completes without error,
            ' and the rows built so far are shown.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())

        End Try

    End Sub

    ''' <summary>
    ''' Code exécuté lors du ReportProgress de la BackgroundWorker
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Runs on the UI thread. For example, after the third of 40 products the bar stands at 3
        ' and the label reads "3/40".
        pbMAJ.Value = e.ProgressPercentage
        If Not IsNothing(e.UserState) Then
            lblTechnicien.Text = e.UserState.ToString
        End If
        lblProgress.Text = pbMAJ.Value & "/" & listeProd.Count

    End Sub

    ''' <summary>
    ''' Code exécuté lors du RunWorkerCompleted de la BackgroundWorker
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' On cancel with a parent page, the page navigates back to it, or closes the hosting
        ' window when there is no navigation service. Without a parent page, the rows built so far
        ' are shown as at a normal end.
        If e.Cancelled Then

            If Not IsNothing(ParentPage) Then
                Mouse.OverrideCursor = Cursors.Arrow
                If Not IsNothing(Me.NavigationService) Then
                    Me.NavigationService.Navigate(ParentPage)
                Else
                    ' Treats the page as the direct content of a Window.
                    CType(Me.Parent, Window).Close()
                End If

                Return
            End If


        End If

        ' ItemsSource is reset to Nothing first so the grid rebinds to the list built by this run.
        dgNutriment.ItemsSource = Nothing
        dgNutriment.ItemsSource = listeResultatsEnCours

        dgNutriment.UpdateLayout()
        dgNutriment.Visibility = Visibility.Visible

        ' The grid offers no blank row for adding; rows exist only for loaded products.
        dgNutriment.CanUserAddRows = False

        ' The product name column, added first, stays in view when scrolling across the nutrient
        ' columns.
        dgNutriment.FrozenColumnCount = 1

        lblPatience.Visibility = Visibility.Collapsed
        grdChargement.Visibility = Visibility.Collapsed

        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

#End Region

#Region "Evènements"

    ''' <summary>
    ''' Evènement au clic sur le bouton de fermeture qui ferme la fenêtre
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick

        ' Yes saves, but a failed save keeps the page open. Cancel keeps the page, and No goes on
        ' and drops the edits.
        If ModificationApportee() Then
            Dim resultMessage As MsgBoxResult = MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)
            If resultMessage = MsgBoxResult.Yes Then
                If EnregistrerModifications() = False Then
                    Return False
                End If
            ElseIf resultMessage = MsgBoxResult.Cancel Then
                Return False
            End If
        End If
        ' Reached whenever the close goes ahead, before the parent page is chosen.
        GestionBase.OpenBaseSandifeed(False)


        If Not IsNothing(Me.ParentPage) Then

            ' With a navigation service, a new Param_Produit set to the same screen replaces the
            ' old parent, so the page returned to is loaded afresh rather than reused.
            If Not IsNothing(Me.NavigationService) Then
                'Recrée l'objet pour le réinitialiser, si on arrive sur un DataGrid sans objet c'est OKs
                Dim affichagePageActuel As Declarations.Location
                affichagePageActuel = ParentPage.EcranProduitEnCours
                ParentPage = New Param_Produit
                ParentPage.SetProduit(affichagePageActuel, 0, False)
            End If
            ' Only the Fermer button itself leaves the page and gets True. Any other sender, such
            ' as the page passed by NavigationServiceNavigating, gets False after the steps above.
            If sender.Equals(Me.ucBandeauButtons.btnFermer) Then
                If Not IsNothing(Me.NavigationService) Then
                    Me.NavigationService.Navigate(Me.ParentPage)
                Else
                    ' Without navigation, the parent reloads its list before the hosting window
                    ' closes.
                    Me.ParentPage.ChargerListeElement(0, False)
                    CType(Me.Parent, Window).Close()
                End If
                Return True
            Else
                Return False
            End If
        Else

            ' Without a parent page there is nowhere to go back to, and False is returned.
            Return False
        End If

    End Function

#Region "Clic sur Cellule --> detecter cellule et definir la couleur de fond"
    ''' <summary>
    ''' Cancels edits on locked nutrient cells. The column's binding path is turned into the row's
    ''' lock key, e.g. "NutrimentX" gives "IsReadOnlyX", and a "True" there cancels. Other columns
    ''' are never blocked here.
    ''' </summary>
    Private Sub DgNutrimentBeginningEdit(sender As Object, e As System.Windows.Controls.DataGridBeginningEditEventArgs) Handles dgNutriment.BeginningEdit

        Try
            'Gestion du clic sur la cellule
            Dim element = e.Row.DataContext
            If Not IsNothing(element) Then
                ' The cast expects a bound column; every column made by CreerColumn is a text or
                ' check box column with a Binding.
                Dim bindingColonne As Binding = CType(e.Column, DataGridBoundColumn).Binding
                If Not IsNothing(bindingColonne) AndAlso Not IsNothing(bindingColonne.Path) Then
                    Dim bindingPath As String = bindingColonne.Path.Path
                    If bindingPath.Contains("Nutriment") Then

                        bindingPath = Replace(bindingPath, "Nutriment", "IsReadOnly")
                        Dim isReadOnly As String = CType(element, IDictionary(Of String, Object))(bindingPath)
                        If isReadOnly = "True" Then
                            e.Cancel = True
                        Else

                            e.Cancel = False
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())

        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Evènement lors de la fin d'édition du cellule du datagrid
    ''' </summary>
    ''' <param name="sender" ></param>
    ''' <param name="e" ></param>
    ''' <remarks></remarks>
    Private Sub DgNutrimentCellEditEnding(sender As Object, e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgNutriment.CellEditEnding

        Try
            ' Recomputes Complet for the selected row, then decides from both lists whether the
            ' Save button shows.
            VerifierTableNutriments(dgNutriment.SelectedItem)
            dgNutriment.UpdateLayout()
            'Vérifie les modifications apportées
            VerifierModifications()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())

        End Try
    End Sub
    ''' <summary>
    ''' Vérifie si la ligne passé en paramètre est complet à partir des catégories
    ''' </summary>
    ''' <param name="ligneProduit"></param>
    ''' <remarks></remarks>
    Private Sub VerifierTableNutriments(ligneProduit As Object)
        Try

            ' Complet is reset to True and set to False at the first nutrient key whose value is
            ' Nothing or empty and whose lock key is "False", i.e. an editable category nutrient
            ' left blank. Blank locked cells never make a row incomplete.
            ligneProduit.Complet = True
            For index As Integer = 0 To CType(ligneProduit, IDictionary(Of String, Object)).Count - 1
                'Parcourir les colonnes
                'Si c'est un nutriment
                If CType(ligneProduit, IDictionary(Of String, Object)).ElementAt(index).Key.Contains("Nutriment") Then
                    If IsNothing(CType(ligneProduit, IDictionary(Of String, Object)).ElementAt(index).Value) OrElse CType(ligneProduit, IDictionary(Of String, Object)).ElementAt(index).Value = "" Then
                        Dim bindingPath As String = Replace(CType(ligneProduit, IDictionary(Of String, Object)).ElementAt(index).Key, "Nutriment", "IsReadOnly")
                        Dim locked As String = CType(ligneProduit, IDictionary(Of String, Object))(bindingPath)
                        If locked = "False" Then
                            ligneProduit.Complet = False
                            Exit For
                        End If

                    End If
                End If


            Next


        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())

        End Try
    End Sub

    ''' <summary>
    ''' True as soon as one row differs from its snapshot: first EstClassEgal compares whole rows,
    ''' then LigneModifie compares field by field. With nothing loaded it returns False.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If Not IsNothing(listeResultatsEnCours) Then
            For noProduit As Integer = 0 To listeResultatsEnCours.Count - 1
                If Not EstClassEgal(listeResultatsEnCours(noProduit), listeResultatsSource(noProduit)) Then
                    Return True
                End If
            Next

            'Parcourir la liste affichage et détecter si on trouve une ligne qui a été modifiée
            For noProduit As Integer = 0 To listeResultatsEnCours.Count - 1

                'Parcourir chaque valeur pour détecter une modification

                If LigneModifie(noProduit) Then
                    Return True
                End If
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' Compare la ligne actuelle à la ligne source, vrai si une valeur a été modifiée
    ''' </summary>
    ''' <param name="noProduit">Index de la ligne</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LigneModifie(noProduit As Integer) As Boolean
        Try
            EcritLog("noProduit" & noProduit)

            ' Only keys containing nutriment, prix or gescom (checked in lower case) are compared.
            ' Names, codes, Complet and IsReadOnly keys never count as changes.
            Dim count As Integer = CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).Count
            For noNutriment As Integer = 0 To count - 1
                Dim libelle = LCase(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(noNutriment).Key)

                If libelle.Contains("nutriment") Or libelle.Contains("prix") Or libelle.Contains("gescom") Then

                    Dim objTrouve = Nothing
                    ' The snapshot key is found by name. The loop is bounded by the grid row's key
                    ' count, which equals the snapshot's because both rows get the same keys.
                    For compteur As Integer = 0 To count - 1

                        If CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(noNutriment).Key = CType(listeResultatsSource(noProduit), IDictionary(Of String, Object)).ElementAt(compteur).Key Then
                            objTrouve = CType(listeResultatsSource(noProduit), IDictionary(Of String, Object)).ElementAt(compteur)
                            Exit For
                        End If

                    Next


                    If Not IsNothing(objTrouve) Then

                        ' IsEquals decides whether the value changed; a key absent from the
                        ' snapshot is ignored.
                        If Not IsEquals(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(noNutriment).Value, objTrouve.Value) Then

                            Return True
                        End If
                    End If
                End If
            Next

            Return False

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            ' An exception reports the row as unchanged, so it is neither saved nor counted as a
            ' change.
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Writes every changed row. Returns False when a row fails to save or something else throws,
    ''' which also keeps the page open in BtnFermerClick.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        Try
            'Parcourir la liste affichage et détecter si on trouve une ligne qui a été modifiée
            For noProduit As Integer = 0 To listeResultatsEnCours.Count - 1
                If LigneModifie(noProduit) Then
                    If Not EnregistrerLigne(noProduit) Then Return False
                End If

            Next
            ' Hidden only once every changed row has been written.
            ucBandeauButtons.CacherBtnEnregistrer()

            Return True

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())

            Return False

        End Try
    End Function


    ''' <summary>
    ''' Enregistre les modifications apportées
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>

    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        ' After a failure the Save button stays as it was and the failed row's edits remain
        ' pending.
        EnregistrerModifications()

    End Sub


    ''' <summary>
    ''' Permet de sauvegarder toutes les données de la ligne
    ''' </summary>
    ''' <param name="noProduit">Index de la ligne</param>
    ''' <remarks></remarks>
    Private Function EnregistrerLigne(noProduit As Integer) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' Copy of the source row, put back if a statement fails so the edits still show as unsaved.
        Dim ligneSourceAvant As New Dictionary(Of String, Object)(CType(listeResultatsSource(noProduit), IDictionary(Of String, Object)))
        Try

            Dim code_produit As Integer
            Dim tableApp = ""

            'Récupère les catégories

            Dim listeCategorieMS As List(Of Integer) = (From source In Declarations.db.Categorie Where source.MS Select codeCategorieMS = source.Code_categorie).ToList

            Dim listeNutrimentProduit As IList

            ' tableApp is the suffix of the table and key column names. ELEVEUR uses PRODUIT and
            ' Code_produit, REGIONAL uses PRODUIT_REGIONAL and Code_produit_REGIONAL, and
            ' NUTRIMENT_PRODUIT follows the same pattern. The list type matches the location's
            ' nutrient table.
            Select Case _quelProduit
                Case Declarations.Location.ELEVEUR
                    'On crée une nouvelle ligne NUTRIMENT_PRODUIT
                    listeNutrimentProduit = New List(Of NutrimentProduit)
                    tableApp = ""
                Case Declarations.Location.REGIONAL
                    'On crée une nouvelle ligne NUTRIMENT_PRODUIT
                    listeNutrimentProduit = New List(Of NutrimentProduitRegional)
                    tableApp = "_REGIONAL"
                Case Declarations.Location.NATIONAL
                    'On crée une nouvelle ligne NUTRIMENT_PRODUIT
                    listeNutrimentProduit = New List(Of NutrimentProduitNational)
                    tableApp = "_NATIONAL"
                Case Declarations.Location.MONDIAL
                    'On crée une nouvelle ligne NUTRIMENT_PRODUIT
                    listeNutrimentProduit = New List(Of NutrimentProduitMondial)
                    tableApp = "_MONDIAL"
                Case Else
                    listeNutrimentProduit = Nothing

            End Select


            'Recherche du code produit et du code catégorie
            For index As Integer = 0 To CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).Count - 1

                ' Code_produit and Code_categorie are read from the grid row. They were copied
                ' there at load and have no column, so edits cannot change them.
                If CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Key = "Code_produit" Then
                    code_produit = CInt(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value)
                    Exit For
                End If
            Next
            Dim code_categorie As Integer
            For index As Integer = 0 To CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).Count - 1

                If CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Key = "Code_categorie" Then
                    code_categorie = CInt(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value)
                    Exit For
                End If
            Next

            'Recherche du produit dans la BDD
            Dim produitBDD

            Select Case _quelProduit

                Case Declarations.Location.ELEVEUR
                    produitBDD = (From source In Declarations.db.Produit Where source.Code_produit = code_produit And source.Code_user = CODE_TECHNICIEN_BASE And source.Code_region_user = CODE_REGION_BASE And source.Statut <> 3).SingleOrDefault()
                Case Declarations.Location.REGIONAL
                    produitBDD = ProduitRegionalRepository.GetListeProduitsRegionaux(code_produit)
                Case Declarations.Location.NATIONAL
                    produitBDD = (From source In Declarations.db.ProduitNational Where source.Code_produit_national = code_produit And source.Code_pays = CODE_PAYS_BASE).SingleOrDefault()


                Case Declarations.Location.MONDIAL

                    produitBDD = Nothing
                Case Else
                    produitBDD = Nothing
            End Select

            'Parcourir chaque valeure
            Dim prixKg As Single? = Nothing
            Dim prixMs As Boolean = False
            Dim GesCom As String = String.Empty

            Dim MS As Single? = Nothing
            'Récupère le prixKg & PrixMs
            For index As Integer = 0 To CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).Count - 1
                Dim libelle As String = CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Key
                If libelle = "Code_gescom" Then

                    GesCom = CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value

                ElseIf libelle = "PrixKg" Then
                    ' The comma is turned into a dot before Val, which reads only a dot as decimal
                    ' separator; e.g. "0,176" gives 0.176.
                    prixKg = CSng(Val(Replace(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value, ",", ".")))
                ElseIf libelle = "PrixMs" Then
                    ' CBool reads the check box's Boolean, or the text "True" or "False" left by
                    ' an import.
                    prixMs = CBool(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value)
                ElseIf libelle.Contains("Nutriment") Then

                    ' Keeps the dry matter value for the price conversion after the loop. Dry
                    ' matter is found by its code, as at load, since the key is the translated name.
                    If libelle = "Nutriment" & (From c In listeCodesNutriments Where c.Code_nutriment = CodesNutriments.MS Select c.Nom_nutriment).FirstOrDefault Then
                        MS = CSng(Val(Replace(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value, ",", ".")))
                    End If

                    ' One entity per nutrient key of the row, queued only when its value differs
                    ' from the snapshot.
                    Dim nouveauNutrimentProduit

                    Select Case _quelProduit
                        Case Declarations.Location.ELEVEUR
                            nouveauNutrimentProduit = New NutrimentProduit
                            nouveauNutrimentProduit.Code_produit = code_produit
                        Case Declarations.Location.REGIONAL
                            nouveauNutrimentProduit = New NutrimentProduitRegional
                            nouveauNutrimentProduit.Code_produit_regional = code_produit
                        Case Declarations.Location.NATIONAL
                            nouveauNutrimentProduit = New NutrimentProduitNational
                            nouveauNutrimentProduit.Code_produit_national = code_produit
                        Case Declarations.Location.MONDIAL
                            nouveauNutrimentProduit = New NutrimentProduitMondial
                            nouveauNutrimentProduit.Code_produit_mondial = code_produit

                        Case Else
                            nouveauNutrimentProduit = Nothing

                    End Select


                    ' Removing "Nutriment" from the key gives the binding name, which
                    ' listeCodesNutriments turns into the code. The key is taken from the snapshot
                    ' at the same index, which relies on both rows keeping the same key order.
                    Dim indexNutriment = Replace(CType(listeResultatsSource(noProduit), IDictionary(Of String, Object)).ElementAt(index).Key, "Nutriment", "")
                    nouveauNutrimentProduit.Code_nutriment = (From source In listeCodesNutriments Where source.Nom_nutriment = indexNutriment Select source.Code_nutriment).SingleOrDefault
                    ' Compared as loaded text. An empty snapshot value means no row was stored, so
                    ' Valeur_precedente stays Nothing and the final loop inserts.
                    If CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value <> CType(listeResultatsSource(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value Then

                        If CType(listeResultatsSource(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value = "" Then
                            nouveauNutrimentProduit.Valeur_precedente = Nothing

                            If listeCategorieMS.Contains(code_categorie) And nouveauNutrimentProduit.Code_nutriment <> 1 And nouveauNutrimentProduit.Code_nutriment <> 37 Then
                                nouveauNutrimentProduit.Ms = True
                            Else

                                nouveauNutrimentProduit.Ms = False

                            End If

                        Else

                            ' For an existing value, Valeur_precedente keeps the old number, so
                            ' the final loop updates or deletes rather than inserting.
                            nouveauNutrimentProduit.Valeur_precedente = Val(Replace(CType(listeResultatsSource(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value, ",", "."))

                        End If


                        ' An emptied cell gives Valeur Nothing, which the final loop turns into a
                        ' DELETE whatever the old value was.
                        If CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value = "" Then
                            nouveauNutrimentProduit.Valeur = Nothing
                        Else
                            nouveauNutrimentProduit.Valeur = Val(Replace(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value, ",", "."))

                        End If
                        ' Marks the field as saved in the source row straight away, so
                        ' LigneModifie no longer reports it and a second save does not queue it
                        ' again. The Catch below undoes this if a statement fails.
                        CType(listeResultatsSource(noProduit), IDictionary(Of String, Object))(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Key) = CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value
                        listeNutrimentProduit.Add(nouveauNutrimentProduit)


                    End If
                End If
            Next

            ' NATIONAL and REGIONAL only: Code_gescom is written with single quotes doubled inside
            ' the SQL literal and statut 2, and then copied into the snapshot. For example,
            ' REGIONAL gives UPDATE PRODUIT_REGIONAL … where Code_produit_REGIONAL = code and
            ' Code_region = CODE_REGION_BASE.
            If _quelProduit = Declarations.Location.NATIONAL Or _quelProduit = Declarations.Location.REGIONAL Then
                Dim requeteGesCom As String = "UPDATE PRODUIT" & tableApp
                requeteGesCom &= " set Code_gescom = '" & Replace(GesCom, "'", "''") & "', statut = 2 where Code_produit" & tableApp & " =  " & code_produit
                Select Case _quelProduit

                    Case Declarations.Location.NATIONAL
                        requeteGesCom &= " and Code_pays = " & CODE_PAYS_BASE
                    Case Declarations.Location.REGIONAL
                        requeteGesCom &= " and Code_region = " & CODE_REGION_BASE

                End Select
                myBaseConnector.LanceRequete(requeteGesCom)

                For index As Integer = 0 To CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).Count - 1
                    Dim libelle As String = CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Key

                    If libelle = "Code_gescom" Then

                        CType(listeResultatsSource(noProduit), IDictionary(Of String, Object))(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Key) = CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value

                        Exit For
                    End If
                Next


            End If

            ' The price update runs for every location except MONDIAL whenever the row is saved,
            ' even when only a nutrient changed.
            If _quelProduit <> Declarations.Location.MONDIAL Then

                If Not prixMs Then

                    If Not IsNothing(MS) AndAlso MS <> 0 Then
                        ' Undoes the scaling applied at load: a shown 0.176 with MS 88 is stored
                        ' as 0.176 × 100 / 88 = 0.20. MS comes from the dry matter field read
                        ' in the loop above. When the row has no such field, MS stays
                        ' Nothing, and when it is empty MS is 0 (the load skips the scaling
                        ' too); either way the typed price is stored unchanged.
                        prixKg = (prixKg * 100) / MS

                    End If
                End If

                ' The price is written with a dot decimal separator whatever the culture, and
                ' Prix_ms as 1 or 0, with statut 2.
                Dim requete As String = "UPDATE PRODUIT" & tableApp
                requete &= " set Prix_kg = " & Replace(prixKg.ToString(), ",", ".") & ", "
                requete &= "Prix_ms = "
                If prixMs Then
                    requete &= "1"
                Else
                    requete &= "0"
                End If
                requete &= ",statut = 2 where Code_produit" & tableApp & " =  " & code_produit
                Select Case _quelProduit

                    Case Declarations.Location.ELEVEUR
                        requete &= " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE

                    Case Declarations.Location.NATIONAL
                        requete &= " and Code_pays = " & CODE_PAYS_BASE
                    Case Declarations.Location.REGIONAL
                        requete &= " and Code_region = " & CODE_REGION_BASE

                End Select
                myBaseConnector.LanceRequete(requete)

                'Récupère les valeurs recalculé depuis listeResultatsSource
                Dim cpt As Integer = 0
                ' Copies PrixMs and PrixKg into the snapshot and stops once both have been found.
                For index As Integer = 0 To CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).Count - 1
                    Dim libelle As String = CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Key
                    If libelle = "PrixMs" Or libelle = "PrixKg" Then

                        CType(listeResultatsSource(noProduit), IDictionary(Of String, Object))(CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Key) = CType(listeResultatsEnCours(noProduit), IDictionary(Of String, Object)).ElementAt(index).Value
                        cpt = cpt + 1
                        If cpt = 2 Then
                            Exit For
                        End If

                    End If
                Next
            End If


            ' Each queued entity becomes one statement. Valeur Nothing gives a DELETE, and
            ' Valeur_precedente Nothing gives an INSERT. Otherwise an UPDATE stores both values
            ' with statut 2. The location filters and Gere_par follow _quelProduit.
            For Each nutrimentAEnregistrer In listeNutrimentProduit

                If IsNothing(nutrimentAEnregistrer.Valeur) Then 'On supprime
                    Dim supprimeRequete As String = "Delete from NUTRIMENT_PRODUIT" & tableApp & " where Code_produit" & tableApp & " = " & code_produit & " and  Code_nutriment = " & nutrimentAEnregistrer.Code_nutriment

                    Select Case _quelProduit


                        Case Declarations.Location.ELEVEUR
                            supprimeRequete &= " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                        Case Declarations.Location.REGIONAL
                            supprimeRequete &= " and Code_region = " & CODE_REGION_BASE
                        Case Declarations.Location.NATIONAL
                            supprimeRequete &= " and Code_pays = " & CODE_PAYS_BASE


                    End Select

                    myBaseConnector.LanceRequete(supprimeRequete)

                ElseIf IsNothing(nutrimentAEnregistrer.Valeur_precedente) Then
                    'Existait pas, on créer
                    Dim requeteNutriment As String = "Insert into NUTRIMENT_PRODUIT" & tableApp
                    'Rajoute les colones
                    requeteNutriment &= " (Code_produit" & tableApp & ",Code_nutriment,Valeur,Valeur_precedente,ms,Statut"

                    Select Case _quelProduit


                        Case Declarations.Location.ELEVEUR
                            requeteNutriment &= ",Code_user,Code_region_user,Gere_par"
                        Case Declarations.Location.REGIONAL
                            requeteNutriment &= ",Code_region,Gere_par"
                        Case Declarations.Location.NATIONAL
                            requeteNutriment &= ",Code_pays,Gere_par"

                    End Select

                    ' Values follow the column list: product key, nutrient code, value with a dot
                    ' separator, Null as previous value, ms as 1 or 0, then statut 1.
                    requeteNutriment &= ") Values (" & code_produit & "," & nutrimentAEnregistrer.Code_nutriment & "," & Replace(nutrimentAEnregistrer.Valeur.ToString(), ",", ".") & ",Null,"
                    If nutrimentAEnregistrer.Ms Then
                        requeteNutriment &= "1," & 1
                    Else
                        requeteNutriment &= "0," & 1

                    End If

                    ' Then come the location columns: technician and region with 'T', region with
                    ' 'R', or country with 'N'. Any other location closes the list with no extra
                    ' values, matching the column list above.
                    Select Case _quelProduit


                        Case Declarations.Location.ELEVEUR
                            requeteNutriment &= "," & CODE_TECHNICIEN_BASE & "," & CODE_REGION_BASE & ",'T')"
                        Case Declarations.Location.REGIONAL
                            requeteNutriment &= "," & CODE_REGION_BASE & ",'R')"
                        Case Declarations.Location.NATIONAL
                            requeteNutriment &= "," & CODE_PAYS_BASE & ",'N')"
                        Case Else
                            requeteNutriment &= ")"

                    End Select
                    myBaseConnector.LanceRequete(requeteNutriment)

                Else
                    ' Updates the existing row with the new and previous values. MONDIAL gets no
                    ' Gere_par and no location filter, only the product and nutrient.
                    Dim requeteNutriment As String = "Update NUTRIMENT_PRODUIT" & tableApp & " set Valeur = " & Replace(nutrimentAEnregistrer.Valeur.ToString(), ",", ".") & ",Valeur_precedente = " & Replace(nutrimentAEnregistrer.Valeur_precedente.ToString(), ",", ".") & ",Statut = " & 2

                    Select Case _quelProduit


                        Case Declarations.Location.ELEVEUR
                            requeteNutriment &= ",Gere_par='T' where Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE & " and "
                        Case Declarations.Location.REGIONAL
                            requeteNutriment &= ",Gere_par='R' where Code_region = " & CODE_REGION_BASE & " and "
                        Case Declarations.Location.NATIONAL
                            requeteNutriment &= ",Gere_par='N' where Code_pays = " & CODE_PAYS_BASE & " and "

                        Case Declarations.Location.MONDIAL
                            requeteNutriment &= " where "

                    End Select
                    requeteNutriment &= " Code_produit" & tableApp & "=" & code_produit & " and Code_nutriment = " & nutrimentAEnregistrer.Code_nutriment
                    myBaseConnector.LanceRequete(requeteNutriment)


                End If

            Next

            ' Only when at least one nutrient was queued does the product get the current date in
            ' Date_modif and statut 2.
            If Not IsNothing(listeNutrimentProduit) Then

                If listeNutrimentProduit.Count > 0 Then

                    Dim requeteStatut As String = "Update produit" & tableApp & " set Date_modif = '" & Format(Date.Now, "yyyy/MM/dd") & "', statut = 2 where "
                    requeteStatut &= " code_produit" & tableApp & "=" & code_produit

                    Select Case _quelProduit

                        Case Declarations.Location.ELEVEUR
                            requeteStatut &= " and Code_user = " & CODE_TECHNICIEN_BASE & " and Code_region_user = " & CODE_REGION_BASE
                        Case Declarations.Location.REGIONAL
                            requeteStatut &= " and Code_region = " & CODE_REGION_BASE
                        Case Declarations.Location.NATIONAL
                            requeteStatut &= " and Code_pays = " & CODE_PAYS_BASE

                    End Select
                    myBaseConnector.LanceRequete(requeteStatut)
                End If
            End If

            Return True
        Catch ex As Exception
            ' The error is shown and logged, the source row is put back as it was, and False
            ' makes EnregistrerModifications stop and report the failure.
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            For Each champ In ligneSourceAvant
                CType(listeResultatsSource(noProduit), IDictionary(Of String, Object))(champ.Key) = champ.Value
            Next
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Export les données de la vues vers un fichier excel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnExportClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnExportClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim nomFichierExt As String = ""
        Dim messageSauvegarde As String = ""


        ' The message and the file name both follow the location; any other location leaves them
        ' empty.
        Select Case Me._quelProduit
            Case Declarations.Location.ELEVEUR
                messageSauvegarde = TraitementChaines.Traduire("Voulez-vous extraire les produits ?", False, False, "")
            Case Declarations.Location.REGIONAL
                messageSauvegarde = TraitementChaines.Traduire("Voulez-vous extraire les produits clients ?", False, False, "")
            Case Declarations.Location.NATIONAL
                messageSauvegarde = TraitementChaines.Traduire("Voulez-vous extraire les produits nationaux ?", False, False, "")
            Case Declarations.Location.MONDIAL
                messageSauvegarde = TraitementChaines.Traduire("Voulez-vous extraire les produits mondiaux ?", False, False, "")
        End Select

        If MsgBox(messageSauvegarde, MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
            Exit Sub
        End If

        Mouse.OverrideCursor = Cursors.Wait

        Select Case Me._quelProduit
            Case Declarations.Location.ELEVEUR
                nomFichierExt = REP_TEMP & "Produits_nutriments.txt"
            Case Declarations.Location.REGIONAL
                nomFichierExt = REP_TEMP & "Produits_clients_nutriments.txt"
            Case Declarations.Location.NATIONAL
                nomFichierExt = REP_TEMP & "Produits_nationaux_nutriments.txt"
            Case Declarations.Location.MONDIAL
                nomFichierExt = REP_TEMP & "Produits_mondiaux_nutriments.txt"
        End Select

        ' An existing file with the .txt name is deleted first.
        If Dir(nomFichierExt) <> "" Then 'Le fichier existe, on l'efface
            IO.File.Delete(nomFichierExt)

        End If

        ' ExtractionProduit takes the name ByRef, so the message shows the name actually written,
        ' which ends in .xls when Excel could be reached.
        If ExtractionProduit(nomFichierExt) Then
            Mouse.OverrideCursor = Cursors.Arrow
            MsgBox(TraitementChaines.Traduire("Extraction terminée", False, False, "") & " : " & nomFichierExt, MsgBoxStyle.OkOnly, Nothing)
        Else
            Mouse.OverrideCursor = Cursors.Arrow
            MsgBox(TraitementChaines.Traduire("Impossible de supprimer ou générer le fichier, il doit être occupé", False, False, "") & " : (" & nomFichierExt & ")", MsgBoxStyle.OkOnly, Nothing)
        End If


    End Sub

    ''' <summary>
    ''' Exporte dans un fichier la vue actuelle
    ''' </summary>
    ''' <param name="nomFichierExt">Le chemin du fichier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ExtractionProduit(ByRef nomFichierExt As String) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Try
            Dim xlApp As Object = Nothing
            Dim isOk As Boolean = True

            Dim isSavebyXLS As Boolean = False
            Dim erreur As Boolean = False
            Try
                erreur = False
                ' Attaches to a running Excel first. If none answers, one is started and
                ' isSavebyXLS is set, so only an instance started here is quit at the end.
                xlApp = GetObject(, "Excel.Application")
                ControleVersionExcel(xlApp)
            Catch
                erreur = True
            End Try

            If erreur = True Then ' Excel n'est pas en route
                Try
                    xlApp = CreateObject("Excel.Application")
                    isSavebyXLS = True
                Catch
                    isOk = False
                End Try
            End If

            ' With Excel available, the last three characters become xls; e.g.
            ' "Produits_nutriments.txt" becomes "Produits_nutriments.xls". The content is
            ' tab-separated text either way.
            If isOk Then
                nomFichierExt = Left(nomFichierExt, nomFichierExt.Length - 3) & "xls"
            End If

            'Lance l'ouverture du fichier excel
            Using writer As New IO.StreamWriter(nomFichierExt, False, System.Text.Encoding.GetEncoding(1251))
                'Extrait les colonnes


                Dim ligne As String = ""
                ' Header line: each column header followed by a tab, in column order.
                For Each element In dgNutriment.Columns
                    ligne &= element.Header.ToString & vbTab

                Next

                writer.WriteLine(ligne)
                For Each element In dgNutriment.ItemsSource
                    ligne = ""
                    For index As Integer = 0 To CType(element, IDictionary(Of String, Object)).Count - 1
                        Dim bindingPath As String = CType(element, IDictionary(Of String, Object)).ElementAt(index).Key
                        ' Only name, Nutriment, Prix and Code_gescom keys are written. In row
                        ' order they come as name, Code_gescom, PrixMs, PrixKg, then the
                        ' nutrients, matching the header, and PrixMs is written as True or False.
                        If bindingPath.Contains("Nutriment") OrElse bindingPath = "Nom_produit" OrElse bindingPath.Contains("Prix") OrElse bindingPath = "Code_gescom" Then
                            ligne = ligne & CType(element, IDictionary(Of String, Object)).ElementAt(index).Value & vbTab

                        End If

                    Next
                    writer.WriteLine(ligne)

                Next

            End Using
            'Fermeture de l'interface XLS

            If isOk And isSavebyXLS Then
                xlApp.QUIT()
                ReleaseObject(xlApp)

            End If

            ' Any exception, including a file held open elsewhere, is logged and returns False,
            ' which BtnExportClick reports as a busy file.
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Ouvre un fichier et l'importe, on extrait toutes les colonnes du fichiers
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnImportClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnImportClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        Dim brws As New Microsoft.Win32.OpenFileDialog
        Dim reponse As String ' Variable tampon contenant
        Dim sauveReponse As String 'Variable tampon
        Dim t As Integer ' Position du séparateur dans
        Dim I As Integer ' No de ligne/enregistrement
        Dim J As Integer ' position (colonne) dans l'e
        Dim indexColonneNom As Integer ' Position de la colonne du nom du produit
        Dim colonneNom As New List(Of String)

        Dim listeNutrimentsIndex As New List(Of Integer)

        Dim indexColonnePoint As Integer = 0
        Dim valeurNumerique As Single

        Dim pointString As String
        Dim virgString As String

        ' Single.TryParse reads "0,1" with the current culture. The comparison then picks
        ' pointString, the separator replaced in each imported value, and virgString, the one put
        ' in its place.
        Single.TryParse("0,1", valeurNumerique)
        If valeurNumerique = 0.1 Then
            pointString = "."
            virgString = ","
        Else
            pointString = ","
            virgString = "."
        End If

        ' There is nothing to import into until a load has bound the rows.
        If IsNothing(dgNutriment.ItemsSource) Then
            Exit Sub
        End If
        Try
            Try
                'Ouvre une boite de dialogue pour ouvrir un fich
                brws.Filter = "Fichiers texte (*.txt *.xls)|*.txt;*.xls"
                brws.FilterIndex = 0
                brws.Multiselect = False
                brws.Title = TraitementChaines.Traduire("Choisissez un fichier", False, False, "")
                brws.InitialDirectory = IO.Path.GetFullPath(REP_TEMP)

                'Si l'utilisateur valide
                If brws.ShowDialog() Then
                    Dim valid As Boolean = (brws.CheckPathExists And brws.CheckFileExists)
                    If valid Then
                        Mouse.OverrideCursor = Cursors.Wait


                        'Vérifier si le fichier contient les champs Nom devenir, G, Prix ms, P / KG et les autres champs
                        'Si G contient un @, il a la valeur Mo, si contient un &, il a la valeur Mp sinon il a la valeur du champs
                        'Vérifier que le nom du découpage existe
                        If UCase(Right(brws.FileName, 3)) = "TXT" Or UCase(Right(brws.FileName, 3)) = "XLS" Then


                            Dim listeDocument As List(Of String)
                            ' The whole file is read at once, with read-write sharing so a file
                            ' open elsewhere can still be read. It is decoded with code page 1251,
                            ' as the export writes it, and split on carriage returns; line feeds
                            ' are removed line by line below.
                            Using sr As Stream = New FileStream(brws.FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                Dim fileContent(sr.Length - 1) As Byte
                                'Lis la totalité du fichier
                                listeDocument = New List(Of String)
                                Dim fichierContenu As String = ""

                                Dim count As Integer = sr.Read(fileContent, 0, fileContent.Length)


                                fichierContenu = Text.Encoding.GetEncoding(1251).GetString(fileContent)
                                Dim results As String() = fichierContenu.Split(New [Char]() {vbCr})
                                For Each result In results
                                    listeDocument.Add(result)
                                Next
                            End Using

                            I = 1
                            ' Boucle sur chaque ligne du fichier

                            For indexLigne As Integer = 0 To listeDocument.Count - 1

                                Try
                                    Dim listeLigneAImporter = New List(Of String)
                                    reponse = listeDocument(indexLigne)
                                    reponse = Trim(reponse)
                                    reponse = Replace(reponse, Chr(10), "")
                                    If Len(reponse) > 0 Then ' S'il y a des choses à traiter
                                        If I = 1 Then
                                            'Récupère les colonnes
                                            ' Traitement de la 1ère position
                                            reponse = listeDocument(indexLigne)
                                            reponse = Trim(reponse)
                                            ' The header must contain the translated "Nom du
                                            ' produit"; otherwise two messages describe the
                                            ' expected format and the import stops.
                                            If UCase(reponse).Contains(UCase(TraitementChaines.Traduire("Nom du produit", False, False, ""))) Then
                                                J = 0
                                                ' Cells are cut at each tab, and the last cell is
                                                ' whatever remains after the final tab.
                                                While reponse <> "" ' On traite les valeurs jusqu à la fin de la ligne
                                                    t = InStr(reponse, vbTab) 'recherche la position
                                                    If t = 0 Then
                                                        sauveReponse = reponse ' recherche de la dernière valeur sur la ligne
                                                        reponse = ""
                                                    Else
                                                        sauveReponse = Left(reponse, t - 1)
                                                        reponse = Mid$(reponse, t + 1)
                                                    End If

                                                    ' Known headers map to row keys and every other
                                                    ' header is taken as a nutrient. colonneNom gets one
                                                    ' entry per non-name column, in file order, which
                                                    ' indexNutriment walks through below.
                                                    Select Case UCase(sauveReponse)
                                                        Case UCase(TraitementChaines.Traduire("Nom du produit", False, False, ""))
                                                            indexColonneNom = J
                                                        Case UCase(TraitementChaines.Traduire("Code GESCOM", False, False, ""))
                                                            Dim postRecupere = "Code_gescom"
                                                            colonneNom.Add(postRecupere)
                                                        Case UCase(TraitementChaines.Traduire("Prix ms", False, False, ""))
                                                            Dim postRecupere = "PrixMs"
                                                            colonneNom.Add(postRecupere)
                                                        Case UCase(TraitementChaines.Traduire("Prix / kg", False, False, ""))
                                                            Dim postRecupere = "PrixKg"
                                                            colonneNom.Add(postRecupere)
                                                        Case Else

                                                            ' Remembers the position of the first nutrient
                                                            ' column; later cells at or past it are treated as
                                                            ' nutrients by their offset from it.
                                                            If indexColonnePoint = 0 Then
                                                                indexColonnePoint = J
                                                            End If
                                                            'Récupérer pour la valeur sauveReponse le code du nutriment correspondant
                                                            Dim codeNutrimentRetour = GestionDonnees.RenvoieCode(UCase(sauveReponse), "NUTRIMENT", "", "", False, True)
                                                            Dim listeCodeNutriment As Integer
                                                            If codeNutrimentRetour <> "" Then
                                                                listeCodeNutriment = Val(codeNutrimentRetour)
                                                            Else
                                                                listeCodeNutriment = 0
                                                            End If
                                                            If listeCodeNutriment <> 0 Then
                                                                listeNutrimentsIndex.Add(listeCodeNutriment)
                                                            Else
                                                                'Ajoute element null
                                                                listeNutrimentsIndex.Add(Nothing)

                                                            End If

                                                            Dim postRecupere As String = UCase(sauveReponse)
                                                            'Supprimer les espaces, remplacer spaces par des _
                                                            postRecupere = Replace(postRecupere, " ", "_")
                                                            'Récupère le code
                                                            colonneNom.Add(postRecupere)
                                                    End Select
                                                    J = J + 1
                                                End While
                                            Else
                                                Mouse.OverrideCursor = Cursors.Arrow
                                                MsgBox(TraitementChaines.Traduire("Ce fichier n'est pas un fichier des nutriments !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                                                MsgBox(TraitementChaines.Traduire("Un fichier de nutriments doit être Texte-Séparateur tabulation, même si son extension est XLS.", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                                                Exit Sub
                                            End If

                                        Else
                                            reponse = listeDocument(indexLigne)
                                            reponse = Trim(reponse)
                                            reponse = Replace(reponse, Chr(10), "")
                                            J = 0
                                            While reponse <> "" ' On traite les valeurs jusqu à la fin de la ligne
                                                t = InStr(reponse, vbTab) 'recherche la position
                                                If t = 0 Then
                                                    sauveReponse = reponse ' recherche de la dernière valeur sur la ligne
                                                    reponse = ""
                                                Else
                                                    sauveReponse = Left(reponse, t - 1)
                                                    reponse = Mid$(reponse, t + 1)
                                                End If
                                                ' Data lines are split into cells by the same tab
                                                ' rule as the header.
                                                listeLigneAImporter.Add(sauveReponse)
                                                J = J + 1

                                            End While

                                            'Si on trouve le nom du produit dans la liste affichage, le complèter sinon le créer
                                            'Verifier si on a quelque chose dans la colonne nom de produit
                                            If listeLigneAImporter(indexColonneNom) <> "" Then

                                                Dim produitAAfficher

                                                produitAAfficher = Nothing

                                                ' Rows are matched by exact Nom_produit. A name not
                                                ' present in the grid leaves produitAAfficher
                                                ' Nothing, and the line is skipped.
                                                For Each ligneProduit In dgNutriment.ItemsSource
                                                    Dim nomProduit As String = ""
                                                    For index As Integer = 0 To CType(ligneProduit, IDictionary(Of String, Object)).Count - 1
                                                        If CType(ligneProduit, IDictionary(Of String, Object)).ElementAt(index).Key = "Nom_produit" Then
                                                            nomProduit = CType(ligneProduit, IDictionary(Of String, Object)).ElementAt(index).Value
                                                            Exit For
                                                        End If
                                                    Next

                                                    If nomProduit = listeLigneAImporter(indexColonneNom) Then
                                                        produitAAfficher = ligneProduit
                                                        Exit For
                                                    End If
                                                Next

                                                If Not IsNothing(produitAAfficher) Then
                                                    Dim indexNutriment As Integer = 0
                                                    For indexAppel As Integer = 0 To listeLigneAImporter.Count - 1
                                                        If indexAppel <> indexColonneNom Then 'On ne réecrit pas la colonne du nom
                                                            'Rechercher l'index par nom de colonne 
                                                            Dim cle As String = ""
                                                            ' For nutrient cells, the offset from the first
                                                            ' nutrient column picks the code, and the code gives
                                                            ' the binding name. For example, with nutrients
                                                            ' starting at column 4, the cell at column 6 takes
                                                            ' the third code.
                                                            If indexAppel >= indexColonnePoint Then
                                                                'Rechercher le code du nutriment
                                                                Dim verifCheckbox As Integer = indexAppel - indexColonnePoint
                                                                If verifCheckbox < listeNutrimentsIndex.Count Then
                                                                    Dim codeNutriment As Integer = listeNutrimentsIndex(verifCheckbox)

                                                                    cle = (From c In listeCodesNutriments Where c.Code_nutriment = codeNutriment Select c.Nom_nutriment).FirstOrDefault
                                                                End If
                                                            End If

                                                            For indexProduit As Integer = 0 To CType(produitAAfficher, IDictionary(Of String, Object)).Count - 1
                                                                Dim clePropriete As String = CType(produitAAfficher, IDictionary(Of String, Object)).ElementAt(indexProduit).Key

                                                                ' A key matches either the nutrient key built from
                                                                ' the code or the header's key in colonneNom,
                                                                ' compared in upper case.
                                                                If UCase(clePropriete) = UCase("Nutriment" & cle) _
                                                                    Or UCase(clePropriete) = UCase(colonneNom(indexNutriment)) Then

                                                                    ' PrixMs needs the text True or False, as the export
                                                                    ' writes it. Boolean.Parse throws on anything else,
                                                                    ' and the per-line Catch logs it and moves on to the
                                                                    ' next line.
                                                                    If clePropriete = "PrixMs" Then
                                                                        CType(produitAAfficher, IDictionary(Of String, Object))(CType(produitAAfficher, IDictionary(Of String, Object)).ElementAt(indexProduit).Key) = Boolean.Parse(listeLigneAImporter(indexAppel))
                                                                    Else
                                                                        ' Values are stored as text with the decimal
                                                                        ' separator rewritten; saving and completeness
                                                                        ' checks then treat them like typed values.
                                                                        Dim valeurFinale As String = listeLigneAImporter(indexAppel).Replace(pointString, virgString)
                                                                        CType(produitAAfficher, IDictionary(Of String, Object))(CType(produitAAfficher, IDictionary(Of String, Object)).ElementAt(indexProduit).Key) = valeurFinale

                                                                    End If


                                                                    Exit For
                                                                End If

                                                            Next

                                                            indexNutriment = indexNutriment + 1
                                                        End If
                                                    Next

                                                End If
                                            End If
                                        End If
                                    End If
                                    I = I + 1

                                Catch ex As Exception
                                    ' An error on one line is logged, and the import goes on with
                                    ' the next line.
                                    Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())

                                End Try
                            Next


                        End If
                        MsgBox(TraitementChaines.Traduire("Récupération terminée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

                    End If
                End If

            Catch ex As Exception
                Mouse.OverrideCursor = Cursors.Arrow

                Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())

            End Try


            ' After any import attempt, even a cancelled dialog, Complet is recomputed on every
            ' row and the Save button is refreshed.
            For Each item In dgNutriment.ItemsSource
                VerifierTableNutriments(item)
            Next

            dgNutriment.UpdateLayout()
            Mouse.OverrideCursor = Cursors.Arrow

            VerifierModifications()

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())

        End Try

    End Sub

    Private Sub DgNutrimentSourceUpdated(sender As Object, e As System.Windows.RoutedEventArgs) Handles dgNutriment.RowPasted

        ' After a row paste, Complet is recomputed for every row, not only the pasted one, and the
        ' Save button is refreshed.
        For Each item In dgNutriment.ItemsSource
            VerifierTableNutriments(item)
        Next
        dgNutriment.UpdateLayout()

        VerifierModifications()

    End Sub


    ''' <summary>
    ''' Vérifie si des modifications ont été apportées et si oui affiche le bouton enregistrer
    ''' </summary>
    ''' <remarks></remarks>
    Sub VerifierModifications()

        ' With Icownic the Save button never shows; saving then goes through the validate button,
        ' which closes after a successful save.
        If (ModificationApportee() And Not GestionInterfaces.ApplicationJalveLio.Icownic) Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub
#Region "Chargement"

    ''' <summary>
    ''' Evènement au clic sur le bouton de fermeture de la fenêtre de chargement
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnFermerChargementClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFermerChargement.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        ' The worker sees the request only after finishing the current product.
        ' WorkerRunWorkerCompleted then returns to the parent page, when there is one.
        fermeture = True
        worker.CancelAsync()

    End Sub


    ''' <summary>
    ''' Passe la souris à sa forme normale pour permettre d'accéder au bouton
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnFermerChargementMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnFermerChargement.MouseEnter
        ' Overrides the wait cursor while the pointer is over the button, so it can be clicked
        ' during loading.
        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Repasse la souris en forme d'attente
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BtnFermerChargementMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnFermerChargement.MouseLeave

        ' Once closing has been requested, the arrow stays when the pointer leaves.
        If Not fermeture Then
            Mouse.OverrideCursor = Cursors.Wait
        End If
    End Sub

#End Region


    Private Sub ucBandeauButtons_BtnValiderClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnValiderClick
        ' Passes btnFermer as sender so BtnFermerClick actually leaves. After a save nothing
        ' differs, so no prompt appears. A failed save keeps the page open.
        If EnregistrerModifications() Then
            Me.BtnFermerClick(Me.ucBandeauButtons.btnFermer, New RoutedEventArgs)
        End If
    End Sub
#End Region


End Class
''' <summary>
''' Kinds of column CreerColumn can build. Nutriment is a cell bound to a Nutriment key with red and
''' grey triggers, Nom the read-only product name, CheckBox an editable check box, and Autre an
''' editable text column.
''' </summary>
Public Enum TypeColonneNutriments
    Nutriment
    Nom
    CheckBox
    Autre
End Enum
