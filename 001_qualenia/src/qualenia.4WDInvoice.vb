' Builds a sales invoice from the form's line table StktransDT and header table PbstransDT, then
' submits it through IE. It first looks up each line's part with pdb.GetXDS. Unknown parts become
' new product records saved through pdb.UpdatePBSData. Known parts have their average cost copied
' onto the line and their weight added into the header row. Both tables are then turned into text
' and passed to IE.ProcessTransaction. In that text, fields are joined by "~_", records by "~|",
' and the header block is split from the line block by "~~".
Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

#Region "QB4WD"
    ''' <summary>
    ''' Returns the transaction reference on success. On failure it returns the service status or
    ''' an exception message, both starting with "!".
    ''' </summary>
    Public Function import4WDInvoice() As String
        Try
            Dim DT As New DataTable
            ' The lookup table is a copy, so removing columns below leaves StktransDT's own
            ' columns intact.
            DT = StktransDT.Copy
            '/////////////////////////////////////////////////////////////////////////////////////////////////////////
            Dim heading As String = ""
            ' The loop walks StktransDT's columns rather than DT's, so removing columns from DT
            ' never alters the collection being enumerated. Only "part" and "uid" survive, matched
            ' in any letter case.
            For Each dc As DataColumn In StktransDT.Columns
                heading = LCase(DT.Columns(dc.ColumnName).ToString)
                If heading <> "part" And heading <> "uid" Then
                    DT.Columns.Remove(dc.ColumnName)
                End If
            Next
            Dim DS As DataSet = New DataSet
            DT.TableName = "Product"

            ' These two empty columns go into the request beside Part and UID, and the loop below
            ' reads Avecost and Weight back from the returned table.
            DT.Columns.Add("Avecost")
            DT.Columns.Add("Weight")
            DS.Tables.Add(DT.Copy)
            ' The lookup is made against the "Product" table, keyed on "Part".
            DS = pdb.GetXDS(DS, pbsDB, "Product", "Part", "")

            Dim NewDT = New DataTable
            NewDT.Columns.Add("UID")
            NewDT.Columns.Add("Part")
            NewDT.Columns.Add("Descr")
            NewDT.Columns.Add("Price1")
            NewDT.Columns.Add("CurrCost")
            NewDT.Columns.Add("LastCost")
            NewDT.Columns.Add("AveCost")
            NewDT.Columns.Add("Taxcode")
            NewDT.Columns.Add("GrpCode")
            NewDT.Columns.Add("Codefield")
            NewDT.Columns.Add("CreateDate")
            Dim totalWeight As Double = 0
            Dim x As Integer = 0
            ' Returned rows are paired with StktransDT rows by index, so the lookup result must
            ' keep the same order. A row whose Part differs from the line at the same index is
            ' skipped in both branches.
            For x = 0 To DS.Tables(0).Rows.Count - 1
                ' A UID of 0 or blank counts as a part not yet in the product table. Val of an
                ' empty string is 0.
                If Val(DS.Tables(0).Rows(x)("UID") & "") = 0 Then
                    If Trim(DS.Tables(0).Rows(x)("Part") & "") = StktransDT.Rows(x)("Part") Then

                        Dim newRecord As DataRow = NewDT.NewRow()
                        ' New parts get zero prices and costs, tax code "G", group "NEW" and code
                        ' field "ADDWEB". Each such record is saved later in one batch.
                        newRecord("UID") = 0
                        newRecord("Part") = StktransDT.Rows(x)("Part")
                        newRecord("Descr") = StktransDT.Rows(x)("Description")
                        newRecord("Price1") = 0
                        newRecord("CurrCost") = 0
                        newRecord("LastCost") = 0
                        newRecord("AveCost") = 0
                        newRecord("Taxcode") = "G"
                        newRecord("GrpCode") = "NEW"
                        newRecord("Codefield") = "ADDWEB"
                        ' CreateDate is stored as text: two-digit day, abbreviated month name and
                        ' four-digit year, separated by slashes.
                        newRecord("CreateDate") = Format(Now, "dd/MMM/yyyy")
                        NewDT.Rows.Add(newRecord)

                        ' addNewParts is a class field and is never cleared here. Part numbers
                        ' keep appending across calls, each followed by ", ".
                        addNewParts += Trim(StktransDT.Rows(x)("Part") & "") & ", "

                    End If
                Else
                    If Trim(DS.Tables(0).Rows(x)("Part") & "") = StktransDT.Rows(x)("Part") Then
                        ' The line's Cost is overwritten with the product's average cost. That
                        ' value later fills the UnitCost field of the line record.
                        StktransDT.Rows(x)("Cost") = Val(DS.Tables(0).Rows(x)("Avecost") & "")
                        ' Weight is the product weight times the ordered quantity. For example, a
                        ' weight of 2.5 with Ord 4 adds 10 to the total.
                        totalWeight += Val(DS.Tables(0).Rows(x)("Weight") & "") * Val(StktransDT.Rows(x)("Ord") & "")
                    End If
                End If
            Next
            ' Only the first header row receives the weight. An empty PbstransDT throws here, and
            ' the Catch turns that into a "!" message.
            PbstransDT.Rows(0)("weight") = totalWeight
            ' New parts are saved before the invoice text is built, so they already exist when the
            ' transaction is processed.
            If NewDT.Rows.Count > 0 Then
                Dim DS1 As DataSet = New DataSet
                NewDT.TableName = "Product"
                DS1.Tables.Add(NewDT.Copy)

                Dim er As String = pdb.UpdatePBSData(DS1, pbsDB)  'pbs update process
                ' The thrown message is prefixed again by the Catch. An er of "!x" therefore
                ' returns as "!!Adding New Parts: !x".
                If Mid(er, 1, 1) = "!" Then Throw New System.ArgumentException("!Adding New Parts: " & er)
            End If
            '/////////////////////////////////////////////////////////////////////////////////////////////////////
            Dim FTLine(15) As String
            Dim stkTransList As New List(Of String)
            FTLine(0) = "UID"
            FTLine(1) = "ApplyUID"
            FTLine(2) = "Lne"
            FTLine(3) = "Part"
            FTLine(4) = "Desc"
            FTLine(5) = "TaxCode"
            FTLine(6) = "Ord"
            FTLine(7) = "Supp"
            FTLine(8) = "BOrd"
            FTLine(9) = "RefPrice"
            FTLine(10) = "Disc"
            FTLine(11) = "Price"
            FTLine(12) = "Nett"
            FTLine(13) = "UnitCost"
            FTLine(14) = "SerialNo"
            FTLine(15) = "CustomerPart" 'Line Product
            ' The first record of the line block holds the field names, in the same order the
            ' values are filled below.
            stkTransList.Add(Join(FTLine, "~_"))
            Dim i As Integer = 0
            For i = 0 To StktransDT.Rows.Count - 1
                Dim bDR As DataRow = StktransDT.Rows(i)
                ' ReDim gives each row a fresh, empty 16-slot array, so no value from the previous
                ' row can leak into an unset slot.
                ReDim FTLine(15)
                FTLine(0) = Val(bDR("UID") & "")
                FTLine(1) = "" 'Applied  (UID)
                ' Line numbers are 1-based in row order.
                FTLine(2) = i + 1    'Line #
                FTLine(3) = Trim(bDR("part") & "") 'PartNo
                FTLine(4) = Trim(bDR("description") & "") 'Descn
                FTLine(5) = "G" 'TaxCode - GST
                FTLine(6) = Val(bDR("Ord") & "") 'Ordered
                FTLine(7) = Val(bDR("Supp") & "") 'Supplied
                ' Back-order quantity is read from the column named "B/O".
                FTLine(8) = Val(bDR("B/O") & "") 'BackOrder
                FTLine(9) = Val(bDR("refprice") & "") 'RefPrice
                FTLine(10) = "" 'Disc%
                FTLine(11) = Val(bDR("price") & "") 'Price
                FTLine(12) = Val(bDR("nett") & "") 'NettPrice
                FTLine(13) = Val(bDR("cost") & "") 'Cost
                FTLine(14) = "" 'SerialNumber
                FTLine(15) = "" 'Customer Line Product

                stkTransList.Add(Join(FTLine, "~_"))
            Next

            Dim stkTrans As String = ""

            ' This produces the same result as joining the list with "~|". For a header H and
            ' lines L1 and L2 it gives "H~|L1~|L2". Rows are never blank because each contains
            ' "~_", so the blank test only catches the first pass.
            x = 0
            For x = 0 To stkTransList.Count - 1
                If Trim(stkTrans & "") = "" Then
                    stkTrans = stkTransList(x)
                Else
                    stkTrans = stkTrans & "~|" & stkTransList(x)
                End If
            Next

            ' The header record has 64 fields (indexes 0 to 63). The first entry written is their
            ' names.
            Dim FTField(63) As String
            Dim pbsTransList As New List(Of String)
            FTField(0) = "UID"
            FTField(1) = "COQT"
            FTField(2) = "ID"
            FTField(3) = "CustCode"
            FTField(4) = "Billto"
            FTField(5) = "Name"
            FTField(6) = "Address1"
            FTField(7) = "Address2"
            FTField(8) = "Address3"
            FTField(9) = "DelNme"
            FTField(10) = "DelAd1"
            FTField(11) = "DelAd2"
            FTField(12) = "DelAd3"
            FTField(13) = "Orderno"
            FTField(14) = "PackSlip"
            FTField(15) = "TaxNumber"
            FTField(16) = "Salesman"
            FTField(17) = "DueDate"
            FTField(18) = "Courier"
            FTField(19) = "ConNote"
            FTField(20) = "Cartons"
            FTField(21) = "PackedBy"
            FTField(22) = "Weight"
            FTField(23) = "Labels"
            FTField(24) = "SubTotal"
            FTField(25) = "Freight"
            FTField(26) = "Labour"
            FTField(27) = "SalesTax"
            FTField(28) = "Total"
            FTField(29) = "Note"
            FTField(30) = "Recall"
            FTField(31) = "EntryDate"
            FTField(32) = "Account"
            FTField(33) = "Backorders"
            FTField(34) = "Scan"
            FTField(35) = "UserID"
            FTField(36) = "CsgnFrom"
            FTField(37) = "CsgnList"
            FTField(38) = "CsgnIE"
            FTField(39) = "COReference"
            FTField(40) = "PBSUser"
            FTField(41) = "CashDiscRate"
            FTField(42) = "CashDiscAmount"
            FTField(43) = "CommRate"
            FTField(44) = "CommAmount"
            FTField(45) = "PayDays"
            FTField(46) = "PayDate"
            FTField(47) = "PayMethod"
            FTField(48) = "AllowCashDisc"
            FTField(49) = "KitUpdating"
            FTField(50) = "Tendered"
            FTField(51) = "Change"
            FTField(52) = "InvType"
            FTField(53) = "CurrentDept"
            FTField(54) = "AdjustStock"
            FTField(55) = "GLCode"
            FTField(56) = "Drawer"
            FTField(57) = "Bank"
            FTField(58) = "Branch"
            FTField(59) = "BankReference"
            FTField(60) = "InvoicedBy"
            FTField(61) = "CheckedBy"
            FTField(62) = "COUserID"
            FTField(63) = "InvPaid"
            pbsTransList.Add(Join(FTField, "~_"))

            i = 0
            For i = 0 To PbstransDT.Rows.Count - 1
                Dim bDR As DataRow = PbstransDT.Rows(i)
                ReDim FTField(63)
                ' UID 0 and record type "IE" mark a new invoice. Most other fields are copied
                ' through xtrim or fixed defaults.
                FTField(0) = 0 'uid
                FTField(1) = "IE"   'COQT
                FTField(2) = ""         'ID
                FTField(3) = xtrim(bDR("CustCode")) 'CustCode
                FTField(4) = xtrim(bDR("BillTo")) 'Billto
                FTField(5) = xtrim(bDR("Name")) 'Name
                FTField(6) = xtrim(bDR("Address1")) 'Address1
                FTField(7) = xtrim(bDR("Address2")) 'Address2
                FTField(8) = xtrim(bDR("Address3")) 'Address3
                FTField(9) = xtrim(bDR("DelName")) 'DelNam
                FTField(10) = xtrim(bDR("DelAd1")) 'DelAd1
                FTField(11) = xtrim(bDR("DelAd2")) 'DelAd2
                FTField(12) = xtrim(bDR("DelAd3")) 'DelAd3
                FTField(13) = xtrim(bDR("Orderno")) 'Orderno
                FTField(14) = xtrim(bDR("PackSlip")) 'PackSlip
                FTField(15) = xtrim(bDR("TaxNumber")) 'TaxNumber
                FTField(16) = xtrim(bDR("Salesman")) 'Salesman
                FTField(17) = xtrim(bDR("DueDate")) 'DueDate
                FTField(18) = xtrim(bDR("Courier")) 'Courier
                FTField(19) = xtrim(bDR("ConNote")) 'ConNote
                FTField(20) = xtrim(bDR("Cartons")) 'Cartons
                FTField(21) = xtrim(bDR("PackedBy")) 'PackedBy
                FTField(22) = xtrim(bDR("Weight")) 'Weight
                FTField(23) = "" 'Labels
                FTField(24) = Val(bDR("SubTotal") & "") 'SubTotal
                FTField(25) = Val(bDR("Freight") & "") 'Freight
                FTField(26) = "" 'Labour
                FTField(27) = Val(bDR("GST") & "") 'SalesTax
                FTField(28) = Val(bDR("Total") & "") 'Total
                FTField(29) = xtrim(bDR("Message")) 'Note
                FTField(30) = "" 'Recall
                ' EntryDate reuses the header's DueDate value.
                FTField(31) = xtrim(bDR("DueDate")) 'EntryDate
                FTField(32) = "0" 'Account
                FTField(33) = "0" 'Backorders
                FTField(34) = "0" 'Scan
                FTField(35) = xtrim(bDR("UserID")) 'UserID
                FTField(36) = "" 'CsgnFrom
                FTField(37) = "" 'CsgnList
                FTField(38) = "" 'CsgnIE
                FTField(39) = "" 'COReference
                FTField(40) = "EBAY" 'PBSUser
                FTField(41) = "" 'CashDiscRate
                FTField(42) = "" 'CashDiscAmount
                FTField(43) = "" 'CommRate
                FTField(44) = "" 'CommAmount
                FTField(45) = "" 'PayDays
                FTField(46) = "" 'PayDate
                FTField(47) = xtrim(bDR("PmtMethod")) 'PayMethod
                FTField(48) = "" 'AllowCashDisc
                FTField(49) = "1" 'KitUpdating
                FTField(50) = "0" 'Tendered
                ' When the payment method is "1", the tendered amount equals the invoice total.
                ' Otherwise it stays "0".
                If xtrim(bDR("PmtMethod")) = "1" Then FTField(50) = Val(bDR("Total") & "") 'Tendered
                FTField(51) = "0" 'Change
                FTField(52) = "I" 'InvType
                FTField(53) = ""  'CurrentDept
                FTField(54) = "1" 'AdjustStock
                ' The GL code comes from the class field GLSalesCtrl.
                FTField(55) = GLSalesCtrl   'GLCode
                FTField(56) = "" 'Drawer
                FTField(57) = "" 'Bank
                FTField(58) = "" 'Branch
                FTField(59) = "" 'BankReference
                FTField(60) = "" 'InvoicedBy
                FTField(61) = "" 'CheckedBy
                FTField(62) = "" 'COUserID
                FTField(63) = 0 'InvPaid
                ' InvPaid is set to the full total for every payment method except "9", which
                ' leaves it at 0.
                If xtrim(bDR("PmtMethod")) <> "9" Then FTField(63) = Val(bDR("Total") & "") 'pay on arrival

                pbsTransList.Add(Join(FTField, "~_"))
            Next

            ' Only the name record and the first header row are sent. Extra PbstransDT rows are
            ' ignored, and an empty table throws an index error that the Catch returns.
            Dim fullTrans = pbsTransList(0) & "~|" & pbsTransList(1)

            ' "~~" divides the header block from the line block.
            Dim dsText As String = fullTrans & "~~" & stkTrans
            ' Angle brackets become parentheses and "&" becomes "^". An unescaped "&" in the data
            ' would split the "f=...&ds=" text built below at the wrong place.
            dsText = dsText.Replace("<", "(")
            dsText = dsText.Replace(">", ")")
            dsText = dsText.Replace("&", "^")

            '//////////////////////////////////////////////////////////////////////////////////////////
            IE.dbLocation = pbsvbLcn

            ' TransactionID is primed with "IE" before processing. On success the method returns
            ' whatever IE holds in that property afterwards.
            IE.TransactionID = "IE"

            IE.dxTransaction = "f=updatetransactiondx&ds=" & dsText

            IE.ProcessTransaction()
            ' A status beginning with "!" is returned unchanged, matching the failure form of the
            ' Catch below.
            If Mid(IE.Status, 1, 1) = "!" Then Return IE.Status
            '//////////////////////////////////////////////////////////////////////////////////////////
            Return IE.TransactionID

        Catch ex As Exception
            ' Any failure, including a missing column or a missing row, comes back as its message
            ' text after a "!", so the caller counts it as an error.
            Return "!" & ex.Message
        End Try
    End Function
#End Region


End Class
