' WPF page that lets a user pick a country, region, technician, épuisette type and date range,
' then builds a flat table with one row per matching épuisette: its parameters, feeds,
' ingredients, nutrients, indicators and actions. The table can be saved as a tab-separated text
' file. Init fills the combos according to the user's rights, and the SelectionChanged handlers
' cascade country → region → technician, each list headed by a TOUS/TOUTES entry coded -1 that the
' queries treat as no filter. BtnOKClick validates the request, creates the grid columns, loads
' the matching épuisettes and categories into fields and starts a BackgroundWorker whose DoWork
' builds one ExpandoObject per épuisette. The grid binds each column to a row key by name, while
' the export reads values by position, so the column order and the order in which keys are added
' to each row must stay the same.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Class ExtractionEpuisette

#Region "Propriétés"
    Private listeEpuisettes As List(Of Epuisette)
    '-- Déclarations des variables de l'objet --
    ' Objet Base de données
    Private baseExtraction As Basesandeasy ' Base utilisée
    '-- Données pour l'extraction --
    Private listeParametres As List(Of ParametreTypeEpuisette)
    ''' <summary>
    ''' Nutrients in display order, loaded by BtnOKClick; the worker walks the same list, so each
    ''' row gets its nutrient keys in the same order as the nutrient columns.
    ''' </summary>
    Private listeNutriments As List(Of Nutriment)
    ''' <summary>
    ''' Épuisettes matching the request, loaded on the UI thread before the worker starts; its count
    ''' sets the progress bar maximum, and the worker produces one row per entry.
    ''' </summary>
    Private listeExtraction As List(Of Epuisette)
    ''' <summary>
    ''' Categories present in the products of the matching épuisettes, ordered by Ordre_affichage,
    ''' each carrying its nbMax; column creation and the worker both iterate it in this order so
    ''' ingredient numbers line up.
    ''' </summary>
    Private listeCategories As List(Of Categorie)
    Private listeAliments As List(Of Integer)
    ''' <summary>
    ''' Name of the selected épuisette type, set by ValiderDemande; the worker writes it as the
    ''' production name for rows that have no calculation.
    ''' </summary>
    Private nomEpuisette As String
    ''' <summary>
    ''' Declared without a type, so it is an Object used through late binding: the worker sets it
    ''' from the first row with CreateListFromSingle and then calls Add on it, and it stays Nothing
    ''' when no épuisette matches.
    ''' </summary>
    Private listeResultats
    ''' <summary>
    ''' Text of the day after the chosen end date, so the queries' strict less-than comparison still
    ''' takes in the whole end day.
    ''' </summary>
    Private dateFinText As String
    ''' <summary>
    ''' Start date exactly as typed; the queries compare Date_releve to it with greater-or-equal.
    ''' </summary>
    Private dateDebutText As String
#End Region

#Region "Initialisation - Chargements"

    ''' <summary>
    ''' Translates the page and sets up the close button; loading data is left to Init, which
    ''' receives the base the queries read.
    ''' </summary>
    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'Paramétrer l'affichage
        TraduireForm(Me)
        Me.ucBandeauButtons.InitFermer()

    End Sub

    ''' <summary>
    ''' Must be called after construction and before the page is used: it stores the base every
    ''' extraction query reads, applies the user's rights to the filters and fills the combos. Order
    ''' matters: ChargerPaysRegions sets the selected country, which raises CboPaysSelectionChanged
    ''' and refills the regions, and ChargerListeTechniciens afterwards replaces the technician list
    ''' with every technician plus TOUS.
    ''' </summary>
    Public Sub Init(newBase As Basesandeasy)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        '-- Chargement de la base Parametres --
        baseExtraction = newBase

        listeEpuisettes = New List(Of Epuisette)

        'Droits utilisateurs - Charger et afficher les contrôles en fonction des droits utilisateurs
        'Afficher les sélecteurs Pays/Région/Technicien en fonction des droits utilisateurs
        If Not ADMINISTRATEUR Then
            ' Only administrators see the country selector; everyone else works in the base
            ' country that ChargerPaysRegions selects.
            grdPays.Visibility = Visibility.Collapsed
        Else
            grdPays.Visibility = Visibility.Visible
        End If
        ' Users who are neither national manager nor administrator also lose the region selector,
        ' and ChargerPaysRegions pins them to their base region.
        If Not EST_RESPONSABLE_NATION And Not ADMINISTRATEUR Then
            grdRegion.Visibility = Visibility.Collapsed
        End If

        ChargerPaysRegions()

        ' ++ Préparer la liste des types d'épuisette
        ChargerListeTypesEpuisettes()

        'Charger la liste des techniciens
        ChargerListeTechniciens()

        'Afficher la demande
        grdEpuisettes.Visibility = Visibility.Collapsed
        ' Only the request area is shown at start; the results grid and waiting panel appear when
        ' BtnOKClick runs.
        grdPatience.Visibility = Visibility.Collapsed

        'Excel
        ucBandeauButtons.btnExcel.Visibility = Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Charger les listes déroulantes Pays et Région
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerPaysRegions()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim listePays As List(Of Pays)
            ' Administrators get every country, with the country of code 1 preselected.
            If ADMINISTRATEUR Then
                listePays = PaysViewModel.GetListeElements()
                cboPays.ItemsSource = listePays
                cboPays.SelectedItem = PaysViewModel.GetElementByCode(1)
            Else
                ' National managers get only their base country; selecting it lets
                ' CboPaysSelectionChanged offer all that country's regions plus TOUTES.
                If EST_RESPONSABLE_NATION Then
                    listePays = {PaysViewModel.GetElementByCode(CODE_PAYS_BASE)}.ToList
                    cboPays.ItemsSource = listePays
                    cboPays.SelectedItem = PaysViewModel.GetElementByCode(CODE_PAYS_BASE)
                Else
                    ' Other users also get only their base country.
                    listePays = {PaysViewModel.GetElementByCode(CODE_PAYS_BASE)}.ToList
                    cboPays.ItemsSource = listePays
                    cboPays.SelectedItem = PaysViewModel.GetElementByCode(CODE_PAYS_BASE)
                    ' Set after the country so it replaces the region list that the country
                    ' selection has just built: the user sees only the base region, already
                    ' selected, with no TOUTES entry.
                    Dim listeRegion As List(Of Region) = {RegionRepository.GetElementByCode(CODE_REGION_BASE)}.ToList
                    cboRegion.ItemsSource = listeRegion
                    cboRegion.SelectedItem = listeRegion.FirstOrDefault
                End If
            End If

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Charger la liste des types d'épuisette et le mettre dans le combo des types d'épuisette
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeTypesEpuisettes()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Loads every épuisette type and shows them sorted by translated name; the selected type
        ' later filters the parameters, categories and épuisettes.
        Try
            'Charger la liste des types d'épuisette
            Dim listeTypes As List(Of TypeEpuisette) = (From typ In db.TypeEpuisette Select typ).ToList

            'Afficher la liste
            cboTypeEpuisette.ItemsSource = listeTypes.OrderBy(Function(x) x.NomTraduction)
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Charger la liste des techniciens et la mettre dans le combo des techniciens
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeTechniciens()
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Builds the unfiltered technician list: a TOUS entry first, then what
        ' TechnicienModel.GetListeElements(False, Nothing) returns.
        Try
            'Charger la liste des techniciens
            Dim listeTech As List(Of Technicien) = TechnicienModel.GetListeElements(False, Nothing)

            Dim toutTechnicien As New Technicien
            toutTechnicien.Nom = Traduire("TOUS", False, False, "")
            ' -1 is the code every extraction query treats as any technician.
            toutTechnicien.Code_technicien = -1
            Dim listeTechComplete As New List(Of Technicien)
            listeTechComplete.Add(toutTechnicien)
            listeTechComplete.AddRange(listeTech)

            'Afficher la liste
            cboTechnicien.ItemsSource = listeTechComplete
        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region

