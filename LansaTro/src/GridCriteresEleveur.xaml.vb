' Code-behind for a criteria DataGrid (dgCriteres) that sends its edits to a
' GridCriteresEleveurViewModel taken from the DataContext. The key handlers put template-column
' cells into edit mode and move focus to the first TextBox inside, emptied. A mouse-up on a
' checkbox-style row switches its value between 0 and 1. BeginningEdit hands criterion codes 4 and
' 5 to the host through events and blocks disabled rows. CellEditEnding recalculates and commits
' through the view model. The DataContext must hold the view model before any edit or click
' handler runs, because those handlers use _viewModel directly.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports LansaTro.Declarations

''' <summary>
''' Interaction logic for GridCriteresEleveur.xaml
''' </summary>
Partial Public Class GridCriteresEleveur
    Inherits UserControl
#Region " Déclarations "
    ''' <summary>
    ''' Assigned only when the DataContext changes. It stays Nothing until a DataContext is set.
    ''' </summary>
    Private WithEvents _viewModel As GridCriteresEleveurViewModel = Nothing
    ''' <summary>
    ''' Raised instead of an inline edit when the value cell of criterion code 4 is about to be
    ''' edited.
    ''' </summary>
    Public Event SaisieEnvironnementCalled()
    ''' <summary>
    ''' Raised instead of an inline edit when the value cell of criterion code 5 is about to be
    ''' edited.
    ''' </summary>
    Public Event SaisiePotentielCalled()
#End Region

#Region " New "
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Runs after InitializeComponent, once the XAML elements have been created.
        GestionApplication.TraduireForm(Me)
    End Sub
#End Region


