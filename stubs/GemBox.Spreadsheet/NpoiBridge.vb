' Stand-in for the GemBox.Spreadsheet library (outside code, not available here): moves the workbook model
' to and from .xls (HSSF) and .xlsx (XSSF) files through NPOI, and writes .pdf through the report stand-in.

Friend Module NpoiBridge

    Friend Function Read(ByVal stream As Stream) As ExcelFile
        Dim wb As IWorkbook = WorkbookFactory.Create(stream)
        Dim book As New ExcelFile()
        For i As Integer = 0 To wb.NumberOfSheets - 1
            Dim sh As ISheet = wb.GetSheetAt(i)
            Dim ws As ExcelWorksheet = book.Worksheets.Add(sh.SheetName)
            For Each row As IRow In sh
                For Each cell As ICell In row.Cells
                    ' Only the cell values are carried over, plus the merged ranges read below.
                    ' Fonts, fills, borders, column widths, print and view settings and headers
                    ' and footers in the file are dropped, so saving a loaded workbook writes them
                    ' all as defaults. GemBox.Spreadsheet, by contrast, loads that formatting
                    ' along with the values.
                    ws.Cells(row.RowNum, cell.ColumnIndex).Value = ReadValue(cell)
                Next
            Next
            For m As Integer = 0 To sh.NumMergedRegions - 1
                Dim r As CellRangeAddress = sh.GetMergedRegion(m)
                ws.MergedRanges.Add(New CellRange(ws, r.FirstRow, r.FirstColumn, r.LastRow, r.LastColumn))
            Next
        Next
        Return book
    End Function

    Private Function ReadValue(ByVal cell As ICell) As Object
        Dim kind As CellType = cell.CellType
        ' A formula cell is read as its last cached result, and the formula text is lost. Saving
        ' the workbook again therefore writes a plain value in its place. GemBox.Spreadsheet keeps
        ' the formula of a loaded cell as well.
        If kind = CellType.Formula Then kind = cell.CachedFormulaResultType
        Select Case kind
            Case CellType.Numeric
                If DateUtil.IsCellDateFormatted(cell) Then Return cell.DateCellValue
                Return cell.NumericCellValue
            Case CellType.String
                Return cell.StringCellValue
            Case CellType.Boolean
                Return cell.BooleanCellValue
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>The file's bytes in the format the extension of fileName names.</summary>
    Friend Function Write(ByVal book As ExcelFile, ByVal fileName As String) As Byte()
        Dim ext As String = LCase(Path.GetExtension(fileName))
        Dim wb As IWorkbook
        Select Case ext
            Case ".xls"
                wb = New HSSFWorkbook()
            Case ".xlsx"
                wb = New XSSFWorkbook()
            Case ".pdf"
                Return WritePdf(book)
            Case Else
                ' GemBox.Spreadsheet can also save other formats, such as CSV, ODS and HTML. Here
                ' any extension other than the three listed throws instead, and that includes a
                ' file name with no extension.
                Throw New NotSupportedException("Saving as '" & ext & "' is not supported; only .xls, .xlsx and .pdf are.")
        End Select
        Dim styles As New StyleCache(wb)
        For Each ws As ExcelWorksheet In book.Worksheets.List
            WriteSheet(wb, ws, styles)
        Next
        Using ms As New MemoryStream()
            wb.Write(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Each sheet's cells, row by row, as lines of text in the plain PDF that the report stand-in's
    ''' renderer draws: a sheet goes to it as a table whose columns are named by their letters.</summary>
    Private Function WritePdf(ByVal book As ExcelFile) As Byte()
        Dim report As New LocalReport()
        For Each ws As ExcelWorksheet In book.Worksheets.List
            Dim table As New DataTable(ws.Name)
            For Each r As ExcelRow In ws.RowMap.Values
                Dim cells As List(Of ExcelCell) = r.AllocatedCells.ToList()
                While table.Columns.Count < cells.Count
                    table.Columns.Add(CellReference.ConvertNumToColString(table.Columns.Count), GetType(Object))
                End While
                table.Rows.Add(cells.Select(Function(c) c.Value).ToArray())
            Next
            report.DataSources.Add(New ReportDataSource(ws.Name, table))
        Next
        Return report.Render("PDF", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Function

    Private Sub WriteSheet(ByVal wb As IWorkbook, ByVal ws As ExcelWorksheet, ByVal styles As StyleCache)
        Dim sh As ISheet = wb.CreateSheet(ws.Name)
        For Each r As ExcelRow In ws.RowMap.Values
            Dim row As IRow = sh.CreateRow(r.Index)
            For Each c As ExcelCell In r.CellMap.Values
                Dim cell As ICell = row.CreateCell(c.Column)
                WriteValue(cell, c.Value)
                Dim st As ICellStyle = styles.GetStyle(c)
                If st IsNot Nothing Then cell.CellStyle = st
            Next
        Next
        For Each kv As KeyValuePair(Of Integer, ExcelColumn) In ws.ColumnMap
            If kv.Value.Width > 0 Then sh.SetColumnWidth(kv.Key, kv.Value.Width)
        Next
        For Each m As CellRange In ws.MergedRanges
            If m.FirstRow <> m.LastRow OrElse m.FirstColumn <> m.LastColumn Then
                sh.AddMergedRegion(New CellRangeAddress(m.FirstRow, m.LastRow, m.FirstColumn, m.LastColumn))
            End If
        Next

        Dim names As NamedRangeCollection = ws.NamedRanges
        If names.PrintArea IsNot Nothing Then
            Dim a As CellRange = names.PrintArea
            wb.SetPrintArea(wb.GetSheetIndex(sh), a.FirstColumn, a.LastColumn, a.FirstRow, a.LastRow)
        End If
        If names.PrintTitleRow IsNot Nothing AndAlso names.PrintTitleRowCount > 0 Then
            Dim first As Integer = names.PrintTitleRow.Index
            sh.RepeatingRows = New CellRangeAddress(first, first + names.PrintTitleRowCount - 1, -1, -1)
        End If

        Dim po As ExcelPrintOptions = ws.PrintOptions
        sh.PrintSetup.Landscape = Not po.Portrait
        sh.IsPrintGridlines = po.PrintGridlines
        sh.HorizontallyCenter = po.HorizontalCentered
        If po.FitWorksheetWidthToPages > 0 Then
            sh.FitToPage = True
            sh.PrintSetup.FitWidth = CShort(po.FitWorksheetWidthToPages)
            sh.PrintSetup.FitHeight = 0
        End If
        sh.DisplayGridlines = ws.ViewOptions.ShowGridLines

        If ws.Panes IsNot Nothing AndAlso ws.Panes.State = PanesState.Frozen Then
            Dim topLeft As New CellReference(ws.Panes.TopLeftCell)
            sh.CreateFreezePane(ws.Panes.SplitColumns, ws.Panes.SplitRows, topLeft.Col, topLeft.Row)
        End If

        Dim hf As SheetHeaderFooter = ws.HeadersFooters
        WriteHeaderFooter(sh.Header, hf.DefaultPage.Header)
        WriteHeaderFooter(sh.Footer, hf.DefaultPage.Footer)
        ' Only the xlsx format has a separate first-page header and footer.
        Dim xs As XSSFSheet = TryCast(sh, XSSFSheet)
        If xs IsNot Nothing AndAlso Not hf.FirstPage.IsEmpty Then
            WriteHeaderFooter(xs.FirstHeader, hf.FirstPage.Header)
            WriteHeaderFooter(xs.FirstFooter, hf.FirstPage.Footer)
        End If
    End Sub

    Private Sub WriteHeaderFooter(ByVal target As IHeaderFooter, ByVal line As HeaderFooterLine)
        If line.LeftSection.Code <> "" Then target.Left = line.LeftSection.Code
        If line.CenterSection.Code <> "" Then target.Center = line.CenterSection.Code
        If line.RightSection.Code <> "" Then target.Right = line.RightSection.Code
    End Sub

    Private Sub WriteValue(ByVal cell As ICell, ByVal value As Object)
        If value Is Nothing Then Return
        Select Case Type.GetTypeCode(value.GetType())
            Case TypeCode.Boolean
                cell.SetCellValue(CBool(value))
            Case TypeCode.DateTime
                cell.SetCellValue(CDate(value))
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                cell.SetCellValue(Convert.ToDouble(value))
            Case Else
                cell.SetCellValue(value.ToString())
        End Select
    End Sub

    ''' <summary>One file style (and font) for each distinct look, as .xls allows only about 4000 styles.</summary>
    Private Class StyleCache
        Private ReadOnly wb As IWorkbook
        Private ReadOnly styles As New Dictionary(Of String, ICellStyle)
        Private ReadOnly fonts As New Dictionary(Of String, IFont)
        Private ReadOnly usedSlots As New HashSet(Of Short)
        Private freeSlot As Short = 63

        Public Sub New(ByVal wb As IWorkbook)
            Me.wb = wb
        End Sub

        ''' <summary>Nothing for a cell with no style and no date, which keeps the default style.</summary>
        Public Function GetStyle(ByVal c As ExcelCell) As ICellStyle
            Dim isDate As Boolean = TypeOf c.Value Is DateTime
            If c.StyleOrNothing Is Nothing AndAlso Not isDate Then Return Nothing
            Dim s As CellStyle = c.Style
            Dim key As String = s.Key() & "|" & isDate
            Dim st As ICellStyle = Nothing
            If styles.TryGetValue(key, st) Then Return st

            st = wb.CreateCellStyle()
            ' Built-in format 14 shows the date in the reader's short date form.
            If isDate Then st.DataFormat = 14
            If s.Font.Name IsNot Nothing OrElse s.Font.Size > 0 OrElse Not s.Font.Color.IsEmpty Then st.SetFont(GetFont(s.Font))
            If Not s.FillPattern.SolidColor.IsEmpty Then
                st.FillPattern = FillPattern.SolidForeground
                If TypeOf st Is XSSFCellStyle Then
                    DirectCast(st, XSSFCellStyle).SetFillForegroundColor(XColor(s.FillPattern.SolidColor))
                Else
                    st.FillForegroundColor = HColor(s.FillPattern.SolidColor)
                End If
            End If
            WriteBorders(st, s.Borders)
            If s.HorizontalAlignment = HorizontalAlignmentStyle.Center Then st.Alignment = HorizontalAlignment.Center
            styles.Add(key, st)
            Return st
        End Function

        Private Sub WriteBorders(ByVal st As ICellStyle, ByVal b As CellBorders)
            Dim xst As XSSFCellStyle = TryCast(st, XSSFCellStyle)
            For side As Integer = 0 To 3
                If b.Styles(side) = LineStyle.None Then Continue For
                Dim lineKind As BorderStyle = BorderStyle.Thin
                Select Case side
                    Case 0 : st.BorderTop = lineKind
                    Case 1 : st.BorderBottom = lineKind
                    Case 2 : st.BorderLeft = lineKind
                    Case 3 : st.BorderRight = lineKind
                End Select
                Dim lineColor As Color = b.Colors(side)
                If lineColor.IsEmpty Then Continue For
                If xst IsNot Nothing Then
                    Select Case side
                        Case 0 : xst.SetTopBorderColor(XColor(lineColor))
                        Case 1 : xst.SetBottomBorderColor(XColor(lineColor))
                        Case 2 : xst.SetLeftBorderColor(XColor(lineColor))
                        Case 3 : xst.SetRightBorderColor(XColor(lineColor))
                    End Select
                Else
                    Dim index As Short = HColor(lineColor)
                    Select Case side
                        Case 0 : st.TopBorderColor = index
                        Case 1 : st.BottomBorderColor = index
                        Case 2 : st.LeftBorderColor = index
                        Case 3 : st.RightBorderColor = index
                    End Select
                End If
            Next
        End Sub

        Private Function GetFont(ByVal f As ExcelFont) As IFont
            Dim key As String = f.Name & "|" & f.Size & "|" & f.Color.ToArgb()
            Dim font As IFont = Nothing
            If fonts.TryGetValue(key, font) Then Return font
            font = wb.CreateFont()
            If f.Name IsNot Nothing Then font.FontName = f.Name
            If f.Size > 0 Then font.FontHeight = f.Size
            If Not f.Color.IsEmpty Then
                If TypeOf font Is XSSFFont Then
                    DirectCast(font, XSSFFont).SetColor(XColor(f.Color))
                Else
                    font.Color = HColor(f.Color)
                End If
            End If
            fonts.Add(key, font)
            Return font
        End Function

        Private Function XColor(ByVal c As Color) As XSSFColor
            Dim xc As New XSSFColor()
            xc.SetRgb(New Byte() {255, c.R, c.G, c.B})
            Return xc
        End Function

        ''' <summary>The .xls palette index of the colour. A colour the palette lacks takes over a slot that no
        ''' style of this file uses yet, from the top down; once none is left, the nearest colour is used.</summary>
        Private Function HColor(ByVal c As Color) As Short
            Dim pal As HSSFPalette = DirectCast(wb, HSSFWorkbook).GetCustomPalette()
            Dim hc As NPOI.HSSF.Util.HSSFColor = pal.FindColor(c.R, c.G, c.B)
            If hc Is Nothing Then
                While freeSlot >= 8 AndAlso usedSlots.Contains(freeSlot)
                    freeSlot -= 1S
                End While
                If freeSlot >= 8 Then
                    pal.SetColorAtIndex(freeSlot, c.R, c.G, c.B)
                    hc = pal.GetColor(freeSlot)
                    freeSlot -= 1S
                Else
                    hc = pal.FindSimilarColor(c.R, c.G, c.B)
                End If
            End If
            usedSlots.Add(hc.Indexed)
            Return hc.Indexed
        End Function
    End Class

End Module
