' Exports Product rows from the folder chosen in cmbMonths as an Excel sheet written to the
' response. The group-sorted rows are first expanded inside the DataTable with group headers,
' subtotals, blank separators and a grand total. The styling pass later recognises those rows by
' the text in the first column. The sheet then gets a frozen header row, print settings and page
' headers from Info's Name and PbsDate before being saved.
Imports System.Web.UI
Imports GemBox.Spreadsheet
Imports System.Drawing

Public Class XLReport
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack Then
            XLData()
        End If
    End Sub


    Private Sub XLData()
        Dim pos As New DraleRex
        Dim dsData, dsPbsInfo As DataTable
        Dim i As Integer
        Dim rowNew As DataRow
        Dim grpCode As String
        Dim nextGrpCode As String
        Dim sqlText As String
        Dim filesPath As String
        Dim sw As New Stopwatch()
        Dim strSQL As String

        grpCode = ""
        nextGrpCode = ""

        If cmbMonths.Text = "Current" Then
            filesPath = "\pbsvb"
        Else
            filesPath = "\pbsvb\" & cmbMonths.Text
        End If
        strSQL = "Select Name, PbsDate from Info"
        dsPbsInfo = pos.GetPBSData(strSQL, "Info", filesPath).Tables(0)

        ' Ordering by GrpCode then Part keeps each group contiguous, which the loop below relies
        ' on when it compares neighbouring rows.
        sqlText = "Select top 40000 GrpCode ,Part, Descr as Description, BarCode,CurrCost, LastCost, AveCost,InStkQty,  AveCost*InStkQty as Total,SalQtyYtd, SalQtyLY, CreateDate from Product Order By GrpCode, Part"

        dsData = pos.GetPBSData(sqlText, "Product", filesPath).Tables(0)
        grpCode = ""

        i = 0
        ' Reading Rows(0) assumes at least one product row. Removing apostrophes keeps the quoted
        ' literal in the Compute filters well formed.
        grpCode = Trim(dsData.Rows(i)("GrpCode") & "").Replace("/", "").Replace(".", "").Replace(";", "").Replace("'", "")

        rowNew = dsData.NewRow
        rowNew("GrpCode") = "Group: " & grpCode
        ' The first header is inserted before row 0, so i moves to 1 to land back on the first
        ' product row.
        dsData.Rows.InsertAt(rowNew, i)
        i = i + 1
        ' With codes A, A, B: i=1 sees A then A and moves on. i=2 sees A then B, inserts SubTotal,
        ' a blank row and Group: B, and steps over each of them. The rows become header, A, A,
        ' SubTotal, blank, Group: B, B, and the loop ends before the last row, which has no
        ' successor.
        While i < dsData.Rows.Count - 1
            grpCode = Trim(dsData.Rows(i)("GrpCode") & "").Replace("/", "").Replace(".", "").Replace(";", "").Replace("'", "")
            nextGrpCode = Trim(dsData.Rows(i + 1)("GrpCode") & "").Replace("/", "").Replace(".", "").Replace(";", "").Replace("'", "")
            If nextGrpCode <> grpCode Then
                rowNew = dsData.NewRow
                ' The filter matches only product rows, because inserted rows carry Group:,
                ' SubTotal or empty text in GrpCode.
                rowNew("Total") = dsData.Compute("Sum(Total)", "GrpCode ='" & grpCode & "'")
                rowNew("GrpCode") = "SubTotal"
                dsData.Rows.InsertAt(rowNew, i + 1)
                i = i + 1
                rowNew = dsData.NewRow
                rowNew("GrpCode") = ""
                dsData.Rows.InsertAt(rowNew, i + 1)
                i = i + 1
                rowNew = dsData.NewRow
                rowNew("GrpCode") = "Group: " & nextGrpCode
                dsData.Rows.InsertAt(rowNew, i + 1)
                i = i + 1

            End If
            i = i + 1
        End While

        ' The last group never meets a different next code inside the loop, so its subtotal is
        ' appended here using the final row's code.
        grpCode = Trim(dsData.Rows(dsData.Rows.Count - 1)("GrpCode") & "").Replace("/", "").Replace(".", "").Replace(";", "").Replace("'", "")
        rowNew = dsData.NewRow
        rowNew("Total") = dsData.Compute("Sum(Total)", "GrpCode ='" & grpCode & "'")
        rowNew("GrpCode") = "SubTotal"
        dsData.Rows.Add(rowNew)
        i = i + 1
        rowNew = dsData.NewRow
        ' Excluding SubTotal rows keeps each group from being counted twice, and header and blank
        ' rows add nothing because their Total is null.
        rowNew("Total") = dsData.Compute("Sum(Total)", "GrpCode Is Null Or GrpCode <> 'SubTotal'")
        rowNew("GrpCode") = "Total"
        dsData.Rows.Add(rowNew)
        i = i + 1

        sw.Start()
        ' Specify License Key before creating ExcelFile instance.
        SpreadsheetInfo.SetLicense("YOUR-LICENSE-KEY")
        ' Create a new ExcelFile
        Dim ef As New ExcelFile
        ' Add a new worksheet to the document.
        Dim ws As ExcelWorksheet = ef.Worksheets.Add("Report")
        Dim cell As ExcelCell
        Dim hf As SheetHeaderFooter = ws.HeadersFooters
        ' Freezing at A2 keeps worksheet row 0, the column-name row, visible while scrolling.
        ws.Panes = New WorksheetPanes(PanesState.Frozen, 0, 1, "A2", PanePosition.BottomLeft)

        ws.Columns(1).Width = 4080
        ws.Columns(2).Width = 4080 + 3570
        ws.Columns(3).Width = 3570
        ws.Columns(8).Width = 3570
        ws.Columns(11).Width = 2550

        ' Row 0 receives the column names, so the data rows start at row 1 as i advances.
        i = 0
        For j As Integer = 0 To dsData.Columns.Count - 1
            cell = ws.Cells(i, j)
            cell.Value = dsData.Columns(j).ColumnName
            cell.Style.Font.Name = "Arial"
            cell.Style.Font.Size = 180
            cell.Style.FillPattern.SetSolid(ColorTranslator.FromHtml("#4c68a2"))
            cell.Style.Font.Color = Color.White
            cell.Style.Borders.SetBorders(MultipleBorders.Outside, Color.Silver, LineStyle.Thin)
            cell.Style.HorizontalAlignment = HorizontalAlignmentStyle.Center
        Next
        For ItemRow As Integer = 0 To dsData.Rows.Count - 1
            i = i + 1
            For CellCols As Integer = 0 To dsData.Columns.Count - 1
                cell = ws.Cells(i, CellCols)

                ' Item(0) is GrpCode, so the marker text from the insertion pass picks the style.
                ' Total gets the header colours, SubTotal a light blue fill and Group: rows a
                ' larger font.
                If (dsData.Rows(ItemRow).Item(0) & "" = "Total") Then
                    cell.Style.Font.Name = "Arial"
                    cell.Style.Font.Size = 180
                    cell.Style.FillPattern.SetSolid(ColorTranslator.FromHtml("#4c68a2"))
                    cell.Style.Font.Color = Color.White
                    cell.Style.Borders.SetBorders(MultipleBorders.Outside, Color.Silver, LineStyle.Thin)
                End If

                If (dsData.Rows(ItemRow).Item(0) & "" = "SubTotal") Then
                    cell.Style.Font.Name = "Arial"
                    cell.Style.Font.Size = 180
                    cell.Style.FillPattern.SetSolid(Color.LightBlue)
                    cell.Style.Font.Color = Color.Black
                    cell.Style.Borders.SetBorders(MultipleBorders.Outside, Color.Silver, LineStyle.Thin)
                End If
                If Mid(Trim(dsData.Rows(ItemRow).Item(0) & ""), 1, 6) = "Group:" Then
                    cell.Style.Font.Name = "Arial"
                    cell.Style.Font.Size = 220
                End If
                cell.Value = dsData.Rows(ItemRow).Item(CellCols)
                cell.Style.Borders.SetBorders(MultipleBorders.Outside, Color.Silver, LineStyle.Thin)
            Next
        Next

        ws.NamedRanges.SetPrintTitles(ws.Rows(0), 1)

        ws.PrintOptions.FitWorksheetWidthToPages = 1
        ws.ViewOptions.ShowGridLines = True
        ws.PrintOptions.PrintGridlines = True
        ws.PrintOptions.Portrait = False
        ws.PrintOptions.HorizontalCentered = True

        ' The area ends at column L, the twelfth selected column, and at row Count+1 because Excel
        ' rows are 1-based and the header takes row 1; for example, 7 table rows give A1:L8.
        ws.NamedRanges.SetPrintArea(ws.Cells.GetSubrange("A1", "L" + Trim(Str(dsData.Rows.Count + 1))))
        ws.Cells.GetSubrange("A1", "L" + Trim(Str(dsData.Rows.Count + 1))).Merged = False
        hf.FirstPage.Header.LeftSection.Append(" Product Report ")
        hf.DefaultPage.Header.LeftSection.Append(" Product Report ")
        ' Info's first row supplies the centre and right header on the first page and on all other
        ' pages.
        hf.FirstPage.Header.CenterSection.Append(dsPbsInfo.Rows(0)("Name"))
        hf.DefaultPage.Header.CenterSection.Append(dsPbsInfo.Rows(0)("Name"))
        hf.FirstPage.Header.RightSection.Append(dsPbsInfo.Rows(0)("PbsDate"))
        hf.DefaultPage.Header.RightSection.Append(dsPbsInfo.Rows(0)("PbsDate"))

        hf.FirstPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.PrintDate)
        hf.DefaultPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.PrintDate)
        hf.FirstPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.PageCount)
        hf.DefaultPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.PageCount)
        sw.Stop()
        Response.ClearContent()
        Response.ClearHeaders()

        ' format is fixed to XLS, so only the Excel branch runs and the file is sent inline as
        ' test.xls.
        Dim format As String = "XLS"

        Try
            If UCase(format) = "PDF" Then
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=test.pdf")

                ef.Save(Response, "Test.pdf")
            End If
            If UCase(format) = "XLS" Then
                Response.ContentType = "application/vnd.ms-excel"
                Response.AddHeader("Content-Disposition", "inline; filename=test.xls")

                ef.Save(Response, "Test.xls")
            End If
            If format = "XPS" Then
                Response.ContentType = "application/vnd.ms-xpsdocument"
                Response.AddHeader("Content-Disposition", "inline; filename=test.xps")
                ef.Save(Response, "Test.xps")
            End If

        Catch ex As Exception
        End Try
        ' Any exception from saving is caught above, so the response is still flushed and closed.
        Response.Flush()
        Response.Close()

    End Sub

End Class
