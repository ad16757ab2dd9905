' Stand-in for the GemBox.Spreadsheet library (outside code, not available here): the worksheet, its rows,
' columns, cells and ranges, and the print and view settings DraleRex sets. Rows and cells are allocated
' when first reached, as the callers expect.

Public Class ExcelWorksheet
    Friend ReadOnly Name As String
    Friend ReadOnly RowMap As New SortedDictionary(Of Integer, ExcelRow)
    Friend ReadOnly ColumnMap As New SortedDictionary(Of Integer, ExcelColumn)
    Friend ReadOnly MergedRanges As New List(Of CellRange)
    Private ReadOnly allCells As CellRange
    Private ReadOnly rowList As ExcelRowCollection
    Private ReadOnly columnList As ExcelColumnCollection
    Private ReadOnly hf As New SheetHeaderFooter()
    Private ReadOnly print As New ExcelPrintOptions()
    Private ReadOnly view As New ExcelViewOptions()
    Private ReadOnly names As NamedRangeCollection

    Friend Sub New(ByVal name As String)
        Me.Name = name
        allCells = New CellRange(Me, 0, 0, 1048575, 16383)
        rowList = New ExcelRowCollection(Me)
        columnList = New ExcelColumnCollection(Me)
        names = New NamedRangeCollection()
    End Sub

    Public ReadOnly Property Cells As CellRange
        Get
            Return allCells
        End Get
    End Property

    Public ReadOnly Property Rows As ExcelRowCollection
        Get
            Return rowList
        End Get
    End Property

    Public ReadOnly Property Columns As ExcelColumnCollection
        Get
            Return columnList
        End Get
    End Property

    Public ReadOnly Property HeadersFooters As SheetHeaderFooter
        Get
            Return hf
        End Get
    End Property

    Public ReadOnly Property PrintOptions As ExcelPrintOptions
        Get
            Return print
        End Get
    End Property

    Public ReadOnly Property ViewOptions As ExcelViewOptions
        Get
            Return view
        End Get
    End Property

    Public Property Panes As WorksheetPanes

    Public ReadOnly Property NamedRanges As NamedRangeCollection
        Get
            Return names
        End Get
    End Property

    Friend Function GetRow(ByVal index As Integer) As ExcelRow
        Dim row As ExcelRow = Nothing
        If Not RowMap.TryGetValue(index, row) Then
            row = New ExcelRow(index)
            RowMap.Add(index, row)
        End If
        Return row
    End Function
End Class

Public Class ExcelRowCollection
    Implements IEnumerable(Of ExcelRow)
    Private ReadOnly sheet As ExcelWorksheet

    Friend Sub New(ByVal sheet As ExcelWorksheet)
        Me.sheet = sheet
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As ExcelRow
        Get
            Return sheet.GetRow(index)
        End Get
    End Property

    ''' <summary>Every row from the first to the last allocated one, gaps included.</summary>
    Public Function GetEnumerator() As IEnumerator(Of ExcelRow) Implements IEnumerable(Of ExcelRow).GetEnumerator
        Dim list As New List(Of ExcelRow)
        If sheet.RowMap.Count > 0 Then
            For i As Integer = 0 To sheet.RowMap.Keys.Last()
                list.Add(sheet.GetRow(i))
            Next
        End If
        Return list.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class ExcelRow
    Friend ReadOnly Index As Integer
    Friend ReadOnly CellMap As New SortedDictionary(Of Integer, ExcelCell)

    Friend Sub New(ByVal index As Integer)
        Me.Index = index
    End Sub

    Friend Function GetCell(ByVal column As Integer) As ExcelCell
        Dim cell As ExcelCell = Nothing
        If Not CellMap.TryGetValue(column, cell) Then
            cell = New ExcelCell(column)
            CellMap.Add(column, cell)
        End If
        Return cell
    End Function

    ''' <summary>The cells from the first column to the last allocated one, empty ones included.</summary>
    Public ReadOnly Property AllocatedCells As IEnumerable(Of ExcelCell)
        Get
            Dim list As New List(Of ExcelCell)
            If CellMap.Count > 0 Then
                For c As Integer = 0 To CellMap.Keys.Last()
                    list.Add(GetCell(c))
                Next
            End If
            Return list
        End Get
    End Property
End Class

