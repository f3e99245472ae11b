' A WPF user control for picking feeds or mineral products from a grid. SetSource decides which of
' the two panels is visible and points DgSource at its grid. It then runs InitNutriments, which
' copies each product's nutrient values into display properties, on either basis according to a
' checkbox. The search box selects the first product whose name starts with the typed text. The
' min/max boxes install a predicate on the grid's default collection view, and in mineral mode
' three combo boxes narrow the list shown in lvMineraux. Most methods read the Mineral flag,
' DgSource and RationEnCours, so SetSource has to run before them.
#Region "Imports"

Imports System.ComponentModel
Imports System.Windows.Media.Animation
Imports Torvoro.Techno3.Common.DAL

#End Region

Public Class GridChoixProduits
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Assigned in SetSource and read by InitNutriments and AddProduit for the UF and
    ''' protein-system settings, so those need SetSource to have run first.
    ''' </summary>
    Dim RationEnCours As Ration

#Region "Déclarations des variables"

    ''' <summary>
    ''' WithEvents, so the MouseDoubleClick handler follows whichever control this field currently
    ''' holds. SetSource and the two GotFocus handlers reassign it, and methods that may run before
    ''' SetSource test it for Nothing.
    ''' </summary>
    Public WithEvents DgSource As DataGrid = dgListeFourrages
    ''' <summary>
    ''' The list passed to SetSource after InitNutriments has filled it; at that moment it is the
    ''' same instance as the grid's ItemsSource.
    ''' </summary>
    Public SourceComplete As List(Of ProduitExtended)
    ''' <summary>
    ''' Raised by the double-click handler only after it has selected the clicked row's item.
    ''' </summary>
    Public Event DGMouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
    ''' <summary>
    ''' Set only by SetSource. It chooses which search box is read, which checkbox InitNutriments
    ''' reads, and which filter AppliqueFilter installs.
    ''' </summary>
    Dim Mineral As Boolean = False
#End Region

#Region "Méthodes  : "

#Region "Recherches"

    ''' <summary>
    ''' Empties both boxes on leaving either one, so the next search starts from a fresh prefix; the
    ''' TextChanged this causes exits at once because the text is empty.
    ''' </summary>
    Private Sub TxtRechercheLostFocus(sender As Object, e As RoutedEventArgs) Handles txtRecherche.LostFocus, txtRechercheMineral.LostFocus
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        txtRecherche.Text = ""
        txtRechercheMineral.Text = ""
    End Sub

    ''' <summary>
    ''' Case-insensitive prefix search in item order, where the first match wins. Example: with
    ''' Orge, Paille, Pois, typing "p" selects Paille and "po" selects Pois.
    ''' </summary>
    Private Sub TxtRechercheTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRecherche.TextChanged, txtRechercheMineral.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim recherche As String
        If Mineral Then
            recherche = txtRechercheMineral.Text.ToUpper
        Else
            recherche = txtRecherche.Text.ToUpper
        End If

        ' An empty box or a grid with no source leaves the current selection as it is.
        If recherche = "" OrElse IsNothing(DgSource.ItemsSource) Then
            Exit Sub
        End If

        ' Loops over the underlying list rather than the filtered view, so the min/max filter does
        ' not limit which product is found.
        For Each produit As ProduitExtended In DgSource.ItemsSource
            If produit.Produit.Nom.ToString.ToUpper.StartsWith(recherche) Then
                DgSource.SelectedItem = produit
                DgSource.ScrollIntoView(produit)
                Exit For
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Switching the display basis recomputes every product's values in place. The filter is
    ''' reapplied afterwards because the values it compares have changed.
    ''' </summary>
    Private Sub chkMB_Checked(sender As Object, e As RoutedEventArgs) Handles chkMB.Checked, chkMB.Unchecked, chkMBMin.Checked, chkMBMin.Unchecked
        If IsNothing(DgSource.ItemsSource) Then
            Exit Sub
        End If
        DgSource.ItemsSource = InitNutriments(DgSource.ItemsSource)
        AppliqueFilter()
    End Sub

