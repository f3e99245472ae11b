' Lets the user pick a production, a mineral calculation option and a phase, then edit each
' nutrient's mineral requirement equation in a grid and save the set. Pressing OK locks the
' selection and makes ChargerListeValeurs fill two parallel lists: EquationSource keeps the loaded
' rows and EquationEnCours holds copies bound to the grid. ModificationApportee compares the two
' lists index by index, and every cell change reruns it to show or hide the save button. Saving
' replaces all stored rows for the chosen keys and then copies the edited values back into the
' source list. Closing with pending changes asks whether to save first.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports LansaTro.Declarations
Imports LansaTro.TraitementChaines

Partial Public Class Param_equation_besoin
    Inherits Page

#Region "Déclaration des attributs"

    ''' <summary>
    ''' Screen state recorded by AfficherEcran, which also refreshes the action buttons; only the
    ''' constructor sets it here.
    ''' </summary>
    Private EcranEnCours As EtatEcran
    Private ProductionEnCours As Production
    Private OptionCalculEnCours As OptionCalculMineral
    Private PhaseEnCours As Phase
    ''' <summary>
    ''' Editable copies bound to dgValeurs, one per nutrient at the same index as EquationSource;
    ''' saved rows are taken from these.
    ''' </summary>
    Private EquationEnCours As List(Of EquationBesoinMineral)
    ''' <summary>
    ''' Loaded or last saved state of each nutrient's equation, kept in the same order as
    ''' EquationEnCours so index-wise comparison and copy-back line up.
    ''' </summary>
    Private EquationSource As List(Of EquationBesoinMineral)

#End Region

#Region "Construceur"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        TraduireForm(Me)

        EquationEnCours = New List(Of EquationBesoinMineral)
        EquationSource = New List(Of EquationBesoinMineral)

        ucBandeauButtons.InitFermer()
        Me.AfficherEcran(EtatEcran.CONSULTATION_LISTE)

        Me.ChargerListeProduction()
        Me.ChargerListeOptionCalculMinerale()
        ' Only the selection grid starts visible; the selection handlers later reveal the OK
        ' button and the phase grid, and ChargerListeValeurs reveals the criteria grid.
        Me.grdChoix.Visibility = Windows.Visibility.Visible
        Me.grdCriteres.Visibility = Windows.Visibility.Collapsed
        Me.btnOK.Visibility = Windows.Visibility.Collapsed
        Me.grdPhase.Visibility = Windows.Visibility.Collapsed
    End Sub

#End Region

