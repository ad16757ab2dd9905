' Turns the form's current invoice tables into one text transaction for the PBS side. The item
' lines in StktransDT are first cut down to Part and UID and passed through pdb.GetXDS. Returned
' rows with a blank or zero UID can be queued as new Product rows and written with
' pdb.UpdatePBSData before anything else is sent. The item lines and the first row of PbstransDT
' are then flattened into "~_"-joined field lists, each headed by a row of field names, and the
' two blocks are joined with "~~". The IE object is loaded with that text and processed, and any
' exception inside the method is caught and returned as a string starting with "!".
Imports System
Imports System.IO.File
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports PbsDBsvr
Imports DraleRex
Imports Microsoft.Win32
Imports Microsoft.Reporting.WinForms
Imports System.Drawing.Printing

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates any missing parts, then sends one invoice with its item lines as a single
    ''' transaction string. Returns the transaction id, or a status or exception message starting
    ''' with "!".
    ''' </summary>
    Function importNetoInvoice() As String
        Try
            Dim stkitemsDS As DataSet
            Dim stkitemsDT As DataTable
            Dim updateDT As DataTable
            ' Get Products from PBS for UID
            stkitemsDT = New DataTable
            ' Copy gives stkitemsDT the same columns and rows as StktransDT, so columns can be
            ' removed from the copy while the loop walks StktransDT's own column collection, which
            ' the removal never touches.
            stkitemsDT = StktransDT.Copy
            Dim colname As String = ""
            For Each stkdc As DataColumn In StktransDT.Columns
                ' LCase makes the test case-insensitive, so columns named "PART" or "Uid" are kept
                ' as well; every other column is dropped from the copy.
                colname = LCase(stkitemsDT.Columns(stkdc.ColumnName).ToString)
                If colname <> "part" And colname <> "uid" Then
                    stkitemsDT.Columns.Remove(stkdc.ColumnName)
                End If
            Next
            stkitemsDS = New DataSet
            stkitemsDT.TableName = "Product"
            stkitemsDS.Tables.Add(stkitemsDT.Copy)
            ' The reduced table is sent as "Product" keyed on "Part". The returned set replaces
            ' stkitemsDS, and only its first table is read below.
            stkitemsDS = pdb.GetXDS(stkitemsDS, pbsDB, "Product", "Part", "")
            ' Columns added by name alone are String columns, so prices and costs from the invoice
            ' lines are stored as text; these column names are the Product fields passed to
            ' UpdatePBSData.
            updateDT = New DataTable
            updateDT.Columns.Add("UID")
            updateDT.Columns.Add("Part")
            updateDT.Columns.Add("Descr")
            updateDT.Columns.Add("Price1")
            updateDT.Columns.Add("CurrCost")
            updateDT.Columns.Add("LastCost")
            updateDT.Columns.Add("AveCost")
            updateDT.Columns.Add("Taxcode")
            updateDT.Columns.Add("GrpCode")
            updateDT.Columns.Add("Codefield")
            updateDT.Columns.Add("CreateDate")
            Dim irc As Integer = 0
            For irc = 0 To stkitemsDS.Tables(0).Rows.Count - 1
                ' Val of the value joined with "" turns DBNull, blank and non-numeric text all
                ' into 0, so each of these counts as a missing UID.
                If Val(stkitemsDS.Tables(0).Rows(irc).Item("UID") & "") = 0 Then
                    ' Pairs each returned row with the invoice line at the same index. A part is
                    ' queued for creation only when its UID is blank or 0 and its Part is not blank
                    ' and matches the invoice line in that position. Rows whose positions do not
                    ' match are skipped.
                    If Trim(stkitemsDS.Tables(0).Rows(irc).Item("Part") & "") > "" And Trim(stkitemsDS.Tables(0).Rows(irc).Item("Part") & "") = Trim(StktransDT.Rows(irc).Item("Part") & "") Then
                        Dim updaterow As DataRow
                        updaterow = updateDT.NewRow
                        updaterow.Item("UID") = 0
                        updaterow.Item("Part") = StktransDT.Rows(irc).Item("Part")
                        updaterow.Item("Descr") = StktransDT.Rows(irc).Item("Description")
                        updaterow.Item("Price1") = StktransDT.Rows(irc).Item("Price")
                        updaterow.Item("CurrCost") = StktransDT.Rows(irc).Item("Cost")
                        updaterow.Item("LastCost") = StktransDT.Rows(irc).Item("Cost")
                        updaterow.Item("AveCost") = StktransDT.Rows(irc).Item("Cost")
                        ' Every new part gets tax code "G", group "NEW" and Codefield "ADDNETO";
                        ' Price1 comes from the line's Price, and all three cost fields come from
                        ' its Cost.
                        updaterow.Item("Taxcode") = "G"
                        updaterow.Item("GrpCode") = "NEW"
                        updaterow.Item("Codefield") = "ADDNETO"
                        ' Stored as text in the current culture's short date format.
                        updaterow.Item("CreateDate") = Now.ToShortDateString
                        updateDT.Rows.Add(updaterow)
                    End If
                End If
            Next
            If updateDT.Rows.Count > 0 Then
                Dim resultsDS As New DataSet
                updateDT.TableName = "Product"
                resultsDS.Tables.Add(updateDT.Copy)
                ' A "!" result is thrown and then caught at the end, which adds another "!": a
                ' result of "!dup" comes back as "!!Adding New Parts: !dup", and no transaction is
                ' sent.
                Dim result As String = pdb.UpdatePBSData(resultsDS, pbsDB)
                If Mid(result, 1, 1) = "!" Then
                    Throw New ArgumentException("!Adding New Parts: " & result)
                End If
            End If

            'get pbs StockTransaction Details
            Dim pbsTransstrarr(15) As String
            Dim qNewITLst As New List(Of String)
            pbsTransstrarr(0) = "UID"                      'UID
            pbsTransstrarr(1) = "ApplyUID"
            pbsTransstrarr(2) = "Lne"                    ' Line no for sales item
            pbsTransstrarr(3) = "Part"                      'Sales Item 
            pbsTransstrarr(4) = "Desc"                      'Sales Description
            pbsTransstrarr(5) = "TaxCode"                     'Tax Code
            pbsTransstrarr(6) = "Ord"                       'Ordered Qty
            pbsTransstrarr(7) = "Supp"                      'Supplied Qty
            pbsTransstrarr(8) = "BOrd"                      'B/O
            pbsTransstrarr(9) = "RefPrice"                  'Refprice
            pbsTransstrarr(10) = "Disc"                      'Discount Amt
            pbsTransstrarr(11) = "Price"                      'Price
            pbsTransstrarr(12) = "Nett"                      'Nett
            pbsTransstrarr(13) = "UnitCost"
            pbsTransstrarr(14) = "SerialNo"
            pbsTransstrarr(15) = "CustomerPart"

            qNewITLst.Add(Join(pbsTransstrarr, "~_"))
            Dim ctr As Integer
            For ctr = 0 To StktransDT.Rows.Count - 1
                Dim invline As DataRow
                invline = StktransDT.Rows(ctr)
                ReDim pbsTransstrarr(15)
                ' Numeric fields go through Val, so blank or non-numeric cells are sent as 0, and
                ' the Double is stored in its string form: "12.50" becomes "12.5".
                pbsTransstrarr(0) = Val(invline.Item("UID") & "")
                pbsTransstrarr(1) = ""
                ' Line numbers start at 1, so the third row of StktransDT is sent as Lne 3.
                pbsTransstrarr(2) = ctr + 1
                pbsTransstrarr(3) = Trim(invline.Item("part") & "")
                pbsTransstrarr(4) = Trim(invline.Item("description") & "")
                ' The tax code is "G" on every line, whatever the invoice row holds. Disc,
                ' SerialNo and CustomerPart go out empty and UnitCost goes out as 0.
                pbsTransstrarr(5) = "G"
                pbsTransstrarr(6) = Val(invline.Item("Ord") & "")
                pbsTransstrarr(7) = Val(invline.Item("Supp") & "")
                pbsTransstrarr(8) = Val(invline.Item("B/O") & "")
                pbsTransstrarr(9) = Val(invline.Item("refprice") & "")
                pbsTransstrarr(10) = ""
                pbsTransstrarr(11) = Val(invline.Item("price") & "")
                pbsTransstrarr(12) = Val(invline.Item("nett") & "")
                pbsTransstrarr(13) = 0
                pbsTransstrarr(14) = ""
                pbsTransstrarr(15) = ""

                qNewITLst.Add(Join(pbsTransstrarr, "~_"))
            Next


            ' Records are joined with "~|" between them: a header H and lines L1 and L2 give
            ' "H~|L1~|L2". Since the first entry is the non-empty names row, the empty test only
            ' picks the first pass.
            Dim stkTrans As String = ""
            For ctr = 0 To qNewITLst.Count - 1
                If Trim(stkTrans & "") = "" Then
                    stkTrans = qNewITLst(ctr)
                Else
                    stkTrans = stkTrans & "~|" & qNewITLst(ctr)
                End If
            Next
            ' Sixty-five slots, indexes 0 to 64, one for each header name below.
            Dim dsstrarr(64) As String
            Dim qinvLst As New List(Of String)

            dsstrarr(0) = "UID"
            dsstrarr(1) = "COQT"
            dsstrarr(2) = "ID"
            dsstrarr(3) = "CustCode"
            dsstrarr(4) = "Billto"
            dsstrarr(5) = "Name"
            dsstrarr(6) = "Address1"
            dsstrarr(7) = "Address2"
            dsstrarr(8) = "Address3"
            dsstrarr(9) = "DelNme"
            dsstrarr(10) = "DelAd1"
            dsstrarr(11) = "DelAd2"
            dsstrarr(12) = "DelAd3"
            dsstrarr(13) = "Orderno"
            dsstrarr(14) = "PackSlip"
            dsstrarr(15) = "TaxNumber"
            dsstrarr(16) = "Salesman"
            dsstrarr(17) = "DueDate"
            dsstrarr(18) = "Courier"
            dsstrarr(19) = "ConNote"
            dsstrarr(20) = "Cartons"
            dsstrarr(21) = "PackedBy"
            dsstrarr(22) = "Weight"
            dsstrarr(23) = "Labels"
            dsstrarr(24) = "SubTotal"
            dsstrarr(25) = "Freight"
            dsstrarr(26) = "Labour"
            dsstrarr(27) = "SalesTax"
            dsstrarr(28) = "Total"
            dsstrarr(29) = "Note"
            dsstrarr(30) = "Recall"
            dsstrarr(31) = "EntryDate"
            dsstrarr(32) = "Account"
            dsstrarr(33) = "Backorders"
            dsstrarr(34) = "Scan"
            dsstrarr(35) = "UserID"
            dsstrarr(36) = "CsgnFrom"
            dsstrarr(37) = "CsgnList"
            dsstrarr(38) = "CsgnIE"
            dsstrarr(39) = "COReference"
            dsstrarr(40) = "PBSUser"
            dsstrarr(41) = "CashDiscRate"
            dsstrarr(42) = "CashDiscAmount"
            dsstrarr(43) = "CommRate"
            dsstrarr(44) = "CommAmount"
            dsstrarr(45) = "PayDays"
            dsstrarr(46) = "PayDate"
            dsstrarr(47) = "PayMethod"
            dsstrarr(48) = "AllowCashDisc"
            dsstrarr(49) = "KitUpdating"
            dsstrarr(50) = "Tendered"
            dsstrarr(51) = "Change"
            dsstrarr(52) = "InvType"
            dsstrarr(53) = "CurrentDept"
            dsstrarr(54) = "AdjustStock"
            dsstrarr(55) = "GLCode"
            dsstrarr(56) = "Drawer"
            dsstrarr(57) = "Bank"
            dsstrarr(58) = "Branch"
            dsstrarr(59) = "BankReference"
            dsstrarr(60) = "InvoicedBy"
            dsstrarr(61) = "CheckedBy"
            dsstrarr(62) = "COUserID"
            dsstrarr(63) = "InvPaid"
            dsstrarr(64) = "ApplyInvoiceNo"


            qinvLst.Add(Join(dsstrarr, "~_"))
            ' Every PbstransDT row is flattened, but only qinvLst(1), the first data row, is used
            ' when the header string is built.
            For ctr = 0 To PbstransDT.Rows.Count - 1
                Dim invrw As DataRow

                invrw = PbstransDT.Rows(ctr)
                ReDim dsstrarr(64)
                dsstrarr(0) = 0
                dsstrarr(1) = "IE"
                dsstrarr(2) = ""
                dsstrarr(3) = xtrim(invrw.Item("CustCode"))
                dsstrarr(4) = xtrim(invrw.Item("BillTo"))
                dsstrarr(5) = xtrim(invrw.Item("Name"))
                dsstrarr(6) = xtrim(invrw.Item("Address1"))
                dsstrarr(7) = xtrim(invrw.Item("Address2"))
                dsstrarr(8) = xtrim(invrw.Item("Address3"))
                dsstrarr(9) = xtrim(invrw.Item("DelName"))
                dsstrarr(10) = xtrim(invrw.Item("DelAd1"))
                dsstrarr(11) = xtrim(invrw.Item("DelAd2"))
                dsstrarr(12) = xtrim(invrw.Item("DelAd3"))
                dsstrarr(13) = xtrim(invrw.Item("Orderno"))
                dsstrarr(14) = xtrim(invrw.Item("PackSlip"))
                dsstrarr(15) = ""
                dsstrarr(16) = xtrim(invrw.Item("Salesman"))
                dsstrarr(17) = xtrim(invrw.Item("DueDate"))
                dsstrarr(18) = xtrim(invrw.Item("Courier"))
                dsstrarr(19) = xtrim(invrw.Item("ConNote"))
                dsstrarr(20) = xtrim(invrw.Item("Cartons"))
                dsstrarr(21) = xtrim(invrw.Item("PackedBy"))
                dsstrarr(22) = xtrim(invrw.Item("Weight"))
                dsstrarr(23) = ""
                ' Money fields go through Val, so a blank SubTotal, Freight, GST or Total is sent
                ' as 0. Text fields go through xtrim. GST fills the SalesTax slot and Message
                ' fills Note.
                dsstrarr(24) = Val(invrw.Item("SubTotal") & "")
                dsstrarr(25) = Val(invrw.Item("Freight") & "")
                dsstrarr(26) = ""
                dsstrarr(27) = Val(invrw.Item("GST") & "")
                dsstrarr(28) = Val(invrw.Item("Total") & "")
                dsstrarr(29) = xtrim(invrw.Item("Message"))
                dsstrarr(30) = ""
                dsstrarr(31) = xtrim(invrw.Item("DueDate"))
                dsstrarr(32) = "0"
                dsstrarr(33) = "0"
                dsstrarr(34) = "0"
                dsstrarr(35) = xtrim(invrw.Item("UserID"))
                dsstrarr(36) = ""
                dsstrarr(37) = ""
                dsstrarr(38) = ""
                dsstrarr(39) = ""
                dsstrarr(40) = "NETO"
                dsstrarr(41) = ""
                dsstrarr(42) = ""
                dsstrarr(43) = ""
                dsstrarr(44) = ""
                dsstrarr(45) = ""
                dsstrarr(46) = ""
                dsstrarr(47) = xtrim(invrw.Item("PmtMethod"))
                dsstrarr(48) = ""
                dsstrarr(49) = "1"
                dsstrarr(50) = "0"
                ' Tendered defaults to "0" and takes the invoice Total only when PmtMethod is "1":
                ' with Total 110 and method "1", Tendered is 110.
                If xtrim(invrw.Item("PmtMethod")) = "1" Then
                    dsstrarr(50) = Val(invrw.Item("Total") & "")
                End If
                dsstrarr(51) = "0"
                dsstrarr(52) = "I"
                dsstrarr(53) = ""
                dsstrarr(54) = "1"
                ' The form's GLSalesCtrl value at call time is sent as GLCode.
                dsstrarr(55) = GLSalesCtrl
                dsstrarr(56) = ""
                dsstrarr(57) = ""
                dsstrarr(58) = ""
                dsstrarr(59) = ""
                dsstrarr(60) = ""
                dsstrarr(61) = ""
                dsstrarr(62) = ""
                dsstrarr(63) = 0
                ' InvPaid is the Total for every method except "9": Total 110 with method "3"
                ' gives 110, and with method "9" it stays 0.
                If xtrim(invrw.Item("PmtMethod")) <> "9" Then
                    dsstrarr(63) = Val(invrw.Item("Total") & "")
                End If
                dsstrarr(64) = ""

                qinvLst.Add(Join(dsstrarr, "~_"))
            Next

            ' Only the names row and the first invoice row are used. If PbstransDT has no rows,
            ' qinvLst(1) raises ArgumentOutOfRangeException, and the Catch returns it as a "!"
            ' message.
            Dim headerstr = qinvLst(0) & "~|" & qinvLst(1)

            ' The final layout is invoice names ~| invoice values ~~ item names ~| item lines, so
            ' "~~" marks where the invoice block ends and the item block begins.
            Dim dsText As String = headerstr & "~~" & stkTrans
            ' The command uses "&" to separate its parameters, so an "&" inside the data would cut
            ' the ds value short. The substitution loses information: "A&B <x>" is sent as "A^B
            ' (x)".
            dsText = dsText.Replace("<", "(")
            dsText = dsText.Replace(">", ")")
            dsText = dsText.Replace("&", "^")

            ' All IE settings are assigned before ProcessTransaction is called. dxTransaction
            ' carries the function name "updatetransactiondx", with the data as the ds parameter.
            IE.dbLocation = pbsvbLcn
            IE.TransactionID = "IE"

            IE.dxTransaction = "f=updatetransactiondx" & "&ds=" & dsText

            IE.ProcessTransaction()

            ' A Status starting with "!" is passed back unchanged, so the caller sees the same "!"
            ' convention as on the exception path.
            If Mid(IE.Status, 1, 1) = "!" Then
                Return IE.Status
            End If

            ' Returns whatever TransactionID holds after ProcessTransaction; it was set to "IE"
            ' just before the call.
            Return IE.TransactionID
        Catch ex As Exception
            ' Any exception from the steps above, including the one thrown for a failed part
            ' update, becomes "!" followed by its message.
            Return "!" & ex.Message
        End Try
    End Function

End Class