#Region "Initialisations"

    ''' <summary>
    ''' Ends with no row selected and the keyboard focus in the feed search box.
    ''' </summary>
    Public Sub InitTab()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(DgSource) Then
            Return
        End If
        DgSource.SelectedIndex = 0
        DgSource.SelectedItem = Nothing
        txtRecherche.Focus()
    End Sub

    ''' <summary>
    ''' Hides both panels, then shows one and points DgSource at its grid. The ration and Mineral
    ''' must be set and the checkboxes adjusted before InitNutriments runs, because it reads all
    ''' three. The protein and GLUF/MPR column headers are then set to match the way InitNutriments
    ''' routes values.
    ''' </summary>
    Public Sub SetSource(listeFourrages As List(Of ProduitExtended),
                         ration As Ration,
                         mineraux As Boolean,
                         enMs As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        grdAliments.Visibility = Windows.Visibility.Collapsed
        grdMineraux.Visibility = Windows.Visibility.Collapsed

        RationEnCours = ration

        ' In mineral mode the three combo boxes get their choice lists here; the feed panel has no
        ' such combos.
        If mineraux Then
            grdMineraux.Visibility = Windows.Visibility.Visible
            DgSource = dgListeMineraux
            Mineral = True

            'init des comboboxs
            cboObjectif.ItemsSource = ParametresMineralRepository.ChargerListeObjectifs
            cboTypeFourage.ItemsSource = ParametresMineralRepository.ChargerListeTypesFourrages
            cboNiveauPerformance.ItemsSource = ParametresMineralRepository.ChargerListeGammesMineraux

        Else
            grdAliments.Visibility = Windows.Visibility.Visible
            DgSource = dgListeFourrages
            Mineral = False
        End If

        ' Only ever checks the boxes and never unchecks them. Setting IsChecked can raise
        ' chkMB_Checked, which recalculates whatever list the grid holds at that moment, or
        ' returns if it holds none.
        If Not enMs Then
            chkMB.IsChecked = True
            chkMBMin.IsChecked = True
        End If

        ' SourceComplete and the grid's ItemsSource end up as the same list instance.
        SourceComplete = InitNutriments(listeFourrages)
        DgSource.ItemsSource = SourceComplete

        ' The first protein column is titled with the chosen system and the second with MAT, or
        ' with PMS when the system is MAT. This matches how InitNutriments fills SystemeProteique1
        ' and SystemeProteique2.
        Select Case RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique
            Case SystemeProteique.MAEff
                txtSystemeProteique1.Text = TraitementChaines.Traduire("MA-Eff", False, False, "")
                txtSystemeProteique2.Header = TraitementChaines.Traduire("MAT", False, False, "")


            Case SystemeProteique.MAT
                txtSystemeProteique1.Text = TraitementChaines.Traduire("MAT", False, False, "")
                txtSystemeProteique2.Header = TraitementChaines.Traduire("PMS", False, False, "")


            Case SystemeProteique.PMS
                txtSystemeProteique1.Text = TraitementChaines.Traduire("PMS", False, False, "")
                txtSystemeProteique2.Header = TraitementChaines.Traduire("MAT", False, False, "")

        End Select

        ' Only the GLUF header takes a different nutrient code in each mode, in step with
        ' InitNutriments filling GLUF from GLFlash or from GLUF4; MPR uses the same code in both
        ' branches.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            txtGLUF.Header = GestionDonnees.RenvoieNom(CStr(147), "NUTRIMENT", "", "", "", False, True, False, "")
            txtMPR.Header = GestionDonnees.RenvoieNom(CStr(81), "NUTRIMENT", "", "", "", False, True, False, "")
        Else
            txtGLUF.Header = GestionDonnees.RenvoieNom(CStr(23), "NUTRIMENT", "", "", "", False, True, False, "")
            txtMPR.Header = GestionDonnees.RenvoieNom(CStr(81), "NUTRIMENT", "", "", "", False, True, False, "")
        End If

    End Sub

    ''' <summary>
    ''' Mutates each product in place and returns the same list, or Nothing for Nothing. Each
    ''' nutrient is shown either as stored or converted with the product's MS percentage. A checked
    ''' box shows values on the non-Ms basis and an unchecked box on the Ms basis. Nutrient codes
    ''' without a case below are ignored.
    ''' </summary>
    Public Function InitNutriments(liste As List(Of ProduitExtended)) As List(Of ProduitExtended)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim mb As CheckBox
        If Mineral Then
            mb = chkMBMin
        Else
            mb = chkMB
        End If

        If IsNothing(liste) Then
            Return Nothing
        Else
            For Each _aliment As ProduitExtended In liste
                If Not IsNothing(_aliment.ListeNutriments) Then
                    ' Reset for each product. It stays 0 until the MS nutrient is reached, so
                    ' nutrients listed before MS are shown unconverted.
                    Dim vms As Single = 0
                    For Each nutriment In _aliment.ListeNutriments
                        ' A missing raw value leaves this Nothing, so the matching display
                        ' property is cleared rather than skipped.
                        Dim Valeur As Nullable(Of Single) = Nothing
                        If Not IsNothing(nutriment.Valeur) Then
                            ' No conversion when the stored basis already matches the display,
                            ' when the nutrient is MS itself, or when no MS percentage is known
                            ' yet.
                            If (nutriment.Ms And Not mb.IsChecked) Or (Not nutriment.Ms And mb.IsChecked) Or nutriment.Code_nutriment = CodesNutriments.MS Or vms = 0 Then
                                Valeur = nutriment.Valeur
                            Else
                                If mb.IsChecked Then
                                    ' Ms-basis value to the other basis. Example: MS 35 and a
                                    ' stored 6.0 give 6.0 × 35 / 100 = 2.1.
                                    Valeur = (nutriment.Valeur * (vms)) / 100
                                Else
                                    If nutriment.Valeur = 0 Then
                                        Valeur = 0
                                    Else
                                        ' The reverse conversion. Example: MS 35 and a stored 2.1
                                        ' give 100 × 2.1 / 35 = 6.0; vms is non-zero here, so the
                                        ' division is defined.
                                        Valeur = (100 * nutriment.Valeur) / (vms)
                                    End If
                                End If
                            End If
                            Valeur = Arrondi(Valeur)
                        End If
                        Select Case nutriment.Code_nutriment
                            Case CodesNutriments.MS
                                ' MS is stored raw and unrounded, and it becomes the percentage
                                ' used for the nutrients that follow it in the list.
                                _aliment.MS = nutriment.Valeur
                                vms = nutriment.Valeur
                            ' UF comes from UFL when CorrectionsCalcul.UFL is True and from UFV
                            ' otherwise, so only one of the two ever writes it.
                            Case CodesNutriments.UFL
                                If RationEnCours.CorrectionViewModel.CorrectionsCalcul.UFL = True Then
                                    _aliment.UF = Valeur
                                Else
                                    'rien
                                End If
                            Case CodesNutriments.UFV
                                If RationEnCours.CorrectionViewModel.CorrectionsCalcul.UFL = False Then
                                    _aliment.UF = Valeur
                                Else
                                    'rien
                                End If
                            ' MAT goes to column 1 under the MAT system and to column 2 otherwise.
                            ' PMS fills column 2 only under the MAT system, and MaEff is used only
                            ' under MAEff.
                            Case CodesNutriments.MAT
                                If RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique = SystemeProteique.MAT Then
                                    _aliment.SystemeProteique1 = Valeur
                                Else
                                    _aliment.SystemeProteique2 = Valeur
                                End If
                            Case CodesNutriments.PMS
                                If RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique = SystemeProteique.PMS Then
                                    _aliment.SystemeProteique1 = Valeur
                                Else
                                    If RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique = SystemeProteique.MAEff Then
                                        'rien
                                    Else
                                        _aliment.SystemeProteique2 = Valeur
                                    End If
                                End If
                            Case CodesNutriments.MaEff
                                If RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique = SystemeProteique.MAEff Then
                                    _aliment.SystemeProteique1 = Valeur
                                Else
                                    'rien
                                End If
                            Case CodesNutriments.Amidon
                                _aliment.Amidon = Valeur
                            ' GLUF is filled from GLUF4 normally and from GLFlash in Icownic mode.
                            Case CodesNutriments.GLUF4
                                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                                    'rien
                                Else
                                    _aliment.GLUF = Valeur
                                End If
                            Case CodesNutriments.GLFlash
                                If GestionInterfaces.ApplicationJalveLio.Icownic Then
                                    _aliment.GLUF = Valeur
                                Else
                                    'rien
                                End If
                            Case CodesNutriments.MPRc
                                _aliment.MPR = Valeur
                            Case CodesNutriments.NDF
                                _aliment.NDF = Valeur
                            Case CodesNutriments.P
                                _aliment.P = Valeur
                            Case CodesNutriments.Ca
                                _aliment.Ca = Valeur
                            Case CodesNutriments.Magnesium
                                _aliment.Mg = Valeur
                            Case CodesNutriments.K
                                _aliment.K = Valeur
                            Case CodesNutriments.Na
                                _aliment.Na = Valeur
                            Case CodesNutriments.Cl
                                _aliment.Cl = Valeur
                            Case CodesNutriments.S
                                _aliment.S = Valeur
                            Case CodesNutriments.Cu
                                _aliment.Cu = Valeur
                            Case CodesNutriments.Zn
                                _aliment.Zn = Valeur
                            Case CodesNutriments.Mn
                                _aliment.Mn = Valeur
                            Case CodesNutriments.I
                                _aliment.I = Valeur
                            Case CodesNutriments.Co
                                _aliment.Co = Valeur
                            Case CodesNutriments.Se
                                _aliment.Se = Valeur
                        End Select
                    Next
                End If
            Next
            Return liste
        End If
    End Function

    ''' <summary>
    ''' Expects the current ItemsSource to be a List(Of ProduitExtended). A product whose
    ''' Code_produit is already present is not added again, but the list is still re-sorted and
    ''' rebound.
    ''' </summary>
    Public Sub AddProduit(produit As ProduitExtended)
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

        Dim listeProduits As List(Of ProduitExtended) = DgSource.ItemsSource

        ' Loads the nutrient list for the product when it has none, so InitNutriments has values
        ' to work from.
        If IsNothing(produit.ListeNutriments) Then
            produit.ListeNutriments = ChoixProduitViewModel.InitNutriments(produit.Produit.Code_produit, RationEnCours, Nothing)
        End If

        Dim PresentDansListe As Boolean = False
        For Each item In listeProduits
            If item.Produit.Code_produit = produit.Produit.Code_produit Then
                PresentDansListe = True
                Exit For
            End If
        Next

        If Not PresentDansListe Then
            listeProduits.Add(produit)
            ' Recomputes the whole list, including the new product, with the current checkbox
            ' state.
            listeProduits = InitNutriments(listeProduits)
        End If

        ' The grid is rebound to a new name-sorted list, which therefore no longer shares its
        ' instance with SourceComplete. That new list gets a new default view without the old
        ' predicate, so the filter must be reapplied.
        DgSource.ItemsSource = Nothing
        DgSource.ItemsSource = listeProduits.OrderBy(Function(emp) emp.Produit.Nom).ToList
        AppliqueFilter()
    End Sub

