' Turns the form's stock lines (StktransDT) and header rows (PbstransDT) into one delimited
' invoice payload and posts it through the shared IE object. First it looks up each stock line's
' part with pdb.GetXDS. It creates Product records for unmatched parts with pdb.UpdatePBSData and
' copies the average cost onto matched lines. Both tables are then flattened to text: fields are
' joined by "~_" and rows by "~|", and "~~" puts the header table before the stock table. It reads
' the shared fields pdb, pbsDB, pbsvbLcn and GLSalesCtrl, writes Cost back into StktransDT, and
' appends to addNewParts.
Imports DraleRex
Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds one invoice ("IE") transaction from the first PbstransDT row and every StktransDT
    ''' row, and posts it. Returns the new transaction id, or an error text in the same string.
    ''' Failures from posting or from adding parts start with "!". Any other exception returns its
    ''' message after a "!".
    ''' </summary>
    Function importISWInvoice() As String
        Try
            Dim StktransExtract As New DataTable
            ' Working on a copy keeps StktransDT's columns intact, and looping over StktransDT's
            ' columns lets columns be removed from the copy without changing the collection being
            ' enumerated.
            StktransExtract = StktransDT.Copy
            'does it exist, if not create a new part
            Dim colname As String = ""
            For Each dc As DataColumn In StktransDT.Columns
                colname = LCase(StktransExtract.Columns(dc.ColumnName).ToString)
                ' Names are lowercased first, so Part, PART and part are kept along with uid, and
                ' every other column is dropped from the lookup table.
                If (colname <> "part" And colname <> "uid") Then
                    StktransExtract.Columns.Remove(dc.ColumnName)
                End If
            Next
            Dim outds As New DataSet
            StktransExtract.TableName = "Product"
            ' The added Avecost column starts empty, and the lookup result below is read for its
            ' Avecost value on matched parts.
            StktransExtract.Columns.Add("Avecost")
            outds.Tables.Add(StktransExtract.Copy)
            ' The returned DataSet replaces outds, and its first table is read below by row
            ' position for UID, Part and Avecost.
            outds = pdb.GetXDS(outds, pbsDB, "Product", "Part", "")

            'If the part is not on file then create a new part record
            Dim partsRecord As DataTable
            partsRecord = New DataTable
            partsRecord.Columns.Add("UID")
            partsRecord.Columns.Add("Part")
            partsRecord.Columns.Add("Descr")
            partsRecord.Columns.Add("Price1")
            partsRecord.Columns.Add("CurrCost")
            partsRecord.Columns.Add("LastCost")
            partsRecord.Columns.Add("AveCost")
            partsRecord.Columns.Add("Taxcode")
            partsRecord.Columns.Add("GrpCode")
            partsRecord.Columns.Add("Codefield")
            partsRecord.Columns.Add("CreateDate")
            Dim ptrx = 0
            ' The same index ptrx addresses both the lookup result and StktransDT, so the result
            ' must have no more rows than StktransDT. An extra row would raise an exception that
            ' the Catch turns into a "!" message.
            For ptrx = 0 To outds.Tables(0).Rows.Count - 1
                ' A missing, empty or non-numeric UID gives Val 0, which marks the part as not on
                ' file.
                If Val(outds.Tables(0).Rows(ptrx).Item("UID") & "") = 0 Then
                    ' Matching Part at the same position confirms that the result row belongs to
                    ' this stock line; if it does not match, no part record is made. Only the left
                    ' side is trimmed, so "AB1 " in StktransDT would not equal "AB1".
                    If Trim(outds.Tables(0).Rows(ptrx).Item("Part") & "") = StktransDT.Rows(ptrx).Item("Part") Then
                        Dim newPartrow As DataRow
                        newPartrow = partsRecord.NewRow
                        ' UID 0 and the defaults below make a bare Product record with zero prices
                        ' and costs, tax code G and group NEW.
                        newPartrow.Item("UID") = 0
                        newPartrow.Item("Part") = StktransDT.Rows(ptrx).Item("Part")
                        newPartrow.Item("Descr") = StktransDT.Rows(ptrx).Item("Description")
                        newPartrow.Item("Price1") = 0
                        newPartrow.Item("CurrCost") = 0
                        newPartrow.Item("LastCost") = 0
                        newPartrow.Item("AveCost") = 0
                        newPartrow.Item("Taxcode") = "G"
                        newPartrow.Item("GrpCode") = "NEW"
                        newPartrow.Item("Codefield") = "ADDWEB"
                        newPartrow.Item("CreateDate") = Format(Now, "dd/MMM/yyyy")
                        partsRecord.Rows.Add(newPartrow)
                        ' addNewParts is appended to and never reset here, so it grows across
                        ' calls; new parts A1 and B2 add "A1, B2, " with a trailing separator.
                        addNewParts = addNewParts & Trim(StktransDT.Rows(ptrx).Item("Part") & "") & ", "
                    End If
                Else
                    If Trim(outds.Tables(0).Rows(ptrx).Item("Part") & "") = StktransDT.Rows(ptrx).Item("Part") Then
                        ' Only parts found on file have their Cost replaced by the looked-up
                        ' Avecost, while new parts keep the Cost already in StktransDT. This Cost
                        ' later becomes the line's UnitCost field.
                        StktransDT.Rows(ptrx).Item("Cost") = Val(outds.Tables(0).Rows(ptrx).Item("Avecost") & "")
                    End If
                End If
            Next
            ' New parts are posted as one batch, and only when at least one was collected.
            If partsRecord.Rows.Count > 0 Then
                Dim dsr As New DataSet
                partsRecord.TableName = "Product"
                dsr.Tables.Add(partsRecord.Copy)
                Dim addstatus As String = pdb.UpdatePBSData(dsr, pbsDB)
                If Mid(addstatus, 1, 1) = "!" Then
                    ' The Catch adds another "!" to the thrown text, so a status "!x" comes back
                    ' as "!!Adding New Parts: !x" and no invoice is posted.
                    Throw New ArgumentException("!Adding New Parts: " & addstatus)
                End If
            End If

            'create the invoice stock lines with the uid of the parts
            Dim StktransArray(15) As String
            Dim StktransGather As New List(Of String)
            StktransArray(0) = "UID"
            StktransArray(1) = "ApplyUID"
            StktransArray(2) = "Lne"
            StktransArray(3) = "Part"
            StktransArray(4) = "Desc"
            StktransArray(5) = "TaxCode"
            StktransArray(6) = "Ord"
            StktransArray(7) = "Supp"
            StktransArray(8) = "BOrd"
            StktransArray(9) = "RefPrice"
            StktransArray(10) = "Disc"
            StktransArray(11) = "Price"
            StktransArray(12) = "Nett"
            StktransArray(13) = "UnitCost"
            StktransArray(14) = "SerialNo"
            StktransArray(15) = "CustomerPart"
            ' The first entry is the field-name row, and each later entry is one stock line in the
            ' same 16-field order.
            StktransGather.Add(Join(StktransArray, "~_"))
            Dim sprt = 0
            Dim stockrow As DataRow
            For sprt = 0 To StktransDT.Rows.Count - 1
                stockrow = StktransDT.Rows(sprt)
                ' ReDim empties the array for each row so no value from the previous line carries
                ' over.
                ReDim StktransArray(15)
                StktransArray(0) = Val(stockrow.Item("UID") & "")
                StktransArray(1) = ""
                ' Line numbers start at 1, so the third stock row gets Lne 3.
                StktransArray(2) = sprt + 1
                StktransArray(3) = Trim(stockrow.Item("part") & "")
                StktransArray(4) = Trim(stockrow.Item("description") & "")
                StktransArray(5) = "G"
                StktransArray(6) = Val(stockrow.Item("Ord") & "")
                StktransArray(7) = Val(stockrow.Item("Supp") & "")
                ' Val gives 0 for empty or non-numeric cells and stops at the first non-numeric
                ' character, so "" gives 0 and "12abc" gives 12.
                StktransArray(8) = Val(stockrow.Item("B/O") & "")
                StktransArray(9) = Val(stockrow.Item("refprice") & "")
                StktransArray(10) = ""
                StktransArray(11) = Val(stockrow.Item("price") & "")
                StktransArray(12) = Val(stockrow.Item("nett") & "")
                StktransArray(13) = Val(stockrow.Item("cost") & "")
                StktransArray(14) = ""
                StktransArray(15) = ""
                StktransGather.Add(Join(StktransArray, "~_"))
            Next
            'Stkarray(0) = UID , Stkarray(1) = ApplyUID, Stkarray(2) = Lne, Stkarray(3) = Part,  Stkarray(4) = Desc, Stkarray(5) = TaxCode,
            'Stkarray(6) = Ord, Stkarray(7) = Supp, Stkarray(8) = B/O, Stkarray(9) = RefPrice, Stkarray(10) = Disc, Stkarray(11) = Price,
            'Stkarray(12) = Nett, Stkarray(13) = UnitCost, Stkarray(14) = SerialNo, Stkarray(15) = CustomerPart
            Dim transdata As String = ""
            'separate the rows with "~|"
            Dim ptr = 0
            For ptr = 0 To StktransGather.Count - 1
                ' The first entry starts the string, so a header plus two lines gives
                ' "names~|line1~|line2".
                If Trim(transdata & "") = "" Then
                    transdata = StktransGather.Item(ptr)
                Else
                    transdata = transdata & "~|" & StktransGather.Item(ptr)
                End If
            Next
            'TABLE SEPARATOR = "~~"
            Dim recordArray(63) As String
            Dim recordGather As New List(Of String)
            recordArray(0) = "UID"
            recordArray(1) = "COQT"
            recordArray(2) = "ID"
            recordArray(3) = "CustCode"
            recordArray(4) = "Billto"
            recordArray(5) = "Name"
            recordArray(6) = "Address1"
            recordArray(7) = "Address2"
            recordArray(8) = "Address3"
            recordArray(9) = "DelNme"
            recordArray(10) = "DelAd1"
            recordArray(11) = "DelAd2"
            recordArray(12) = "DelAd3"
            recordArray(13) = "Orderno"
            recordArray(14) = "PackSlip"
            recordArray(15) = "TaxNumber"
            recordArray(16) = "Salesman"
            recordArray(17) = "DueDate"
            recordArray(18) = "Courier"
            recordArray(19) = "ConNote"
            recordArray(20) = "Cartons"
            recordArray(21) = "PackedBy"
            recordArray(22) = "Weight"
            recordArray(23) = "Labels"
            recordArray(24) = "SubTotal"
            recordArray(25) = "Freight"
            recordArray(26) = "Labour"
            recordArray(27) = "SalesTax"
            recordArray(28) = "Total"
            recordArray(29) = "Note"
            recordArray(30) = "Recall"
            recordArray(31) = "EntryDate"
            recordArray(32) = "Account"
            recordArray(33) = "Backorders"
            recordArray(34) = "Scan"
            recordArray(35) = "UserID"
            recordArray(36) = "CsgnFrom"
            recordArray(37) = "CsgnList"
            recordArray(38) = "CsgnIE"
            recordArray(39) = "COReference"
            recordArray(40) = "PBSUser"
            recordArray(41) = "CashDiscRate"
            recordArray(42) = "CashDiscAmount"
            recordArray(43) = "CommRate"
            recordArray(44) = "CommAmount"
            recordArray(45) = "PayDays"
            recordArray(46) = "PayDate"
            recordArray(47) = "PayMethod"
            recordArray(48) = "AllowCashDisc"
            recordArray(49) = "KitUpdating"
            recordArray(50) = "Tendered"
            recordArray(51) = "Change"
            recordArray(52) = "InvType"
            recordArray(53) = "CurrentDept"
            recordArray(54) = "AdjustStock"
            recordArray(55) = "GLCode"
            recordArray(56) = "Drawer"
            recordArray(57) = "Bank"
            recordArray(58) = "Branch"
            recordArray(59) = "BankReference"
            recordArray(60) = "InvoicedBy"
            recordArray(61) = "CheckedBy"
            recordArray(62) = "COUserID"
            recordArray(63) = "InvPaid"
            ' This field-name row is entry 0 of recordGather, and each PbstransDT row adds one
            ' value row after it.
            recordGather.Add(Join(recordArray, "~_"))
            'PbstransDT
            Dim prtx = 0
            For prtx = 0 To PbstransDT.Rows.Count - 1
                Dim drx As DataRow = PbstransDT.Rows(prtx)
                ReDim recordArray(63)
                ' UID 0 and COQT "IE" are fixed for every header row, and ID is left empty.
                recordArray(0) = 0
                recordArray(1) = "IE"
                recordArray(2) = ""
                recordArray(3) = xtrim(drx.Item("CustCode"))
                recordArray(4) = xtrim(drx.Item("BillTo"))
                recordArray(5) = xtrim(drx.Item("Name"))
                recordArray(6) = xtrim(drx.Item("Address1"))
                recordArray(7) = xtrim(drx.Item("Address2"))
                recordArray(8) = xtrim(drx.Item("Address3"))
                recordArray(9) = xtrim(drx.Item("DelName"))
                recordArray(10) = xtrim(drx.Item("DelAd1"))
                recordArray(11) = xtrim(drx.Item("DelAd2"))
                recordArray(12) = xtrim(drx.Item("DelAd3"))
                recordArray(13) = xtrim(drx.Item("Orderno"))
                recordArray(14) = xtrim(drx.Item("PackSlip"))
                recordArray(15) = xtrim(drx.Item("TaxNumber"))
                recordArray(16) = xtrim(drx.Item("Salesman"))
                recordArray(17) = xtrim(drx.Item("DueDate"))
                recordArray(18) = xtrim(drx.Item("Courier"))
                recordArray(19) = xtrim(drx.Item("ConNote"))
                recordArray(20) = xtrim(drx.Item("Cartons"))
                recordArray(21) = xtrim(drx.Item("PackedBy"))
                recordArray(22) = xtrim(drx.Item("Weight"))
                recordArray(23) = ""
                recordArray(24) = Val(drx.Item("SubTotal") & "")
                recordArray(25) = Val(drx.Item("Freight") & "")
                recordArray(26) = "" 'Labour
                recordArray(27) = Val(drx.Item("GST") & "")
                recordArray(28) = Val(drx.Item("Total") & "")
                recordArray(29) = xtrim(drx.Item("Message"))
                recordArray(30) = "" 'Recall
                ' EntryDate is filled from DueDate, not from a separate entry date column.
                recordArray(31) = xtrim(drx.Item("DueDate")) 'EntryDate
                recordArray(32) = "0" 'Account
                recordArray(33) = "0" 'Backorders
                recordArray(34) = "0" 'Scan
                recordArray(35) = xtrim(drx.Item("UserID"))
                recordArray(36) = "" 'CsgnFrom
                recordArray(37) = xtrim(drx.Item("Area"))
                recordArray(38) = "" 'CsgnIE
                recordArray(39) = "" 'COReference
                recordArray(40) = "OAPWEB"
                recordArray(41) = "" 'CashDiscRate
                recordArray(42) = "" 'CashDiscAmount
                recordArray(43) = "" 'CommRate
                recordArray(44) = "" 'CommAmount
                recordArray(45) = "" 'PayDays
                recordArray(46) = "" 'PayDate
                recordArray(47) = xtrim(drx.Item("PmtMethod"))
                recordArray(48) = ""
                recordArray(49) = "1" 'KitUpdating
                recordArray(50) = "0"
                ' Tendered equals Total only when PmtMethod is "1": with Total 115 and method "1"
                ' it is 115, and otherwise it is "0".
                If xtrim(drx.Item("PmtMethod")) = "1" Then
                    recordArray(50) = Val(drx.Item("Total") & "")
                End If
                recordArray(51) = "0" 'Change
                recordArray(52) = "I" 'InvType
                recordArray(53) = "" 'CurrentDept
                recordArray(54) = "1" 'AdjustStock
                ' GLCode comes from the GLSalesCtrl field, not from the header row.
                recordArray(55) = GLSalesCtrl ' Default GL SALES
                recordArray(56) = ""
                recordArray(57) = ""
                recordArray(58) = ""
                recordArray(59) = ""
                recordArray(60) = ""
                recordArray(61) = ""
                recordArray(62) = ""
                recordArray(63) = 0
                ' InvPaid is Total unless PmtMethod is "9": with Total 115, method "1" gives 115
                ' and method "9" gives 0.
                If xtrim(drx.Item("PmtMethod")) <> "9" Then
                    recordArray(63) = Val(drx.Item("Total") & "")
                End If
                recordGather.Add(Join(recordArray, "~_"))
            Next
            'separate the rows with "~|"
            Dim headerstr As String = recordGather.Item(0) & "~|" & recordGather.Item(1)
            ' "~~" splits the two tables, giving
            ' "headernames~|headervalues~~stocknames~|line1~|line2".
            transdata = headerstr & "~~" & transdata
            ' These replacements run over the whole payload, names and values alike, so a
            ' description "A&B <x>" is posted as "A^B (x)".
            transdata = transdata.Replace("<", "(")
            transdata = transdata.Replace(">", ")")
            transdata = transdata.Replace("&", "^")
            ' TransactionID is set to "IE" before processing and read back as the return value, so
            ' the caller gets whatever IE holds there after ProcessTransaction.
            IE.dbLocation = pbsvbLcn
            IE.TransactionID = "IE"
            IE.dxTransaction = "f=updatetransactiondx&ds=" & transdata
            IE.ProcessTransaction()
            ' A "!" status from posting is returned unchanged, with no extra "!" added, unlike the
            ' part-adding failure.
            If Mid(IE.Status, 1, 1) = "!" Then
                importISWInvoice = IE.Status
                Exit Function
            End If
            importISWInvoice = IE.TransactionID
        Catch ex As Exception
            ' Any exception, including the one thrown for a failed part add, comes back as its
            ' message prefixed with "!".
            importISWInvoice = "!" & ex.Message
        End Try
    End Function

End Class
