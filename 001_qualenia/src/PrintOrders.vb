''' <summary>
''' Lists orders or invoices in a grid, prints them through a local report, saves the report as a
''' PDF and then writes Printed and Picked flags back. SearchOrders turns the radio button, the
''' salesman and area combos and the not-printed box into a query, pads the result to at least 100
''' numbered rows and binds it to the grid through dvOrders. PrintQueue runs a header-and-line query
''' under the same filters, can insert kit component lines, and renders the report and the PDF. It
''' then marks the UIDs held in dsAllOrders, so it depends on the last SearchOrders.
''' btnPrintSelected first saves Picked for the ticked rows and then calls PrintQueue(True). Every
''' print ends with a fresh SearchOrders.
''' </summary>
Public Class PrintOrders
    ''' <summary>
    ''' Holds the last search result, including its padding rows. The padding rows have an empty
    ''' UID, and the loops in PrintQueue and btnPrintSelected stop at the first one.
    ''' </summary>
    Private dsAllOrders As New DataSet
    ''' <summary>
    ''' The grid is bound to this view, so sorting by a column header reorders it. Ticked rows are
    ''' matched back to a UID by reading this view at the same index.
    ''' </summary>
    Private dvOrders As New DataView
    ''' <summary>
    ''' The blank 100-line grid is shown first, and the search replaces it only when it finds rows.
    ''' </summary>
    Private Sub PrintOrders_Load(sender As Object, e As EventArgs) Handles Me.Load
        GenerateBlankLines()
        SearchOrders()

        ReportViewer1.RefreshReport()
    End Sub
    Sub SearchOrders()
        Try
            Dim strSQL As String, ix As Integer
            Dim strDayBefore As String

            Me.Cursor = Cursors.WaitCursor

            ' With AutoGenerateColumns off, only the designer columns stay, and each is mapped to
            ' a field by its position, so columns 0 to 10 must exist. Column 2 shows PackSlip for
            ' orders and InvNo for invoices.
            DataGridOrders.DataSource = Nothing
            DataGridOrders.AutoGenerateColumns = False
            DataGridOrders.Columns(0).DataPropertyName = "Lne"
            DataGridOrders.Columns(1).DataPropertyName = "DueDate"
            DataGridOrders.Columns(2).DataPropertyName = "PackSlip"
            DataGridOrders.Columns(2).HeaderText = "PackSlip"
            If radInvoice.Checked = True Then
                DataGridOrders.Columns(2).DataPropertyName = "InvNo"
                DataGridOrders.Columns(2).HeaderText = "Invoice"
            End If
            DataGridOrders.Columns(3).DataPropertyName = "CustCode"
            DataGridOrders.Columns(4).DataPropertyName = "Name"
            DataGridOrders.Columns(5).DataPropertyName = "OrderNo"
            DataGridOrders.Columns(6).DataPropertyName = "Printed"
            DataGridOrders.Columns(7).DataPropertyName = "Salesman"
            DataGridOrders.Columns(8).DataPropertyName = "Total"
            DataGridOrders.Columns(9).DataPropertyName = "Status"
            DataGridOrders.Columns(10).DataPropertyName = "Picked"

            share.establishDBConnection()
            strSQL = ""
            If radInvoice.Checked = True Then
                ' Invoice mode looks back 90 days from now. The cutoff is written as
                ' day/abbreviated month/year between # delimiters so the query reads it as a date
                ' literal rather than as a number.
                strDayBefore = Format(DateAdd(DateInterval.Day, -90, Now), "dd/MMM/yyyy")
                strSQL = "Select UID, ID, DueDate, CustCode, Name, OrderNo, InvNo, Status, "
                strSQL &= "Printed, Total, Salesman, Area, Picked "
                strSQL &= "from Pbstrans where duedate > #" & strDayBefore & "# and trntype = 'IE' "
            Else
                strSQL = "Select UID, ID, DueDate, CustCode, Name, OrderNo, PackSlip, Status, "
                strSQL &= "Printed, Total, Salesman, Area, Picked "
                ' Order mode takes every ID starting with CO, using the * wildcard, and has no
                ' date limit.
                strSQL &= "from Pbstrans where ID Like 'CO*' "
            End If
            ' Index 0 means no filter. Otherwise only the first space-separated word of the entry
            ' is used as the code, so "AB Some Name" becomes "AB".
            If cboOrdSman.SelectedIndex > 0 Then
                strSQL &= " and Salesman = '" & SqlLiteral(cboOrdSman.Text.Split(" "c)(0)) & "' "
            End If

            If cboOrdArea.SelectedIndex > 0 Then
                strSQL &= " and Area = '" & SqlLiteral(cboOrdArea.Text.Split(" "c)(0)) & "' "
            End If

            If chkNotPrinted.Checked = True Then strSQL &= " and printed = False "

            strSQL &= " Order By UID"

            ' DoEvents lets the label paint before the query blocks the UI thread.
            lblLoading.Visible = True
            lblLoading.BringToFront()
            Application.DoEvents()

            If radInvoice.Checked = True Then
                ' Invoices are read from pbsDB and orders from pboDB, and the later updates use
                ' the same split.
                dsAllOrders = pdb.GetDS(strSQL, pbsDB, "Pbstrans")
            Else
                dsAllOrders = pdb.GetDS(strSQL, pboDB, "Pbstrans")
            End If
            ' A result with no tables is treated as a connection failure. An empty table gets the
            ' blank grid instead.
            If dsAllOrders.Tables.Count > 0 Then
                If dsAllOrders.Tables(0).Rows.Count > 0 Then
                    lblOrdercnt.Text = "Total Transactions: " & dsAllOrders.Tables(0).Rows.Count
                    ' The loop runs from 0 to 99 minus the row count, so it adds the missing rows.
                    ' For example, 37 rows get 63 more to make 100. At 100 or more rows the upper
                    ' bound is negative and nothing is added.
                    For ix = 0 To 99 - dsAllOrders.Tables(0).Rows.Count
                        dsAllOrders.Tables(0).Rows.Add()
                    Next
                    ' Lne is added after the padding so that padded rows are numbered too, from 1
                    ' to the total.
                    dsAllOrders.Tables(0).Columns.Add("Lne")
                    For ix = 0 To dsAllOrders.Tables(0).Rows.Count - 1
                        dsAllOrders.Tables(0).Rows(ix)("Lne") = ix + 1
                    Next
                    dvOrders.Table = dsAllOrders.Tables(0)
                    DataGridOrders.DataSource = dvOrders
                Else
                    ' nothing exist - generate blank lines
                    GenerateBlankLines()
                End If
            Else
                MsgBox("Error Connecting to database...", MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical)
        End Try

        ' Runs after the Try block, so the label and cursor are reset even after an error.
        lblLoading.Visible = False
        Application.DoEvents()
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Builds 100 rows with Lne 1 to 100 and UID 0, and binds the grid to this table directly
    ''' instead of to dvOrders. It does not change dsAllOrders.
    ''' </summary>
    Sub GenerateBlankLines()
        ' Int16 is enough because the index never goes past 99.
        Dim ix As Int16
        BlankDS.Reset()
        BlankDS.Tables.Add()
        BlankDS.Tables(0).Columns.Add("Lne")
        BlankDS.Tables(0).Columns.Add("UID")
        For ix = 0 To 99
            BlankDS.Tables(0).Rows.Add()
            BlankDS.Tables(0).Rows(ix)("Lne") = ix + 1
            BlankDS.Tables(0).Rows(ix)("UID") = 0
        Next
        DataGridOrders.DataSource = BlankDS.Tables(0)
        lblOrdercnt.Text = "Total Transactions: 0 "
    End Sub
    Private BlankDS As New DataSet
    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' literal, so O'Brien becomes
    ''' O''Brien. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlLiteral(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
    Private Sub btnDisplay_Click(sender As Object, e As EventArgs) Handles btnDisplay.Click
        SearchOrders()
    End Sub

    ''' <summary>
    ''' When OnlySelectedYN is True, the query takes the rows with picked = true and ignores the
    ''' not-printed box. When it is False, the same filters as the grid search apply.
    ''' </summary>
    Sub PrintQueue(OnlySelectedYN As Boolean)
        Try
            Dim strSQL As String = "", strUpdate As String = "", strOrderBy As String
            Me.Cursor = Cursors.WaitCursor

            share.establishDBConnection()

            strSQL = ""
            strSQL = "Select pbstrans.id,pbstrans.userid, pbstrans.duedate, pbstrans.name, pbstrans.custcode, pbstrans.billto,"
            strSQL &= "pbstrans.address1,pbstrans.address2,pbstrans.address3,pbstrans.delnme,pbstrans.delad1,pbstrans.delad2,"
            strSQL &= "pbstrans.delad3,pbstrans.packslip, pbstrans.invno, pbstrans.orderno, pbstrans.reference, pbstrans.salesman, "
            strSQL &= "pbstrans.area,pbstrans.subtotal,pbstrans.freight, pbstrans.gst, pbstrans.total,pbstrans.courier,"
            strSQL &= "pbstrans.connote,pbstrans.cartons,pbstrans.weight,pbstrans.message, stktrans.lne, stktrans.part, stktrans.desc, "
            strSQL &= "stktrans.ord, stktrans.supp, stktrans.bkord, "
            strSQL &= "stktrans.location, stktrans.refprice, stktrans.disc, stktrans.price, stktrans.nett "
            ' The inner join returns one row per stock line, so the header fields repeat on every
            ' line of a transaction. A transaction with no stock lines is left out.
            strSQL &= "from (pbstrans inner join stktrans on stktrans.id = pbstrans.id) "
            If radInvoice.Checked = True Then
                Dim strDayBefore = Format(DateAdd(DateInterval.Day, -90, Now), "dd/MMM/yyyy")
                strSQL &= " where pbstrans.duedate > #" & strDayBefore & "# and pbstrans.trntype = 'IE' "
            Else
                strSQL &= "where pbstrans.trntype = 'CO' "
            End If

            If cboOrdSman.SelectedIndex > 0 Then
                strSQL &= " and pbstrans.Salesman = '" & SqlLiteral(cboOrdSman.Text.Split(" "c)(0)) & "' "
            End If

            If cboOrdArea.SelectedIndex > 0 Then
                strSQL &= " and pbstrans.Area = '" & SqlLiteral(cboOrdArea.Text.Split(" "c)(0)) & "' "
            End If
            If OnlySelectedYN = True Then
                strSQL &= " and pbstrans.picked = true "
            Else
                If chkNotPrinted.Checked = True Then strSQL &= " and pbstrans.printed = False "
            End If
            ' With both sort boxes ticked the order is custcode, orderno, UID, lne. UID and lne
            ' always come last, so the lines of one transaction stay together and in order.
            strOrderBy = ""
            If chkSortByCustomer.Checked = True Then strOrderBy = " pbstrans.custcode, "
            If chkSortByOrdNo.Checked = True Then strOrderBy &= " pbstrans.orderno, "
            strOrderBy &= " pbstrans.UID, stktrans.lne asc"

            strSQL &= " Order By " & strOrderBy

            lblLoading.Visible = True
            Application.DoEvents()

            Dim dtPermanentPBSTRANS As New DataTable
            Dim dtPrtInfo As New DataTable, dtPbsInfo As New DataTable

            If radInvoice.Checked = True Then
                dtPermanentPBSTRANS = pdb.GetDS(strSQL, pbsDB, "Pbstrans").Tables(0)
            Else
                dtPermanentPBSTRANS = pdb.GetDS(strSQL, pboDB, "Pbstrans").Tables(0)
            End If

            ' check if kits are required
            If chkIncKit.Checked = True Then
                Dim ix As Integer = 0
                Dim dsKitList As New DataTable, dsKit As New DataSet
                While ix < dtPermanentPBSTRANS.Rows.Count
                    With dtPermanentPBSTRANS.Rows(ix)
                        ' Appending "" turns a DBNull Part into an empty string, and > "" then
                        ' means the part is not blank.
                        If Trim(.Item("Part") & "") > "" Then
                            If Mid(Trim(.Item("Part") & ""), 1, 3) <> "***" Then
                                ' Get the primary kit details and display below here
                                strSQL = "Select kit.KitCode, kit.kitpart, kit.kitqty, product.oem, product.location, product.descr, "
                                strSQL &= "product.prefsupp, product.instkqty "
                                strSQL &= "from (Kit left join product on kit.kitpart = product.part) "
                                strSQL &= "where kit.KitCode = '" & SqlLiteral(Trim(.Item("Part") & "")) & "' and kit.KitPart > '.' "

                                dsKit = pdb.GetDS(Trim(strSQL), pbsDB, "product")
                                If dsKit.Tables.Count > 0 Then
                                    dsKitList = dsKit.Tables(0).Copy
                                    Dim ix2 As Integer
                                    ' Components go in directly below their kit line at ix+1, ix+2
                                    ' and so on. A kit at row 4 with 3 components fills rows 5 to
                                    ' 7, those rows are then skipped, and row 8 is the next
                                    ' original line.
                                    Dim idx As Integer = ix
                                    For ix2 = 0 To dsKitList.Rows.Count - 1
                                        idx = idx + 1
                                        dtPermanentPBSTRANS.Rows.InsertAt(dtPermanentPBSTRANS.NewRow, idx)
                                        ' Add line here.....
                                        With dtPermanentPBSTRANS.Rows(idx)
                                            ' Copying ID and Lne from the kit line makes each
                                            ' component group with its parent line in the report.
                                            .Item("ID") = Trim(dtPermanentPBSTRANS.Rows(ix)("ID") & "")
                                            .Item("Lne") = Trim(dtPermanentPBSTRANS.Rows(ix)("Lne") & "")
                                            .Item("Part") = "*** " & Trim(dsKitList.Rows(ix2)("KitPart") & "")
                                            .Item("Desc") = Mid(Trim(dsKitList.Rows(ix2)("descr") & ""), 1, 30)
                                            ' The component quantity is the kit quantity times the
                                            ' parent's supplied quantity, so 2 per kit and 3
                                            ' supplied gives 6. Val turns blanks into 0.
                                            .Item("Supp") = Val(dsKitList.Rows(ix2)("KitQty") & "") * Val(dtPermanentPBSTRANS.Rows(ix)("Supp") & "")
                                            ' The price fields are nulled so component lines carry
                                            ' no amounts.
                                            .Item("Ord") = DBNull.Value
                                            .Item("Location") = Trim(dsKitList.Rows(ix2)("Location") & "")
                                            .Item("Price") = DBNull.Value
                                            .Item("RefPrice") = DBNull.Value
                                            .Item("Disc") = DBNull.Value
                                            .Item("Nett") = DBNull.Value
                                            ' Puts the preferred supplier and stock quantity in
                                            ' front of the description, which was cut to 30
                                            ' characters first, so the result can be longer. The
                                            ' ": " is added before Trim, so supplier "abc" with 12
                                            ' in stock gives "{ABC:12}  Widget".
                                            .Item("Desc") = "{" & UCase(Trim(dsKitList.Rows(ix2)("PrefSupp") & ": ")) & Val(Trim(dsKitList.Rows(ix2)("InStkQty") & "")) & "}  " & .Item("Desc")
                                            ' When an OEM code exists, it is shown in place of the
                                            ' kit part number.
                                            If Trim(dsKitList.Rows(ix2)("OEM") & "") > "" Then
                                                .Item("Part") = "*** " & UCase(Trim(dsKitList.Rows(ix2)("OEM") & ""))
                                            End If
                                        End With
                                    Next
                                End If
                            End If
                        End If
                    End With
                    ix += 1
                End While
            End If


            ' The info and pbsinfo tables are always read from pbsDB, in both modes.
            strSQL = "Select name, address1, address2, address3, phone, fax, pricesupp, pbsdate, tradnote1, tradnote2, tradnote3, tradnote4,internet from info"
            dtPrtInfo = pdb.GetDS(strSQL, pbsDB, "info").Tables(0)
            strSQL = "Select soemailfile, emailInvoicelayout, abn, packconversion from pbsinfo"
            dtPbsInfo = pdb.GetDS(strSQL, pbsDB, "pbsinfo").Tables(0)
            ' With no rows, the code jumps to SkipThisProcess, so nothing is rendered and no flags
            ' are written. SearchOrders still runs after the Try block.
            If dtPermanentPBSTRANS.Rows.Count > 0 Then
                ReportViewer1.LocalReport.DataSources.Clear()
                ReportViewer1.ProcessingMode = Microsoft.Reporting.WinForms.ProcessingMode.Local
                ' The layout name comes from the main form's combo. In invoice mode, "A4" uses
                ' inv_A4.rdl from the startup folder if it exists and otherwise inv.rdl. Order
                ' mode works the same way with the co_ prefix.
                Dim strReportDef As String = My.Forms.qualenia.cboOrderDef.Text
                If radInvoice.Checked = True Then
                    If System.IO.File.Exists(Application.StartupPath & "\inv_" & strReportDef & ".rdl") = True Then
                        strReportDef = "\inv_" & strReportDef & ".rdl"
                    Else
                        strReportDef = "\inv.rdl"
                    End If
                Else
                    If System.IO.File.Exists(Application.StartupPath & "\co_" & strReportDef & ".rdl") = True Then
                        strReportDef = "\co_" & strReportDef & ".rdl"
                    Else
                        strReportDef = "\co.rdl"
                    End If
                End If
                ReportViewer1.LocalReport.ReportPath = Application.StartupPath & strReportDef
                ' These data source names must match the dataset names inside the .rdl file.
                ReportViewer1.LocalReport.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource("pbstrans", dtPermanentPBSTRANS))
                ReportViewer1.LocalReport.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource("info", dtPrtInfo))
                ReportViewer1.LocalReport.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource("pbsinfo", dtPbsInfo))

                ReportViewer1.RefreshReport()
                ExportToPDF()
            Else
                MsgBox("No Orders to print...", MsgBoxStyle.Information)
                GoTo SkipThisProcess
            End If

            ' generate the update file

            Dim dsExport As New DataSet

            ' Each row gives a UID with Printed set True and Picked set False. The whole set goes
            ' to UpdatePBSData in one call.
            dsExport.Tables.Add("Pbstrans")
            dsExport.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
            dsExport.Tables(0).Columns.Add("Printed", Type.GetType("System.Boolean"))
            dsExport.Tables(0).Columns.Add("Picked", Type.GetType("System.Boolean"))

            Dim ixOrd = 0, dgRow As DataRow, myRow As DataRow
            ' Walks dsAllOrders, the list from the last search, not the printed rows. It stops at
            ' the first empty UID, which marks the start of the padding.
            For ixOrd = 0 To dsAllOrders.Tables(0).Rows.Count - 1
                If dsAllOrders.Tables(0).Rows(ixOrd)("UID").ToString <> "" Then
                    If OnlySelectedYN = True Then
                        ' Grid rows and their UID are both read through dvOrders by the same
                        ' index, so they match in whatever order the grid shows them.
                        If DataGridOrders.Rows(ixOrd).Cells("picked").Value = True Then
                            myRow = dsExport.Tables(0).NewRow
                            myRow("UID") = Val(dvOrders.Item(ixOrd)("UID"))
                            myRow("Printed") = True
                            myRow("Picked") = False
                            dsExport.Tables(0).Rows.Add(myRow)
                        End If
                    Else
                        dgRow = dsExport.Tables(0).NewRow
                        dgRow("UID") = Val(dsAllOrders.Tables(0).Rows(ixOrd)("UID"))
                        dgRow("Printed") = True
                        dgRow("Picked") = False
                        dsExport.Tables(0).Rows.Add(dgRow)
                    End If
                Else
                    Exit For
                End If
            Next

            Dim strAns As String = ""
            If radInvoice.Checked = True Then
                strAns = pdb.UpdatePBSData(dsExport, pbsDB)
            Else
                strAns = pdb.UpdatePBSData(dsExport, pboDB)
            End If
            ' A reply that starts with "!" is treated as an error and shown to the user.
            If Mid(strAns, 1, 1) = "!" Then
                MsgBox(strAns, MsgBoxStyle.Critical)
            End If