#End Region

    ''' <summary>
    ''' Acts only when the clicked element's visual parent is a ContentPresenter. The row is then
    ''' selected from that element's DataContext before the host is notified.
    ''' </summary>
    Private Sub LvProduitsEleveurMouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles DgSource.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim sourceParent = VisualTreeHelper.GetParent(e.OriginalSource)
        If TypeOf sourceParent Is System.Windows.Controls.ContentPresenter Then
            DgSource.SelectedItem = e.OriginalSource.DataContext
            RaiseEvent DGMouseDoubleClick(sender, e)
        End If
    End Sub

#Region "Filters"

    ''' <summary>
    ''' Empty min/max boxes remove the predicate so every item shows. In mineral mode, lvMineraux is
    ''' refreshed from the combo boxes here only when at least one P/Ca box holds text, and that
    ''' refresh starts from the full mineral list rather than the P/Ca-filtered view.
    ''' </summary>
    Public Sub AppliqueFilter()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(DgSource) Then
            Exit Sub
        End If

        If Not Mineral Then
            Dim view As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(DgSource.ItemsSource)

            If txtMinMS.Text = "" And
                txtMaxMS.Text = "" And
                txtMinUF.Text = "" And
                txtMaxUF.Text = "" And
                txtMinMAT.Text = "" And
                txtMaxMAT.Text = "" Then
                view.Filter = Nothing
            Else
                view.Filter = AddressOf Ban
            End If
        Else
            Dim view As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(DgSource.ItemsSource)

            If txtMinP.Text = "" And
               txtMaxP.Text = "" And
               txtMinCa.Text = "" And
               txtMaxCa.Text = "" Then
                view.Filter = Nothing
            Else
                view.Filter = AddressOf BanApp

                lvMineraux.ItemsSource = GridChoixProduits.FilterListeMineraux(dgListeMineraux.ItemsSource,
                                                                               cboObjectif.SelectedItem,
                                                                               cboNiveauPerformance.SelectedItem,
                                                                               cboTypeFourage.SelectedItem)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Has a TextChanged signature so it can serve as the handler of the min/max boxes, reapplying
    ''' the filter on each keystroke.
    ''' </summary>
    Public Sub FilterGrid(sender As Object, e As Controls.TextChangedEventArgs)
        AppliqueFilter()
    End Sub

    'Fonction pour filtrer les aliments
    Private Function Ban(ByVal item As ProduitExtended) As Boolean
        ' Any filled box that is not numeric makes the predicate hide every item until it is
        ' corrected.
        For Each control As TextBox In {txtMinMS, txtMaxMS, txtMinUF, txtMaxUF, txtMinMAT, txtMaxMAT}
            If control.Text <> "" Then
                If Not IsNumeric(control.Text) Then
                    Return False
                End If
            End If
        Next

        ' Bounds are inclusive. Example: min MS "30" hides an item with MS 25 (30 > 25) but keeps
        ' one at exactly 30. Comparing with a missing value gives Nothing, so it is the IsNothing
        ' test that hides items lacking the value.
        If txtMinMS.Text <> "" Then
            Dim _val As Double = Val(txtMinMS.Text)
            If _val > item.MS Or IsNothing(item.MS) Then
                Return False
            End If
        End If

        If txtMaxMS.Text <> "" Then
            Dim _val As Double = Val(txtMaxMS.Text)
            If _val < item.MS Or IsNothing(item.MS) Then
                Return False
            End If
        End If
        If txtMinUF.Text <> "" Then
            Dim _val As Double = Val(txtMinUF.Text)
            If _val > item.UF Or IsNothing(item.UF) Then
                Return False
            End If
        End If

        If txtMaxUF.Text <> "" Then
            Dim _val As Double = Val(txtMaxUF.Text)
            If _val < item.UF Or IsNothing(item.UF) Then
                Return False
            End If
        End If

        ' The MAT boxes are checked against SystemeProteique1, which holds the chosen protein
        ' system and not necessarily MAT.
        If txtMinMAT.Text <> "" Then
            Dim _val As Double = Val(txtMinMAT.Text)
            If _val > item.SystemeProteique1 Or IsNothing(item.SystemeProteique1) Then
                Return False
            End If
        End If

        If txtMaxMAT.Text <> "" Then
            Dim _val As Double = Val(txtMaxMAT.Text)
            If _val < item.SystemeProteique1 Or IsNothing(item.SystemeProteique1) Then
                Return False
            End If
        End If

        Return True
    End Function

    'Fonction pour filtrer les mineraux
    Private Function BanApp(ByVal item As ProduitExtended) As Boolean
        ' Same rules as Ban, applied to P and Ca in mineral mode.
        For Each control As TextBox In {txtMinP, txtMaxP, txtMinCa, txtMaxCa}
            If control.Text <> "" Then
                If Not IsNumeric(control.Text) Then
                    Return False
                End If
            End If
        Next

        If txtMinP.Text <> "" Then
            Dim _val As Double = Val(txtMinP.Text)
            If _val > item.P Or IsNothing(item.P) Then
                Return False
            End If
        End If

        If txtMaxP.Text <> "" Then
            Dim _val As Double = Val(txtMaxP.Text)
            If _val < item.P Or IsNothing(item.P) Then
                Return False
            End If
        End If
        If txtMinCa.Text <> "" Then
            Dim _val As Double = Val(txtMinCa.Text)
            If _val > item.Ca Or IsNothing(item.Ca) Then
                Return False
            End If
        End If

        If txtMaxCa.Text <> "" Then
            Dim _val As Double = Val(txtMaxCa.Text)
            If _val < item.Ca Or IsNothing(item.Ca) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Narrows the list in three stages: objective, then range, then forage type. A criterion that
    ''' is Nothing skips its stage and passes the previous list through as the same instance. With
    ''' no criteria, or with a Nothing or empty input, the input itself is returned.
    ''' </summary>
    Public Shared Function FilterListeMineraux(listeMineraux As List(Of ProduitExtended),
                                               objectif As ObjectifMineral,
                                               gamme As GammeMineral,
                                               typeFourrage As TypeFourrage)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If Not IsNothing(listeMineraux) AndAlso listeMineraux.Count > 0 Then
            Dim listeTemp As List(Of ProduitExtended)

            Dim listeTemp1 As New List(Of ProduitExtended)
            If Not IsNothing(objectif) Then
                ' Objective and forage type are matched through lists of product codes from the
                ' repository; the range is matched on the product's own Code_gamme_mineral.
                ' Example: 10 minerals, 3 whose codes are in the objective list, and 2 of those in
                ' the chosen range leave 2.
                Dim listeMineralObjectif As List(Of Integer) = ParametresMineralRepository.GetListeMinerauxByObjectif(objectif.Code_objectif_mineral)
                For Each itemMineral As ProduitExtended In listeMineraux
                    If listeMineralObjectif.Contains(itemMineral.Produit.Code_produit) Then
                        listeTemp1.Add(itemMineral)
                    End If
                Next
            Else
                listeTemp1 = listeMineraux
            End If

            Dim listeTemp2 As New List(Of ProduitExtended)
            If Not IsNothing(gamme) Then
                For Each item As ProduitExtended In listeTemp1
                    ' Products with no range code are dropped whenever a range is chosen.
                    If Not IsNothing(item.Produit.Code_gamme_mineral) AndAlso item.Produit.Code_gamme_mineral = gamme.Code_gamme_mineral Then
                        listeTemp2.Add(item)
                    End If
                Next
            Else
                listeTemp2 = listeTemp1
            End If

            Dim listeTemp3 As New List(Of ProduitExtended)
            If Not IsNothing(typeFourrage) Then
                Dim listeMineralTypeFourrage As List(Of Integer) = ParametresMineralRepository.GetListeMinerauxByTypeFourrage(typeFourrage.Code_type_fourrage)
                For Each itemMineral As ProduitExtended In listeTemp2
                    If listeMineralTypeFourrage.Contains(itemMineral.Produit.Code_produit) Then
                        listeTemp3.Add(itemMineral)
                    End If
                Next
            Else
                listeTemp3 = listeTemp2
            End If

            listeTemp = listeTemp3
            Return listeTemp
        Else
            Return listeMineraux
        End If

    End Function

    ''' <summary>
    ''' Any of the three combos changing reruns the whole chain from the full mineral grid list. A
    ''' clear button setting its combo to Nothing lands here and removes that criterion.
    ''' </summary>
    Private Sub cboObjectif_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboObjectif.SelectionChanged,
                                                                                                       cboNiveauPerformance.SelectionChanged,
                                                                                                       cboTypeFourage.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        lvMineraux.ItemsSource = GridChoixProduits.FilterListeMineraux(dgListeMineraux.ItemsSource,
                                                                       cboObjectif.SelectedItem,
                                                                       cboNiveauPerformance.SelectedItem,
                                                                       cboTypeFourage.SelectedItem)


    End Sub