#Region " Evt "
    Private Sub ChoixCriteresEleveurDataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' DirectCast lets Nothing through but throws if the DataContext is any other type.
        _viewModel = DirectCast(Me.DataContext, GridCriteresEleveurViewModel)
    End Sub

    ''' <summary>
    ''' A key typed on a focused template-column cell opens it for editing, so typing starts an
    ''' edit without F2 or a double click. Navigation keys, F2 and Ctrl combinations do not.
    ''' </summary>
    Private Sub MyDataGridKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles dgCriteres.KeyDown
        If EstToucheSansSaisie(e) Then Exit Sub
        Dim myElement = DirectCast(Keyboard.FocusedElement, System.Windows.UIElement)
        If TypeOf myElement Is DataGridCell Then
            Dim dg As DataGridCell = DirectCast(myElement, DataGridCell)
            If TypeOf dg.Column Is DataGridTemplateColumn Then
                ' sender is typed Object, so BeginEdit is a late-bound call on the grid.
                sender.BeginEdit()
                ' BeginEdit moves focus into the editing template, so the focused element is read
                ' again.
                myElement = DirectCast(Keyboard.FocusedElement, System.Windows.UIElement)
                ' The same variable is passed as start and ByRef result. If a TextBox is found,
                ' focus goes to it. Otherwise focus returns to the cell.
                EnumVisual(myElement, myElement)
                Keyboard.Focus(myElement)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Searches the visual tree depth first without entering a TextBox. The first TextBox reached
    ''' is emptied and put in ue, and the search stops. If none is found, ue keeps the value passed in.
    ''' </summary>
    Private Sub EnumVisual(ByVal myVisual As Visual, ByRef ue As Visual)
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(myVisual) - 1
            Dim childVisual As Visual = DirectCast(VisualTreeHelper.GetChild(myVisual, i), Visual)
            If TypeOf childVisual Is TextBox Then
                Dim myTextBox As TextBox = DirectCast(childVisual, TextBox)
                ue = myTextBox
                myTextBox.Text = ""
                Exit Sub
            Else
                ' A reference change in ue after the recursive call means a TextBox was found
                ' deeper down, so the loop stops there.
                Dim ueAvant As Visual = ue
                EnumVisual(childVisual, ue)
                If ue IsNot ueAvant Then Exit For
            End If
        Next
    End Sub
    Private Sub MyDataGridKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles dgCriteres.KeyUp
        Dim myElement = DirectCast(Keyboard.FocusedElement, System.Windows.UIElement)

        ' F2 is left out of the key-down path, so it is handled here on release, with the same
        ' steps.
        If e.Key = Key.F2 Then
            If TypeOf myElement Is DataGridCell Then
                Dim dg As DataGridCell = DirectCast(myElement, DataGridCell)
                If TypeOf dg.Column Is DataGridTemplateColumn Then
                    sender.BeginEdit()
                    myElement = DirectCast(Keyboard.FocusedElement, System.Windows.UIElement)
                    EnumVisual(myElement, myElement)
                    Keyboard.Focus(myElement)
                End If
            End If
        End If
    End Sub
    Private Sub DgCriteresTechniquesSelectedCellsChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectedCellsChangedEventArgs) Handles dgCriteres.SelectedCellsChanged
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod)
        ' Keeps the grid's current row item in currentCritereCell each time the selection changes.
        currentCritereCell = dgCriteres.CurrentItem
    End Sub
    Private Sub DgCriteresElevageMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgCriteres.MouseDoubleClick
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod)
    End Sub

    Private Sub DgCriteresElevageMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgCriteres.MouseUp
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod)
        Try

            If TypeOf e.OriginalSource Is System.Windows.Controls.Border Then
                ' Late-bound from here on: DataContext, EstCheckBox and Valeur are resolved at run
                ' time.
                Dim obj = e.OriginalSource.DataContext

                If Not IsNothing(obj) Then
                    If TypeOf (obj) Is TableauCriteresProduction Then
                        If obj.EstCheckBox Then
                            ' Non-numeric text counts as 0 under Val. For example, "1" becomes 0,
                            ' while "0" or "abc" becomes 1.
                            If Val(obj.Valeur) = 0 Then
                                obj.Valeur = 1
                            Else
                                obj.Valeur = 0
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors, including late-binding failures, are logged and not rethrown.
            Logger.ErrorMessage(ex, Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub
    Private Sub DgCriteresCellEditEnding(sender As Object, e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgCriteres.CellEditEnding
        'Permet de valider les modifications après la saisie et la validation du critère
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(e) Then
            Exit Sub
        End If
        ' Rows whose item is not a CritereCommunEleveur are ignored.
        Dim CC As CritereCommunEleveur = TryCast(e.EditingElement.DataContext, CritereCommunEleveur)
        If IsNothing(CC) Then
            Exit Sub
        End If

        ' Recalculation needs a value that is set and valid. ValiderModifications runs in every
        ' case that gets past the checks above.
        If Not IsNothing(CC.Valeur) Then
            If CC.CritereValide Then
                _viewModel.CalculerCriteres()
            End If

        End If
        _viewModel.ValiderModifications()
        ' Gives focus back to the grid once the edit ends.
        sender.Focus()
    End Sub
    Private Sub DgCriteresElevageBeginningEdit(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridBeginningEditEventArgs) Handles dgCriteres.BeginningEdit
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod)
        Try
            If _viewModel.TypeCritere = TypeCritere.CritereElevage Then
                ' Only applies to elevage criteria and to the value column.
                If e.Column.Equals(ValeurCritereProductionColumn) Then
                    Dim CC As CritereCommunEleveur = TryCast(e.Row.DataContext, CritereCommunEleveur)
                    If Not IsNothing(CC) Then
                        If CC.Code_critere = 4 Then
                            e.Cancel = True
                            RaiseEvent SaisieEnvironnementCalled()
                        End If
                        If CC.Code_critere = 5 Then
                            e.Cancel = True
                            RaiseEvent SaisiePotentielCalled()
                        End If
                        ' This check comes after the code checks, so codes 4 and 5 raise their
                        ' events even when the row is disabled.
                        If CC.IsEnabled = False Then
                            e.Cancel = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.ErrorMessage(ex, Reflection.MethodInfo.GetCurrentMethod)
        End Try

    End Sub
    ''' <summary>
    ''' Has no Handles clause. When invoked, it commits pending view-model changes.
    ''' </summary>
    Private Sub ClickCritereElevage(sender As Object, e As System.Windows.RoutedEventArgs)
        EcritFunctionName(Reflection.MethodInfo.GetCurrentMethod)
        _viewModel.ValiderModifications()
    End Sub
#End Region


End Class
