' Lets the user pick a production or an indicator and tick, in a grid, which indicators or
' productions are linked to it. Each link is stored as an IndicateurProductionComparaison row with
' Code_race 0. Pressing an OK button loads one row per counterpart into ProdValeursSource, marking
' rows found in the database as active. Independent copies of those rows go into
' ProdValeursEnCours and are bound to the grid, so the two lists stay aligned by index and
' ModificationApportee can compare them to show or hide the save button. Saving deletes the chosen
' item's Code_race 0 rows and inserts the ticked copies, while EcranEnCours switches between
' consultation and modification and decides what is enabled and how closing is handled.
Imports System.Windows.Navigation

Partial Public Class IndicateursComparaison
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Screen mode: AfficherEcran lays out the controls from it, and BtnFermerClick uses it to
    ''' decide whether unsaved ticks must be confirmed before closing.
    ''' </summary>
    Private EcranEnCours As Declarations.EtatEcran
    ''' <summary>
    ''' The Source fields hold the object picked in the combo, while the EnCours fields are copies
    ''' filled by CopyFrom that supply the code used to filter and save.
    ''' </summary>
    Private ProductionEnCours As Production
    Private ProductionSource As Production
    Private IndicateurEnCours As Indicateur
    Private IndicateurSource As Indicateur
    Private WithEvents navigation As NavigationService

    ''' <summary>
    ''' Copies bound to the visible grid and edited by the user, while ProdValeursSource keeps the
    ''' loaded state in the same order; the two are compared position by position, so they must
    ''' always be rebuilt together.
    ''' </summary>
    Private ProdValeursEnCours As New List(Of IndicateurProductionComparaison)
    Private ProdValeursSource As New List(Of IndicateurProductionComparaison)

#Region "interface"


    ''' <summary>
    ''' The four objects must exist before any OK button is pressed, because the OK handlers call
    ''' CopyFrom on them rather than replacing them; starting in consultation mode keeps both grids
    ''' hidden until a choice is made.
    ''' </summary>
    Sub New()
        Me.InitializeComponent()
        GestionApplication.TraduireForm(Me)
        Me.ucBandeauButtons.InitFermer()

        ProductionEnCours = New Production 'on initialise la variable de ce test de modif
        ProductionSource = New Production 'on initialise la variable de ce test de modif
        IndicateurEnCours = New Indicateur 'on initialise la variable de ce test de modif
        IndicateurSource = New Indicateur 'on initialise la variable de ce test de modif
        EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE
        Me.AfficherEcran(Me.EcranEnCours)

        'on recupere les productions et les indicateurs et on les affiche dans les combos
        Me.ChargerCboProduction()
        Me.ChargerCboIndicateur()


    End Sub

#End Region