#End Region

    Private Sub dgListeFourrages_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgListeFourrages.SelectionChanged

    End Sub

#End Region

#Region "Gestion des combobox"

    ''' <summary>
    ''' Clearing the selection raises SelectionChanged, so the objective stage is dropped from the
    ''' mineral list.
    ''' </summary>
    Private Sub btnSupprimer1_Click(sender As Object, e As RoutedEventArgs) Handles btnSupprimer1.Click
        cboObjectif.SelectedItem = Nothing
    End Sub

    Private Sub btnSupprimer2_Click(sender As Object, e As RoutedEventArgs) Handles btnSupprimer2.Click
        cboNiveauPerformance.SelectedItem = Nothing
    End Sub

    Private Sub btnSupprimer3_Click(sender As Object, e As RoutedEventArgs) Handles btnSupprimer3.Click
        cboTypeFourage.SelectedItem = Nothing
    End Sub

    ''' <summary>
    ''' Focus decides which list the search, double-click and AddProduit work on. Because DgSource
    ''' is WithEvents, assigning it also moves the double-click handler to this grid.
    ''' </summary>
    Private Sub dgListeMineraux_GotFocus(sender As Object, e As RoutedEventArgs) Handles dgListeMineraux.GotFocus
        DgSource = dgListeMineraux
    End Sub

    ''' <summary>
    ''' The same applies to lvMineraux, so a double-click in the narrowed list raises
    ''' DGMouseDoubleClick for its items.
    ''' </summary>
    Private Sub lvMineraux_GotFocus(sender As Object, e As RoutedEventArgs) Handles lvMineraux.GotFocus
        DgSource = lvMineraux
    End Sub

#End Region

End Class
