' Code-behind for a WPF view that shows a ration's feeding plan: a grouped grid with one editable
' column per weight line, plus two charts. AfficherBilanRationnement2019 stores the ration in
' RationEnCours, sets up the columns, and then fills the grid and charts. The edit, clear and
' compute handlers then change the ration's table and call RafraichitPlanRationnement and
' RafraichiGraphes, in that order. Keyboard handlers start editing on template cells and empty the
' editor's TextBox. Buttons and chart clicks are passed to the host through events.
Option Strict Off
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Public Class ComplementationBE
    ''' <summary>
    ''' The ration on display, set only by AfficherBilanRationnement2019; most handlers return early
    ''' while it is Nothing.
    ''' </summary>
    Dim RationEnCours As Ration
    ''' <summary>
    ''' These events pass the original sender and arguments unchanged to the host view.
    ''' </summary>
    Public Event Valider(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event AjouerProduitPE(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event GrapheUFLClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Public Event GraphePMSClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

#Region "Rationnement 2019"

    ''' <summary>
    ''' Must run before the other refresh methods, since RafraichiGraphes and the cell-edit handler
    ''' use RationEnCours without a null check.
    ''' </summary>
    Public Sub AfficherBilanRationnement2019(ByVal ration As Ration)
        Dim ili As Integer
        Dim myTotalPOIDS_MB As Single = 0
        Dim myTotalUFV_MB As Single = 0
        Dim PourMat(5) As Single
        Dim myAppMat(5) As Single
        Dim myAppVl(2, 5) As Single
        Dim myBalance(5) As Single
        Dim myAppMin As Integer = 0
        Dim PBrutBase(10) As Nullable(Of Single)
        Dim PNetBase(10) As Nullable(Of Single)
        Dim myListeBilan As New List(Of BilanRationnement)

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        RationEnCours = ration
        Try
            ' Shows the plan panels and locks the choice area while the plan is displayed.
            grdComposition.Visibility = Windows.Visibility.Visible
            stkGraphes.Visibility = Windows.Visibility.Visible
            grdBoutons.Visibility = Windows.Visibility.Visible
            grdChoix.IsEnabled = False

            ' Hides every column from index 2 on, so only columns for the ration's current lines
            ' are shown again below; columns 0 and 1 keep their state.
            For ili = 2 To dgComposition2019.Columns.Count - 1
                dgComposition2019.Columns(ili).Visibility = Windows.Visibility.Collapsed
            Next

            ' Line n goes to column n + 1, so the first line uses column 2. With three lines
            ' weighing 250, 400 and 550, columns 2 to 4 get headers such as "250 kgPV" with the
            ' unit translated. More lines than columns throws, and the Catch logs it and skips the
            ' refresh.
            ili = 1
            For Each uneTransaction As LigneRationnement In RationEnCours.TableauRationnement.ListeLignes
                dgComposition2019.Columns(ili + 1).Header = CStr(uneTransaction.Poids) + " " + TraitementChaines.Traduire("kgPV")
                dgComposition2019.Columns(ili + 1).Visibility = Windows.Visibility.Visible

                ' The column at the reference weight is read-only; every other weight column can
                ' be edited.
                If uneTransaction.Poids = RationEnCours.TableauRationnement.PoidsReference Then
                    dgComposition2019.Columns(ili + 1).IsReadOnly = True
                Else
                    dgComposition2019.Columns(ili + 1).IsReadOnly = False
                End If
                ili = ili + 1
            Next

            RafraichitPlanRationnement()
            RafraichiGraphes()
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the table's bilan list and tries to put the selection or current cell
    ''' back where it was.
    ''' </summary>
    Public Sub RafraichitPlanRationnement()
        Dim numligne As Integer
        Dim numcol As Integer = 0
        Dim numologne As Integer

        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If IsNothing(RationEnCours) Then
            Exit Sub
        End If

        ' The position is saved first, because replacing ItemsSource drops the selection and the
        ' current cell.
        numligne = dgComposition2019.Items.IndexOf(dgComposition2019.SelectedItem)
        If Not IsNothing(dgComposition2019.CurrentColumn) Then
            numcol = dgComposition2019.CurrentColumn.DisplayIndex
        End If

        ' The raw selected index is kept apart from numligne, which gets clamped below.
        numologne = dgComposition2019.SelectedIndex
        dgComposition2019.ItemsSource = Nothing

        ' A new view is built on each refresh and grouped by each item's Group property, so grid
        ' rows appear in sections.
        Dim collectionView As ListCollectionView = New ListCollectionView(RationEnCours.TableauRationnement.ListeBilan)
        Dim groupDescription As PropertyGroupDescription = New PropertyGroupDescription("Group")
        collectionView.GroupDescriptions.Add(groupDescription)
        dgComposition2019.ItemsSource = collectionView

        ' The row is raised to at least 4 first, then clamped to Count - 2, so it never points
        ' past the rows. With 10 items, a saved row of 9 becomes 8, and no selection (-1) becomes 4.
        numligne = Math.Max(4, numligne)
        numligne = Math.Min(dgComposition2019.Items.Count - 2, numligne)

        If (dgComposition2019.Items.Count > 0 And dgComposition2019.Columns.Count > 0) Then
            ' After clamping, numligne is negative only when there are fewer than two items. For
            ' example, with one item it becomes -1 and nothing is restored.
            If (numligne >= 0) Then
                ' With the first column, or no current column, the old selected index is used as
                ' is; otherwise the current cell is set at the clamped row.
                If (numcol = 0) Then
                    dgComposition2019.SelectedIndex = numologne
                Else
                    dgComposition2019.CurrentCell = New DataGridCellInfo(dgComposition2019.Items(numligne), dgComposition2019.Columns(numcol))
                End If
            End If
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOK.Click
        RaiseEvent Valider(sender, e)
    End Sub

    Private Sub DgComposition2019CellEditEnding(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs) Handles dgComposition2019.CellEditEnding
        Dim colonne As DataGridColumn
        Dim numcolonne As Integer = 0
        Dim ili As Integer
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        colonne = e.Column
        For ili = 0 To dgComposition2019.Columns.Count - 1
            If (dgComposition2019.Columns(ili).Header = e.Column.Header) Then
                numcolonne = ili - 2
            End If
        Next

        RationEnCours.TableauRationnement.RafraichitLigne(numcolonne)

        RafraichitPlanRationnement()
        RafraichiGraphes()

    End Sub

    ''' <summary>
    ''' Clears both charts by giving them empty line lists. The second chart is drawn as MAEff or
    ''' PMS according to the ration's protein system; any other system leaves it untouched.
    ''' </summary>
    Public Sub InitGraphes()
        If IsNothing(RationEnCours) Then
            Exit Sub
        End If
        grapheCIUFLBE.RafraichitUFLRationnement(New List(Of LigneRationnement))

        Select Case RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique
            Case SystemeProteique.MAEff
                grapheCIMATBE.RafraichitMaEffRationnement(New List(Of LigneRationnement))
            Case SystemeProteique.PMS
                grapheCIMATBE.RafraichitPMSRationnement(New List(Of LigneRationnement))
        End Select
    End Sub


    ''' <summary>
    ''' Redraws both charts from the table's current lines, choosing the second chart's drawing in
    ''' the same way as InitGraphes.
    ''' </summary>
    Public Sub RafraichiGraphes()
        grapheCIUFLBE.RafraichitUFLRationnement(RationEnCours.TableauRationnement.ListeLignes)
        Select Case RationEnCours.CorrectionViewModel.CorrectionsCalcul.SystemeProteique
            Case SystemeProteique.MAEff
                grapheCIMATBE.RafraichitMaEffRationnement(RationEnCours.TableauRationnement.ListeLignes)
            Case SystemeProteique.PMS
                grapheCIMATBE.RafraichitPMSRationnement(RationEnCours.TableauRationnement.ListeLignes)
        End Select

    End Sub
#End Region

#Region "Rationnement 2007"
    ''' <summary>
    ''' Clears the table's values, then refreshes the grid and then the charts.
    ''' </summary>
    Private Sub BtnEffacerRationnementClick(sender As Object, e As Windows.RoutedEventArgs) Handles btnEffacerRationnement.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If IsNothing(RationEnCours) Then
            Exit Sub
        End If
        RationEnCours.TableauRationnement.EffacerValeurs()
        RafraichitPlanRationnement()
        RafraichiGraphes()
    End Sub

    ''' <summary>
    ''' Runs the table's calculation, then refreshes the grid and then the charts.
    ''' </summary>
    Private Sub BtnCalculerRationnementClick(sender As Object, e As Windows.RoutedEventArgs) Handles btnCalculerRationnement.Click
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        If IsNothing(RationEnCours) Then
            Exit Sub
        End If
        RationEnCours.TableauRationnement.CalculerRationnement()
        RafraichitPlanRationnement()
        RafraichiGraphes()
    End Sub

    ''' <summary>
    ''' Searches the visual tree depth-first for the first TextBox and empties it. The ByRef ue
    ''' doubles as a found flag: the caller passes a start value, and ue changes only when a TextBox
    ''' is found.
    ''' </summary>
    Private Sub EnumVisual(ByVal myVisual As Media.Visual, ByRef ue As System.Windows.Media.Visual)
        Dim i As Integer
        Dim g As Visual
        g = myVisual
        If IsNothing(myVisual) Then
            Exit Sub
        End If

        For i = 0 To VisualTreeHelper.GetChildrenCount(myVisual) - 1

            ' Retrieve child visual at specified index value.
            Dim childVisual As Media.Visual = CType(VisualTreeHelper.GetChild(myVisual, i), Media.Visual)

            ' Do processing of the child visual object.
            If TypeOf childVisual Is TextBox Then
                Dim dawintexte As TextBox
                dawintexte = CType(childVisual, TextBox)
                ue = dawintexte
                dawintexte.Text = ""
                Exit For
            Else
                ' Compares ue before and after the recursive call to tell whether a deeper level
                ' found a TextBox, so the search stops there.
                Dim ueAvant As Visual = ue
                EnumVisual(childVisual, ue)
                If ue IsNot ueAvant Then Exit For
            End If

        Next i
    End Sub


    ''' <summary>
    ''' Any key on a template cell starts an edit and clears the editor's text, so the typed key
    ''' replaces the old value. Navigation keys, F2 and Ctrl combinations do not.
    ''' </summary>
    Private Sub MyDataGridKeyDown(sender As Object, e As KeyEventArgs) Handles dgComposition2019.KeyDown
        If EstToucheSansSaisie(e) Then Exit Sub
        Dim currentElement As UIElement = CType(Keyboard.FocusedElement, UIElement)
        If TypeOf currentElement Is DataGridCell Then
            If TypeOf CType(currentElement, DataGridCell).Column Is DataGridTemplateColumn Then
                Try
                    ' For economic-criterion rows, the edit goes ahead only when Etat.EstActive is
                    ' False; active rows are left as they are.
                    If TypeOf CType(currentElement, DataGridCell).DataContext Is CalculCritereEconomique Then
                        If CType(currentElement, DataGridCell).DataContext.Etat.EstActive <> False Then
                            Exit Sub
                        End If
                    End If
                    ' Late-bound call on the DataGrid, allowed by Option Strict Off; it swaps the
                    ' cell into its editing template.
                    sender.BeginEdit()
                    ' Focus is read again because BeginEdit replaces the cell content.
                    currentElement = CType(Keyboard.FocusedElement, UIElement)

                    Dim g As Visual
                    g = currentElement
                    ' g starts as the focused element, so focus stays there if no TextBox is
                    ' found.
                    EnumVisual(currentElement, g)
                    currentElement = CType(g, UIElement)

                    Keyboard.Focus(currentElement)
                Catch ex As Exception
                    Logger.ErrorWithoutMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
                    sender.BeginEdit()
                    currentElement = CType(Keyboard.FocusedElement, UIElement)

                    Dim g As Visual
                    g = currentElement
                    EnumVisual(currentElement, g)
                    currentElement = CType(g, UIElement)

                    Keyboard.Focus(currentElement)
                End Try
            End If
        End If


    End Sub

    ''' <summary>
    ''' On F2 key-up in a template cell, the handler starts an edit and focuses the first TextBox,
    ''' which EnumVisual also empties.
    ''' </summary>
    Private Sub MyDataGridKeyUp(sender As Object, e As KeyEventArgs) Handles dgComposition2019.KeyUp
        Dim currentElement As UIElement = CType(Keyboard.FocusedElement, UIElement)

        If e.Key = Key.F2 Then
            If TypeOf currentElement Is DataGridCell Then
                If TypeOf CType(currentElement, DataGridCell).Column Is DataGridTemplateColumn Then
                    sender.BeginEdit()
                    currentElement = CType(Keyboard.FocusedElement, UIElement)
                    Dim ue As System.Windows.Media.Visual
                    ue = currentElement
                    EnumVisual(currentElement, ue)
                    currentElement = CType(ue, UIElement)
                    Keyboard.Focus(currentElement)
                End If
            End If
        End If


    End Sub