#Region "chargements"

    ''' <summary>
    ''' On failure the error is only logged and the combo stays empty, so no OK choice can be made.
    ''' </summary>
    Private Sub ChargerCboProduction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            Dim listeElts As List(Of Production) = ProductionViewModel.GetListeElements()
            Me.cboProduction.ItemsSource = listeElts
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    Private Sub ChargerCboIndicateur()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            Dim listeElts As List(Of Indicateur) = IndicateurRepository.GetListeElements()
            Me.cboIndicateur.ItemsSource = listeElts
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one row per indicator for ProductionEnCours, matching stored rows on production,
    ''' indicator and Code_race 0. For example, with indicators 1, 2 and 3 and a stored row only for
    ''' indicator 2, ProdValeursSource becomes [new inactive, stored active, new inactive].
    ''' </summary>
    Private Sub ChargerListeIndicateur()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            Me.ProdValeursEnCours.Clear()
            Me.ProdValeursSource.Clear()

            Dim lstIndicateur = IndicateurRepository.GetListeElements()
            ' The whole table is read once with ToList, so the per-indicator lookups below run in
            ' memory.
            Dim toutesLesValeurs = (From ind In db.IndicateurProductionComparaison Select ind).ToList
            Dim selecInd As IndicateurProductionComparaison

            For Each ind As Indicateur In lstIndicateur
                Dim codeInd = ind.Code_indicateur
                Dim val = (From prIndic In toutesLesValeurs.Where(Function(prIndic) prIndic.Code_indicateur = codeInd And prIndic.Code_production = Me.ProductionEnCours.Code_production And prIndic.Code_race = 0) Select prIndic).FirstOrDefault
                ' With no stored row, a new unticked row is prefilled with the production,
                ' indicator and race 0, so ticking it is all that is needed for the save to insert
                ' it.
                If IsNothing(val) Then
                    selecInd = New IndicateurProductionComparaison
                    selecInd.Code_production = Me.ProductionEnCours.Code_production
                    selecInd.IndicateurX = ind
                    selecInd.Code_race = 0
                    selecInd.RaceX = RaceViewModel.GetElementByCode(0)
                    selecInd.Code_indicateur = codeInd
                    selecInd.EstActive = False
                Else
                    ' A stored row is the database entity itself; it is marked active because its
                    ' existence means the link is on.
                    selecInd = val
                    selecInd.EstActive = True
                End If
                Me.ProdValeursSource.Add(selecInd)

            Next
            ' The grid gets copies, so ticks change only ProdValeursEnCours and the snapshot stays
            ' as loaded for ModificationApportee.
            For i As Integer = 0 To Me.ProdValeursSource.Count - 1
                Dim nouvelle As New IndicateurProductionComparaison
                nouvelle.CopyFrom(Me.ProdValeursSource(i))
                ProdValeursEnCours.Add(nouvelle)
            Next

            ' Clearing ItemsSource first forces the grid to rebind, since the same list instance
            ' was cleared and refilled.
            Me.dgIndicateur.ItemsSource = Nothing
            Me.dgIndicateur.ItemsSource = Me.ProdValeursEnCours

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors ChargerListeIndicateur: one row per production for IndicateurEnCours, with new rows
    ''' prefilled from that production and the current indicator code.
    ''' </summary>
    Private Sub ChargerListeProduction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            Me.ProdValeursEnCours.Clear()
            Me.ProdValeursSource.Clear()

            Dim lstProduction = ProductionViewModel.GetListeElements()
            Dim toutesLesValeurs = (From ind In db.IndicateurProductionComparaison Select ind).ToList
            Dim selecInd As IndicateurProductionComparaison

            For Each prod As Production In lstProduction
                Dim codeProd = prod.Code_production
                Dim val = (From prIndic In toutesLesValeurs.Where(Function(prIndic) prIndic.Code_production = codeProd And prIndic.Code_indicateur = Me.IndicateurEnCours.Code_indicateur And prIndic.Code_race = 0) Select prIndic).FirstOrDefault
                If IsNothing(val) Then
                    selecInd = New IndicateurProductionComparaison
                    selecInd.Code_production = codeProd
                    selecInd.ProductionX = prod
                    selecInd.Code_race = 0
                    selecInd.RaceX = RaceViewModel.GetElementByCode(0)
                    selecInd.Code_indicateur = Me.IndicateurEnCours.Code_indicateur
                    selecInd.EstActive = False
                Else
                    selecInd = val
                    selecInd.EstActive = True
                End If
                Me.ProdValeursSource.Add(selecInd)

            Next
            For i As Integer = 0 To Me.ProdValeursSource.Count - 1
                Dim nouvelle As New IndicateurProductionComparaison
                nouvelle.CopyFrom(Me.ProdValeursSource(i))
                ProdValeursEnCours.Add(nouvelle)
            Next

            ' Same forced rebind as for the indicator grid.
            Me.dgProduction.ItemsSource = Nothing
            Me.dgProduction.ItemsSource = Me.ProdValeursEnCours

        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region


