' Stand-in for Excel's Range, Style and Validation objects as LansaTro's export code uses them, over ClosedXML.
Imports System.Drawing

Public Class Range
    Private ReadOnly _workbook As Workbook
    Friend ReadOnly Cells As IXLRange

    Friend Sub New(workbook As Workbook, cells As IXLRange)
        _workbook = workbook
        Me.Cells = cells
    End Sub

    ''' <summary>One cell gives its value; a block gives a 2-D array indexed from 1. Setting fills every cell.</summary>
    Public Property Value As Object
        Get
            If Cells.RowCount() = 1 AndAlso Cells.ColumnCount() = 1 Then Return ToObject(Cells.FirstCell().Value)
            Dim values As Array = Array.CreateInstance(GetType(Object), {Cells.RowCount(), Cells.ColumnCount()}, {1, 1})
            For Each cell In Cells.Cells(False)
                values.SetValue(ToObject(cell.Value), cell.Address.RowNumber - Cells.RangeAddress.FirstAddress.RowNumber + 1, cell.Address.ColumnNumber - Cells.RangeAddress.FirstAddress.ColumnNumber + 1)
            Next
            Return values
        End Get
        Set(value As Object)
            ' As in Excel, an empty string leaves the cell empty.
            Cells.Value = If(TypeOf value Is String AndAlso CStr(value) = "", Blank.Value, XLCellValue.FromObject(value, Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property

    ''' <summary>Gives the range the formats set on the workbook's style of that name.</summary>
    Public WriteOnly Property Style As String
        Set(value As String)
            ' Only styles made through Styles.Add are found, and an unknown name throws
            ' KeyNotFoundException, while Excel's workbooks also carry built-in styles such as
            ' Normal.
            _workbook.Styles.Find(value).ApplyTo(Cells.Style)
        End Set
    End Property

    Public ReadOnly Property Borders As New Borders(Me)

    Public WriteOnly Property NumberFormat As String
        Set(value As String)
            Cells.Style.NumberFormat.Format = value
        End Set
    End Property

    Public WriteOnly Property MergeCells As Boolean
        Set(value As Boolean)
            If value Then Cells.Merge() Else Cells.Unmerge()
        End Set
    End Property

    Public WriteOnly Property ColumnWidth As Double
        Set(value As Double)
            Cells.Worksheet.Columns(Cells.RangeAddress.FirstAddress.ColumnNumber, Cells.RangeAddress.LastAddress.ColumnNumber).Width = value
        End Set
    End Property

    Public WriteOnly Property Hidden As Boolean
        Set(value As Boolean)
            ' Acts on the rows the range spans, whatever its shape, while Excel treats a range of
            ' whole columns as columns.
            Dim rows = Cells.Worksheet.Rows(Cells.RangeAddress.FirstAddress.RowNumber, Cells.RangeAddress.LastAddress.RowNumber)
            If value Then rows.Hide() Else rows.Unhide()
        End Set
    End Property

    ''' <summary>
    ''' Only Count is offered here, while Excel gives a Range.
    ''' </summary>
    Public ReadOnly Property Rows As Counted
        Get
            Return New Counted(Cells.RowCount())
        End Get
    End Property

    Public ReadOnly Property Columns As Counted
        Get
            Return New Counted(Cells.ColumnCount())
        End Get
    End Property

    Public ReadOnly Property Validation As New Validation(Me)

    Private Shared Function ToObject(value As XLCellValue) As Object
        Select Case value.Type
            Case XLDataType.Blank : Return Nothing
            Case XLDataType.Boolean : Return value.GetBoolean()
            Case XLDataType.Number : Return value.GetNumber()
            Case XLDataType.DateTime : Return value.GetDateTime()
            Case XLDataType.TimeSpan : Return value.GetTimeSpan()
            Case Else : Return value.ToString()
        End Select
    End Function
End Class

Public Class Counted
    Public ReadOnly Property Count As Integer

    Friend Sub New(count As Integer)
        Me.Count = count
    End Sub
End Class

Public Class Borders
    Private ReadOnly _range As Range

    Friend Sub New(range As Range)
        _range = range
    End Sub

    ''' <summary>1 (continuous) draws thin lines round and inside the range.</summary>
    Public WriteOnly Property LineStyle As Integer
        Set(value As Integer)
            ' Codes other than 1, such as Excel's dashed or dotted styles, remove the lines here
            ' instead of drawing them.
            Dim line As XLBorderStyleValues = If(value = 1, XLBorderStyleValues.Thin, XLBorderStyleValues.None)
            _range.Cells.Style.Border.OutsideBorder = line
            _range.Cells.Style.Border.InsideBorder = line
        End Set
    End Property

    ''' <summary>An OLE colour, as ColorTranslator.ToOle gives it.</summary>
    Public WriteOnly Property Color As Integer
        Set(value As Integer)
            Dim colour As XLColor = XLColor.FromColor(ColorTranslator.FromOle(value))
            _range.Cells.Style.Border.OutsideBorderColor = colour
            _range.Cells.Style.Border.InsideBorderColor = colour
        End Set
    End Property
End Class

Public Class Styles
    Private ReadOnly _styles As New Dictionary(Of String, Style)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Fails when the workbook already has a style of that name.</summary>
    Public Function Add(Name As String) As Style
        Dim made As New Style
        _styles.Add(Name, made)
        Return made
    End Function

    Friend Function Find(name As String) As Style
        Return _styles(name)
    End Function
End Class

Public Class Style
    Public ReadOnly Property Font As New Font
    Public ReadOnly Property Interior As New Interior
    Public Property HorizontalAlignment As Integer?
    Public Property VerticalAlignment As Integer?

    ' Excel's alignment codes the callers give: -4108 and 2 centre.
    Friend Sub ApplyTo(target As IXLStyle)
        If Font.Bold.HasValue Then target.Font.Bold = Font.Bold.Value
        If Font.Color.HasValue Then target.Font.FontColor = XLColor.FromColor(ColorTranslator.FromOle(Font.Color.Value))
        If Interior.Color.HasValue Then target.Fill.BackgroundColor = XLColor.FromColor(ColorTranslator.FromOle(Interior.Color.Value))
        ' Other codes leave the alignment as it was, while Excel would apply them as left, right
        ' and so on.
        If HorizontalAlignment = -4108 Then target.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
        If VerticalAlignment = -4108 OrElse VerticalAlignment = 2 Then target.Alignment.Vertical = XLAlignmentVerticalValues.Center
    End Sub
End Class

Public Class Font
    Public Property Bold As Boolean?
    Public Property Color As Integer?
End Class

Public Class Interior
    Public Property Color As Integer?
End Class

''' <summary>A range's data validation; Add takes Excel's list type (3) only.</summary>
Public Class Validation
    Private ReadOnly _range As Range
    Private _rule As IXLDataValidation

    Friend Sub New(range As Range)
        _range = range
    End Sub

    Public Sub Delete()
        Dim target As IXLRange = _range.Cells
        ' Each rule touching the range is removed whole, together with its cells outside the
        ' range, while Excel clears validation from the range's own cells only.
        target.Worksheet.DataValidations.Delete(Function(rule) rule.Ranges.Any(Function(r) r.Intersects(target)))
    End Sub

    ''' <summary>Formula1 is a reference such as =Sheet!$A$2:$A$9, or a comma-separated list.</summary>
    Public Sub Add([Type] As Integer, Optional AlertStyle As Integer = 1, Optional [Operator] As Integer = 1, Optional Formula1 As String = "")
        If [Type] <> 3 Then Throw New NotSupportedException("Only list validation is supported.")
        _rule = _range.Cells.CreateDataValidation()
        If Formula1.StartsWith("=") Then
            _rule.List(_range.Cells.Worksheet.Workbook.Range(Formula1.Substring(1)).AsRange(), True)
        Else
            _rule.List("""" & Formula1 & """", True)
        End If
        _rule.ErrorStyle = If(AlertStyle = 1, XLErrorStyle.Stop, If(AlertStyle = 2, XLErrorStyle.Warning, XLErrorStyle.Information))
    End Sub

    Public WriteOnly Property IgnoreBlank As Boolean
        Set(value As Boolean)
            _rule.IgnoreBlanks = value
        End Set
    End Property

    Public WriteOnly Property InCellDropdown As Boolean
        Set(value As Boolean)
            _rule.InCellDropdown = value
        End Set
    End Property

    Public WriteOnly Property InputTitle As String
        Set(value As String)
            _rule.InputTitle = value
        End Set
    End Property

    Public WriteOnly Property ErrorTitle As String
        Set(value As String)
            _rule.ErrorTitle = value
        End Set
    End Property

    Public WriteOnly Property InputMessage As String
        Set(value As String)
            _rule.InputMessage = value
        End Set
    End Property

    Public WriteOnly Property ErrorMessage As String
        Set(value As String)
            _rule.ErrorMessage = value
        End Set
    End Property

    Public WriteOnly Property ShowInput As Boolean
        Set(value As Boolean)
            _rule.ShowInputMessage = value
        End Set
    End Property

    Public WriteOnly Property ShowError As Boolean
        Set(value As Boolean)
            _rule.ShowErrorMessage = value
        End Set
    End Property
End Class
