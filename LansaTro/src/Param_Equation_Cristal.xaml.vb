' Code-behind for a WPF page that edits the oligo-need equations stored for one production. The
' user picks a production in the combo, confirms with OK, and the page loads its equations into
' the grid. EquationSource holds the loaded rows and EquationEnCours holds the edited copies,
' matched by index. Double-clicking a cell opens an EquationValidation dialog for that cell's
' equation. On close, changes are detected by comparing the two lists, and saving replaces the
' production's stored equations in one transaction.
Imports System.Data.Linq
Imports System.Reflection
Imports System.Data.SqlServerCe
Imports SandifeedTools
Imports SandifeedTools.Logger
Imports System.Windows.Media.Animation


Partial Public Class Param_Equation_Cristal
    Inherits Page

    ' ****************************************************************************************************************
    '      Déclaration des variables et constantes de l'écran
    ' ****************************************************************************************************************
    Private EcranEnCours As EtatEcran 'Déclare la variable permettant de récupérer l'écran en cours d'affichage

    ''' <summary>
    ''' Set by BtnOkClick before any load, save or dialog uses it; it stays Nothing until a
    ''' production is confirmed.
    ''' </summary>
    Private ProductionEnCours As Production
    ''' <summary>
    ''' Edited copies bound to dgValeurs; index i matches EquationSource(i).
    ''' </summary>
    Private EquationEnCours As List(Of EquationBesoinOligo)
    ''' <summary>
    ''' Snapshot of the rows as loaded or last saved; compared with EquationEnCours to decide
    ''' whether closing must prompt.
    ''' </summary>
    Private EquationSource As List(Of EquationBesoinOligo)
    ' ****************************************************************************************************************


    ' ****************************************************************************************************************
    '   Initialise l'interface utilisateur à son état de démarrage, au lancement de la page
    ' ****************************************************************************************************************
    Public Sub New()

        InitializeComponent()

        TraduireForm(Me)
        ucBandeauButtons.InitFermer()

        EquationEnCours = New List(Of EquationBesoinOligo)
        EquationSource = New List(Of EquationBesoinOligo)

        ' Stores the screen state and refreshes the banner's action buttons, so the state must be
        ' set before the buttons are redrawn.
        AfficherEcran(EtatEcran.CONSULTATION_LISTE)

        ChargerListeProduction()

        ' The page opens on the production choice; the equations grid stays hidden until OK loads
        ' a production.
        Me.grdChoix.Visibility = Windows.Visibility.Visible

        Me.grdCriteres.Visibility = Windows.Visibility.Collapsed

        ' The title text depends on this application flag; both variants pass through Traduire.
        If GestionInterfaces.ApplicationJalveLio.Icownic Then
            txtbTitre.Text = Traduire("Equations ""Bilan oligo""")
        Else
            txtbTitre.Text = Traduire("Equations ""Cristal System""")
        End If

    End Sub
    ' ****************************************************************************************************************


    ' ****************************************************************************************************************
    'Cette procedure charge la liste déroulante des productions
    ' ****************************************************************************************************************
    Sub ChargerListeProduction()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Try

            Dim listeProdu As List(Of Production)
            ' On failure the error is reported by ErrorMessage and the combo keeps no items, so OK
            ' never becomes visible.
            listeProdu = ProductionViewModel.GetListeElements
            cboProduction.ItemsSource = listeProdu

        Catch ex As Exception
            ErrorMessage(ex, MethodBase.GetCurrentMethod)
        End Try


    End Sub
    ' ****************************************************************************************************************

    Private Function EnregistrerModifications() As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)

        ' A failed save returns before the save button is hidden, so the user can retry.
        If Not SauvegarderValeurs() Then Return False

        ucBandeauButtons.CacherBtnEnregistrer()

        Return True
    End Function

    Private Function ModificationApportee() As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim i As Integer = 0
        ' Relies on both lists having the same length and order, which ChargerListeValeurs
        ' guarantees by building each copy from its source row. With two empty lists the loop does
        ' not run and the result is False.
        For i = 0 To EquationEnCours.Count - 1
            If EquationEnCours(i).EstEgal(EquationSource(i)) = False Then
                Return True
            End If
        Next

        Return False

    End Function

    Private Function SauvegarderValeurs() As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            Dim itm As EquationBesoinOligo
            Dim listeSauve As New List(Of EquationBesoinOligo)
            ' Only grid rows with a non-empty Equation are kept. Because everything is deleted
            ' first, clearing a row's Equation removes it on save.
            For Each itm In dgValeurs.ItemsSource
                If itm.Equation <> "" Then
                    listeSauve.Add(itm)
                End If
            Next

            ' Every stored equation of the current production is deleted and submitted before the
            ' kept rows are inserted, inside one transaction, so rows removed or emptied in the grid
            ' do not survive a save and a failed insert rolls the deletes back. ProductionEnCours
            ' must be set before this runs.
            Dim connexionOuverteIci As Boolean = DebuterTransaction()
            Try
                db.EquationBesoinOligo.DeleteAllOnSubmit(From eq In db.EquationBesoinOligo Where eq.Code_production = ProductionEnCours.Code_production)
                db.SubmitChanges()

                For Each eq As EquationBesoinOligo In listeSauve

                    ' Every inserted row gets Statut 1, whatever value it had when loaded.
                    eq.Statut = 1

                    db.EquationBesoinOligo.InsertOnSubmit(eq)
                Next

                db.SubmitChanges()
                db.Transaction.Commit()
            Finally
                ' Runs whether the commit succeeded or threw, and receives the flag
                ' DebuterTransaction returned.
                FinirTransaction(connexionOuverteIci)
            End Try


            ' Resynchronises the snapshot with the saved values, so ModificationApportee returns
            ' False until the next edit.
            For i As Integer = 0 To EquationEnCours.Count - 1
                EquationSource(i).CopyFrom(EquationEnCours(i))
            Next
            Return True

        Catch ex As Exception
            ErrorMessage(ex, MethodBase.GetCurrentMethod)
            ' Runs only on failure, after the error is shown, and then False tells callers not to
            ' continue closing.
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function
    ' ****************************************************************************************************************

    ' ****************************************************************************************************************
    'Si on appuie sur le bouton multifonction
    ' ****************************************************************************************************************
    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Btn Fermer Choix
        If Me.grdCriteres.Visibility = Windows.Visibility.Collapsed Then
            Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
            'Fermer l'écran de choix
        Else

            ' Yes saves and aborts the close if saving fails. No falls through and drops the
            ' edits. Cancel leaves everything as it is.
            If Me.ModificationApportee Then
                Dim reponse As Integer
                reponse = MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées ?"), MsgBoxStyle.YesNoCancel)
                If reponse = MsgBoxResult.Yes Then
                    If EnregistrerModifications() = False Then
                        Exit Sub
                    End If

                ElseIf reponse = MsgBoxResult.Cancel Then
                    Exit Sub
                End If

            End If

            ucBandeauButtons.CacherBtnEnregistrer()

            ' Unbinds the grid before both lists are cleared, so it never shows a list being
            ' emptied.
            dgValeurs.ItemsSource = Nothing

            Me.grdCriteres.Visibility = Windows.Visibility.Collapsed
            Me.grdChoix.IsEnabled = True
            EquationEnCours.Clear()
            EquationSource.Clear()

        End If

    End Sub

    Private Sub CboProductionSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboProduction.SelectionChanged
        EcritFunctionName(MethodBase.GetCurrentMethod)

        ' OK is visible only while a production is selected, so BtnOkClick always receives a
        ' selected item.
        If IsNothing(cboProduction.SelectedItem) = False Then
            btnOK.Visibility = Windows.Visibility.Visible
        Else
            btnOK.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    Private Sub BtnOkClick(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        EcritFunctionName(MethodBase.GetCurrentMethod)

        ' The choice is locked while equations are open; BtnFermerClick re-enables it.
        Me.grdChoix.IsEnabled = False
        ProductionEnCours = CType(cboProduction.SelectedItem, Production)

        ChargerListeValeurs()

    End Sub

    ' ****************************************************************************************************************

    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        EcritFunctionName(MethodBase.GetCurrentMethod)

        EcranEnCours = newEcran
        ucBandeauButtons.MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub DgValeursAutoGeneratedColumns(ByVal sender As Object, ByVal e As EventArgs) Handles dgValeurs.AutoGeneratedColumns
        EcritFunctionName(MethodBase.GetCurrentMethod)


        dgValeurs.Columns(0).Visibility = Windows.Visibility.Hidden

        For i As Integer = 1 To 7 Step 1

            dgValeurs.Columns(i).IsReadOnly = True
            dgValeurs.Columns(i).CanUserResize = False

            dgValeurs.Columns(i).Width = dgValeurs.Width / 7 - 0.5

        Next


        ' Header colours by column: 2, 6 and 7 red, 3 and 5 orange, 4 green.
        dgValeurs.Columns(2).HeaderStyle = dgValeurs.FindResource("DataGridHeaderRed")
        dgValeurs.Columns(3).HeaderStyle = dgValeurs.FindResource("DataGridHeaderOrange")
        dgValeurs.Columns(4).HeaderStyle = dgValeurs.FindResource("DataGridHeaderGreen")
        dgValeurs.Columns(5).HeaderStyle = dgValeurs.FindResource("DataGridHeaderOrange")
        dgValeurs.Columns(6).HeaderStyle = dgValeurs.FindResource("DataGridHeaderRed")
        dgValeurs.Columns(7).HeaderStyle = dgValeurs.FindResource("DataGridHeaderRed")


    End Sub


    Private Sub DgValeursMouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dgValeurs.MouseDoubleClick
        EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim equa As String = ""

        ' Double-clicks outside a selected row or current cell do nothing.
        If IsNothing(dgValeurs.SelectedItem) Then Exit Sub

        If dgValeurs.SelectedItem.Equals(Nothing) Or IsNothing(dgValeurs.CurrentCell) Then
            Exit Sub
        End If

        ' Display index 2 to 7 picks the matching threshold equation of the row. Column 1 opens
        ' nothing, and any other index leaves equa empty.
        Select Case dgValeurs.CurrentCell.Column.DisplayIndex
            Case 1
                Exit Sub
            Case 2

                equa = dgValeurs.SelectedItem.Carence
            Case 3

                equa = dgValeurs.SelectedItem.SubCarence
            Case 4

                equa = dgValeurs.SelectedItem.Optimum
            Case 5
                equa = dgValeurs.SelectedItem.Vigilance
            Case 6
                equa = dgValeurs.SelectedItem.Danger
            Case 7
                equa = dgValeurs.SelectedItem.Maxi_danger
        End Select


        Dim nut As Nutriment
        Dim numero As Integer

        ' Shifts the display index down by one for the dialog, so the Optimum column (index 4) is
        ' passed as 3.
        Dim numColonne As Integer = CType(dgValeurs.CurrentCell.Column.DisplayIndex, Integer) - 1

        ' SelectedItem is used late-bound; its Code_nutriment is converted to Integer to look up
        ' the nutrient.
        numero = CType(dgValeurs.SelectedItem.Code_nutriment, Integer)
        nut = NutrimentRepository.GetElementByCode(numero)

        Dim frm As New EquationValidation
        frm.Init(Me, equa, 3, ProductionEnCours, nut, numColonne, -1, "", Nothing)

        Dim win As New WindowVide
        ' The dialog is modal and owned by the main window, so the page is blocked until the
        ' dialog closes.
        win.Owner = MyMainWindow
        win.Content = frm
        win.ShowDialog()

    End Sub


    Private Sub DgValeursRowDetailsVisibilityChanged(sender As Object, e As DataGridRowDetailsEventArgs) Handles dgValeurs.RowDetailsVisibilityChanged
        EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Any row-details visibility change shows the save button; nothing else on this page shows
        ' it.
        ucBandeauButtons.AfficherBtnEnregistrer()

    End Sub

    ''' <summary>
    ''' Loads the current production's stored equations: EquationSource keeps them for change
    ''' detection, the grid edits copies in the same order.
    ''' </summary>
    Private Sub ChargerListeValeurs()
        EcritFunctionName(MethodBase.GetCurrentMethod)
        EquationEnCours.Clear()
        EquationSource.Clear()
        ' Only rows whose Code_production equals the confirmed production are loaded.
        EquationSource.AddRange(From eq In db.EquationBesoinOligo Where eq.Code_production = ProductionEnCours.Code_production Select eq)
        For Each eq As EquationBesoinOligo In EquationSource
            Dim copie As New EquationBesoinOligo
            copie.CopyFrom(eq)
            EquationEnCours.Add(copie)
        Next
        ' Resetting to Nothing first makes the grid rebuild its columns, because the same
        ' EquationEnCours instance is assigned every time.
        dgValeurs.ItemsSource = Nothing
        dgValeurs.ItemsSource = EquationEnCours
        grdCriteres.Visibility = Windows.Visibility.Visible
    End Sub

End Class