#Region "sauvegarde"

    ''' <summary>
    ''' Saves the links of IndicateurEnCours from the production grid. Only ticked rows are kept;
    ''' unticked ones disappear through the delete, so the stored set ends up equal to the ticked
    ''' set.
    ''' </summary>
    Private Sub SauvegarderProductions()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            Dim elem2upd As New List(Of IndicateurProductionComparaison)
            ' Reads the copies bound to the grid rather than ProdValeursSource, so the ticks the
            ' user made are what gets saved.
            For Each inP As IndicateurProductionComparaison In Me.dgProduction.ItemsSource
                If Not inP.EstActive = False Then elem2upd.Add(inP)
            Next

            ' This removes the Code_race 0 rows of the indicator, the ones shown in the grid,
            ' before the ticked rows are inserted.
            db.IndicateurProductionComparaison.DeleteAllOnSubmit(db.IndicateurProductionComparaison.Where(Function(inPr) inPr.Code_indicateur = Me.IndicateurEnCours.Code_indicateur And inPr.Code_race = 0))
            ' The deletion is committed on its own before any insert is queued.
            db.SubmitChanges()

            For Each newTri In elem2upd
                ' Each ticked copy is flagged CreateOnClient and queued as a new row, including
                ' copies of rows that existed before and were just deleted.
                newTri.Statut = Declarations.StatutDB.CreateOnClient
                db.IndicateurProductionComparaison.InsertOnSubmit(newTri)
            Next
            db.SubmitChanges()


            ' Aligning the snapshot with the saved values makes ModificationApportee return False
            ' afterwards, so the save button stays hidden until the next tick.
            For i As Integer = 0 To Me.ProdValeursEnCours.Count - 1
                Me.ProdValeursSource(i).CopyFrom(Me.ProdValeursEnCours(i))
            Next
        Catch ex As Exception
            ' Pending inserts and deletes are discarded and the exception is rethrown, which
            ' EnregistrerModifications turns into False.
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            GestionBase.DiscardInsertsAndDeletes()
            ''REJET....
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Same steps as SauvegarderProductions, applied to the links of ProductionEnCours taken from
    ''' the indicator grid.
    ''' </summary>
    Private Sub SauvegarderIndicateurs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            Dim elem2upd As New List(Of IndicateurProductionComparaison)
            For Each inP As IndicateurProductionComparaison In Me.dgIndicateur.ItemsSource
                If Not inP.EstActive = False Then elem2upd.Add(inP)
            Next

            ' This removes the Code_race 0 rows of the production, the ones shown in the grid,
            ' before the ticked rows are inserted.
            db.IndicateurProductionComparaison.DeleteAllOnSubmit(db.IndicateurProductionComparaison.Where(Function(inPr) inPr.Code_production = Me.ProductionEnCours.Code_production And inPr.Code_race = 0))
            db.SubmitChanges()

            For Each newTri In elem2upd
                newTri.Statut = Declarations.StatutDB.CreateOnClient
                db.IndicateurProductionComparaison.InsertOnSubmit(newTri)
            Next
            db.SubmitChanges()

            For i As Integer = 0 To Me.ProdValeursEnCours.Count - 1
                Me.ProdValeursSource(i).CopyFrom(Me.ProdValeursEnCours(i))
            Next
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            '' ''REJET....
            GestionBase.DiscardInsertsAndDeletes()
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Saves whichever tab is selected, since only that tab's grid is filled in modification mode;
    ''' a rethrown save error becomes False and leaves the save button as it was.
    ''' </summary>
    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Try
            If Me.tabProduction.IsSelected Then SauvegarderProductions() Else SauvegarderIndicateurs()
        Catch ex As Exception
            Return False
        End Try
        Me.ucBandeauButtons.CacherBtnEnregistrer()
        ' Returns False when the save failed; the save methods log their errors themselves.
        Return True
    End Function


    ''' <summary>
    ''' Returns True as soon as one row differs from its snapshot at the same index, and an empty
    ''' list means nothing was loaded, so it returns False. Ticking and then unticking the same row
    ''' leaves every pair equal again, so the save button hides.
    ''' </summary>
    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not Me.ProdValeursEnCours.Count = 0 Then
            For i As Integer = 0 To Me.ProdValeursEnCours.Count - 1
                If Not Me.ProdValeursEnCours(i).EstEgal(Me.ProdValeursSource(i)) Then
                    Return True
                End If
            Next

        End If
        Return False
    End Function


#End Region