SkipThisProcess:
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
        ' Always re-runs the search, even after an error, so the grid shows the new flags.
        SearchOrders()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Renders the loaded report to a PDF byte array and writes it to PrintedOrders.pdf under the
    ''' PDF subfolder of the order import location. It then opens that file. It has to run after
    ''' RefreshReport in PrintQueue, because it renders whatever report is loaded.
    ''' </summary>
    Private Sub ExportToPDF()
        Dim b() As Byte
        Dim warning() As Microsoft.Reporting.WinForms.Warning = Nothing
        Dim streamIds() As String = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing

        ' Prepares the PDF folder before the file is written.
        My.Forms.qualenia.checkExportDirectories(Trim((My.Forms.qualenia.txtOrderImportLocation.Text & "\PDF")))

        b = ReportViewer1.LocalReport.Render("PDF", Nothing, mimeType, encoding, extension, streamIds, warning)
        ' FileMode.Create replaces the file on every print.
        Dim fs As New IO.FileStream(My.Forms.qualenia.txtOrderImportLocation.Text & "\PDF\" & "PrintedOrders.pdf", IO.FileMode.Create)
        fs.Write(b, 0, b.Length)
        fs.Close()
        My.Forms.qualenia.openWithDesktop(My.Forms.qualenia.txtOrderImportLocation.Text & "\PDF\PrintedOrders.pdf")
    End Sub

    ''' <summary>
    ''' Changing any filter runs the query again straight away.
    ''' </summary>
    Private Sub cboOrdSman_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboOrdSman.SelectedIndexChanged
        SearchOrders()
    End Sub

    Private Sub cboOrdArea_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboOrdArea.SelectedIndexChanged
        SearchOrders()
    End Sub

    Private Sub chkNotPrinted_CheckedChanged(sender As Object, e As EventArgs) Handles chkNotPrinted.CheckedChanged
        SearchOrders()
    End Sub

    Private Sub btnPrintOrders_Click(sender As Object, e As EventArgs) Handles btnPrintOrders.Click

        PrintQueue(False)
    End Sub

    ''' <summary>
    ''' Works in two steps. First it stores Picked=True and Printed=False for the ticked grid rows,
    ''' and then PrintQueue(True) prints the rows whose picked flag is true in the database. If
    ''' nothing is ticked, no update is made, but PrintQueue still runs.
    ''' </summary>
    Private Sub btnPrintSelected_Click(sender As Object, e As EventArgs) Handles btnPrintSelected.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim ds As New DataSet, strResult As String
            ds.Tables.Add("Pbstrans")
            ds.Tables(0).Columns.Add("UID", Type.GetType("System.Double"))
            ds.Tables(0).Columns.Add("Picked", Type.GetType("System.Boolean"))
            ds.Tables(0).Columns.Add("Printed", Type.GetType("System.Boolean"))
            Dim ix = 0, dgRow As DataRow
            For ix = 0 To dsAllOrders.Tables(0).Rows.Count - 1
                ' Stops at the first padding row, whose UID is empty.
                If dsAllOrders.Tables(0).Rows(ix)("UID").ToString > "" Then
                    ' check the datagrids 
                    If DataGridOrders.Rows(ix).Cells("picked").Value = True Then
                        dgRow = ds.Tables(0).NewRow
                        dgRow("UID") = Val(dvOrders.Item(ix)("UID"))
                        dgRow("Picked") = True
                        dgRow("Printed") = False
                        ds.Tables(0).Rows.Add(dgRow)
                    End If
                Else
                    Exit For
                End If
            Next
            If ds.Tables(0).Rows.Count > 0 Then
                strResult = ""
                If radInvoice.Checked = True Then
                    strResult = pdb.UpdatePBSData(ds, pbsDB)
                Else
                    strResult = pdb.UpdatePBSData(ds, pboDB)
                End If
                If Mid(strResult, 1, 1) = "!" Then
                    MsgBox(strResult, MsgBoxStyle.Critical)
                    Me.Cursor = Cursors.Default
                    ' On an error reply the print step is skipped.
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical) : Me.Cursor = Cursors.Default : Exit Sub
        End Try
        Me.Cursor = Cursors.Default
        PrintQueue(True)
    End Sub

    Private Sub DataGridOrders_SortCompare(sender As Object, e As DataGridViewSortCompareEventArgs) Handles DataGridOrders.SortCompare

    End Sub


    ''' <summary>
    ''' After a header sort, the filter hides rows without a custcode, which removes the padding
    ''' rows because a null never passes the comparison. The grid is then rebound to the view.
    ''' </summary>
    Private Sub DataGridOrders_Sorted(sender As Object, e As EventArgs) Handles DataGridOrders.Sorted
        dvOrders.RowFilter = "custcode > ''"
        DataGridOrders.DataSource = dvOrders
    End Sub


    Private Sub DataGridOrders_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridOrders.CellContentClick

    End Sub
End Class
