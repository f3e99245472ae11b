' A DataGrid that handles the Paste command itself and spreads clipboard text over the existing
' rows, starting at the selected row. Each row item is read as a string-keyed dictionary, and only
' keys containing "Nutriment" or "Prix", or equal to "Code_gescom", receive values. The paste
' binding is added in the constructor and re-added on Loaded if missing. Unloaded removes it.
' After a paste completes without an exception, RowPasted is raised.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Reflection

Public Class PasteDataGrid
    Inherits DataGrid
    Private binding As New System.Windows.Input.CommandBinding(ApplicationCommands.Paste, AddressOf OnExecutedPaste, AddressOf OnCanExecutePaste)

    Protected Overridable Sub OnCanExecutePaste(ByVal sender As Object, _
   ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Paste is offered only when a current cell exists.
        e.CanExecute = Not (IsNothing(Me.CurrentCell))
        e.Handled = True
    End Sub

    'declaration de l'évènement
    Public Event RowPasted As EventHandler

    Sub New()
        Me.CommandBindings.Add(binding)
    End Sub


    Protected Overridable Sub OnExecutedPaste(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Call EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())

        Dim r As Integer
        Mouse.OverrideCursor = Cursors.Wait

        Dim i As Integer = 0
        ' With no selection this is -1, so reading Items(i + r) throws and the catch reports the
        ' error.
        i = Me.SelectedIndex

        Try
            Dim strText As String = Clipboard.GetText()
            ' Splitting on CR alone leaves the LF at the start of each following row. That LF only
            ' reaches column 0, which is never written.
            Dim arrRows As String() = strText.Split(ControlChars.Cr)
            For r = 0 To arrRows.Length - 1
                ' A blank line is skipped, but r still advances, so the grid row it would have
                ' filled is left unchanged.
                If Not Replace(arrRows(r), vbLf, "") = "" Then
                    Dim arrColumns As String() = arrRows(r).Split(ControlChars.Tab)

                    'verif que l'on est pas en bout de datagrid
                    If (i + r) < Me.Items.Count Then

                        ' Cell 0 of each pasted row is ignored. Cells from 1 onward go to the
                        ' eligible keys in the dictionary's enumeration order. For example,
                        ' "X\t5\t7" on keys Code_gescom, Nom, Prix1 gives Code_gescom=5 and
                        ' Prix1=7, and Nom is left unchanged.
                        Dim col As Integer = 1
                        For c = 0 To CType(CType(Me.Items(i + r), IDictionary(Of String, Object)), IDictionary(Of String, Object)).Count - 1
                            Dim strColonne = CType(CType(Me.Items(i + r), IDictionary(Of String, Object)), IDictionary(Of String, Object)).ElementAt(c).Key

                            ' Keys left once the row's cells run out keep their values.
                            If col < arrColumns.Length AndAlso (strColonne.Contains("Nutriment") Or strColonne.Contains("Prix") Or strColonne = "Code_gescom") Then
                                If strColonne.Contains("Nutriment") Then
                                    'si nutriment supplementaire, alors on ecrit si IsReadOnly = "False"

                                    Dim ColIsReadOnly As String = Replace(CType(CType(Me.Items(i + r), IDictionary(Of String, Object)), IDictionary(Of String, Object)).ElementAt(c).Key, "Nutriment", "IsReadOnly")
                                    ' The matching key is the Nutriment key with "Nutriment"
                                    ' replaced by "IsReadOnly", for example Nutriment3 becomes
                                    ' IsReadOnly3. Its value must be the string "False".
                                    Dim valIsReadOnly As String = CType(Me.Items(i + r), IDictionary(Of String, Object))(ColIsReadOnly)

                                    If valIsReadOnly = "False" Then
                                        ' A non-numeric, non-empty cell is dropped. Like a
                                        ' read-only nutrient, it still uses up its column, because
                                        ' col advances anyway.
                                        If IsNumeric(arrColumns(col)) Or arrColumns(col) = "" Then
                                            CType(Me.Items(i + r), IDictionary(Of String, Object))(CType(CType(Me.Items(i + r), IDictionary(Of String, Object)), IDictionary(Of String, Object)).ElementAt(c).Key) = arrColumns(col)
                                        End If
                                    End If
                                Else
                                    CType(Me.Items(i + r), IDictionary(Of String, Object))(CType(CType(Me.Items(i + r), IDictionary(Of String, Object)), IDictionary(Of String, Object)).ElementAt(c).Key) = arrColumns(col)
                                End If
                                col = col + 1
                            End If
                        Next
                    Else
                        ' Once pasted rows run past the last grid row, the remaining rows are
                        ' discarded.
                        Exit For
                    End If
                End If
            Next

            RaiseEvent RowPasted(Me, New RoutedEventArgs)
        Catch ex As Exception
            Call ErrorMessage(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
        ' This runs after both success and a caught error, so the wait cursor is always released.
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    Private Sub PasteDataGridLoaded(ByVal sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not Me.CommandBindings.Contains(binding) Then Me.CommandBindings.Add(binding)
    End Sub

    Private Sub PasteDataGridUnloaded(ByVal sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        Me.CommandBindings.Remove(binding)
        ' Clear also removes any other command bindings on the grid. Loaded re-adds only the paste
        ' binding.
        Me.CommandBindings.Clear()
    End Sub
End Class