#Region "events"

    ''' <summary>
    ''' Re-evaluates pending changes on each tick, so the save button appears only when something
    ''' differs from the loaded state.
    ''' </summary>
    Private Sub ChkProductionClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Me.ModificationApportee Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub ChkIndicateurClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Me.ModificationApportee Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Returns to consultation only after a successful save, which re-enables both tabs and hides
    ''' the grids; a failed save keeps the user in modification mode.
    ''' </summary>
    Private Sub BtnEnregistrerClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not Me.EnregistrerModifications() Then Return
        Me.EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE
        Me.AfficherEcran(Me.EcranEnCours)
    End Sub

    ''' <summary>
    ''' Demande de fermeture de la vue
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <returns>true si la fermeture doit etre realisee</returns>
    ''' <remarks></remarks>
    Private Function BtnFermerClick(sender As Object, e As System.Windows.RoutedEventArgs) As Boolean Handles ucBandeauButtons.BtnFermerClick
        ' In consultation, the Fermer button navigates to the blank page while any other sender
        ' simply allows closing. In modification with pending ticks, Yes saves (False if saving
        ' fails), Cancel stays, and No drops the changes; each path that continues returns to
        ' consultation.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Select Case Me.EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_FICHE
                If sender.Equals(Me.ucBandeauButtons.btnFermer) Then
                    Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
                Else
                    Return True 'on ferme l'application
                End If
            Case Declarations.EtatEcran.MODIFICATION 'de modif
                If Me.ModificationApportee Then
                    Dim rep As Integer = System.Windows.MessageBox.Show(TraitementChaines.Traduire("Voulez-vous enregistrer les modifications apportées  ?"),
                                                                        Declarations.NOM_APPLI_AFFICHAGE, System.Windows.MessageBoxButton.YesNoCancel)
                    Select Case rep
                        Case Windows.MessageBoxResult.Yes
                            If Not Me.EnregistrerModifications() Then
                                Return False
                            End If
                        Case Windows.MessageBoxResult.Cancel
                            Return False
                        Case Else
                            ' Unsaved ticks live only in ProdValeursEnCours, so answering No
                            ' leaves the database untouched.
                            Me.DataContext = Nothing
                    End Select
                End If
                Me.EcranEnCours = Declarations.EtatEcran.CONSULTATION_FICHE
                Me.AfficherEcran(Me.EcranEnCours)
                Return True
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Acts only when a production is chosen; its copy in ProductionEnCours filters the rows, and
    ''' AfficherEcran then shows the grid of the selected tab and locks the other tab.
    ''' </summary>
    Private Sub BtnOkProductionClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOKProduction.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(Me.cboProduction.SelectedItem) Then
            Me.ProductionSource = Me.cboProduction.SelectedItem
            Me.ProductionEnCours.CopyFrom(Me.ProductionSource)
            Me.EcranEnCours = Declarations.EtatEcran.MODIFICATION
            Me.ChargerListeIndicateur()
            Me.AfficherEcran(Me.EcranEnCours)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as BtnOkProductionClick for an indicator, filling the production grid.
    ''' </summary>
    Private Sub BtnOkIndicateurClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOKIndicateur.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not IsNothing(Me.cboIndicateur.SelectedItem) Then
            Me.IndicateurSource = Me.cboIndicateur.SelectedItem
            Me.IndicateurEnCours.CopyFrom(Me.IndicateurSource)
            Me.EcranEnCours = Declarations.EtatEcran.MODIFICATION
            Me.ChargerListeProduction()
            Me.AfficherEcran(Me.EcranEnCours)
        End If
    End Sub

#End Region