Public Class ExcelCell
    Friend ReadOnly Column As Integer
    Private cellValue As Object
    Friend StyleOrNothing As CellStyle

    Friend Sub New(ByVal column As Integer)
        Me.Column = column
    End Sub

    ''' <summary>String, number, Boolean or Date; Nothing or DBNull leave the cell empty.</summary>
    Public Property Value As Object
        Get
            Return cellValue
        End Get
        Set(ByVal v As Object)
            If v Is DBNull.Value Then v = Nothing
            cellValue = v
        End Set
    End Property

    Public ReadOnly Property ValueType As CellValueType
        Get
            If cellValue Is Nothing Then Return CellValueType.Null
            Select Case Type.GetTypeCode(cellValue.GetType())
                Case TypeCode.String, TypeCode.Char
                    Return CellValueType.String
                Case TypeCode.Boolean
                    Return CellValueType.Bool
                Case TypeCode.DateTime
                    Return CellValueType.DateTime
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                    Return CellValueType.Int
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return CellValueType.Double
                Case Else
                    Return CellValueType.String
            End Select
        End Get
    End Property

    Public ReadOnly Property Style As CellStyle
        Get
            If StyleOrNothing Is Nothing Then StyleOrNothing = New CellStyle()
            Return StyleOrNothing
        End Get
    End Property
End Class

Public Enum CellValueType
    Null
    Int
    [Double]
    [String]
    Bool
    DateTime
End Enum

Public Class ExcelColumnCollection
    Private ReadOnly sheet As ExcelWorksheet

    Friend Sub New(ByVal sheet As ExcelWorksheet)
        Me.sheet = sheet
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As ExcelColumn
        Get
            Dim col As ExcelColumn = Nothing
            If Not sheet.ColumnMap.TryGetValue(index, col) Then
                col = New ExcelColumn()
                sheet.ColumnMap.Add(index, col)
            End If
            Return col
        End Get
    End Property
End Class

Public Class ExcelColumn
    ''' <summary>In 1/256 of a character width; 0 keeps the sheet's default width.</summary>
    Public Property Width As Integer
End Class

''' <summary>A rectangle of cells; the worksheet's Cells is the one that covers the whole sheet.</summary>
Public Class CellRange
    Private ReadOnly sheet As ExcelWorksheet
    Friend ReadOnly FirstRow As Integer
    Friend ReadOnly FirstColumn As Integer
    Friend ReadOnly LastRow As Integer
    Friend ReadOnly LastColumn As Integer

    Friend Sub New(ByVal sheet As ExcelWorksheet, ByVal firstRow As Integer, ByVal firstColumn As Integer, ByVal lastRow As Integer, ByVal lastColumn As Integer)
        Me.sheet = sheet
        Me.FirstRow = firstRow
        Me.FirstColumn = firstColumn
        Me.LastRow = lastRow
        Me.LastColumn = lastColumn
    End Sub

    ''' <summary>The cell at row and column, counted from the range's top left corner.</summary>
    Default Public ReadOnly Property Item(ByVal row As Integer, ByVal column As Integer) As ExcelCell
        Get
            Return sheet.GetRow(FirstRow + row).GetCell(FirstColumn + column)
        End Get
    End Property

    ''' <summary>The range between two cell names such as "A1" and "L251".</summary>
    Public Function GetSubrange(ByVal firstCell As String, ByVal lastCell As String) As CellRange
        Dim a As New CellReference(firstCell)
        Dim b As New CellReference(lastCell)
        Return New CellRange(sheet, Math.Min(a.Row, b.Row), Math.Min(CInt(a.Col), b.Col), Math.Max(a.Row, b.Row), Math.Max(CInt(a.Col), b.Col))
    End Function

    Public Property Merged As Boolean
        Get
            Return sheet.MergedRanges.Exists(Function(m) m.FirstRow = FirstRow AndAlso m.FirstColumn = FirstColumn AndAlso m.LastRow = LastRow AndAlso m.LastColumn = LastColumn)
        End Get
        Set(ByVal value As Boolean)
            sheet.MergedRanges.RemoveAll(Function(m) m.FirstRow <= LastRow AndAlso m.LastRow >= FirstRow AndAlso m.FirstColumn <= LastColumn AndAlso m.LastColumn >= FirstColumn)
            If value Then sheet.MergedRanges.Add(Me)
        End Set
    End Property
End Class

Public Class NamedRangeCollection
    Friend PrintArea As CellRange
    Friend PrintTitleRow As ExcelRow
    Friend PrintTitleRowCount As Integer

    Public Sub SetPrintArea(ByVal range As CellRange)
        PrintArea = range
    End Sub

    ''' <summary>Repeats rowCount rows, starting at row, at the top of every printed page.</summary>
    Public Sub SetPrintTitles(ByVal row As ExcelRow, ByVal rowCount As Integer)
        PrintTitleRow = row
        PrintTitleRowCount = rowCount
    End Sub
End Class

Public Class ExcelPrintOptions
    Public Property Portrait As Boolean = True
    Public Property PrintGridlines As Boolean
    Public Property HorizontalCentered As Boolean
    ''' <summary>Pages the printed width is fitted to; 0 prints at normal scale.</summary>
    Public Property FitWorksheetWidthToPages As Integer
End Class

Public Class ExcelViewOptions
    Public Property ShowGridLines As Boolean = True
End Class

''' <summary>Panes split at splitColumns columns and splitRows rows, with topLeftCell first in the lower right pane.</summary>
Public Class WorksheetPanes
    Friend ReadOnly State As PanesState
    Friend ReadOnly SplitColumns As Integer
    Friend ReadOnly SplitRows As Integer
    Friend ReadOnly TopLeftCell As String
    Friend ReadOnly ActivePane As PanePosition

    Public Sub New(ByVal state As PanesState, ByVal splitColumns As Integer, ByVal splitRows As Integer, ByVal topLeftCell As String, ByVal activePane As PanePosition)
        Me.State = state
        Me.SplitColumns = splitColumns
        Me.SplitRows = splitRows
        Me.TopLeftCell = topLeftCell
        Me.ActivePane = activePane
    End Sub
End Class

Public Enum PanesState
    Frozen
End Enum

Public Enum PanePosition
    BottomLeft
End Enum