#Region "Gestion de la liste des Elements"
    Public Sub ChargerListeProduction()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim liste As List(Of Production) = ProductionViewModel.GetListeElements()
            Me.cboProduction.ItemsSource = liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Sub ChargerListeOptionCalculMinerale()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Options are offered sorted by name.
            Dim liste As List(Of OptionCalculMineral) = (From opCal In db.OptionCalculMineral Select opCal Order By opCal.Nom).ToList
            Me.cboOptionCalcul.ItemsSource = liste
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Public Sub ChargerListeValeurs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        EquationEnCours.Clear()
        EquationSource.Clear()
        ' Rows of every calculation option for this production and phase are read only to learn
        ' which nutrients have an equation at all; if no option has one, the grid comes out empty.
        Dim listOEQBes As List(Of EquationBesoinMineral) = (From eqBes In db.EquationBesoinMineral Where eqBes.Code_production = ProductionEnCours.Code_production And eqBes.Code_phase = PhaseEnCours.Code_phase Select eqBes).ToList
        Dim nouvoelle As EquationBesoinMineral
        For Each equa As EquationBesoinMineral In listOEQBes
            Dim itm As Integer = equa.Code_nutriment
            ' A nutrient can appear once per option, so this check keeps a single entry per
            ' nutrient; stored rows for nutrients 5, 5 and 7 give two entries.
            If Me.EquationSource.Exists(Function(x) x.Code_nutriment = itm) Then Continue For
            Dim listEquat As List(Of EquationBesoinMineral) = (From equat In db.EquationBesoinMineral Where equat.Code_production = ProductionEnCours.Code_production And equat.Code_option_calcul_mineral = OptionCalculEnCours.Code_option_calcul_mineral And equat.Code_nutriment = itm And equat.Code_phase = PhaseEnCours.Code_phase Select equat).ToList
            ' If the chosen option has no row for the nutrient, a blank equation carrying the
            ' production, option, phase and nutrient keys is built so the user can type one;
            ' otherwise the first stored row is used.
            If listEquat.count = 0 Then
                nouvoelle = New EquationBesoinMineral
                nouvoelle.Code_nutriment = itm
                nouvoelle.NutrimentX = NutrimentRepository.GetElementByCode(itm)
                nouvoelle.Code_production = Me.ProductionEnCours.Code_production
                nouvoelle.Code_option_calcul_mineral = Me.OptionCalculEnCours.Code_option_calcul_mineral
                nouvoelle.Code_phase = Me.PhaseEnCours.Code_phase
            Else
                nouvoelle = listEquat(0)
            End If
            Me.EquationSource.Add(nouvoelle)
        Next equa

        Dim i As Integer
        ' The grid edits copies, so the source objects stay unchanged until a save and
        ' ModificationApportee can detect differences.
        For i = 0 To Me.EquationSource.Count - 1
            Dim neTest As New EquationBesoinMineral
            neTest.CopyFrom(Me.EquationSource(i))
            Me.EquationEnCours.Add(neTest)
        Next i
        ' Clearing ItemsSource first forces the grid to rebind even though the same list instance
        ' is assigned again.
        Me.dgValeurs.ItemsSource = Nothing
        Me.dgValeurs.ItemsSource = Me.EquationEnCours
        Me.grdCriteres.Visibility = Windows.Visibility.Visible
    End Sub

    Private Function EnregistrerModifications() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The save button is hidden only after a successful save; on failure it stays visible.
        If Not SauvegarderValeurs() Then Return False
        Me.ucBandeauButtons.CacherBtnEnregistrer()
        Return True
    End Function

    Private Function SauvegarderValeurs() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim EQBesEnCours As List(Of EquationBesoinMineral) = New List(Of EquationBesoinMineral)
            Dim [lib] As EquationBesoinMineral
            For Each [lib] In Me.dgValeurs.ItemsSource
                ' VB string comparison treats Nothing as "", so both blank and Nothing equations
                ' are skipped and, after the delete-all, those nutrients have no stored row.
                If [lib].Equation <> "" Then
                    EQBesEnCours.Add([lib])
                End If
            Next
            ' Every stored equation for this production, option and phase is deleted and submitted
            ' before the inserts, inside one transaction. The kept rows reuse the same keys, so the
            ' deletes must reach the database first; a failed insert rolls them back.
            Dim connexionOuverteIci As Boolean = DebuterTransaction()
            Try
                db.EquationBesoinMineral.DeleteAllOnSubmit(From eq In db.EquationBesoinMineral Where eq.Code_production = ProductionEnCours.Code_production And eq.Code_option_calcul_mineral = OptionCalculEnCours.Code_option_calcul_mineral And eq.Code_phase = PhaseEnCours.Code_phase)
                db.SubmitChanges()
                For Each EQbES As EquationBesoinMineral In EQBesEnCours
                    ' Every inserted row is given Statut 1.
                    EQbES.Statut = 1
                    db.EquationBesoinMineral.InsertOnSubmit(EQbES)
                Next EQbES
                db.SubmitChanges()
                db.Transaction.Commit()
            Finally
                ' FinirTransaction runs whether or not the commit was reached; an exception still
                ' propagates to the outer Catch afterwards.
                FinirTransaction(connexionOuverteIci)
            End Try
            Dim i As Integer
            ' Copy-back by index relies on both lists having the length and order
            ' ChargerListeValeurs gave them, so the source state matches what was just saved.
            For i = 0 To Me.EquationEnCours.Count - 1
                Me.EquationSource(i).CopyFrom(Me.EquationEnCours(i))
            Next i
            Return True
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
            ' Pending inserts and deletes are dropped from the context so a later submit does not
            ' replay them; returning False tells callers to keep the page open.
            DiscardInsertsAndDeletes()
            Return False
        End Try
    End Function

    Private Function ModificationApportee() As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim i As Integer
        For i = 0 To Me.EquationEnCours.Count - 1
            ' Returns at the first differing pair; empty lists yield False, so nothing counts as
            ' modified.
            If Not Me.EquationEnCours(i).EstEgal(Me.EquationSource(i)) Then Return True
        Next i
        Return False
    End Function
#End Region

#Region "Appel des Boutons"
    Private Sub BtnEnregistrerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnEnregistrerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' The result is not used here because EnregistrerModifications already handles the save
        ' button.
        Me.EnregistrerModifications()

    End Sub

    Private Sub BtnFermerClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' A collapsed criteria grid means no set is loaded, so closing leaves the page directly.
        If Me.grdCriteres.Visibility = Windows.Visibility.Collapsed Then
            Me.NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
            Exit Sub
        Else
            If Me.ModificationApportee Then
                Dim answer As MsgBoxResult = MsgBox(Traduire("Voulez-vous enregistrer les modifications apportées  ?", False, False, ""), MsgBoxStyle.YesNoCancel, Nothing)
                ' Yes saves and stays on the page if the save fails; No falls through and discards
                ' the edits; Cancel keeps editing.
                Select Case answer
                    Case MsgBoxResult.Yes
                        If Not EnregistrerModifications() Then
                            Exit Sub
                        End If
                    Case MsgBoxResult.Cancel
                        Exit Sub
                End Select
            End If

            ' Returns to selection mode: grid unbound, lists emptied and combos enabled again, so
            ' a new triple can be loaded.
            Me.ucBandeauButtons.CacherBtnEnregistrer()
            Me.dgValeurs.ItemsSource = Nothing
            Me.grdCriteres.Visibility = Windows.Visibility.Collapsed
            Me.grdChoix.IsEnabled = True

            Me.EquationEnCours.Clear()
            Me.EquationSource.Clear()

        End If

    End Sub