#Region "gestion visuelle"

    ''' <summary>
    ''' Consultation resets the whole layout: both grids hidden and both choosers and tabs enabled.
    ''' Modification only disables the other tab and its chooser and shows the selected tab's grid,
    ''' relying on consultation having reset everything before.
    ''' </summary>
    Private Sub AfficherEcran(newEcran As Declarations.EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.EcranEnCours = newEcran

        Select Case Me.EcranEnCours
            Case Declarations.EtatEcran.CONSULTATION_FICHE 'de consult

                Me.ucBandeauButtons.CacherBtnEnregistrer()
                Me.ucBandeauButtons.btnFermer.Visibility = Windows.Visibility.Visible

                Me.dgIndicateur.Visibility = Windows.Visibility.Collapsed
                Me.dgProduction.Visibility = Windows.Visibility.Collapsed

                Me.grdChoixIndicateur.IsEnabled = True
                Me.grdChoixProduction.IsEnabled = True
                Me.tabIndicateurs.IsEnabled = True
                Me.tabProduction.IsEnabled = True


            Case Declarations.EtatEcran.MODIFICATION 'de modif
                If Me.tabProduction.IsSelected Then
                    Me.grdChoixIndicateur.IsEnabled = False
                    Me.tabIndicateurs.IsEnabled = False

                    Me.dgProduction.Visibility = Windows.Visibility.Visible
                Else
                    Me.grdChoixProduction.IsEnabled = False
                    Me.tabProduction.IsEnabled = False

                    Me.dgIndicateur.Visibility = Windows.Visibility.Visible
                End If
        End Select


    End Sub

#End Region


#Region "gestion fermeture"
    ''' <summary>
    ''' traite la demande de fermeture de la fenetre
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub NavigationServiceNavigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles navigation.Navigating
        ' Applies the same close rules when the page is navigated away from, and a False result
        ' cancels the navigation. Because the sender is Me, consultation mode never triggers the
        ' navigation to the blank page again from here.
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Not Me.BtnFermerClick(Me, New Windows.RoutedEventArgs()) Then
            e.Cancel = True
        Else
            Me.navigation = Nothing 'on arrete de gerer la fermeture..... assez moche...
        End If
    End Sub

    ''' <summary>
    ''' A page's NavigationService is only available once it is hosted, so the WithEvents field is
    ''' assigned here, which hooks NavigationServiceNavigating.
    ''' </summary>
    Private Sub ParamAtelierLoaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Me.navigation = Me.NavigationService
    End Sub

    ''' <summary>
    ''' Sets EstActive on every row of the production grid to the header box's state, then rebuilds
    ''' ProdValeursEnCours as fresh copies in the same order so it stays aligned with
    ''' ProdValeursSource, and rebinds the grid. Nothing happens when the grid has no rows loaded.
    ''' </summary>
    Private Sub ClickCheckedAllProduction(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim tab As List(Of IndicateurProductionComparaison) = Me.dgProduction.ItemsSource
        ' IsChecked is read late-bound from the sender, so the sender must expose that property,
        ' as a CheckBox does.
        Dim IsChecked As Boolean = sender.IsChecked

        If IsNothing(tab) Then Return

        For Each tri As IndicateurProductionComparaison In tab
            tri.EstActive = IsChecked
        Next

        Me.ProdValeursEnCours = Nothing
        Me.ProdValeursEnCours = New List(Of IndicateurProductionComparaison)
        For i As Integer = 0 To tab.Count - 1
            Dim nouvelle As New IndicateurProductionComparaison
            nouvelle.CopyFrom(tab(i))
            Me.ProdValeursEnCours.Add(nouvelle)
        Next

        Me.dgProduction.ItemsSource = Nothing
        Me.dgProduction.ItemsSource = Me.ProdValeursEnCours

        If Me.ModificationApportee Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If

    End Sub


    ''' <summary>
    ''' Same as ClickCheckedAllProduction, applied to the indicator grid.
    ''' </summary>
    Private Sub ClickCheckedAllIndicateur(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        Dim tab As List(Of IndicateurProductionComparaison) = Me.dgIndicateur.ItemsSource
        Dim IsChecked As Boolean = sender.IsChecked


        If IsNothing(tab) Then Return

        For Each tri As IndicateurProductionComparaison In tab
            tri.EstActive = IsChecked
        Next

        Me.ProdValeursEnCours = Nothing
        Me.ProdValeursEnCours = New List(Of IndicateurProductionComparaison)
        For i As Integer = 0 To tab.Count - 1
            Dim nouvelle As New IndicateurProductionComparaison
            nouvelle.CopyFrom(tab(i))
            Me.ProdValeursEnCours.Add(nouvelle)
        Next

        Me.dgIndicateur.ItemsSource = Nothing
        Me.dgIndicateur.ItemsSource = Me.ProdValeursEnCours

        If Me.ModificationApportee Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' A move of the current cell is used as the moment to re-check pending changes after edits
    ''' made inside the grid.
    ''' </summary>
    Private Sub DgIndicateurCurrentCellChanged(sender As Object, e As System.EventArgs) Handles dgIndicateur.CurrentCellChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Me.ModificationApportee Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    ''' <summary>
    ''' Same re-check for the production grid.
    ''' </summary>
    Private Sub DgProductionCurrentCellChanged(sender As Object, e As System.EventArgs) Handles dgProduction.CurrentCellChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If Me.ModificationApportee Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

#End Region

End Class
