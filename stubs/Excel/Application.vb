' Stand-in for the Excel automation objects that LansaTro makes with CreateObject("Excel.Application"): the members its export and import code calls, over ClosedXML (.xlsx).
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class Application
    Public ReadOnly Property Workbooks As Workbooks

    Public Sub New()
        Workbooks = New Workbooks(Me)
    End Sub

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return Workbooks.Active
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return ActiveWorkbook.ActiveSheet
        End Get
    End Property

    Public Function Cells(row As Integer, column As Integer) As Range
        Return ActiveSheet.Cells(row, column)
    End Function

    Public Sub Quit()
        Workbooks.Close()
    End Sub
End Class

Public Class Workbooks
    Implements Collections.IEnumerable
    Private ReadOnly _application As Application
    Private ReadOnly _open As New List(Of Workbook)

    Friend Sub New(application As Application)
        _application = application
    End Sub

    Friend ReadOnly Property Active As Workbook
        Get
            Return _open.LastOrDefault()
        End Get
    End Property

    Public Function Add() As Workbook
        Dim book As New Workbook(_application, New XLWorkbook(), Nothing)
        ' A new workbook here always starts with one sheet, while Excel gives it as many sheets as
        ' its options set.
        book.Sheets.Add()
        _open.Add(book)
        Return book
    End Function

    ''' <summary>Reads the workbook whatever the file's extension; it must hold .xlsx content.</summary>
    Public Function Open(Filename As String) As Workbook
        ' The workbook reads from its stream again when saved, so it gets its own copy.
        Dim book As New Workbook(_application, New XLWorkbook(New MemoryStream(File.ReadAllBytes(Filename))), Filename)
        _open.Add(book)
        Return book
    End Function

    Public Sub Close()
        For Each book In _open.ToList()
            book.Close(False)
        Next
    End Sub

    Friend Sub Remove(book As Workbook)
        _open.Remove(book)
    End Sub

    ''' <summary>The open workbooks, the active one last.</summary>
    Public Function GetEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return _open.ToList().GetEnumerator()
    End Function

    Friend Sub Activate(book As Workbook)
        _open.Remove(book)
        _open.Add(book)
    End Sub
End Class

Public Class Workbook
    Friend ReadOnly Book As XLWorkbook
    Friend Active As IXLWorksheet
    Friend SheetsMade As Integer
    Private _path As String

    Public ReadOnly Property Application As Application
    Public ReadOnly Property Sheets As Sheets
    Public ReadOnly Property Styles As New Styles

    Friend Sub New(application As Application, book As XLWorkbook, path As String)
        Me.Application = application
        Me.Book = book
        _path = path
        Sheets = New Sheets(Me)
        Active = book.Worksheets.FirstOrDefault()
    End Sub

    Public ReadOnly Property Worksheets As Sheets
        Get
            Return Sheets
        End Get
    End Property

    Public ReadOnly Property FullName As String
        Get
            Return _path
        End Get
    End Property

    Public Sub Activate()
        Application.Workbooks.Activate(Me)
    End Sub

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return New Worksheet(Me, Active)
        End Get
    End Property

    ''' <summary>Writes .xlsx content under the given name; a FileFormat asking for another format is not honoured.</summary>
    Public Sub SaveAs(FileName As String, Optional FileFormat As Object = Nothing)
        _path = FileName
        Save()
    End Sub

    Public Sub Save()
        ' Excel saves a workbook that has no name yet under its default name in its default
        ' folder; this stub throws instead.
        If _path Is Nothing Then Throw New InvalidOperationException("The workbook has no file name yet.")
        Using output As Stream = File.Create(_path)
            Book.SaveAs(output)
        End Using
    End Sub

    ''' <summary>
    ''' Excel asks the user when SaveChanges is left out and the workbook has changes; here leaving
    ''' it out closes without saving.
    ''' </summary>
    Public Sub Close(Optional SaveChanges As Boolean = False)
        If SaveChanges Then Save()
        Application.Workbooks.Remove(Me)
        Book.Dispose()
    End Sub
End Class

''' <summary>A workbook's sheets, by position from 1 or by name.</summary>
Public Class Sheets
    Private ReadOnly _workbook As Workbook

    Friend Sub New(workbook As Workbook)
        _workbook = workbook
    End Sub

    Default Public ReadOnly Property Item(index As Object) As Worksheet
        Get
            Dim sheet As IXLWorksheet = Nothing
            If TypeOf index Is String Then sheet = _workbook.Book.Worksheet(CStr(index)) Else sheet = _workbook.Book.Worksheet(CInt(index))
            Return New Worksheet(_workbook, sheet)
        End Get
    End Property

    ''' <summary>Inserts a new sheet before the active one and makes it active.</summary>
    Public Function Add() As Worksheet
        Dim name As String
        Do
            _workbook.SheetsMade += 1
            name = "Feuil" & _workbook.SheetsMade
        Loop While _workbook.Book.Worksheets.Contains(name)
        Dim position As Integer = If(_workbook.Active Is Nothing, 1, _workbook.Active.Position)
        _workbook.Active = _workbook.Book.Worksheets.Add(name, position)
        Return New Worksheet(_workbook, _workbook.Active)
    End Function
End Class

Public Class Worksheet
    Private ReadOnly _workbook As Workbook
    Friend ReadOnly Sheet As IXLWorksheet

    Friend Sub New(workbook As Workbook, sheet As IXLWorksheet)
        _workbook = workbook
        Me.Sheet = sheet
    End Sub

    Public ReadOnly Property Application As Application
        Get
            Return _workbook.Application
        End Get
    End Property

    Public Property Name As String
        Get
            Return Sheet.Name
        End Get
        Set(value As String)
            Sheet.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Excel's Visible also takes a very-hidden state; this stub knows only visible and hidden, and
    ''' reads any other state as not visible.
    ''' </summary>
    Public Property Visible As Boolean
        Get
            Return Sheet.Visibility = XLWorksheetVisibility.Visible
        End Get
        Set(value As Boolean)
            Sheet.Visibility = If(value, XLWorksheetVisibility.Visible, XLWorksheetVisibility.Hidden)
        End Set
    End Property

    Public Function Cells(row As Integer, column As Integer) As Range
        Return New Range(_workbook, Sheet.Range(row, column, row, column))
    End Function

    Public Function Range(cell1 As Range, cell2 As Range) As Range
        Return New Range(_workbook, Sheet.Range(cell1.Cells.FirstCell().Address, cell2.Cells.LastCell().Address))
    End Function

    Public Function Columns(index As Integer) As Range
        Return New Range(_workbook, Sheet.Column(index).AsRange())
    End Function

    Public Function Rows(index As Integer) As Range
        Return New Range(_workbook, Sheet.Row(index).AsRange())
    End Function

    ''' <summary>The block from the first to the last cell holding a value.</summary>
    Public ReadOnly Property UsedRange As Range
        Get
            Return New Range(_workbook, If(Sheet.RangeUsed(), Sheet.Range(1, 1, 1, 1)))
        End Get
    End Property
End Class
