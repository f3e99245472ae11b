' Builds WPF DataGrid columns: a 120-wide text column by default, or a template column whose cells
' are checkboxes. One binding feeds either the text or the checkbox's IsChecked, and clicks on any
' generated checkbox surface as the single CheckBoxClick event.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Public Class FlexibleDataGridService

    ''' <summary>
    ''' Carries no arguments, so handlers cannot tell which row or column was clicked.
    ''' </summary>
    Public Event CheckBoxClick()

    Public Function CreerColumn(nom As String, bindingPath As String, Optional estDate As Boolean = False, Optional bool As Boolean = False, Optional visiblePath As String = "") As DataGridColumn


        ' Edits push to the source on every change rather than on focus loss; the converter is
        ' applied only when estDate is set.
        Dim colonneDate = New Binding(bindingPath)
        colonneDate.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        If estDate Then
            ' FindResource throws if no application resource uses this key.
            colonneDate.Converter = Application.Current.FindResource("DateConvertor")
        End If

        ' Typed Object so CellTemplate and Binding resolve late for either column type.
        Dim maColonne As Object
        If bool Then
            maColonne = New DataGridTemplateColumn()

            'on laisse comme cela car on va mettre autre chose que des EDITabeTextBoxColumn
            Dim cellTemplate0 As DataTemplate = New DataTemplate()
            Dim myCheckBoxStyle = New FrameworkElementFactory(GetType(CheckBox))

            Dim CouleurEcran = New System.Windows.Media.Color
            CouleurEcran = System.Windows.Media.Color.FromArgb(&H4D, &H29, &H29, &H29)
            Dim myBrush = New SolidColorBrush(CouleurEcran)

            myCheckBoxStyle.SetValue(Control.BorderBrushProperty, myBrush)
            myCheckBoxStyle.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Left)
            myCheckBoxStyle.SetValue(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Left)
            myCheckBoxStyle.SetValue(FrameworkElement.WidthProperty, 25.0)

            ' The factory attaches this handler to every checkbox instantiated from the template.
            myCheckBoxStyle.AddHandler(Button.ClickEvent, New RoutedEventHandler(Sub() ClickCheckbox()))
            myCheckBoxStyle.SetBinding(Primitives.ToggleButton.IsCheckedProperty, colonneDate)


            If visiblePath <> "" Then
                Dim colonneVisible = New Binding(visiblePath)
                colonneVisible.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                ' The bound value must already be a Visibility, since no converter is set.
                myCheckBoxStyle.SetBinding(UIElement.VisibilityProperty, colonneVisible)
            End If

            cellTemplate0.VisualTree = myCheckBoxStyle
            maColonne.CellTemplate = cellTemplate0

        Else
            maColonne = New DataGridTextColumn()
            maColonne.Binding = colonneDate
            maColonne.Width = 120.0
        End If
        maColonne.Header = nom

        Return CType(maColonne, DataGridColumn)
    End Function

    Private Sub ClickCheckbox()
        RaiseEvent CheckBoxClick()
    End Sub
End Class