#End Region

#Region "Autres evènements"

    Private Sub AfficherEcran(ByVal newEcran As EtatEcran)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.EcranEnCours = newEcran
        Me.ucBandeauButtons.MiseAJourAffichageBoutonAction()
    End Sub

#End Region

#Region "Condition/Filtres"

    Private Sub CboChoixSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOptionCalcul.SelectionChanged, cboProduction.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Phases are reloaded on a change of either combo, including the calculation option.
        Me.ChargerListePhases()

        ' OK appears only once both production and option are chosen; the phase is optional.
        If Not IsNothing(Me.cboProduction.SelectedItem) And Not IsNothing(Me.cboOptionCalcul.SelectedItem) Then
            Me.btnOK.Visibility = Windows.Visibility.Visible
        Else
            Me.btnOK.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub ChargerListePhases()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not IsNothing(Me.cboProduction.SelectedItem) Then
            ' SelectedItem is read late-bound; its Code_production is taken as a string and
            ' converted with CInt.
            Dim codeProd As String = Me.cboProduction.SelectedItem.Code_production
            Dim listeGrpSect As List(Of Phase) = PhaseViewModel.GetListeElementsByProduction(CInt(codeProd), True)
            Me.cboPhase.ItemsSource = listeGrpSect
            ' With no phases the phase grid is hidden and cboPhase holds an empty list, so
            ' BtnOkClick falls back to phase code 0.
            If listeGrpSect.Count = 0 Then
                Me.grdPhase.Visibility = Windows.Visibility.Collapsed
            Else
                Me.grdPhase.Visibility = Windows.Visibility.Visible
                Me.cboPhase.SelectedIndex = 0
            End If
        End If
    End Sub

#End Region

#Region "Evènements Grille Lignes Aliment"

    Private Sub BtnOkClick(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Locking the selection keeps the keys used by the save equal to those of the loaded data
        ' until BtnFermerClick re-enables it.
        Me.grdChoix.IsEnabled = False

        Me.ProductionEnCours = Me.cboProduction.SelectedItem
        Me.OptionCalculEnCours = Me.cboOptionCalcul.SelectedItem
        If Not IsNothing(Me.cboPhase.SelectedItem) Then
            Me.PhaseEnCours = Me.cboPhase.SelectedItem
        Else
            Me.PhaseEnCours = PhaseViewModel.GetElementByCode(0)
        End If
        Me.ChargerListeValeurs()
    End Sub

    Private Sub DgValeursCurrentCellChanged(sender As Object, e As EventArgs) Handles dgValeurs.CurrentCellChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' CommitEdit pushes a pending cell value into the bound copy before the comparison,
        ' otherwise the last edit would be missed.
        Me.dgValeurs.CommitEdit()
        If Me.ModificationApportee() Then
            Me.ucBandeauButtons.AfficherBtnEnregistrer()
        Else
            Me.ucBandeauButtons.CacherBtnEnregistrer()
        End If
    End Sub

    Private Sub DgValeursMouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dgValeurs.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim [lib] As EquationBesoinMineral = Me.dgValeurs.SelectedItem
        ' A double-click outside any row selects nothing and does nothing.
        If IsNothing(Me.dgValeurs.SelectedItem) Then
            Exit Sub
        Else
            Dim equation As String = [lib].Equation
            Dim nutri As Nutriment = [lib].NutrimentX
            Dim option_calcul_mineral As Integer = [lib].Code_option_calcul_mineral

            Dim ucEquationValid As New EquationValidation
            ' The validation control receives this page along with the row's equation, nutrient
            ' and option and the current production and phase.
            ucEquationValid.Init(Me, equation, 2, ProductionEnCours, nutri, -1, option_calcul_mineral, "", PhaseEnCours)

            Dim w As New WindowVide()
            w.Owner = MyMainWindow
            w.Content = ucEquationValid
            ' ShowDialog blocks until the window owned by the main window is closed.
            w.ShowDialog()
        End If

    End Sub

#End Region
End Class