#Region "Evénements"

    ''' <summary>
    ''' Rebuilds the region list for the chosen country: a TOUTES entry coded -1 followed by that
    ''' country's regions sorted by name. Nothing changes while no country is selected.
    ''' </summary>
    Private Sub CboPaysSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPays.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            Dim paysSelectionne = CType(cboPays.SelectedItem, Pays)

            If Not IsNothing(paysSelectionne) Then

                ' Regions reach the country through the PaysRegion link table.
                Dim listeRegions = (From reg In db.PaysRegion Where reg.Code_pays = paysSelectionne.Code_pays Select reg.RegionX Order By RegionX.Nom).ToList

                'Création d'un région TOUTES
                Dim toutRegion As New Region
                toutRegion.Nom = Traduire("TOUTES", False, False, "")
                toutRegion.Code_region = -1

                Dim listeRegionComplete As New List(Of Region)
                listeRegionComplete.Add(toutRegion)
                listeRegionComplete.AddRange(listeRegions)

                cboRegion.ItemsSource = listeRegionComplete

                ' With exactly two items (TOUTES plus one region) the only real region is selected
                ' automatically; otherwise the user has to choose.
                If cboRegion.Items.Count = 2 Then cboRegion.SelectedItem = cboRegion.Items(1)
            End If

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Refills the technician combo from the chosen region; with no region selected the list holds
    ''' only the TOUS entry.
    ''' </summary>
    Private Sub CboRegionSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRegion.SelectionChanged
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim listeTechniciens As New List(Of Technicien)
        Dim toutTechnicien As New Technicien

        If IsNothing(cboRegion.SelectedItem) Then
            toutTechnicien.Nom = Traduire("TOUS", False, False, "")
            toutTechnicien.Code_technicien = -1
            listeTechniciens.Add(toutTechnicien)
            cboTechnicien.ItemsSource = listeTechniciens
        Else

            'Récupération de la liste des techniciens correspondant à la région sélectionnée
            If CType(cboRegion.SelectedItem, Region).Nom <> Traduire("TOUTES", False, False, "") Then
                ' A specific region: active technicians linked to it through RegionTechnicien,
                ' sorted by name. The TOUTES entry is recognised by its translated name rather
                ' than by its -1 code.
                listeTechniciens = (From tech In db.RegionTechnicien
                          Where tech.Code_region = CType(cboRegion.SelectedItem, Region).Code_region And tech.TechnicienX.Inactif = False
                          Select tech.TechnicienX
                          Order By TechnicienX.Nom).ToList
            Else

                ' TOUTES: active technicians of every region belonging to the selected country,
                ' joined through PaysRegion; this needs a selected country.
                listeTechniciens = (From rt In db.RegionTechnicien, pr In db.PaysRegion
                          Where pr.Code_pays = CType(cboPays.SelectedItem, Pays).Code_pays And rt.Code_region = pr.Code_region And rt.TechnicienX.Inactif = False
                          Select rt.TechnicienX
                          Order By TechnicienX.Nom).ToList
            End If

            ' TOUS (code -1) heads the list in both cases so the technician filter can stay open.
            Dim tout As New Technicien
            tout.Nom = Traduire("TOUS", False, False, "")
            tout.Code_technicien = -1

            Dim listeToutesComplete As List(Of Technicien) = New List(Of Technicien)
            listeToutesComplete.Add(tout)
            listeToutesComplete.AddRange(listeTechniciens)

            cboTechnicien.ItemsSource = listeToutesComplete
        End If
    End Sub

    ''' <summary>
    ''' Two-step close: while results are shown it returns to the request view, and from the request
    ''' view it leaves the page.
    ''' </summary>
    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If grdEpuisettes.Visibility = Visibility.Visible Then
            ' grdPatience stays visible until WorkerRunWorkerCompleted, so this keeps the request
            ' from being re-enabled, which would allow a second extraction to start and overwrite
            ' the shared lists mid-run.
            If grdPatience.Visibility = Visibility.Visible Then Exit Sub
            'Afficher la demande
            grdDemande.IsEnabled = True
            grdEpuisettes.Visibility = Visibility.Collapsed

            'Excel
            ucBandeauButtons.btnExcel.Visibility = Visibility.Collapsed
        Else
            'Retourner sur la fenêtre d'accueil
            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
        End If
    End Sub

    ''' <summary>
    ''' Writes the grid as tab-separated text to Extraction.txt in REP_TEMP, replacing any previous
    ''' file: a header line built from the column headers, then one line per result row.
    ''' </summary>
    Private Sub BtnExcelClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnExcelClick
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If IsNothing(dgExtract.ItemsSource) Then Exit Sub
        Mouse.OverrideCursor = Cursors.Wait
        Dim ligneEcr As String = ""

        Try
        ' Encoding.Unicode writes UTF-16 with a byte-order mark; the False argument overwrites
        ' rather than appends.
        Using sw As StreamWriter = New StreamWriter(REP_TEMP & "Extraction.txt", False, System.Text.Encoding.Unicode)

            For iCol = 0 To dgExtract.Columns.Count - 1
                If ligneEcr <> "" Then
                    ligneEcr = ligneEcr & vbTab & dgExtract.Columns(iCol).Header
                Else
                    ligneEcr = dgExtract.Columns(iCol).Header
                End If
            Next

            sw.WriteLine(ligneEcr)


            If Not IsNothing(dgExtract.ItemsSource) Then
                If dgExtract.Items.Count > 0 Then

                    ' Values are read from each ExpandoObject by position, not through the column
                    ' bindings: the iCol-th key added in WorkerDoWork is written under the iCol-th
                    ' header. For example, Numero is the first key and N° the first header.
                    For Each dataRow In dgExtract.ItemsSource
                        ligneEcr = ""
                        For iCol = 0 To dgExtract.Columns.Count - 1
                            If ligneEcr <> "" Then
                                ' Past the last key, ElementAtOrDefault yields a default pair
                                ' whose Value is Nothing, which concatenates as an empty field.
                                ligneEcr = ligneEcr & vbTab & CType(dataRow, System.Dynamic.ExpandoObject).ElementAtOrDefault(iCol).Value
                            Else
                                ligneEcr = CType(dataRow, System.Dynamic.ExpandoObject).ElementAtOrDefault(iCol).Value
                            End If
                        Next
                        sw.WriteLine(ligneEcr)
                    Next

                End If
            End If
        End Using
        Catch ex As Exception
            ' The cursor is restored before the error message, and the success message is skipped.
            Mouse.OverrideCursor = Cursors.Arrow
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Exit Sub
        End Try

        Mouse.OverrideCursor = Cursors.Arrow
        ' The message shows the full path of the written file.
        MsgBox(Traduire("Le fichier a été extrait !", False, False, "") & " (" & REP_TEMP & "Extraction.txt)", MsgBoxStyle.OkOnly, Nothing)

    End Sub

    ''' <summary>
    ''' Console - Construire la requête de l'application et afficher le résultat dans le DataGrid
    ''' </summary>
    ''' <param name="sender">Objet qui a initié cette Sub (Bouton)</param>
    ''' <param name="e">Evénement</param>
    ''' <remarks></remarks>
    Private Sub BtnOKClick(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Nothing is touched until every filter and both dates pass ValiderDemande.
        If Not ValiderDemande() Then Exit Sub

        'Récupération des dates de début et de fin
        dateDebutText = txtDateDebut.Text
        ' The end date is moved one day forward and kept as text. For example, an end date of 10
        ' March gives 11 March, and Date_releve < 11 March keeps every reading of 10 March
        ' whatever its time.
        dateFinText = CDate(txtDateFin.Text).AddDays(1).ToShortDateString

        Try
            Mouse.OverrideCursor = Cursors.Wait

            '--- Parametres ---
            'Charger la liste des paramètres du type d'épuisette sélectionné
            listeParametres = (From par In db.ParametreTypeEpuisette Where par.Code_type_epuisette = CType(cboTypeEpuisette.SelectedItem, TypeEpuisette).Code_type_epuisette Select par).ToList

            ' Lancer la requete
            dgExtract.Columns.Clear()
            ' Old columns and rows are cleared first, because the column set depends on the
            ' selected type, its categories and their nbMax values.
            dgExtract.ItemsSource = Nothing


            'Création des colonnes dynamiques (info calcul + ingrédients)
            dgExtract.Columns.Add(CreerColumn("N°", "Numero"))
            ' Fixed columns: their binding paths are the first fifteen keys WorkerDoWork adds to
            ' each row, in the same order.
            dgExtract.Columns.Add(CreerColumn(Traduire("Code technicien", False, False, ""), "Code_technicien"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Nom technicien", False, False, ""), "Nom_technicien"))
            ' The client columns show the épuisette's user region (Code_region_user).
            dgExtract.Columns.Add(CreerColumn(Traduire("Code client", False, False, ""), "Code_region"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Nom client", False, False, ""), "Nom_region"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Code éleveur", False, False, ""), "Code_eleveur"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Intitulé éleveur", False, False, ""), "Nom_eleveur"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Code postal", False, False, ""), "Code_postal"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Code épuisette", False, False, ""), "Code_epuisette"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Code production", False, False, ""), "Code_production"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Production", False, False, ""), "Nom_production"))
            ' Only the date column gets the DateConvertor converter.
            dgExtract.Columns.Add(CreerColumn(Traduire("Date", False, False, ""), "Date", True))
            dgExtract.Columns.Add(CreerColumn(Traduire("Code calcul", False, False, ""), "Code_calcul"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Nom calcul", False, False, ""), "Nom_calcul"))
            dgExtract.Columns.Add(CreerColumn(Traduire("Race", False, False, ""), "Race"))

            ' One column per parameter of the selected type, loaded just above into
            ' listeParametres. The binding path is the parameter name with spaces turned into
            ' underscores, the same key the worker builds; for example, Nb vaches binds to
            ' Nb_vaches.
            For Each para In listeParametres
                dgExtract.Columns.Add(CreerColumn(RenvoieNom(para.Code_parametre, "PARAMETRE", "", "", "", False, True, False, ""), Replace(para.ParametreX.Nom, " ", "_")))
            Next

            ' Exactly four feed columns, Nom_aliment1 to Nom_aliment4, matching the four slots the
            ' worker fills by Ordre_affichage.
            Dim iAliment As Integer = 1
            For iAliment = 1 To 4
                dgExtract.Columns.Add(CreerColumn(Traduire("Nom aliment", False, False, "") & " " & iAliment, "Nom_aliment" & iAliment))
            Next
            ' MSTI binds to the summed Quantite_ms the worker computes for épuisettes that have a
            ' calculation.
            dgExtract.Columns.Add(CreerColumn(Traduire("MSTI", False, False, ""), "MSTI"))

            'Total des catégories
            listeCategories = (From ep In baseExtraction.Epuisette, q In baseExtraction.QuantiteProduitEpuisette
                                  Where ep.Date_releve >= Me.dateDebutText And ep.Date_releve < Me.dateFinText And ep.Code_type_epuisette = CType(cboTypeEpuisette.SelectedItem, TypeEpuisette).Code_type_epuisette And
                                        (ep.Code_region_user = CType(cboRegion.SelectedItem, Region).Code_region Or CType(cboRegion.SelectedItem, Region).Code_region = -1) And
                                        (ep.Code_user = CType(cboTechnicien.SelectedItem, Technicien).Code_technicien Or CType(cboTechnicien.SelectedItem, Technicien).Code_technicien = -1) And
                                        ep.Code_epuisette = q.Code_epuisette And ep.Code_user = q.Code_user And ep.Code_region_user = q.Code_region_user
                                  Select q.CategorieX Order By CategorieX.Ordre_affichage Distinct).ToList

            'Création des colonnes dynamiques "nb_max" ingrédients
            For Each categorie In listeCategories
                ' listeCategories, loaded just above, holds the distinct categories of the
                ' products of the matching épuisettes, in Ordre_affichage order. It uses the same
                ' date, type, region and technician filters as listeExtraction, with -1 meaning no
                ' filter.
                Dim CodeCategorie = categorie.Code_categorie
                ' nbMax is the largest number of product rows this category has in any one
                ' matching épuisette, grouped by Code_epuisette; it sets how many ingredient
                ' column triples the category gets.
                Dim listeNbMax = (From q In baseExtraction.QuantiteProduitEpuisette
                                  Where q.EpuisetteX.Date_releve >= Me.dateDebutText And q.EpuisetteX.Date_releve < Me.dateFinText And q.EpuisetteX.Code_type_epuisette = CType(cboTypeEpuisette.SelectedItem, TypeEpuisette).Code_type_epuisette And
                                        (q.EpuisetteX.Code_region_user = CType(cboRegion.SelectedItem, Region).Code_region Or CType(cboRegion.SelectedItem, Region).Code_region = -1) And
                                        (q.EpuisetteX.Code_user = CType(cboTechnicien.SelectedItem, Technicien).Code_technicien Or CType(cboTechnicien.SelectedItem, Technicien).Code_technicien = -1) And q.Code_categorie = CodeCategorie
                                  Group By q.Code_epuisette Into g = Group
                                  Select Code_epuisette, qte = g.Count).ToList

                ' For example, if three épuisettes have 2, 5 and 1 products in this category,
                ' nbMax is 5.
                categorie.nbMax = listeNbMax.Max(Function(liste) liste.qte)
            Next
            ' Ingredient numbers continue across categories instead of restarting. For example,
            ' with nbMax 2 for the first category and 3 for the second, ingredients 1–2 belong to
            ' the first and 3–5 to the second; the worker numbers its keys the same way.
            iAliment = 1
            For Each categorie In listeCategories
                For i As Integer = 1 To categorie.nbMax
                    ' Each slot gets three columns: name, category and quantity (Quantite_mb).
                    dgExtract.Columns.Add(CreerColumn(Traduire("Nom ingrédient", False, False, "") & " " & iAliment, "Nom_ingredient" & iAliment))
                    dgExtract.Columns.Add(CreerColumn(Traduire("Categorie ingrédient", False, False, "") & " " & iAliment, "Categorie_ingredient" & iAliment))
                    dgExtract.Columns.Add(CreerColumn(Traduire("Quantité ingrédient", False, False, "") & " " & iAliment, "Quantite_ingredient" & iAliment))
                    iAliment += 1
                Next
            Next

            'Nutriment
            listeNutriments = NutrimentRepository.GetListeElementsOrdreAffichage(False)
            ' One column per nutrient, in the order GetListeElementsOrdreAffichage(False) returns,
            ' bound to the translated name with spaces turned into underscores.
            For Each nutriment As Nutriment In listeNutriments
                dgExtract.Columns.Add(CreerColumn(RenvoieNom(nutriment.Code_nutriment, "NUTRIMENT", "", "", "", False, True, False, ""), Replace(nutriment.NomTraduction, " ", "_")))
            Next

            'Ajout des colonnes dynamiques "words"
            dgExtract.Columns.Add(CreerColumn(Traduire("GpH", False, False, ""), UCase("Graphe_GpH")))
            dgExtract.Columns.Add(CreerColumn(Traduire("Prix du Lait", False, False, ""), UCase("Prix_du_lait")))
            dgExtract.Columns.Add(CreerColumn(Traduire("Puissance Toni", False, False, ""), UCase("Puissance_toni")))
            dgExtract.Columns.Add(CreerColumn(Traduire("GMQ croissance", False, False, ""), UCase("GMQ_petit")))
            dgExtract.Columns.Add(CreerColumn(Traduire("Verilait", False, False, ""), UCase("Verilait")))
            dgExtract.Columns.Add(CreerColumn(Traduire("ECM kgMSI", False, False, ""), UCase("ECMKG_MSI")))
            dgExtract.Columns.Add(CreerColumn(Traduire("Besoin en eau", False, False, ""), UCase("Besoin_en_eau")))
            ' Action columns use check boxes (last argument True). Like the indicator columns,
            ' they must bind to the key the worker builds from the names of action codes 1 to 4,
            ' upper-cased with spaces turned into underscores.
            dgExtract.Columns.Add(CreerColumn(RenvoieNom(1, "ACTION_CALCUL", "", "", "", False, True, False, ""), UCase("Action_Proficell"), , True))
            dgExtract.Columns.Add(CreerColumn(RenvoieNom(2, "ACTION_CALCUL", "", "", "", False, True, False, ""), UCase("Action_ExcelFlore"), , True))
            dgExtract.Columns.Add(CreerColumn(RenvoieNom(3, "ACTION_CALCUL", "", "", "", False, True, False, ""), UCase("Action_Ixnotec_B_Pro"), , True))
            dgExtract.Columns.Add(CreerColumn(RenvoieNom(4, "ACTION_CALCUL", "", "", "", False, True, False, ""), UCase("Action_TwinBoost"), , True))

            ' Charger la liste des épuisettes pour l'extraction
            listeExtraction = (From ep In baseExtraction.Epuisette
                               Where ep.Date_releve >= Me.dateDebutText And ep.Date_releve < Me.dateFinText And ep.Code_type_epuisette = CType(cboTypeEpuisette.SelectedItem, TypeEpuisette).Code_type_epuisette And
                                     (ep.Code_region_user = CType(cboRegion.SelectedItem, Region).Code_region Or CType(cboRegion.SelectedItem, Region).Code_region = -1) And
                                     (ep.Code_user = CType(cboTechnicien.SelectedItem, Technicien).Code_technicien Or CType(cboTechnicien.SelectedItem, Technicien).Code_technicien = -1)
                               Select ep).ToList

            ' Initialiser la barre de progression
            pbMAJ.Value = 0
            pbMAJ.Minimum = 0
            ' Progress is counted in épuisettes, not percent: the maximum is the row count, and
            ' the worker reports how many rows it has built.
            pbMAJ.Maximum = listeExtraction.Count
            pbMAJ.Value = 0
            lblProgress.Text = "0/" & listeExtraction.Count

            ' Afficher la barre de progression
            grdDemande.IsEnabled = False
            ' The request is disabled and the waiting panel shown until WorkerRunWorkerCompleted;
            ' BtnFermerClick checks grdPatience to refuse leaving during the run.
            grdEpuisettes.Visibility = Visibility.Visible
            dgExtract.Visibility = Visibility.Collapsed
            grdPatience.Visibility = Visibility.Visible
            ' Reset so the worker starts a new list instead of adding to the previous extraction's
            ' rows.
            listeResultats = Nothing

            'Background Worker
            Using workerCalculs As New BackgroundWorker()
                ' The worker reads only fields set above (listeExtraction, listeParametres,
                ' listeCategories, listeNutriments, nomEpuisette, baseExtraction), never the
                ' combos. Its progress and completion events come back on the UI thread, where the
                ' bar and grid are updated.
                workerCalculs.WorkerReportsProgress = True
                AddHandler workerCalculs.DoWork, AddressOf WorkerDoWork
                AddHandler workerCalculs.ProgressChanged, AddressOf WorkerProgressChanged
                AddHandler workerCalculs.RunWorkerCompleted, AddressOf WorkerRunWorkerCompleted
                workerCalculs.RunWorkerAsync()
            End Using

            ' RunWorkerAsync returns at once, so the cursor is restored while the rows are still
            ' being built behind the waiting panel.
            Mouse.OverrideCursor = Cursors.Arrow

        Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a grid column bound by name to a row key: a check-box column when bool is True,
    ''' otherwise a text column. newColumn is typed Object, so Header and Binding are set through
    ''' late binding on either column type.
    ''' </summary>
    Private Function CreerColumn(nom As String, bindingPath As String, Optional estDate As Boolean = False, Optional bool As Boolean = False) As DataGridColumn
        Dim newColumn As Object
        If bool = True Then newColumn = New DataGridCheckBoxColumn() Else newColumn = New DataGridTextColumn

        newColumn.Header = nom
        Dim binding As New Binding(bindingPath)
        binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        ' FindResource throws when no DateConvertor resource can be found from this page.
        If estDate Then binding.Converter = Me.FindResource("DateConvertor")
        newColumn.Binding = binding
        Return newColumn
    End Function

    ''' <summary>
    ''' Contrôler la cohérence de la plage de date renseignée
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValiderDemande() As Boolean
        ' Checks run in a fixed order and stop at the first failure with a single message:
        ' country, region, technician, type, start date, end date, date order, then end date not
        ' after now. Equal start and end dates pass and give a one-day extraction. As a side
        ' effect, the chosen type's name is stored in nomEpuisette.
        Dim controleOK As Boolean = True
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Vérifier que le pays a été choisi
        If IsNothing(cboPays.SelectedItem) Then
            MsgBox(Traduire("Vous devez choisir un pays ou tous !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False

            'Vérifier que la région a été choisie
        ElseIf IsNothing(cboRegion.SelectedItem) Then
            MsgBox(Traduire("Vous devez choisir un client ou toutes !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False

            'Vérifier que le technicien a été choisi
        ElseIf IsNothing(cboTechnicien.SelectedItem) Then
            MsgBox(Traduire("Vous devez choisir un technicien ou tous !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False

            'Vérifier que le type d'épuisette a été choisi
        ElseIf IsNothing(cboTypeEpuisette.SelectedItem) Then
            MsgBox(Traduire("Vous devez choisir un atelier !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False

            'Récupérer le nom du type d'épuisette sélectionnée
        Else
            nomEpuisette = CType(cboTypeEpuisette.SelectedItem, TypeEpuisette).Nom
        End If

        'Vérifier que la date de début est valide
        If Not IsDate(txtDateDebut.Text) Then
            MsgBox(Traduire("La date de début est incorrecte !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False

            'Vérifier que la date de fin est valide
        ElseIf Not IsDate(txtDateFin.Text) Then
            MsgBox(Traduire("La date de fin est incorrecte !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False

            'Vérifier que la date de fin est postérieure à la date de début
        ElseIf CDate((txtDateDebut.Text)) > CDate(txtDateFin.Text) Then
            MsgBox(Traduire("La date de fin est antérieure à la date de début !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False

            'Vérifier que la date de fin n'est pas dans le futur
        ElseIf CDate(txtDateFin.Text) > Date.Now Then
            MsgBox(Traduire("La date de fin est dans le futur !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        'Sortie
        Return controleOK

    End Function

    ''' <summary>
    ''' Runs on the worker thread and builds one ExpandoObject per épuisette in listeExtraction,
    ''' adding keys in the same order as the columns from BtnOKClick, then appends it to
    ''' listeResultats and reports the running count. Every key is added for every row, set to
    ''' Nothing or an empty string when there is no data, so all rows share one shape and the
    ''' positional export stays aligned.
    ''' </summary>
    Private Sub WorkerDoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim j = 0
        Dim progress = 0
        ChangerCultureInfo()
        ' Whole tables are read once into memory, so the per-épuisette lookups below filter lists
        ' in memory instead of querying the base for each row.
        Dim listRaces As List(Of Race) = (From source In baseExtraction.Race Select source).ToList
        Dim listeParametresEpuisette As List(Of ParametreEpuisette) = (From source In baseExtraction.ParametreEpuisette Select source).ToList
        Dim listeAlimentEpuisette As List(Of AlimentEpuisette) = (From source In baseExtraction.AlimentEpuisette Select source).ToList
        Dim listeQuantiteProduitEpuisette As List(Of QuantiteProduitEpuisette) = (From source In baseExtraction.QuantiteProduitEpuisette Select source).ToList
        Dim listeNutrimentEpuisette As List(Of NutrimentEpuisette) = (From source In baseExtraction.NutrimentEpuisette Select source).ToList
        Dim listeNutrimentCalcul As List(Of NutrimentCalcul) = (From source In baseExtraction.NutrimentCalcul Select source).ToList
        Dim listeIndicateurEpuisette As List(Of IndicateurEpuisette) = (From source In baseExtraction.IndicateurEpuisette Select source).ToList
        Dim listActionCalculEpuisette As List(Of ActionCalculEpuisette) = (From source In baseExtraction.ActionCalculEpuisette Select source).ToList
        ' The names of action codes 1 to 4 are taken from this list when building the action keys.
        Dim listeActionCalcul As List(Of ActionCalcul) = CType(ActionCalculViewModel.GetListeElements, List(Of ActionCalcul))

        For Each epu In listeExtraction
            Dim dyn As Object = New System.Dynamic.ExpandoObject

            ' Numero is the 1-based position of the row, taken from the progress counter before it
            ' is incremented.
            dyn.Numero = progress + 1
            dyn.Code_technicien = epu.Code_user
            ' Names come from RenvoieNom by code; the client columns use the épuisette's user
            ' region.
            dyn.Nom_technicien = RenvoieNom(epu.Code_user, "TECHNICIEN", "", "", "", False, True, False, "")
            dyn.Code_region = epu.Code_region_user
            dyn.Nom_region = RenvoieNom(epu.Code_region_user, "REGION", "", "", "", False, True, False, "")
            dyn.Code_eleveur = epu.Code_eleveur
            dyn.Nom_eleveur = epu.EleveurX.Nom_exploitation
            dyn.Code_postal = epu.EleveurX.Code_postal
            dyn.Code_epuisette = epu.Code_epuisette
            ' Without a calculation, the production code and calculation name are left empty and
            ' the production name falls back to the selected type's name.
            If Not IsNothing(epu.CalculX) Then dyn.Code_production = epu.CalculX.Code_production Else dyn.Code_production = Nothing
            If Not IsNothing(epu.CalculX) Then dyn.Nom_production = epu.CalculX.ProductionX.Nom Else dyn.Nom_production = nomEpuisette
            dyn.Date = epu.Date_releve
            dyn.Code_calcul = epu.Code_calcul
            If Not IsNothing(epu.CalculX) Then dyn.Nom_calcul = epu.CalculX.Nom Else dyn.Nom_calcul = ""
            ' When the race navigation is empty, it is filled from the preloaded race list;
            ' SingleOrDefault leaves it Nothing when no race matches and throws if two share the
            ' code.
            If IsNothing(epu.RaceX) Then epu.RaceX = listRaces.Where(Function(race) race.Code_race = epu.Code_race).Select(Function(race) race).SingleOrDefault()
            If Not IsNothing(epu.RaceX) Then dyn.Race = epu.RaceX.Nom Else dyn.Race = ""

            ' Each parameter of the type becomes one key named like its column. A value is matched
            ' on épuisette code, user and user region, and SingleOrDefault throws if more than one
            ' matches.
            For Each para In listeParametres
                'récupérer la valeur du parametre
                Dim param = listeParametresEpuisette.Where(Function(par) par.Code_parametre = para.Code_parametre And par.Code_epuisette = epu.Code_epuisette And par.Code_user = epu.Code_user And par.Code_region_user = epu.Code_region_user).Select(Function(par) par).SingleOrDefault()
                If Not IsNothing(param) Then
                    ' Values of type R go through Arrondi and values of type L are turned into
                    ' text; E, C and any other type keep the stored value.
                    Select Case param.ParametreX.Type_parametre
                        Case "E"
                            CType(dyn, IDictionary(Of String, Object)).Add(Replace(para.ParametreX.Nom, " ", "_"), param.Valeur)

                        Case "R"
                            CType(dyn, IDictionary(Of String, Object)).Add(Replace(para.ParametreX.Nom, " ", "_"), Arrondi(param.Valeur))

                        Case "L"
                            CType(dyn, IDictionary(Of String, Object)).Add(Replace(para.ParametreX.Nom, " ", "_"), param.Valeur.ToString)

                        Case "C"
                            CType(dyn, IDictionary(Of String, Object)).Add(Replace(para.ParametreX.Nom, " ", "_"), param.Valeur)

                        Case Else
                            CType(dyn, IDictionary(Of String, Object)).Add(Replace(para.ParametreX.Nom, " ", "_"), param.Valeur)
                    End Select
                Else
                    ' A missing value still gets its key, set to Nothing, so the row keeps the
                    ' column order.
                    CType(dyn, IDictionary(Of String, Object)).Add(Replace(para.ParametreX.Nom, " ", "_"), Nothing)

                End If
            Next

            'Calculer le nom des aliments
            Dim listeAlim = listeAlimentEpuisette.Where(Function(source) source.Code_region_user = epu.Code_region_user And source.Code_user = epu.Code_user And source.Code_epuisette = epu.Code_epuisette).Select(Function(source) source).OrderBy(Function(source) source.Ordre_affichage).ToList
            ' Four fixed slots: slot i takes the first feed whose Ordre_affichage equals i. For
            ' example, feeds with orders 1 and 3 fill Nom_aliment1 and Nom_aliment3 and set
            ' Nom_aliment2 and Nom_aliment4 to Nothing, while a feed with an order outside 1–4 is
            ' not shown.
            For i As Integer = 1 To 4
                Dim contientAliment = False
                For Each item In listeAlim
                    If i = item.Ordre_affichage Then
                        CType(dyn, IDictionary(Of String, Object)).Add("Nom_aliment" & item.Ordre_affichage, item.Nom_aliment)
                        contientAliment = True
                        Exit For
                    End If
                Next
                If contientAliment = False Then
                    CType(dyn, IDictionary(Of String, Object)).Add("Nom_aliment" & i, Nothing)
                End If
            Next

            'Calculer le MSTI
            If IsNothing(epu.CalculX) = False Then
                'Récupérer les quantités de MS
                Dim listeQuantites As List(Of Single?) = listeQuantiteProduitEpuisette.Where(Function(qcal) qcal.Code_epuisette = epu.Code_epuisette And qcal.Code_user = epu.Code_user And qcal.Code_region_user = epu.Code_region_user).Select(Function(qcal) qcal.Quantite_ms).ToList

                'Faire la somme
                Dim MSTI As Single = 0
                ' MSTI is the sum of the épuisette's Quantite_ms values, rounded by Arrondi and
                ' stored as text, and is computed only when the épuisette has a calculation.
                For Each quantite As Single? In listeQuantites
                    MSTI += Val(quantite)
                Next
                dyn.MSTI = Arrondi(MSTI).ToString
            Else
                dyn.MSTI = Nothing
            End If

            'Calculer le nom des ingrédients
            Dim listeQuantiteEpuisette = listeQuantiteProduitEpuisette.Where(Function(q) q.Code_region_user = epu.Code_region_user And q.Code_user = epu.Code_user And q.Code_epuisette = epu.Code_epuisette).Select(Function(q) q).ToList
            ' iAliment restarts at 1 for each row and advances once per slot across all
            ' categories, giving the same numbering as the columns.
            Dim iAliment As Integer = 1
            If Not IsNothing(listeQuantiteEpuisette) Then

                For Each categorie In listeCategories

                    ' Products of this category for this épuisette, in the order the preloaded
                    ' list holds them.
                    Dim listQcalByCat = listeQuantiteEpuisette.Where(Function(prod) prod.Code_categorie = categorie.Code_categorie).Select(Function(prod) prod).ToList

                    ' Slot i takes the i-th product; slots beyond the épuisette's product count
                    ' get an empty name and category and a Nothing quantity. For example, nbMax 3
                    ' with two products gives two filled slots and one blank.
                    For i = 1 To categorie.nbMax
                        ' Récupérer l'ingrédient i de la catégorie ayant ce numéro "ordre_Affichage"
                        If i <= listQcalByCat.Count Then
                            CType(dyn, IDictionary(Of String, Object)).Add("Nom_ingredient" & iAliment, listQcalByCat(i - 1).Nom_produit)
                            CType(dyn, IDictionary(Of String, Object)).Add("Categorie_ingredient" & iAliment, listQcalByCat(i - 1).CategorieX.Nom)
                            CType(dyn, IDictionary(Of String, Object)).Add("Quantite_ingredient" & iAliment, listQcalByCat(i - 1).Quantite_mb)
                            iAliment += 1
                        Else
                            CType(dyn, IDictionary(Of String, Object)).Add("Nom_ingredient" & iAliment, "")
                            CType(dyn, IDictionary(Of String, Object)).Add("Categorie_ingredient" & iAliment, "")
                            CType(dyn, IDictionary(Of String, Object)).Add("Quantite_ingredient" & iAliment, Nothing)
                            iAliment += 1
                        End If
                        j += 3
                    Next
                Next
            Else
                For Each categorie In listeCategories
                    For i = 1 To categorie.nbMax
                        CType(dyn, IDictionary(Of String, Object)).Add("Nom_ingredient" & iAliment, "")
                        CType(dyn, IDictionary(Of String, Object)).Add("Categorie_ingredient" & iAliment, "")
                        CType(dyn, IDictionary(Of String, Object)).Add("Quantite_ingredient" & iAliment, Nothing)
                        iAliment += 1
                    Next
                Next
            End If

            ' Récupérer les nutriments

            Dim listeNutrimentsTempo = listeNutrimentEpuisette.Where(Function(nutr) nutr.Code_epuisette = epu.Code_epuisette And nutr.Code_user = epu.Code_user And nutr.Code_region_user = epu.Code_region_user).Select(Function(nutr) nutr).ToList
            ' Calculation-level values, matched on Code_calcul, user and user region, stand in for
            ' nutrients the épuisette itself lacks.
            Dim listeNutrimentsEpuisetteCalcul As List(Of NutrimentCalcul) = listeNutrimentCalcul.Where(Function(nutr) nutr.Code_calcul = epu.Code_calcul And nutr.Code_user = epu.Code_user And nutr.Code_region_user = epu.Code_region_user).Select(Function(nutr) nutr).ToList

            ' For each nutrient, the épuisette's own value is used first, then the calculation's,
            ' otherwise Nothing; values found go through Arrondi. For example, a nutrient present
            ' only in NutrimentCalcul shows the calculation's value.
            For Each nutriment As Nutriment In listeNutriments
                Dim codeNutriment As Integer = nutriment.Code_nutriment
                Dim found As Boolean = False
                Dim valeurNutriment As Single = 0
                For Each nutr In listeNutrimentsTempo
                    If nutr.Code_nutriment = codeNutriment Then
                        found = True
                        valeurNutriment = nutr.Valeur
                        Exit For
                    End If
                Next
                If found Then
                    CType(dyn, IDictionary(Of String, Object)).Add(Replace(nutriment.NomTraduction, " ", "_"), Arrondi(valeurNutriment))
                Else
                    For Each nutr In listeNutrimentsEpuisetteCalcul
                        If nutr.Code_nutriment = codeNutriment Then
                            found = True
                            valeurNutriment = nutr.Valeur
                            Exit For
                        End If
                    Next
                    If found Then
                        CType(dyn, IDictionary(Of String, Object)).Add(Replace(nutriment.NomTraduction, " ", "_"), Arrondi(valeurNutriment))
                    Else
                        CType(dyn, IDictionary(Of String, Object)).Add(Replace(nutriment.NomTraduction, " ", "_"), Nothing)
                    End If
                End If
                j += 1
            Next

            'récupérer la liste de mots
            Dim listeMots = listeIndicateurEpuisette.Where(Function(ind) ind.Code_epuisette = epu.Code_epuisette And ind.Code_user = epu.Code_user And ind.Code_region_user = epu.Code_region_user).ToList
            ' Seven indicator codes, in the order of the seven indicator columns. Each key is the
            ' indicator's display name upper-cased, with spaces turned into underscores and
            ' slashes removed. Its value is the rounded Valeur as text, or Nothing when the
            ' épuisette has no such indicator.
            Dim listeCodeIndicateurs() As Integer = {9, 10, 11, 13, 15, 16, 17}
            For Each codeIndicateur In listeCodeIndicateurs
                Dim codeIndicateur2 As Integer = codeIndicateur
                Dim found As Boolean = False
                Dim nomIndicateur As String = IndicateurRepository.GetIndicateurByCode(codeIndicateur2).NomAffichage
                For Each mot In listeMots
                    If mot.Code_indicateur = codeIndicateur2 Then
                        CType(dyn, IDictionary(Of String, Object)).Add(Replace(Replace(UCase(nomIndicateur), " ", "_"), "/", ""), Arrondi(mot.Valeur).ToString)
                        found = True
                        Exit For
                    End If
                Next
                If found = False Then
                    CType(dyn, IDictionary(Of String, Object)).Add(Replace(Replace(UCase(nomIndicateur), " ", "_"), "/", ""), Nothing)
                End If
                j += 1
            Next

            ' Each action code 1 to 4 becomes a Boolean key named from its ActionCalcul name
            ' (upper-cased, spaces to underscores), True when the épuisette has a row for that
            ' action.
            If Not IsNothing(epu.CalculX) Then
                ' Actions are matched on the check's own user and region.
                Dim listeActionsEpu = listActionCalculEpuisette.Where(Function(acCal) acCal.Code_epuisette = epu.Code_epuisette And acCal.Code_user = epu.Code_user And acCal.Code_region_user = epu.Code_region_user).ToList

                For Each id As Integer In {1, 2, 3, 4}
                    Dim idAction As Integer = id
                    Dim found As Boolean = False
                    Dim nomAC As String = listeActionCalcul.Where(Function(source) source.Code_action_calcul = idAction).Select(Function(source) source.Nom).FirstOrDefault
                    For Each acEp In listeActionsEpu
                        If acEp.Code_action_calcul = idAction Then
                            found = True
                            Exit For
                        End If
                    Next
                    CType(dyn, IDictionary(Of String, Object)).Add(Replace(UCase(nomAC), " ", "_"), found)
                Next
            Else
                ' Without a calculation, the same four keys are written as False; idAction + 1
                ' maps the loop's 0–3 onto codes 1–4.
                For idAction = 0 To 3
                    Dim nomAC As String = listeActionCalcul.Where(Function(source) source.Code_action_calcul = (idAction + 1)).Select(Function(source) source.Nom).FirstOrDefault
                    CType(dyn, IDictionary(Of String, Object)).Add(Replace(UCase(nomAC), " ", "_"), False)
                Next
            End If

            'ajouter l'ajoute à la liste
            If IsNothing(listeResultats) Then
                ' The first row creates the list through CreateListFromSingle, and later rows are
                ' added to it. With no matching épuisette the loop never runs and listeResultats
                ' stays Nothing.
                listeResultats = CreateListFromSingle(dyn)
            Else
                listeResultats.Add(dyn)
            End If

            'Mise à jour de la progress bar
            progress += 1
            ' Reports the count of rows built so far, which WorkerProgressChanged reads as
            ' ProgressPercentage. For example, with 250 épuisettes the bar reaches its maximum of
            ' 250 on the last row.
            sender.ReportProgress(progress)
        Next

    End Sub

    ''' <summary>
    ''' Runs on the UI thread and shows the reported row count as done/total; for example, 40 rows
    ''' out of 250 gives 40/250.
    ''' </summary>
    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        pbMAJ.Value = e.ProgressPercentage
        lblProgress.Text = pbMAJ.Value & "/" & listeExtraction.Count
    End Sub

    ''' <summary>
    ''' Shows the grid and hides the waiting panel whether or not the worker failed. On error it
    ''' reports the exception and leaves the grid empty with the export button hidden; otherwise it
    ''' binds the rows and offers export.
    ''' </summary>
    Private Sub WorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        dgExtract.Visibility = Visibility.Visible
        grdPatience.Visibility = Visibility.Collapsed
        If Not IsNothing(e.Error) Then
            ErrorMessage(e.Error, System.Reflection.MethodBase.GetCurrentMethod)
            Exit Sub
        End If

        'Excel
        ucBandeauButtons.btnExcel.Visibility = Visibility.Visible

        ' Binding happens here, on the UI thread, only after the worker has finished adding to
        ' listeResultats.
        dgExtract.ItemsSource = listeResultats

        dgExtract.UpdateLayout()
        ' Columns are made read-only after binding, so the result rows cannot be edited in the
        ' grid.
        For Each col In dgExtract.Columns
            col.IsReadOnly = True
        Next

    End Sub

#End Region

#Region "Erreurs de saisie"

    ''' <summary>
    ''' Date de début : Valider la saisie (ne doit pas être dans le futur)
    ''' </summary>
    ''' <param name="sender">Objet qui a initié cette Sub (Textbox)</param>
    ''' <param name="e">Evénement</param>
    ''' <remarks></remarks>
    Private Sub TxtDateDebutLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles txtDateDebut.LostKeyboardFocus
        ' Warns when the start date is not a date or lies after now; an empty box is not checked.
        ' The warning only informs: the text stays as typed, and ValiderDemande repeats the checks
        ' before extraction.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Contrôle lors de la perte de focus
        If Not txtDateDebut.Text = "" Then
            If Not IsDate(txtDateDebut.Text) Then
                MsgBox(Traduire("La date de début est incorrecte !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                e.Handled = False
            ElseIf CDate((txtDateDebut.Text)) > Date.Now Then
                'La date de début est dans le futur
                MsgBox(Traduire("La date de début est dans le futur !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                e.Handled = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Date de fin : Valider la saisie (ne doit pas être dans le futur / ne doit pas être antérieure à la date de début)
    ''' </summary>
    ''' <param name="sender">Objet qui a initié cette Sub (Textbox)</param>
    ''' <param name="e">Evénement</param>
    ''' <remarks></remarks>
    Private Sub TxtDateFinLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles txtDateFin.LostKeyboardFocus
        ' Warns about an invalid end date, an end date before a valid start date, or one after
        ' now, in that order. AndAlso keeps the start comparison from running when the start text
        ' does not parse.
        EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        'Contrôle lors de la perte de focus
        If Not txtDateFin.Text = "" Then
            If Not IsDate(txtDateFin.Text) Then
                MsgBox(Traduire("La date de fin est incorrecte !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                e.Handled = False

            ElseIf IsDate(txtDateDebut.Text) AndAlso CDate((txtDateDebut.Text)) > CDate(txtDateFin.Text) Then
                'La date de fin est antérieure à la date de début
                MsgBox(Traduire("La date de fin est antérieure à la date de début !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                e.Handled = False
            ElseIf CDate(txtDateFin.Text) > Date.Now Then
                'La date de fin est dans le futur
                MsgBox(Traduire("La date de fin est dans le futur !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                e.Handled = False
            End If
        End If

    End Sub

#End Region

End Class
