' Lets the user pick saved calculations and delete them, using two data grids: dgCalcul holds the
' available calculations loaded from CalculRepository, and dgCalculChoisi holds those queued for
' deletion. The arrow buttons and row double-clicks move selected items between the two backing
' List(Of Calcul) objects. The mouse and selection handlers clear the other grid's selection
' whenever one grid is used. The delete button in the bandeau asks for confirmation, checks each
' queued calculation with CalculViewModel, deletes those allowed and leaves the rest queued. The
' details and lock overlay grids disable the main grid while shown, and it is re-enabled when
' their control raises Fermer.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class SuppressionCalcul

    ''' <summary>
    ''' InitializeComponent must run first because every following step uses named controls. The
    ''' list is loaded before the calculation grid is shown, and the information overlay starts
    ''' collapsed.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()

        GestionApplication.TraduireForm(Me)

        Me.ucBandeauButtons.InitFermer()
        Me.ucBandeauButtons.AfficherBtnInfo()

        Me.ChargerListeCalculs()

        Me.grdInformation.Visibility = Windows.Visibility.Collapsed
        Me.grdCalcul.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Fills the upper grid. BtnDownClick and BtnUpClick cast its ItemsSource back to List(Of
    ''' Calcul), so the repository result is relied on to be that type. On an exception the error is
    ''' only logged and the grid gets no source, so nothing can be selected and the move buttons do
    ''' nothing.
    ''' </summary>
    Private Sub ChargerListeCalculs()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Me.dgCalcul.ItemsSource = CalculRepository.GetListeCalcul(False)
        Catch ex As Exception
            Logger.ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Sub BtnDownClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDown.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not IsNothing(Me.dgCalcul.SelectedItem) Then

            ' The queue grid has no source until the first move, so a new list is created in that
            ' case.
            Dim ListeCalculChoisi As List(Of Calcul) = DirectCast(Me.dgCalculChoisi.ItemsSource, List(Of Calcul))
            If IsNothing(ListeCalculChoisi) Then
                ListeCalculChoisi = New List(Of Calcul)
            End If

            ' Ajout des Calculs dans la liste
            ListeCalculChoisi.AddRange(Me.dgCalcul.SelectedItems.Cast(Of Object).Cast(Of Calcul))

            ' A plain List(Of T) raises no change notifications, and assigning the same instance
            ' again would not refresh the grid, so the source is cleared first to force a rebind.
            Me.dgCalculChoisi.ItemsSource = Nothing
            Me.dgCalculChoisi.ItemsSource = ListeCalculChoisi

            ' Suppression des calculs selectionné de la source
            Dim listeCalcul As List(Of Calcul) = DirectCast(Me.dgCalcul.ItemsSource, List(Of Calcul))
            ' Items are removed from the backing list only, and the grid is rebound afterwards, so
            ' SelectedItems does not change while it is iterated. Example: with A, B and C listed
            ' and B and C selected, A stays above and B and C are appended below.
            For Each calcul In Me.dgCalcul.SelectedItems
                listeCalcul.Remove(calcul)
            Next

            Me.dgCalcul.ItemsSource = Nothing
            Me.dgCalcul.ItemsSource = listeCalcul
            Me.dgCalcul.SelectedItem = Nothing

            ' The delete button is shown only while something is queued; BtnUpClick and
            ' BtnSupprimerClick apply the same rule.
            If dgCalculChoisi.Items.Count > 0 Then
                Me.ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Visible
            Else
                Me.ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of BtnDownClick: selected queued items go back to the available list, which is then
    ''' re-sorted by Nom, so a returned item takes its alphabetical place rather than the end.
    ''' </summary>
    Private Sub BtnUpClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnUp.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not IsNothing(Me.dgCalculChoisi.SelectedItem) Then

            ' Liste des codes de calculs choisis
            Dim LSTCodeCalculChoisi As List(Of Integer) = (From item In Me.dgCalculChoisi.SelectedItems
                                                           Select DirectCast(item, Calcul).Code_calcul).ToList

            ' Suppression des calculs choisis de la source
            Dim ListeCalculChoisi As List(Of Calcul) = DirectCast(Me.dgCalculChoisi.ItemsSource, List(Of Calcul))

            ' Ajout des Calculs dans la liste
            Dim ListeCalcul As List(Of Calcul) = DirectCast(Me.dgCalcul.ItemsSource, List(Of Calcul))
            ListeCalcul.AddRange(Me.dgCalculChoisi.SelectedItems.Cast(Of Object).Cast(Of Calcul))

            ' tri des items
            Me.dgCalcul.ItemsSource = Nothing
            ' ToList yields a new List(Of Calcul), which keeps the cast in BtnDownClick valid and,
            ' being a new instance, refreshes the grid.
            Me.dgCalcul.ItemsSource = (From emp In ListeCalcul Order By emp.Nom).ToList()

            ' Suppression Origine
            For Each calcul In Me.dgCalculChoisi.SelectedItems
                ' dgCalculChoisi is rebound only after this loop, so its SelectedItems stays
                ' stable during the removals.
                ListeCalculChoisi.Remove(calcul)
            Next

            Me.dgCalculChoisi.ItemsSource = Nothing
            Me.dgCalculChoisi.ItemsSource = ListeCalculChoisi
            Me.dgCalculChoisi.SelectedItem = Nothing

            If dgCalculChoisi.Items.Count > 0 Then
                Me.ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Visible
            Else
                Me.ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

    Private Sub DgCalculChoisiMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgCalculChoisi.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        'Avoid dbl-click in header or empty space
        Dim dep As DependencyObject = VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))

        ' Only a click whose visual parent is a ContentPresenter, as with cell content, counts as
        ' a row. The button handler gets a fresh RoutedEventArgs because it does not read its
        ' arguments.
        If TypeOf dep Is ContentPresenter Then
            BtnUpClick(sender, New RoutedEventArgs)
        End If
    End Sub

    Private Sub DgCalculMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgCalcul.MouseDoubleClick
        Dim dep As DependencyObject = VisualTreeHelper.GetParent(DirectCast(e.OriginalSource, DependencyObject))

        ' Same test as the queue's double-click, moving the clicked row down into the queue.
        If TypeOf dep Is ContentPresenter Then
            BtnDownClick(sender, New RoutedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' If both grids have a selection, the available grid's item wins because it is checked last.
    ''' The details overlay stays shown and the main grid disabled until UCInformationCalculFermer
    ''' reverses both.
    ''' </summary>
    Private Sub BtnInformationCalculClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnInformationClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Dim calcul As Calcul = Nothing

        If Not IsNothing(Me.dgCalculChoisi.SelectedItem) Then
            calcul = DirectCast(Me.dgCalculChoisi.SelectedItem, Calcul)
        End If

        If Not IsNothing(Me.dgCalcul.SelectedItem) Then
            calcul = DirectCast(Me.dgCalcul.SelectedItem, Calcul)
        End If

        If IsNothing(calcul) Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Choisissez d'abord un calcul !"), MsgBoxStyle.OkOnly)
        Else
            Me.grdInformation.Visibility = Windows.Visibility.Visible
            Me.grdCalcul.IsEnabled = False

            Me.ucInformationCalcul.Init(calcul)
        End If
    End Sub

    Private Sub UCInformationCalculFermer(sender As Object, e As EventArgs) Handles ucInformationCalcul.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.grdInformation.Visibility = Windows.Visibility.Collapsed
        Me.grdCalcul.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Closes the lock overlay opened from BtnSupprimerClick and re-enables the main grid.
    ''' </summary>
    Private Sub UCVerrousFermer(sender As Object, e As EventArgs) Handles ucVerrous.Fermer
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.grdVerrous.Visibility = Windows.Visibility.Collapsed
        Me.grdCalcul.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Works on the whole queue, not on the rows selected inside it.
    ''' </summary>
    Public Sub BtnSupprimerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnSupprimerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If IsNothing(dgCalculChoisi.ItemsSource) Then
            FunctionsApplication.MsgBox(TraitementChaines.Traduire("Choisissez d'abord un calcul !"), MsgBoxStyle.OkOnly)
            Exit Sub
        End If

        Dim listCalculs As List(Of Calcul) = DirectCast(dgCalculChoisi.ItemsSource, List(Of Calcul))

        Dim msg As String
        Dim rep As Int32

        'confirmation sup
        Dim calculSup As Boolean = False
        ' A count of one gets the singular wording; any other count, including an empty queue,
        ' gets the plural.
        If listCalculs.Count = 1 Then
            msg = TraitementChaines.Traduire("Etes-vous sûr de vouloir supprimer ce calcul ?")
        Else
            msg = TraitementChaines.Traduire("Etes-vous sûr de vouloir supprimer ces calculs ?")
        End If
        ' The dialog result is compared as an integer with MsgBoxResult.Ok; cancelling leaves both
        ' grids unchanged.
        rep = CInt(FunctionsApplication.MsgBox(msg, MsgBoxStyle.OkCancel))
        If rep = MsgBoxResult.Ok Then

            Dim listCalculsNonSupprimés As New List(Of Calcul)

            ' Inside the loop the cursor is set to the arrow around every message box and back to
            ' wait afterwards, so prompts never show the busy pointer.
            Mouse.OverrideCursor = Cursors.Wait
            For Each calcul As Calcul In listCalculs

                ' The check uses the calculation's own user and region codes, while the deletion
                ' passes the base technician and region constants from Declarations. calculSup
                ' becomes True once any deletion succeeds.
                If CalculViewModel.CalculSupprimable(calcul.Code_calcul, calcul.Code_user, calcul.Code_region_user) Then
                    'suppresssion technicien de base
                    If Not CalculViewModel.SupprimerCalcul(calcul.Code_calcul, Declarations.CODE_TECHNICIEN_BASE, Declarations.CODE_REGION_BASE) Then
                        Mouse.OverrideCursor = Cursors.Arrow
                        FunctionsApplication.MsgBox("Impossible de supprimer ce calcul : " & calcul.Nom)
                        listCalculsNonSupprimés.Add(calcul)
                        Mouse.OverrideCursor = Cursors.Wait
                    Else
                        calculSup = True
                    End If
                Else
                    Mouse.OverrideCursor = Cursors.Arrow
                    Dim msgUtil As String
                    ' The message depends on the current application's Icownic flag, which selects
                    ' which kind of document is named as still using the calculation.
                    If Declarations.GestionInterfaces.ApplicationJalveLio().Icownic Then
                        msgUtil = TraitementChaines.Traduire("Impossible de supprimer ce calcul, il est utilisé dans un programme alimentaire ou une épuisette !")
                    Else
                        msgUtil = TraitementChaines.Traduire("Impossible de supprimer ce calcul, il est utilisé dans un Nutri Road Book ou une épuisette !")
                    End If
                    FunctionsApplication.MsgBox(calcul.Nom & " : " & msgUtil)
                    If FunctionsApplication.MsgBox(TraitementChaines.Traduire("Voulez-vous savoir où est utilisé ce calcul ?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        ' The lock overlay is shown, but the loop still goes on with the remaining
                        ' calculations.
                        Me.grdVerrous.Visibility = Windows.Visibility.Visible
                        Me.grdCalcul.IsEnabled = False
                    End If
                    ' Calculations refused by CalculSupprimable or whose deletion failed are kept in
                    ' the deletion list after the loop.
                    listCalculsNonSupprimés.Add(calcul)
                    Mouse.OverrideCursor = Cursors.Wait
                End If

            Next

            'MAJ Liste

            Me.dgCalculChoisi.ItemsSource = listCalculsNonSupprimés

            ' The queue was just replaced by a new list holding the calculations that were not
            ' deleted, so no reset to Nothing is needed. Deleted calculations disappear from both
            ' grids because they had already left the available list.
            If dgCalculChoisi.Items.Count > 0 Then
                Me.ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Visible
            Else
                Me.ucBandeauButtons.btnSupprimer.Visibility = Windows.Visibility.Collapsed
            End If

            Mouse.OverrideCursor = Cursors.Arrow

            ' The success message appears when at least one deletion went through, even if others
            ' failed.
            If calculSup Then
                FunctionsApplication.MsgBox(TraitementChaines.Traduire("Suppression effectuée !"))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Clicking in one grid clears the other grid's selection, so the arrow and information buttons
    ''' act on one side only. The SelectionChanged handlers below do the same for any selection
    ''' change.
    ''' </summary>
    Private Sub DgCalculMouseDown(sender As Object, e As MouseButtonEventArgs) Handles dgCalcul.MouseDown
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.dgCalculChoisi.SelectedItem = Nothing
    End Sub

    Private Sub DgCalculChoisiMouseDown(sender As Object, e As MouseButtonEventArgs) Handles dgCalculChoisi.MouseDown
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.dgCalcul.SelectedItem = Nothing
    End Sub

    Private Sub DgCalculSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgCalcul.SelectionChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        If Not IsNothing(Me.dgCalcul.SelectedItem) Then
            Me.dgCalculChoisi.SelectedItem = Nothing
        End If
    End Sub

    Private Sub DgCalculChoisiSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgCalculChoisi.SelectionChanged
        If Not IsNothing(Me.dgCalculChoisi.SelectedItem) Then
            Me.dgCalcul.SelectedItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Leaves the page by navigating to the empty page supplied by the application's interface
    ''' manager.
    ''' </summary>
    Private Sub BtnFermerClick(sender As Object, e As RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        Me.NavigationService.Navigate(Declarations.GestionInterfaces.ApplicationJalveLio.RenvoiePageVide)
    End Sub

End Class
