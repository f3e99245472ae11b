' A WPF page where the user picks a workshop and production context through a menu shell, then
' edits the values of one of three criterion kinds in a data grid. SetCritere must run first: it
' picks the view model subclass that loads and saves values and sets which grid columns show.
' Combo selections enable btnOK, and BtnOkClick passes them to the view model and binds dgValeurs
' to the loaded values. Grid events re-read ViewModel.ModificationApportee to show or hide the
' save button. Save, close and navigating away all go through BtnFermerClick, which offers to save
' any unsaved changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Data.Linq
Imports System.Windows.Input


Public Class Param_Criteres_Valeurs

    ''' <summary>
    ''' Screen state recorded by AfficherEcran.
    ''' </summary>
    Private EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' Criterion kind chosen in SetCritere; AfficherEcran uses it for the title and BtnOkClick uses
    ''' it to choose which data provider to refresh.
    ''' </summary>
    Private CritereProduction As Declarations.TypeCritere
    ''' <summary>
    ''' Declared WithEvents so NavigationServiceNavigating receives Navigating; assigned in
    ''' ParamAtelierLoaded and set to Nothing once a navigation is allowed, which detaches the
    ''' handler.
    ''' </summary>
    Private WithEvents navigation As System.Windows.Navigation.NavigationService


    ''' <summary>
    ''' Created only in SetCritere; nearly every handler below dereferences it, so SetCritere must
    ''' be called before the page receives grid or button events.
    ''' </summary>
    Private ViewModel As CriteresValeursViewModel
	''' <summary>
	''' Menu shell bound to grdMenuProduction; BtnOkClick deactivates it for an edit session and
	''' BtnFermerClick reactivates it with Actiter.
	''' </summary>
	Private menuProductionView As MenuProductionView = New MenuProductionView

    ''' <summary>
    ''' Définie quelle page va être affichée
    ''' </summary>
    ''' <param name="critere">Production(critere), Economique ou Elevage</param>
    ''' <remarks></remarks>
    Public Sub SetCritere(ByVal critere As Declarations.TypeCritere)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        CritereProduction = critere
        ' Each kind gets its own view model subclass; only production shows its value column, only
        ' elevage shows its own, and only the economic kind shows txtRef.
        Select Case critere
            Case Declarations.TypeCritere.Critere
                ViewModel = New CriteresValeursProductionViewModel
                ValeurCritereProductionColumn.Visibility = Visibility.Visible
                ValeurCritereElevageColumn.Visibility = Visibility.Collapsed
                txtRef.Visibility = Visibility.Collapsed
            Case Declarations.TypeCritere.CritereEconomique
                ViewModel = New CriteresValeursEconomiqueViewModel
                ValeurCritereProductionColumn.Visibility = Visibility.Collapsed
                ValeurCritereElevageColumn.Visibility = Visibility.Collapsed
                txtRef.Visibility = Visibility.Visible
            Case Declarations.TypeCritere.CritereElevage
                ViewModel = New CriteresValeursElevageViewModel
                ValeurCritereProductionColumn.Visibility = Visibility.Collapsed
                ValeurCritereElevageColumn.Visibility = Visibility.Visible
                txtRef.Visibility = Visibility.Collapsed
        End Select
        ' Init runs on the new view model before the title and buttons are refreshed for list
        ' consultation.
        ViewModel.Init()
        AfficherEcran(Declarations.EtatEcran.CONSULTATION_LISTE)
    End Sub

    ''' <summary>
	''' Initialise l'aspect et charge les données
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        TraduireForm(Me)

        ' Ajouter une initialisation quelconque après l'appel InitializeComponent().
        If Not ParcourirProjet Then
            ucBandeauButtons.InitFermer()

			' Initialiser et afficher le shell du menu de production
			menuProductionView.Init()
            grdMenuProduction.DataContext = menuProductionView
            ' Both panels start hidden: grdChoix appears once a workshop is selected, and
            ' grdCriteres appears when OK is pressed.
            grdChoix.Visibility = Visibility.Collapsed

			grdCriteres.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
	''' Affiche la grille des valeurs des critères
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChargerListeValeurs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            ' The visibility of grdCriteres also acts as the flag BtnFermerClick checks to tell
            ' whether an edit session is open.
            grdCriteres.Visibility = Visibility.Visible
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try


    End Sub

    ''' <summary>
    ''' Enregistre les modifications des parametres ajoutés ou supprimés dans la base de données
    ''' </summary>
    ''' <remarks></remarks>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' SauvegarderValeurs catches and logs its own errors, so this function returns True
        ' whether or not the save succeeded.
        SauvegarderValeurs()
        ucBandeauButtons.CacherBtnEnregistrer()
        Return True
    End Function

    ''' <summary>
	''' Sauvegarde les valeurs des critères affectés de la WorstList
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SauvegarderValeurs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Passes the list bound to the grid in BtnOkClick, so the rows are saved as they were
            ' edited in place.
            ViewModel.SauvegarderValeurs(dgValeurs.ItemsSource)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            ' After a failed save, the inserts and deletes still pending in GestionBase are
            ' discarded.
            GestionBase.DiscardInsertsAndDeletes()
        End Try
    End Sub

    Private Sub MyDataGridKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dgValeurs.KeyDown
		' On a template column, a typed key starts editing and empties the cell's first TextBox, so
		' typing replaces the value instead of appending to it. Navigation keys, F2 and Ctrl
		' combinations do not.
		If EstToucheSansSaisie(e) Then Exit Sub
		Dim MyDataGridCell As UIElement = Keyboard.FocusedElement

		If TypeOf MyDataGridCell Is DataGridCell Then
			If TypeOf DirectCast(MyDataGridCell, DataGridCell).Column Is DataGridTemplateColumn Then
				' sender is the DataGrid, called late-bound; BeginEdit switches the cell to its
				' editing template so that a TextBox exists to be found, and focus is then read
				' again from the editing content.
				sender.BeginEdit()
				MyDataGridCell = Keyboard.FocusedElement
				EnumVisual(MyDataGridCell, MyDataGridCell)
				' Focuses the TextBox that EnumVisual found, or the original element if no TextBox
				' was found.
				Keyboard.Focus(MyDataGridCell)
			End If
		End If
	End Sub

	''' <summary>
	''' Depth-first search under MyVisual for the first TextBox, which is stored in ue and emptied.
	''' ue starts as the search root; after each recursive call it is compared with its previous
	''' value, so the search stops at the first match instead of moving on to later siblings.
	''' Example: cell &gt; ContentPresenter &gt; Grid &gt; TextBox descends two levels, clears the
	''' TextBox, and each level then leaves its loop. If no TextBox exists, ue is left unchanged.
	''' </summary>
	Private Sub EnumVisual(ByVal MyVisual As Visual, ByRef ue As Visual)
		Dim lVis As Visual
		Dim i As Integer
		lVis = MyVisual
		For i = 0 To VisualTreeHelper.GetChildrenCount(MyVisual) - 1 Step 1
			lVis = CType(VisualTreeHelper.GetChild(MyVisual, i), Visual)
			If TypeOf lVis Is TextBox Then
				Dim con As TextBox = CType(lVis, TextBox)
				ue = con
				con.Text = ""
				Exit For
			Else
				Dim ueAvant As Visual = ue
				EnumVisual(lVis, ue)
				If ue IsNot ueAvant Then Exit For
			End If
		Next
	End Sub

	Private Sub MyDataGridKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dgValeurs.KeyUp
		Dim MyDataGridCell As UIElement = Keyboard.FocusedElement

		' F2 gets the same begin-edit-and-clear behaviour as KeyDown. KeyDown lets F2 through, so
		' it is handled here alone.
		If e.Key = Key.F2 Then


			If TypeOf MyDataGridCell Is DataGridCell Then
				If TypeOf DirectCast(MyDataGridCell, DataGridCell).Column Is DataGridTemplateColumn Then
					sender.BeginEdit()
					MyDataGridCell = Keyboard.FocusedElement
					EnumVisual(MyDataGridCell, MyDataGridCell)
					Keyboard.Focus(MyDataGridCell)
				End If
			End If
		End If

	End Sub

	''' <summary>
	''' Sauvegarde les modifications de la page, ferme les changements et revient au menu principal
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Because EnregistrerModifications returns True, a save is always followed by a close.
        If EnregistrerModifications() Then
            ' Passing btnFermer as the sender tells BtnFermerClick the request is an explicit
            ' close, which leads to the empty page.
            BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Ferme le formulaire et retourne l'état:true pour fermé,  false pour annulé
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' With no edit session open, closing either navigates to the empty page (close button) or
        ' just returns True (any other sender, such as a navigation already under way). With a
        ' session open, the session is ended first.
        If grdCriteres.Visibility = Visibility.Collapsed Then

            If sender.Equals(ucBandeauButtons.btnFermer) Then
                NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
            Else
                Return True
            End If

        Else
            If ViewModel.ModificationApportee Then
                Dim msgBoxResult As Integer = FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées ?", False), MsgBoxStyle.YesNoCancel)
                ' 6 and 2 are the Yes and Cancel values of MsgBoxResult; No falls through and ends
                ' the session without saving, and Cancel returns False so the caller keeps the
                ' page.
                If (msgBoxResult = 6) Then
                    If Not EnregistrerModifications() Then
                        Return False
                    End If
                ElseIf (msgBoxResult = 2) Then
                    Return False
                End If
            End If

            ' Ends the session: hides the save button, unbinds and hides the grid, re-enables the
            ' menu and clears the view model's values.
            ucBandeauButtons.CacherBtnEnregistrer()
            dgValeurs.ItemsSource = Nothing
            grdCriteres.Visibility = Visibility.Collapsed
			menuProductionView.Actiter()
			ViewModel.NettoyerValeurs()
            ' A sender other than the close button gets a second pass as if close had been
            ' clicked; grdCriteres is now collapsed, so that pass navigates to the empty page.
            If Not sender.Equals(ucBandeauButtons.btnFermer) Then
                BtnFermerClick(ucBandeauButtons.btnFermer, New RoutedEventArgs())
            End If
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Affiche l'écran en fonction de son état (à partir d'un menu item ou d'un bouton action)
    ''' </summary>
    ''' <param name="newEcran">La fonction du formulaire demandée</param>
	''' <remarks></remarks>
    Private Sub AfficherEcran(ByVal newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        EcranEnCours = newEcran

        Select Case Me.CritereProduction
            Case Declarations.TypeCritere.Critere
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des critères de production", False)
            Case Declarations.TypeCritere.CritereEconomique
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des critères économiques", False)
            Case Declarations.TypeCritere.CritereElevage
                txtbTitre.Text = TraitementChaines.Traduire("Gestion des critères d'élevage", False)
        End Select

        ' Title text comes from the criterion kind, not from newEcran.
        ucBandeauButtons.MiseAJourAffichageBoutonAction()
    End Sub

    Private Sub DgValeursBeginningEdit(ByVal sender As Object, ByVal e As DataGridBeginningEditEventArgs) Handles dgValeurs.BeginningEdit
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Only the elevage column is intercepted. For a row whose Code_critere_elevage is 5,
            ' inline editing is cancelled and the potential popup is shown instead; any error
            ' while reading the late-bound row is logged.
            If Not e.Column.Equals(ValeurCritereElevageColumn) Then Exit Sub
            Dim objCritere = e.Row.DataContext

            If Not IsNothing(objCritere) Then
                If objCritere.Code_critere_elevage = 5 Then
                    e.Cancel = True
                    grdSaisiePotentiel.Visibility = Visibility.Visible
                End If
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub DgValeursCellEditEnding(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs) Handles dgValeurs.CellEditEnding
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Refreshes the save button after each cell edit according to whether the view model
        ' reports changes.
        If ViewModel.ModificationApportee Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
		End If
	End Sub

	Private Sub DgValeursCurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgValeurs.CurrentCellChanged
		Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

		' Commits the pending edit before ModificationApportee is read, so the value just typed
		' counts when moving to another cell.
		dgValeurs.CommitEdit()

		If ViewModel.ModificationApportee Then
			ucBandeauButtons.AfficherBtnEnregistrer()
		Else
			ucBandeauButtons.CacherBtnEnregistrer()
		End If
	End Sub

	Private Sub CboAtelierSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cboAtelier.SelectionChanged
		Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

		' A null selection changes nothing. Otherwise the choice panel opens with OK hidden until
		' CboChoixSelectionChanged finds the full selection valid.
		If Not IsNothing(cboAtelier.SelectedItem) Then
			grdChoix.Visibility = Visibility.Visible
			btnOK.Visibility = Visibility.Collapsed
			ViewModel.AtelierEnCours = CType(cboAtelier.SelectedItem, Atelier)
		End If

	End Sub

	''' <summary>
	''' Shows OK only while menuProductionView.EstSelectionValide; workshop changes reach both this
	''' handler and CboAtelierSelectionChanged.
	''' </summary>
	Private Sub CboChoixSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cboAtelier.SelectionChanged, cboAtelier.SelectionChanged, cboRace.SelectionChanged, cboProduction.SelectionChanged, cboTypeRation.SelectionChanged, cboPhase.SelectionChanged, cboNiveau.SelectionChanged
		Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

		If menuProductionView.EstSelectionValide Then
			btnOK.Visibility = Visibility.Visible
		Else
			btnOK.Visibility = Visibility.Collapsed
		End If
	End Sub

	''' <summary>
	''' Rempli la WorstList avec les valeurs des critères de la production choisie et les champs de choix de valeur avec les différentes possibilités
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub BtnOkClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click
		' The menu stays deactivated for the whole edit session, until Actiter in BtnFermerClick.
		menuProductionView.Desactiver()
		ViewModel.ProductionEnCours = cboProduction.SelectedItem
		ViewModel.RaceEnCours = cboRace.SelectedItem
		ViewModel.PhaseEnCours = cboPhase.SelectedItem
		ViewModel.TypeRationEnCours = cboTypeRation.SelectedItem

		' Sets the shared AtelierChoisi from the workshop's code, when a workshop is selected.
		If Not IsNothing(cboAtelier.SelectedItem) Then
			Declarations.AtelierChoisi = cboAtelier.SelectedItem.Code_atelier
		End If

		' Refreshes the ObjectDataProvider resource that feeds the grid's choice lists for this
		' kind; the economic kind refreshes none.
		Select Case Me.CritereProduction
			Case Declarations.TypeCritere.Critere
				Dim objProvider As ObjectDataProvider = FindResource("TypeRationDataSource").Refresh()
			Case Declarations.TypeCritere.CritereEconomique
			Case Declarations.TypeCritere.CritereElevage
				Dim objEProvider As ObjectDataProvider = FindResource("CritereElevageDataSource").Refresh()
		End Select
		' The grid is shown even when no level is selected; in that case it stays empty because
		' loading stops just below.
		ChargerListeValeurs()

		If IsNothing(cboNiveau.SelectedItem) Then
			Exit Sub
		End If
		ViewModel.NiveauEnCours = cboNiveau.SelectedItem
		' Old values are cleared, and ItemsSource is reset to Nothing before rebinding so the grid
		' rebuilds its rows from the newly loaded list.
		ViewModel.NettoyerValeurs()
		dgValeurs.ItemsSource = Nothing
		dgValeurs.ItemsSource = ViewModel.ChargerValeurs
	End Sub

	''' <summary>
    ''' Lors d'un changement de choix de n'importe quelle Combobox de la worstList, vérifie si le bouton enregistrer doit s'activer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DgValeursKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dgValeurs.KeyUp
        ' Handles the same KeyUp event as MyDataGridKeyUp, refreshing the save button after each
        ' key.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If ViewModel.ModificationApportee Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub NavigationServiceNavigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs) Handles navigation.Navigating
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Passing Me rather than btnFermer ends an open session with the save prompt; if the user
        ' cancels, the navigation is cancelled and the page stays.
        If Not BtnFermerClick(Me, New RoutedEventArgs) Then
            e.Cancel = True
        Else
            ' Once navigation is allowed, detaching the service stops this handler from running
            ' again for later navigations.
            navigation = Nothing
        End If
    End Sub

    Private Sub ParamAtelierLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Keeps the page's NavigationService at load time so its Navigating event reaches
        ' NavigationServiceNavigating.
        navigation = Me.NavigationService
    End Sub

    Private Sub DgValeursMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgValeurs.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' OriginalSource is the element clicked inside the grid; its DataContext is the row
        ' object, read late-bound.
        Dim objtest = e.OriginalSource.DataContext

        If Not IsNothing(objtest) Then

            ' Only CalculCritereElevage rows whose code is 5 open the potential popup, matching
            ' the case that DgValeursBeginningEdit blocks from inline editing.
            If TypeOf objtest Is CalculCritereElevage Then
                If objtest.Code_critere_elevage = 5 Then
                    grdSaisiePotentiel.Visibility = Visibility.Visible
                End If
            End If
        End If

    End Sub

    Private Sub DgValeursMouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles dgValeurs.MouseUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        Try
            ' Only a click that lands on a Border can toggle; other clicks leave the value alone.
            If Not TypeOf e.OriginalSource Is Border Then  ' border du checkbox
                Exit Sub
            End If

            Dim objtest = e.OriginalSource.DataContext
            If Not IsNothing(objtest) Then

                If TypeOf objtest Is CritereElevageProductionReference Then
                    If objtest.EstCheckBox Then
                        ' Toggles between 0 and 1: Valeur_ref 0 becomes 1, and any nonzero value,
                        ' such as 1 or 3, becomes 0. Rows that are not check boxes are ignored.
                        If Val(objtest.Valeur_ref) = 0 Then
                            objtest.Valeur_ref = 1
                        Else
                            objtest.Valeur_ref = 0
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try


    End Sub

    Private Sub UcSaisieEnvironnementFermer(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucSaisieEnvironnement.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Closing the environment popup does not touch any values.
        grdSaisieEnvironnement.Visibility = Visibility.Collapsed
    End Sub

    Private Sub UcSaisieEnvironnementValider(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucSaisieEnvironnement.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        grdSaisieEnvironnement.Visibility = Visibility.Collapsed
        Try
            ' The popup's result goes to the single current row whose code is 4. If there is no
            ' such row, SingleOrDefault returns Nothing; if there are several, it throws. Either
            ' way the assignment fails, and the error is logged and swallowed.
            Dim lst As Collections.Generic.List(Of CritereElevageProductionReference) = ViewModel.ValeursEnCours

            Dim qry = From crit In lst
                         Where crit.Code_critere_elevage = 4
                         Select crit


            qry.SingleOrDefault.Valeur_ref = ucSaisieEnvironnement.resultat

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Sub

    Private Sub ClickCritereElevage(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Refreshes the save button from ModificationApportee, as the grid handlers do.
        If ViewModel.ModificationApportee Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub ComboBoxSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Same save button refresh, for a combo box selection change.
        If ViewModel.ModificationApportee Then
            ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub UcSaisiePotentielFermer(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucSaisiePotentiel.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        ' Closing the potential popup leaves the values unchanged.
        grdSaisiePotentiel.Visibility = Visibility.Collapsed
    End Sub

    Private Sub UcSaisiePotentielValider(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucSaisiePotentiel.Valider
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        grdSaisiePotentiel.Visibility = Visibility.Collapsed
        Try
            Dim lst As Collections.Generic.List(Of CritereElevageProductionReference) = ViewModel.ValeursEnCours

            Dim qry = From crit In lst
                         Where crit.Code_critere_elevage = 5
                         Select crit


            ' The popup's result goes to the single current row whose code is 5, under the same
            ' rules for zero or several matches as the environment popup.
            qry.SingleOrDefault.Valeur_ref = ucSaisiePotentiel.resultat

        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub


End Class