#End Region

    Private Sub txtQuantiteMelangeTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtQuantiteMelange.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If (IsNothing(RationEnCours)) Then
            Exit Sub
        End If

        If Not IsNothing(RationEnCours.TableauRationnement) Then
            ' Val reads the leading number, so "12abc" gives 12 and text with no number gives 0.
            ' The Integer conversion rounds to even, so 12.5 gives 12.
            RationEnCours.Quantite_melange = CType(Val(txtQuantiteMelange.Text), Integer)
            RationEnCours.TableauRationnement.RafraichitQuantiteMelange(CType(Val(txtQuantiteMelange.Text), Integer))
            ' Only the grid is refreshed here; the charts are not redrawn.
            RafraichitPlanRationnement()
        End If
    End Sub

    Public Sub AfficheAvertissementPlanEngraissement()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

        If (IsNothing(RationEnCours)) Then
            Exit Sub
        End If

        ' The warning shows only when the table exists and reports that one should be displayed.
        If Not IsNothing(RationEnCours.TableauRationnement) AndAlso RationEnCours.TableauRationnement.RenvoieAffichegeAvertissement() Then
            txtAvertissementInconnues.Visibility = Windows.Visibility.Visible
        Else
            txtAvertissementInconnues.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub BtnAjouteProduitPEClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnAjouteProduitPE.Click
        RaiseEvent AjouerProduitPE(sender, e)
    End Sub

    Private Sub GrapheCIUFLMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles grapheCIUFLBE.MouseLeftButtonDown
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        RaiseEvent GrapheUFLClick(sender, e)
    End Sub

    ''' <summary>
    ''' Raises GraphePMSClick for any left click on the second chart, whichever protein system it is
    ''' drawing.
    ''' </summary>
    Private Sub GrapheCIPMSMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles grapheCIMATBE.MouseLeftButtonDown
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())
        RaiseEvent GraphePMSClick(sender, e)
    End Sub


End Class
