' Drives a WPF screen for the complementation (CI) step of a ration. It fills two grids from the
' current step's tables: dgCIProduction, with one row per production level, and dgCINbJours, with
' one row per day range. It keeps three graphs in step with those grids. InitialiserEtape7 or
' MettreAJoursEntetes must run before anything else, because every handler reads RationEnCours. A
' cell edit copies the row's Quantite1..3 into its level's product list, mirrors them into the
' level with the same code in the step's level list, and asks CIViewModel to recompute; graph
' clicks, product choice and level changes are raised as events for the host page.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Partial Public Class ComplementationVL
  Inherits UserControl
  ''' <summary>
  ''' Ration being edited. It is assigned only by InitialiserEtape7 or MettreAJoursEntetes, and
  ''' every handler dereferences it, so one of those two must run before the grids or buttons are
  ''' used.
  ''' </summary>
  Private RationEnCours As Ration
  ''' <summary>
  ''' Raised when the choose-products button is clicked, so the host page can open its product
  ''' selection; this control does not handle the choice itself.
  ''' </summary>
  Public Event ChoisirProduit(sender As Object, e As RoutedEventArgs)
  Public Event GrapheMATClick(sender As Object, e As RoutedEventArgs)
  Public Event GrapheUFClick(sender As Object, e As RoutedEventArgs)
  Public Event GrapheMSTIClick(sender As Object, e As RoutedEventArgs)
  ''' <summary>
  ''' Raised at the end of every cboNiveauMax selection change, including the one caused by
  ''' InitialiserEtape7 selecting its default level.
  ''' </summary>
  Public Event NiveauMaxChanged(sender As Object, e As RoutedEventArgs)
  ''' <summary>
  ''' Host page, kept only so it can be passed to Param_Produit.Init when a product header is
  ''' right-clicked.
  ''' </summary>
  Private ParentPage As CalculRation

  ''' <summary>
  ''' Picks which explanatory images to show. With the Icownic application flag, the Icownic images
  ''' are used, in their English version when LANGUE_ABBR is "EN". Otherwise the generic
  ''' imgCI1/imgInfoCI pair is used and every Icownic image is collapsed.
  ''' </summary>
  Public Sub New()
    InitializeComponent()

    If GestionInterfaces.ApplicationJalveLio.Icownic Then
      stkImages.Visibility = Visibility.Visible
      imgCI1Icownic.Visibility = Visibility.Visible
      imgCI1.Visibility = Visibility.Collapsed

      imgInfoCI.Visibility = Visibility.Collapsed
      ' Only one of the French/English Icownic image pairs stays visible; the other is collapsed
      ' so the two never overlap.
      If LANGUE_ABBR = "EN" Then
        imgInfoCIIcownic.Visibility = Visibility.Collapsed
        imgInfoCIIcownicEn.Visibility = Visibility.Visible

        imgCI1Icownic.Visibility = Visibility.Collapsed
        imgCI1IcownicEn.Visibility = Visibility.Visible
      Else
        imgInfoCIIcownic.Visibility = Visibility.Visible
        imgInfoCIIcownicEn.Visibility = Visibility.Collapsed

        imgCI1Icownic.Visibility = Visibility.Visible
        imgCI1IcownicEn.Visibility = Visibility.Collapsed
      End If


    Else
      stkImages.Visibility = Visibility.Visible

      imgCI1.Visibility = Visibility.Visible
      imgCI1Icownic.Visibility = Visibility.Collapsed

      imgInfoCI.Visibility = Visibility.Visible
      imgInfoCIIcownic.Visibility = Visibility.Collapsed
      imgInfoCIIcownicEn.Visibility = Visibility.Collapsed

      imgCI1IcownicEn.Visibility = Visibility.Collapsed
    End If

  End Sub

  ''' <summary>
  ''' Loads the given ration into the screen. It sets the heading and visibility by step number,
  ''' fills the level combo, prepares the CI view model, binds both grids to the step's tables and
  ''' writes up to three product names into the column headers.
  ''' </summary>
  Public Sub InitialiserEtape7(ration As Ration, parent As CalculRation)
    EcritFunctionName(MethodBase.GetCurrentMethod)
    ' ParentPage and RationEnCours are assigned before any control property is set, because
    ' setting cboNiveauMax.SelectedItem below raises SelectionChanged, and that handler reads
    ' RationEnCours.
    ParentPage = parent

    RationEnCours = ration
    Me.CIBorder.Visibility = Visibility.Collapsed
    ' Only step 7 shows the graphs and the product-choice button. Any other step number gets the
    ' primipares heading with both hidden, and its graphs are never refreshed at the end of this
    ' method.
    If Me.RationEnCours.EtapeEnCours.Numero = 7F Then
      Me.lblComplementation.Text = Traduire("Complémentation des multipares")
      Me.stkGraphes.Visibility = Visibility.Visible
      Me.btnChoisirProduits.Visibility = Visibility.Visible
 
    Else
      Me.lblComplementation.Text = Traduire("Complémentation des primipares")
      Me.stkGraphes.Visibility = Visibility.Collapsed
      Me.btnChoisirProduits.Visibility = Visibility.Collapsed
    End If

    Dim i As Integer
    Dim listeSize As New List(Of Integer)

    ' The loop yields exactly 30, 40, 50 and 60. These are the only values the combo offers and
    ' the only ones BtnCalculerClick maps to an MSTI ceiling.
    For i = 30 To 60 Step 10
      listeSize.Add(i)
    Next
    Me.cboNiveauMax.ItemsSource = listeSize

    ' A stored level of zero or less is treated as unset and replaced by 60, which is written back
    ' to the ration before being selected. A stored value that is not one of the four offered
    ' values leaves the combo without a matching item.
    If Me.RationEnCours.Niveau_maximum_complementation > 0 Then
      Me.cboNiveauMax.SelectedItem = Me.RationEnCours.Niveau_maximum_complementation
    Else
      Me.RationEnCours.Niveau_maximum_complementation = 60
      Me.cboNiveauMax.SelectedItem = 60
    End If

    Me.grdRobots.Visibility = Visibility.Visible

    ' Both grids are detached before ChargerProduitsEtapeCalcul, InitCIViewModel and
    ' PreparerCalculCIRobots rebuild the step data. They are reattached only after that rebuild,
    ' so the grids show the rebuilt TableauCI and TableauCINbJours.
    Me.dgCIProduction.ItemsSource = Nothing
    Me.dgCINbJours.ItemsSource = Nothing

    Me.RationEnCours.ChargerProduitsEtapeCalcul()

    Me.RationEnCours.InitCIViewModel()
    Me.RationEnCours.CIViewModel.PreparerCalculCIRobots()

    ' Setting IsChecked raises Checked or Unchecked only when the value actually changes, and
    ' those handlers swap the quantity column bindings and rewrite Cumul_ci.
    Me.chkCumulProduits.IsChecked = Me.RationEnCours.Cumul_ci

    Me.colPMSNbJours.Visibility = Visibility.Collapsed
    Me.colPMSProduction.Visibility = Visibility.Collapsed

    ' With IdealSystem, the PMS columns are shown, and their header is the name of the first
    ' nutrient code returned by RenvoieCodeMAT. Otherwise the PMS columns stay collapsed, as set
    ' just above, and the MAT columns are relabelled with the translated %PDIE header.
    If Me.RationEnCours.CorrectionViewModel.IdealSystem Then

      Me.colPMSProductionHeader.Text = GestionDonnees.RenvoieNom(CStr(Me.RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT().FirstOrDefault), "NUTRIMENT")
      Me.colPMSNbJoursHeader.Text = GestionDonnees.RenvoieNom(CStr(Me.RationEnCours.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT().FirstOrDefault), "NUTRIMENT")

      Me.colMATNbJours.Visibility = Visibility.Collapsed
      Me.colMATProduction.Visibility = Visibility.Visible
      Me.colAmidonProduction.Visibility = Visibility.Visible
      Me.colCelluloseProduction.Visibility = Visibility.Visible
      Me.colSCAAnimalProduction.Visibility = Visibility.Visible
      Me.colPMSNbJours.Visibility = Visibility.Visible
      Me.colPMSProduction.Visibility = Visibility.Visible

    Else
      Me.colMATProduction.Header = Traduire("%PDIE")
      Me.colMATNbJours.Header = Traduire("%PDIE")
    End If

    Me.dgCIProduction.ItemsSource = Me.RationEnCours.EtapeEnCours.TableauCI
    Me.dgCINbJours.ItemsSource = Me.RationEnCours.EtapeEnCours.TableauCINbJours

    ' Headers are blanked first, so a ration with fewer than three CI products leaves the unused
    ' columns with empty text. DgCIMouseRightButtonUp relies on that empty text to ignore those
    ' columns.
    Me.ColProduitProduction1.Text = ""
    Me.ColProduitProduction2.Text = ""
    Me.ColProduitProduction3.Text = ""
    Me.ColProduitNbJours1.Text = ""
    Me.ColProduitNbJours2.Text = ""
    Me.ColProduitNbJours3.Text = ""

    Dim listeProduitCalcul As List(Of ProduitCalcul) = Me.RationEnCours.CIViewModel.ListeProduitsCI

    ' Only the first three products get a header; any product at index 3 or above is not shown. A
    ' Nothing entry leaves its column blank.
    For i = 0 To listeProduitCalcul.Count - 1
      If Not IsNothing(listeProduitCalcul.Item(i)) Then
        Select Case i
          Case 0
            Me.ColProduitProduction1.Text = listeProduitCalcul.Item(i).ProduitCalculInfoX.Nom_produit
            Me.ColProduitNbJours1.Text = listeProduitCalcul.Item(i).ProduitCalculInfoX.Nom_produit
          Case 1
            Me.ColProduitProduction2.Text = listeProduitCalcul.Item(i).ProduitCalculInfoX.Nom_produit
            Me.ColProduitNbJours2.Text = listeProduitCalcul.Item(i).ProduitCalculInfoX.Nom_produit
          Case 2
            Me.ColProduitProduction3.Text = listeProduitCalcul.Item(i).ProduitCalculInfoX.Nom_produit
            Me.ColProduitNbJours3.Text = listeProduitCalcul.Item(i).ProduitCalculInfoX.Nom_produit
        End Select
      End If
    Next

    If Me.RationEnCours.EtapeEnCours.Numero = 7F Then
      Me.RafraichitGraphesCI()
    End If
  End Sub

  ''' <summary>
  ''' Redraws the three graphs from the current step. MSTI is always drawn. With IdealSystem,
  ''' grapheCIUFL draws UFL and grapheCIMAT draws whichever of MAEff, MAT or PMS the protein system
  ''' selects. Otherwise, the same two graphs draw PDIN and PDIE instead.
  ''' </summary>
  Private Sub RafraichitGraphesCI()
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Me.grapheCIMSTI.RafraichitMSTI(Me.RationEnCours.EtapeEnCours)

    If Me.RationEnCours.CorrectionViewModel.IdealSystem Then

      Me.grapheCIUFL.RafraichitUFL(Me.RationEnCours.EtapeEnCours)

      ' A protein system other than the three listed leaves grapheCIMAT as it was.
      Select Case RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique
        Case SystemeProteique.MAEff
          Me.grapheCIMAT.RafraichitMaEff(Me.RationEnCours.EtapeEnCours)
        Case SystemeProteique.MAT
          Me.grapheCIMAT.RafraichitMAT(Me.RationEnCours.EtapeEnCours)
        Case SystemeProteique.PMS
          Me.grapheCIMAT.RafraichitPMS(Me.RationEnCours.EtapeEnCours)
      End Select
    Else
      Me.grapheCIUFL.RafraichitPDIN(Me.RationEnCours.EtapeEnCours)
      Me.grapheCIMAT.RafraichitPDIE(Me.RationEnCours.EtapeEnCours)
    End If

  End Sub

  ''' <summary>
  ''' Clears every production row through CIViewModel.EffacerLigneCI, except rows whose level code
  ''' is -8, then redraws the graphs. The wait cursor is shown during the loop and reset to the
  ''' arrow afterwards.
  ''' </summary>
  Private Sub BtnEffacerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnEffacer.Click
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Dim ligne As TableauComplementation

    Mouse.OverrideCursor = Cursors.Wait

    ' Each item of the grid source is converted to TableauComplementation by the loop variable
    ' type, so the source must hold only such rows.
    For Each ligne In Me.dgCIProduction.ItemsSource
      If Not ligne.NiveauEnCours.Code_niveau_CI = -8 Then
        Me.RationEnCours.CIViewModel.EffacerLigneCI(ligne)
      End If
    Next
    Me.RafraichitGraphesCI()
    Mouse.OverrideCursor = Cursors.Arrow
  End Sub

  ''' <summary>
  ''' Switches the three quantity columns of both grids to the cumulated properties and hides the CI
  ''' button panel while the cumulated view is on. The flag is stored on the ration so
  ''' InitialiserEtape7 restores the same mode next time.
  ''' </summary>
  Private Sub ChkCumulProduitsChecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkCumulProduits.Checked
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Me.stkCIBoutons.Visibility = Visibility.Collapsed

    ' Each Binding object is shared by the matching column of both grids, so product N shows the
    ' same property in the production grid and the days grid.
    Dim bindingQuantite1 As Binding = New Binding("Quantite1Cumulee")
    bindingQuantite1.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
    bindingQuantite1.Converter = CType(Me.FindResource("NumberConverter"), IValueConverter)


    Me.ColumnProduitProduction1.Binding = bindingQuantite1
    Me.ColumnProduitNbJours1.Binding = bindingQuantite1

    Dim bindingQuantite2 As Binding = New Binding("Quantite2Cumulee")
    bindingQuantite2.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
    bindingQuantite2.Converter = CType(Me.FindResource("NumberConverter"), IValueConverter)

    Me.ColumnProduitProduction2.Binding = bindingQuantite2
    Me.ColumnProduitNbJours2.Binding = bindingQuantite2

    Dim bindingQuantite3 As Binding = New Binding("Quantite3Cumulee")
    bindingQuantite3.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
    bindingQuantite3.Converter = CType(Me.FindResource("NumberConverter"), IValueConverter)

    Me.ColumnProduitProduction3.Binding = bindingQuantite3
    Me.ColumnProduitNbJours3.Binding = bindingQuantite3
    Me.RationEnCours.Cumul_ci = True
  End Sub

  ''' <summary>
  ''' Mirror of the Checked handler: it binds the columns back to the plain Quantite1..3 properties,
  ''' shows the button panel again and clears Cumul_ci.
  ''' </summary>
  Private Sub ChkCumulProduitsUnchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkCumulProduits.Unchecked
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Me.stkCIBoutons.Visibility = Visibility.Visible

    Dim bindingQuantite1 As Binding = New Binding("Quantite1")
    bindingQuantite1.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
    bindingQuantite1.Converter = CType(Me.FindResource("NumberConverter"), IValueConverter)
    Me.ColumnProduitProduction1.Binding = bindingQuantite1
    Me.ColumnProduitNbJours1.Binding = bindingQuantite1

    Dim bindingQuantite2 As Binding = New Binding("Quantite2")
    bindingQuantite2.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
    bindingQuantite2.Converter = CType(Me.FindResource("NumberConverter"), IValueConverter)

    Me.ColumnProduitProduction2.Binding = bindingQuantite2
    Me.ColumnProduitNbJours2.Binding = bindingQuantite2

    Dim bindingQuantite3 As Binding = New Binding("Quantite3")
    bindingQuantite3.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
    bindingQuantite3.Converter = CType(Me.FindResource("NumberConverter"), IValueConverter)

    Me.ColumnProduitProduction3.Binding = bindingQuantite3
    Me.ColumnProduitNbJours3.Binding = bindingQuantite3
    Me.RationEnCours.Cumul_ci = False
  End Sub

  ''' <summary>
  ''' Applies a new maximum complementation level to the ration and to all three graphs, and hides
  ''' production rows above it. The host is then notified through NiveauMaxChanged.
  ''' </summary>
  Private Sub CboNiveauMaxSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboNiveauMax.SelectionChanged
    EcritFunctionName(MethodBase.GetCurrentMethod)
    ' SelectedItem is Nothing when the selection is cleared; in that case the graphs are simply
    ' re-synchronised with the level already stored on the ration.
    If Not IsNothing(Me.cboNiveauMax.SelectedItem) Then
      Me.RationEnCours.Niveau_maximum_complementation = Me.cboNiveauMax.SelectedItem
      grapheCIMAT.NiveauMax = Me.RationEnCours.Niveau_maximum_complementation
      grapheCIMSTI.NiveauMax = Me.RationEnCours.Niveau_maximum_complementation
      grapheCIUFL.NiveauMax = Me.RationEnCours.Niveau_maximum_complementation

      If Not IsNothing(Me.RationEnCours.EtapeEnCours.TableauCI) Then
        Dim value As Single
        Dim quantiteLigneCI As TableauComplementation

        For Each quantiteLigneCI In Me.RationEnCours.EtapeEnCours.TableauCI
          value = quantiteLigneCI.NiveauEnCours.Valeur

          ' A row stays visible when its level value is at or below the maximum. With a maximum of
          ' 40, rows at 30 and 40 are shown and rows at 50 and 60 are collapsed.
          If value <= Me.RationEnCours.Niveau_maximum_complementation Then
            quantiteLigneCI.Visible = Visibility.Visible
          Else
            quantiteLigneCI.Visible = Visibility.Collapsed
          End If
        Next

        ' ItemsSource is reset to Nothing and reassigned so the grid rebuilds its rows and picks
        ' up the changed Visible values.
        Me.dgCIProduction.ItemsSource = Nothing
        Me.dgCIProduction.ItemsSource = Me.RationEnCours.EtapeEnCours.TableauCI

        Me.RafraichitGraphesCI()
      End If

    Else
      If Not IsNothing(Me.RationEnCours.Niveau_maximum_complementation) Then
        grapheCIMAT.NiveauMax = Me.RationEnCours.Niveau_maximum_complementation
        grapheCIMSTI.NiveauMax = Me.RationEnCours.Niveau_maximum_complementation
        grapheCIUFL.NiveauMax = Me.RationEnCours.Niveau_maximum_complementation
      End If

    End If
    RaiseEvent NiveauMaxChanged(sender, e)
  End Sub

  ''' <summary>
  ''' Runs when a production cell edit ends. Quantite1..3 of the edited row become Quantite_MB of
  ''' products 0..2 of its level, one product per index up to the list's size. The same amounts are
  ''' copied into the level with the same code in ListeNiveauCI, and then the line's contributions,
  ''' requirements and cumulated quantities are recomputed.
  ''' </summary>
  Private Sub DgCIProductionCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgCIProduction.CellEditEnding
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Dim ligneCI As TableauComplementation = TryCast(e.EditingElement.DataContext, TableauComplementation)

    If Not IsNothing(ligneCI) Then
      Dim i As Integer
      For i = 0 To ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Count - 1
        Select Case i
          Case 0
            ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(0).Quantite_MB = ligneCI.Quantite1
          Case 1
            ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(1).Quantite_MB = ligneCI.Quantite2
          Case 2
            ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(2).Quantite_MB = ligneCI.Quantite3
        End Select
      Next

      ' SingleOrDefault requires at most one level with this code; the copy loop below then writes
      ' into that level's product list index by index, so both lists must be at least as long as
      ' the edited level's list.
      Dim niveauCINbJours As NiveauCI = Me.RationEnCours.EtapeEnCours.ListeNiveauCI.Where(Function(niv) niv.Code_niveau_CI = ligneCI.NiveauEnCours.Code_niveau_CI).Select(Function(niv) niv).SingleOrDefault

      For i = 0 To ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Count - 1
        niveauCINbJours.Donnees.ListeProduitCalcul.Item(i).Quantite_MB = ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(i).Quantite_MB
      Next

      ' RecalculApportsBesoinsLigneCI runs before CalculerQuantiteCumule, so the cumulated values
      ' are computed after the line has been recomputed with the new amounts.
      Me.RationEnCours.CIViewModel.RecalculApportsBesoinsLigneCI(ligneCI)
      Me.RationEnCours.CIViewModel.CalculerQuantiteCumule(ligneCI)

    End If
    Me.RafraichitGraphesCI()
  End Sub

  ''' <summary>
  ''' Runs when a cell of the days grid finishes editing. It first keeps the day ranges contiguous,
  ''' then validates them, then copies the row's quantities into its robot level and its twin in
  ''' ListeNiveauCINbJours. Each copied product is marked as no longer calculated before the line is
  ''' recomputed; the graphs are not redrawn here.
  ''' </summary>
  Private Sub DgCINbJoursCellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgCINbJours.CellEditEnding
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Dim ligneCINbJours As TableauComplementation = TryCast(e.EditingElement.DataContext, TableauComplementation)
    If Not IsNothing(ligneCINbJours) Then
      Dim i As Integer
      Dim listeLignesNbJours As List(Of TableauComplementation) = CType(Me.dgCINbJours.ItemsSource, List(Of TableauComplementation))

      ' After a start edit, each row's end is set to the next row's start. For example, with rows
      ' [0,10] and [10,20], setting the second start to 15 makes the first row [0,15].
      If e.Column.Equals(colDebut) Then
        For i = 0 To listeLignesNbJours.Count - 2
          listeLignesNbJours.Item(i).NiveauRobotEnCours.Fin = listeLignesNbJours.Item(i + 1).NiveauRobotEnCours.Debut
        Next
      End If

      ' After an end edit, each row's start is set to the previous row's end, so the ranges always
      ' meet without gaps or overlap.
      If e.Column.Equals(colFin) Then
        For i = 1 To listeLignesNbJours.Count - 1
          listeLignesNbJours.Item(i).NiveauRobotEnCours.Debut = listeLignesNbJours.Item(i - 1).NiveauRobotEnCours.Fin
        Next
      End If

      ' Passes True for a start edit, so the validation walks forward, and False for an end edit,
      ' so it walks backward from the last row.
      Me.ValiderTableauCINbJours(e.Column.Equals(colDebut))

      For i = 0 To ligneCINbJours.NiveauRobotEnCours.Donnees.ListeProduitCalcul.Count - 1
        Select Case i
          Case 0
            ligneCINbJours.NiveauRobotEnCours.Donnees.ListeProduitCalcul.Item(0).Quantite_MB = ligneCINbJours.Quantite1
          Case 1
            ligneCINbJours.NiveauRobotEnCours.Donnees.ListeProduitCalcul.Item(1).Quantite_MB = ligneCINbJours.Quantite2
          Case 2
            ligneCINbJours.NiveauRobotEnCours.Donnees.ListeProduitCalcul.Item(2).Quantite_MB = ligneCINbJours.Quantite3
        End Select
      Next

      Dim niveauCINbJours As NiveauCIRobotCalcul = Me.RationEnCours.EtapeEnCours.ListeNiveauCINbJours.Where(Function(niv) niv.Code_niveau_CI = ligneCINbJours.NiveauRobotEnCours.Code_niveau_CI).Select(Function(niv) niv).SingleOrDefault

      For i = 0 To ligneCINbJours.NiveauRobotEnCours.Donnees.ListeProduitCalcul.Count - 1
        niveauCINbJours.Donnees.ListeProduitCalcul.Item(i).Quantite_MB = ligneCINbJours.NiveauRobotEnCours.Donnees.ListeProduitCalcul.Item(i).Quantite_MB
        niveauCINbJours.Donnees.ListeProduitCalcul.Item(i).ValeurCalculee = False
      Next
      Me.RationEnCours.CIViewModel.RecalculApportsBesoinsLigneCI(ligneCINbJours)
      Me.RationEnCours.CIViewModel.CalculerQuantiteCumule(ligneCINbJours)

    End If
  End Sub

  ''' <summary>
  ''' Repairs the five day ranges in dgCINbJours so each row ends after it starts, each row starts
  ''' where the previous one ended, and the last end stays between 30 and 100. Rows 0 to 4 are
  ''' indexed directly, so a non-empty list must hold at least five rows.
  ''' </summary>
  Public Sub ValiderTableauCINbJours(colDebut As Boolean)
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Dim listeLignes As List(Of TableauComplementation)

    listeLignes = CType(Me.dgCINbJours.ItemsSource, List(Of TableauComplementation))
    If Not IsNothing(listeLignes) Then
      If listeLignes.Count > 0 Then
        If listeLignes.Item(4).NiveauRobotEnCours.Fin < 30 Then
          listeLignes.Item(4).NiveauRobotEnCours.Fin = 30
        End If

        If listeLignes.Item(4).NiveauRobotEnCours.Fin > 100 Then
          listeLignes.Item(4).NiveauRobotEnCours.Fin = 100
        End If

        ' End-edit path, walking from the last row back to the first. For example, with [0,10]
        ' [10,20] [20,30] [30,40] [40,50], setting row 1's end to 5 first makes row 2 start at 5.
        ' This pass then sets row 1's start to 4 and row 0's end to 4, giving [0,4] [4,5] [5,30].
        If colDebut = False Then
          Dim cpt As Integer
          For cpt = 4 To 0 Step -1
            If listeLignes.Item(cpt).NiveauRobotEnCours.Fin <= listeLignes.Item(cpt).NiveauRobotEnCours.Debut Then
              listeLignes.Item(cpt).NiveauRobotEnCours.Debut = listeLignes.Item(cpt).NiveauRobotEnCours.Fin - 1
            End If
            If cpt >= 1 Then
              listeLignes.Item(cpt - 1).NiveauRobotEnCours.Fin = listeLignes.Item(cpt).NiveauRobotEnCours.Debut
            End If
          Next
          ' If pushing starts down drove row 0 below zero, row 0 is reset to start at 0, and a
          ' forward pass widens every row to at least one unit, moving the next row's start along
          ' with it.
          If listeLignes.Item(0).NiveauRobotEnCours.Debut < 0 Then
            listeLignes.Item(0).NiveauRobotEnCours.Debut = 0

            For cpt = 0 To 4
              If listeLignes.Item(cpt).NiveauRobotEnCours.Fin <= listeLignes.Item(cpt).NiveauRobotEnCours.Debut Then
                listeLignes.Item(cpt).NiveauRobotEnCours.Fin = listeLignes.Item(cpt).NiveauRobotEnCours.Debut + 1
                If cpt < 4 Then
                  listeLignes.Item(cpt + 1).NiveauRobotEnCours.Debut = listeLignes.Item(cpt).NiveauRobotEnCours.Fin
                End If
              End If
            Next
          End If
        Else
          ' Start-edit path, walking forward. From the same five rows, setting row 3's start to 60
          ' makes row 2 end at 60. This pass then turns row 3 into [60,61] and row 4 into [61,62],
          ' because each end must exceed its start.
          Dim cpt As Integer
          For cpt = 0 To 4
            If listeLignes.Item(cpt).NiveauRobotEnCours.Fin <= listeLignes.Item(cpt).NiveauRobotEnCours.Debut Then
              listeLignes.Item(cpt).NiveauRobotEnCours.Fin = listeLignes.Item(cpt).NiveauRobotEnCours.Debut + 1
            End If

            If cpt < 4 Then
              listeLignes.Item(cpt + 1).NiveauRobotEnCours.Debut = listeLignes.Item(cpt).NiveauRobotEnCours.Fin
            End If
          Next
          ' If the forward pass pushed the last end past 100, it is capped at 100 and a backward
          ' pass pulls earlier starts and ends down so each row still spans at least one unit.
          If listeLignes.Item(4).NiveauRobotEnCours.Fin > 100 Then
            listeLignes.Item(4).NiveauRobotEnCours.Fin = 100

            For cpt = 4 To 0 Step -1
              If listeLignes.Item(cpt).NiveauRobotEnCours.Debut >= listeLignes.Item(cpt).NiveauRobotEnCours.Fin Then
                listeLignes.Item(cpt).NiveauRobotEnCours.Debut = listeLignes.Item(cpt).NiveauRobotEnCours.Fin - 1
                If cpt > 0 Then
                  listeLignes.Item(cpt - 1).NiveauRobotEnCours.Fin = listeLignes.Item(cpt).NiveauRobotEnCours.Debut
                End If
              End If
            Next
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Clicking or focusing one grid clears the selection of the other, so BtnBilanCIClick can tell
  ''' from which grid the user last picked a row.
  ''' </summary>
  Private Sub DgCINbJoursGotFocus(sender As Object, e As RoutedEventArgs) Handles dgCINbJours.GotFocus
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Me.dgCIProduction.SelectedItem = Nothing
  End Sub

  Private Sub DgCIProductionGotFocus(sender As Object, e As RoutedEventArgs) Handles dgCIProduction.GotFocus
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Me.dgCINbJours.SelectedItem = Nothing
  End Sub

  Private Sub DgCINbJoursMouseDown(sender As Object, e As MouseButtonEventArgs) Handles dgCINbJours.MouseDown
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Me.dgCIProduction.SelectedItem = Nothing
  End Sub

  Private Sub DgCIProductionMouseDown(sender As Object, e As MouseButtonEventArgs) Handles dgCIProduction.MouseDown
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Me.dgCINbJours.SelectedItem = Nothing
  End Sub

  ''' <summary>
  ''' Second handler attached to dgCIProduction.CellEditEnding, so it runs on the same edits as
  ''' DgCIProductionCellEditEnding. It performs the same copy and recomputation, and in addition
  ''' marks every copied product, on both the edited level and its twin in ListeNiveauCI, as no
  ''' longer calculated.
  ''' </summary>
  Private Sub DgCICellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgCIProduction.CellEditEnding
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Dim ligneCI As TableauComplementation = TryCast(e.EditingElement.DataContext, TableauComplementation)

    If Not IsNothing(ligneCI) Then
      Dim i As Integer
      For i = 0 To ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Count - 1
        Select Case i
          Case 0
            ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(0).Quantite_MB = ligneCI.Quantite1
            ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(0).ValeurCalculee = False
          Case 1
            ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(1).Quantite_MB = ligneCI.Quantite2
            ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(1).ValeurCalculee = False
          Case 2
            ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(2).Quantite_MB = ligneCI.Quantite3
            ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(2).ValeurCalculee = False
        End Select
      Next

      Dim niveauCINbJours As NiveauCI = Me.RationEnCours.EtapeEnCours.ListeNiveauCI.Where(Function(niv) niv.Code_niveau_CI = ligneCI.NiveauEnCours.Code_niveau_CI).Select(Function(niv) niv).SingleOrDefault

      For i = 0 To ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Count - 1
        niveauCINbJours.Donnees.ListeProduitCalcul.Item(i).Quantite_MB = ligneCI.NiveauEnCours.Donnees.ListeProduitCalcul.Item(i).Quantite_MB
        niveauCINbJours.Donnees.ListeProduitCalcul.Item(i).ValeurCalculee = False
      Next

      Me.RationEnCours.CIViewModel.RecalculApportsBesoinsLigneCI(ligneCI)
      Me.RationEnCours.CIViewModel.CalculerQuantiteCumule(ligneCI)

    End If
    Me.RafraichitGraphesCI()
  End Sub

  ''' <summary>
  ''' Opens a modal balance window for the selected row. A production row passes its level value and
  ''' 0 to BilanComplementation.Init; a days row passes its start and end.
  ''' </summary>
  Private Sub BtnBilanCIClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnBilanCI.Click
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Dim gridCI As DataGrid
    Dim selected As Boolean = False

    ' The production grid takes priority. When it has no selection, the days grid is used and
    ' selected is True, which makes Init receive the robot level's data and day range instead.
    If Not IsNothing(Me.dgCIProduction.SelectedItem) Then
      gridCI = Me.dgCIProduction
    Else
      gridCI = Me.dgCINbJours
      selected = True
    End If

    If Not IsNothing(gridCI.SelectedItem) Then
      Mouse.OverrideCursor = Cursors.AppStarting

      ' The line is recomputed before the balance is built, so the window shows contributions
      ' matching the current quantities.
      Me.rationEnCours.CIViewModel.RecalculApportsBesoinsLigneCI(gridCI.SelectedItem)

      Dim bilanlgn As BilanComplementation = New BilanComplementation()
      If selected = False Then
        bilanlgn.Init(CType(gridCI.SelectedItem, TableauComplementation).NiveauEnCours.Donnees, Me.RationEnCours, CType(gridCI.SelectedItem, TableauComplementation).NiveauEnCours.Valeur, 0)
      Else
        bilanlgn.Init(CType(gridCI.SelectedItem, TableauComplementation).NiveauRobotEnCours.Donnees, Me.RationEnCours, CType(gridCI.SelectedItem, TableauComplementation).NiveauRobotEnCours.Debut, CType(gridCI.SelectedItem, TableauComplementation).NiveauRobotEnCours.Fin)
      End If
      Dim windowBilanlgn As New WindowVide
      windowBilanlgn.Owner = MyMainWindow
      windowBilanlgn.Content = bilanlgn

      ' The cursor is reset before ShowDialog, because ShowDialog blocks until the window closes.
      Mouse.OverrideCursor = Cursors.Arrow
      windowBilanlgn.ShowDialog()
    End If
  End Sub

  ''' <summary>
  ''' Opens the product settings for the CI product whose column header was right-clicked. The
  ''' sender is one of the six header TextBlocks, and a header with empty text is ignored, so only
  ''' columns filled by the product list respond.
  ''' </summary>
  Private Sub DgCIMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Dim produitCalcul As ProduitCalcul = Nothing
    Dim listeProduit As List(Of ProduitCalcul) = Me.RationEnCours.CIViewModel.ListeProduitsCI

    If IsEquals(sender, Me.ColProduitProduction1) Or IsEquals(sender, Me.ColProduitNbJours1) Then
      If sender.Text <> "" Then
        produitCalcul = listeProduit(0)
      End If
    End If

    If IsEquals(sender, Me.ColProduitProduction2) Or IsEquals(sender, Me.ColProduitNbJours2) Then
      If sender.Text <> "" Then
        produitCalcul = listeProduit(1)
      End If
    End If

    If IsEquals(sender, Me.ColProduitProduction3) Or IsEquals(sender, Me.ColProduitNbJours3) Then
      If sender.Text <> "" Then
        produitCalcul = listeProduit(2)
      End If
    End If

    If IsNothing(produitCalcul) Then
      Exit Sub
    End If

    Dim dejapresent As Boolean = False

    ' Searches steps 4, 5 and 6 in order for a product with the same code, stopping at the first
    ' match. A step number that is absent is skipped.
    Dim etape As EtapeCalcul = Me.RationEnCours.ListeEtapesCalcul.Where(Function(et) et.Numero = 4).Select(Function(et) et).SingleOrDefault

    If Not IsNothing(etape) Then
      For Each produit As ProduitCalcul In etape.Donnees.ListeProduitCalcul
        If produit.Code_produit = produitCalcul.Code_produit Then
          dejapresent = True
          Exit For
        End If
      Next
    End If
    If dejapresent = False Then
      etape = Me.RationEnCours.ListeEtapesCalcul.Where(Function(et) et.Numero = 5).Select(Function(et) et).SingleOrDefault
      If Not IsNothing(etape) Then
        For Each produit As ProduitCalcul In etape.Donnees.ListeProduitCalcul
          If produit.Code_produit = produitCalcul.Code_produit Then
            dejapresent = True
            Exit For
          End If
        Next
      End If
      If dejapresent = False Then
        etape = Me.RationEnCours.ListeEtapesCalcul.Where(Function(et) et.Numero = 6).Select(Function(et) et).SingleOrDefault
        If Not IsNothing(etape) Then
          For Each produit As ProduitCalcul In etape.Donnees.ListeProduitCalcul
            If produit.Code_produit = produitCalcul.Code_produit Then
              dejapresent = True
              Exit For
            End If
          Next
        End If
      End If
    End If


    Dim produitParam As Param_Produit = New Param_Produit()
    produitParam.SetProduit(Location.ELEVEUR)
    Dim window As WindowVide
    ' A product already used in one of those steps is opened with True as the last Init argument,
    ' after a message saying it can only be changed on the base-ration screen. Otherwise the
    ' ration's Archive flag is passed, and an unset flag counts as False.
    If dejapresent = True Then
      MsgBox(Traduire("Ce produit est déjà utilisé dans la ration de base. Si vous voulez le modifier, vous ne pouvez le faire que dans l'écran de la ration de base."))
      produitParam.Init(Me.ParentPage, produitCalcul, Me.RationEnCours, True)
    Else
      produitParam.Init(Me.ParentPage, produitCalcul, Me.RationEnCours, Me.RationEnCours.Archive.GetValueOrDefault)
    End If
    window = New WindowVide
    window.Owner = MyMainWindow
    window.Content = produitParam

    window.ShowDialog()
  End Sub

  ''' <summary>
  ''' Rebinds the control to a ration whose CI product list has changed. It refreshes the robot
  ''' level list, rewrites the column headers from listeNewRation and clears the quantities in
  ''' columns that no longer have a product.
  ''' </summary>
  Public Sub MettreAJoursEntetes(listeNewRation As List(Of ProduitCalcul), ration As Ration)
  Dim i As Integer
  Dim listeEntetes() As TextBlock = {Me.ColProduitProduction1, Me.ColProduitProduction2, Me.ColProduitProduction3, Me.ColProduitNbJours1, Me.ColProduitNbJours2, Me.ColProduitNbJours3}
  Dim entete As TextBlock
  Me.RationEnCours = ration
  Me.rationEnCours.CIViewModel.RafraichitListeNiveaxCIRobots()

    For Each entete In listeEntetes
      entete.Text = ""
    Next

    ' As in InitialiserEtape7, only the first three products are given a header.
    For i = 0 To listeNewRation.Count - 1
      Select Case i
        Case 0
          Me.ColProduitProduction1.Text = listeNewRation.Item(i).ProduitCalculInfoX.Nom_produit
          Me.ColProduitNbJours1.Text = listeNewRation.Item(i).ProduitCalculInfoX.Nom_produit
        Case 1
          Me.ColProduitProduction2.Text = listeNewRation.Item(i).ProduitCalculInfoX.Nom_produit
          Me.ColProduitNbJours2.Text = listeNewRation.Item(i).ProduitCalculInfoX.Nom_produit
        Case 2
          Me.ColProduitProduction3.Text = listeNewRation.Item(i).ProduitCalculInfoX.Nom_produit
          Me.ColProduitNbJours3.Text = listeNewRation.Item(i).ProduitCalculInfoX.Nom_produit
      End Select
    Next
    Dim tabCI As TableauComplementation
    ' The loop runs from the new product count up to 2. With one product, i takes 1 and 2, so
    ' Quantite2 and Quantite3 are cleared on every row of both tables. With three or more
    ' products, the loop does not run.
    For i = listeNewRation.Count To 2
      For Each tabCI In Me.RationEnCours.EtapeEnCours.TableauCI
        Select Case i
          Case 0
            tabCI.Quantite1 = Nothing
          Case 1
            tabCI.Quantite2 = Nothing
          Case 2
            tabCI.Quantite3 = Nothing
        End Select
      Next
      For Each tabCI In Me.RationEnCours.EtapeEnCours.TableauCINbJours
        Select Case i
          Case 0
            tabCI.Quantite1 = Nothing
          Case 1
            tabCI.Quantite2 = Nothing
          Case 2
            tabCI.Quantite3 = Nothing
        End Select
      Next
    Next
  End Sub

  ''' <summary>
  ''' Computes the whole complementation table. The row at the maximum level is computed first, then
  ''' every other row, and the MSTI of the maximum row is finally checked against the ceiling for
  ''' that level.
  ''' </summary>
  Private Sub BtnCalculerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCalculer.Click
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Mouse.OverrideCursor = Cursors.Wait
    Dim tsbCI As List(Of TableauComplementation)
    Dim ligneCI As TableauComplementation

    ' When VerifieTableauCI fails, nothing is computed and ligneCI stays Nothing, so the MSTI
    ' check and the graph refresh below are skipped as well.
    If Me.RationEnCours.VerifieTableauCI Then
      tsbCI = Me.dgCIProduction.ItemsSource

      ' SingleOrDefault expects at most one row at the maximum level. If none matches, the method
      ' leaves after restoring the cursor, without computing anything.
      ligneCI = (From ci As TableauComplementation In tsbCI
                    Where ci.NiveauEnCours.Valeur = Me.RationEnCours.Niveau_maximum_complementation
                    Select ci).SingleOrDefault

      If IsNothing(ligneCI) Then
        Mouse.OverrideCursor = Cursors.Arrow
        Exit Sub
      End If

      Dim isFull As Boolean = True

      ' Only for calculation step code 13, every product present (one to three) must have a
      ' quantity on the maximum row. A missing one aborts the run with a message.
      If Me.RationEnCours.EtapeEnCours.Code_etape_calcul = 13 Then
        If Me.RationEnCours.CIViewModel.ListeProduitsCI.Count = 1 Then
          If IsNothing(ligneCI.Quantite1) Then
            isFull = False
          End If
        End If
        If Me.RationEnCours.CIViewModel.ListeProduitsCI.Count = 2 Then
          If IsNothing(ligneCI.Quantite1) Or IsNothing(ligneCI.Quantite2) Then
            isFull = False
          End If
        End If
        If Me.RationEnCours.CIViewModel.ListeProduitsCI.Count = 3 Then
          If IsNothing(ligneCI.Quantite1) Or IsNothing(ligneCI.Quantite2) Or IsNothing(ligneCI.Quantite3) Then
            isFull = False
          End If
        End If
      End If

      If isFull = False Then
        MsgBox(Traduire("Vous devez obligatoirement saisir la quantité maximale du produit ! "))
        Mouse.OverrideCursor = Cursors.Arrow
        Exit Sub
      End If

      ' The maximum row is computed before the others, and IsEquals keeps it from being computed a
      ' second time in the loop.
      Me.RationEnCours.CIViewModel.CalculerLigneCI(ligneCI)
      Me.RationEnCours.CIViewModel.CalculerQuantiteCumule(ligneCI)

      For Each laLigneCI As TableauComplementation In tsbCI
        If Not IsEquals(laLigneCI, ligneCI) Then
          Me.RationEnCours.CIViewModel.CalculerLigneCI(laLigneCI)
          Me.RationEnCours.CIViewModel.CalculerQuantiteCumule(laLigneCI)
        End If
      Next
    End If

    If Not IsNothing(ligneCI) Then
      ' MSTI is rounded to one decimal before the comparison. With a maximum level of 40, the
      ' ceiling is 28, so an intake of 28.46 rounds to 28.5 and triggers the warning, while 28.04
      ' rounds to 28.0 and does not.
      Dim MSTI As Single = Math.Round(CSng(ligneCI.NiveauEnCours.Donnees.Apports.MSTI), 1)
      Dim niv As Integer = Me.RationEnCours.Niveau_maximum_complementation
      Dim MSTImax As Integer
      ' Each level offered by the combo (30, 40, 50, 60) maps to a ceiling of 26, 28, 30 or 32.
      ' Any other level leaves MSTImax at its default of 0.
      Select Case niv
        Case 30
          MSTImax = 26
        Case 40
          MSTImax = 28
        Case 50
          MSTImax = 30
        Case 60
          MSTImax = 32

      End Select
      If MSTI > MSTImax Then
        MsgBox(Traduire("Attention, vous dépassez le potentiel d'ingestion pour le niveau maximum de complémentation !") & vbCr & niv & " l : " & Traduire("MSTI max ") & " = " & MSTImax & Traduire(",Apport :") & MSTI, MsgBoxStyle.OkOnly)
      End If
      Me.RafraichitGraphesCI()
    End If

    Mouse.OverrideCursor = Cursors.Arrow
  End Sub

  ''' <summary>
  ''' The graph and button handlers do no work of their own; they forward the click to the host page
  ''' through this control's events.
  ''' </summary>
  Private Sub BtnChoisirProduitsClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnChoisirProduits.Click
    RaiseEvent ChoisirProduit(sender, e)
  End Sub

  Private Sub GrapheCIMATMouseDown(sender As Object, e As MouseButtonEventArgs) Handles grapheCIMAT.MouseLeftButtonDown
    EcritFunctionName(MethodBase.GetCurrentMethod)
    RaiseEvent GrapheMATClick(sender, e)
  End Sub

  Private Sub GrapheCIMSTIMouseDown(sender As Object, e As MouseButtonEventArgs) Handles grapheCIMSTI.MouseLeftButtonDown
    EcritFunctionName(MethodBase.GetCurrentMethod)
    RaiseEvent GrapheMSTIClick(sender, e)
  End Sub

  Private Sub GrapheCIUFLMouseDown(sender As Object, e As MouseButtonEventArgs) Handles grapheCIUFL.MouseLeftButtonDown
    EcritFunctionName(MethodBase.GetCurrentMethod)
    RaiseEvent GrapheUFClick(sender, e)
  End Sub

  ''' <summary>
  ''' Hovering any of the three explanatory images shows the zoom-in cursor from the application's
  ''' image folder, and leaving the image clears the override.
  ''' </summary>
  Private Sub ImgPVJBMouseEnter(ByVal sender As Object, ByVal e As Input.MouseEventArgs) Handles imgCI1.MouseEnter, imgCI1Icownic.MouseEnter, imgCI1IcownicEn.MouseEnter
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Dim cursor As New Cursor(REP_APPLI & "/Images/Logos/zoom+.cur")
    Mouse.OverrideCursor = cursor
  End Sub

  Private Sub ImgPVJBMouseLeave(sender As Object, e As MouseEventArgs) Handles imgCI1.MouseLeave, imgCI1Icownic.MouseLeave, imgCI1IcownicEn.MouseLeave
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Mouse.OverrideCursor = Nothing
  End Sub

  ''' <summary>
  ''' Clicking the image shows CIBorder, which InitialiserEtape7 collapses. Clicking CIBorder
  ''' itself, under the zoom-out cursor, hides it again.
  ''' </summary>
  Private Sub ImgCI1LeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles imgCI1.MouseLeftButtonDown, imgCI1Icownic.MouseLeftButtonDown, imgCI1IcownicEn.MouseLeftButtonDown
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Me.CIBorder.Visibility = Visibility.Visible
  End Sub

  Private Sub GrdCriteresInfoMouseEnter(ByVal sender As Object, ByVal e As Input.MouseEventArgs) Handles CIBorder.MouseEnter
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Dim cursor As New Cursor(REP_APPLI & "/Images/Logos/zoom-.cur")
    Mouse.OverrideCursor = cursor
  End Sub

  Private Sub GrdCriteresInfoMouseLeave(ByVal sender As Object, ByVal e As Input.MouseEventArgs) Handles CIBorder.MouseLeave
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Mouse.OverrideCursor = Nothing
  End Sub

  Private Sub GrdCriteresInfoMouseLeftButtonDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles CIBorder.MouseLeftButtonDown
    EcritFunctionName(MethodBase.GetCurrentMethod)
    Me.CIBorder.Visibility = Visibility.Collapsed
  End Sub
End Class
