' Turns a web order into one invoice, with the order lines in StktransDT and the header in
' PbstransDT. importChannelAdvisorInvoice looks up each line's Part through share.pdb, creates
' product records for parts that come back without a UID, and copies the average cost onto lines
' whose part is known. It then flattens the header and the lines into a delimited string and hands
' it to IE for processing. CalcPbstransTotals recomputes line Nett and the header Subtotal, GST,
' Freight and Total at GSTRate. The import reads these values as they stand, so any recalculation
' must happen before it.
Imports DraleRex

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Books the order in StktransDT and PbstransDT as one invoice. Returns the server status when
    ''' it starts with "!", otherwise the transaction ID; any exception comes back as its message
    ''' after a "!" instead of being thrown.
    ''' </summary>
    Public Function importChannelAdvisorInvoice() As String
        Try
            Dim tmp As DataTable = New DataTable, StktransArr() As String, StkDS As DataSet, pdbtbl As DataTable, pdbArr() As String, newPartsAdded As List(Of String)
            Dim SaveString As String, tmpStr As String, pdbTransList As List(Of String)
            Dim i As Integer, rowNo As Integer, colname As String, finalString As String, StktransList As List(Of String)

            ' Reduces a copy of the lines to the Part and UID columns, giving a lookup request
            ' keyed on Part. Columns are removed from the copy while the original's columns are
            ' enumerated, so the loop is not disturbed.
            tmp = StktransDT.Copy
            colname = ""
            For Each dc As DataColumn In StktransDT.Columns
                colname = LCase(tmp.Columns(dc.ColumnName).ToString)
                If colname <> "part" And colname <> "uid" Then tmp.Columns.Remove(dc.ColumnName)
            Next

            StkDS = New DataSet
            tmp.TableName = "Product"
            tmp.Columns.Add("Avecost")
            StkDS.Tables.Add(tmp.Copy)
            ' The returned rows are matched to StktransDT by position in the loop below, so the
            ' lookup must keep the same row count and order.
            StkDS = share.pdb.GetXDS(StkDS, share.pbsDB, "Product", "Part", "")

            pdbtbl = New DataTable
            pdbtbl.Columns.Add("UID")
            pdbtbl.Columns.Add("Part")
            pdbtbl.Columns.Add("Descr")
            pdbtbl.Columns.Add("Price1")
            pdbtbl.Columns.Add("CurrCost")
            pdbtbl.Columns.Add("LastCost")
            pdbtbl.Columns.Add("AveCost")
            pdbtbl.Columns.Add("Taxcode")
            pdbtbl.Columns.Add("GrpCode")
            pdbtbl.Columns.Add("Codefield")
            pdbtbl.Columns.Add("CreateDate")

            newPartsAdded = New List(Of String)
            i = 0
            While i <= StkDS.Tables(0).Rows.Count - 1
                ' Val of an empty or null UID is 0, so a part the product table does not know
                ' falls into this branch.
                If Val(StkDS.Tables(0).Rows(i).Item("UID") & "") = 0 Then
                    ' The part name in the lookup is trimmed, but the one in StktransDT is not. A
                    ' line whose part carries spaces therefore matches neither here nor at the
                    ' Avecost copy below.
                    If Trim(StkDS.Tables(0).Rows(i).Item("Part") & "") = StktransDT.Rows(i).Item("Part") Then
                        ' newPartsAdded stops a part that appears on several lines from being
                        ' created twice in one call.
                        If Not (newPartsAdded.Contains(CStr(StktransDT.Rows(i).Item("Part")))) Then
                            Dim x As DataRow = pdbtbl.NewRow
                            x.Item("UID") = 0
                            x.Item("Part") = StktransDT.Rows(i).Item("Part")
                            x.Item("Descr") = StktransDT.Rows(i).Item("Description")
                            x.Item("Price1") = 0
                            x.Item("CurrCost") = 0
                            x.Item("LastCost") = 0
                            x.Item("AveCost") = 0
                            x.Item("Taxcode") = "G"
                            x.Item("GrpCode") = "NEW"
                            x.Item("Codefield") = "ADDWEB"
                            x.Item("CreateDate") = Format(Now, "dd/MMM/yyyy")
                            pdbtbl.Rows.Add(x)
                            ' addNewParts is a field, not a local, so it keeps a comma-separated
                            ' list of created parts that this method never clears.
                            If addNewParts > "" Then addNewParts &= ", "
                            addNewParts &= StktransDT.Rows(i).Item("Part")
                            newPartsAdded.Add(CStr(StktransDT.Rows(i).Item("Part")))
                        End If
                    End If
                Else
                    If Trim(StkDS.Tables(0).Rows(i).Item("Part") & "") = StktransDT.Rows(i).Item("Part") Then
                        ' Known parts take the product's average cost as the line cost, and that
                        ' value is later sent as UnitCost.
                        StktransDT.Rows(i).Item("Cost") = Val(StkDS.Tables(0).Rows(i).Item("Avecost") & "")
                    End If
                End If
                i += 1
            End While
            'UPDATE TO PRODUCT TABLE

            If pdbtbl.Rows.Count > 0 Then
                Dim tempDS As New DataSet
                pdbtbl.TableName = "Product"
                tempDS.Tables.Add(pdbtbl.Copy)
                tmpStr = share.pdb.UpdatePBSData(tempDS, share.pbsDB)
                If Mid(tmpStr, 1, 1) = "!" Then
                    ' The thrown message starts with "!", and the Catch below adds another "!" in
                    ' front of it. The new parts are written before any invoice data, so a failure
                    ' here stops the whole import.
                    Throw New ArgumentException("!Adding New Parts: " & tmpStr)
                End If
            End If
            'UPDATE TO INVOICE TABLE
            StktransArr = {"UID", "ApplyUID", "Lne", "Part", "Desc", "TaxCode", "Ord", "Supp", "BOrd", "RefPrice", "Disc", "Price", "Nett", "UnitCost", "SerialNo", "CustomerPart"}
            StktransList = New List(Of String)
            ' Row 0 of the line block is the header of field names, and each data row fills the
            ' same 16 positions in the same order.
            StktransList.Add(Join(StktransArr, "~_"))
            For rowNo = 0 To StktransDT.Rows.Count - 1
                Dim x As DataRow = StktransDT.Rows(rowNo)
                ' Lne numbers the lines from 1. The tax code is always "G", and the "B/O" column
                ' feeds BOrd.
                StktransArr = {CStr(Val(x("UID") & "")), "", CStr(rowNo + 1), Trim(x("part") & ""), Trim(x("description") & ""), "G", CStr(Val(x("Ord") & "")), CStr(Val(x("Supp") & "")),
                    CStr(Val(x("B/O") & "")), CStr(Val(x("refprice") & "")), "", CStr(Val(x("price") & "")), CStr(Val(x("nett") & "")), CStr(Val(x("cost") & "")), "", ""}
                StktransList.Add(Join(StktransArr, "~_"))
            Next

            tmpStr = ""
            For i = 0 To StktransList.Count - 1
                ' The first element is the non-empty header, so every later row is joined with
                ' "~|".
                If Trim(tmpStr & "") = "" Then
                    tmpStr = StktransList(i)
                Else
                    tmpStr &= "~|" & StktransList(i)
                End If
            Next

            pdbArr = {"UID", "IE", "ID", "CustCode", "Billto", "Name", "Address1", "Address2", "Address3", "DelNme", "DelAd1", "DelAd2", "DelAd3", "Orderno", "PackSlip", "TaxNumber", "Salesman",
                "DueDate", "Courier", "ConNote", "Cartons", "PackedBy", "Weight", "Labels", "SubTotal", "Freight", "Labour", "SalesTax", "Total", "Note", "Recall", "EntryDate", "Account", "Backorders",
                "Scan", "UserID", "CsgnFrom", "CsgnList", "CsgnIE", "COReference", "PBSUser", "CashDiscRate", "CashDiscAmount", "CommRate", "CommAmount", "PayDays", "PayDate",
                "PayMethod", "AllowCashDisc", "KitUpdating", "Tendered", "Change", "InvType", "CurrentDept", "AdjustStock", "GLCode", "Drawer", "Bank", "Branch", "BankReference", "InvoicedBy",
                "CheckedBy", "COUserID", "InvPaid"}
            pdbTransList = New List(Of String)
            pdbTransList.Add(Join(pdbArr, "~_"))

            For i = 0 To PbstransDT.Rows.Count - 1
                With PbstransDT.Rows(i)
                    ' Values are positional against the 64 names above. Note that EntryDate takes
                    ' DueDate, CsgnList takes Area, PBSUser is "CHLWEB", InvType is "I" and GLCode
                    ' is GLSalesCtrl.
                    pdbArr = {"0", "IE", "", xtrim(.Item("CustCode")), xtrim(.Item("BillTo")), xtrim(.Item("Name")), xtrim(.Item("Address1")),
                    xtrim(.Item("Address2")), xtrim(.Item("Address3")), xtrim(.Item("DelName")), xtrim(.Item("DelAd1")), xtrim(.Item("DelAd2")), xtrim(.Item("DelAd3")),
                    xtrim(.Item("Orderno")), xtrim(.Item("PackSlip")), xtrim(.Item("TaxNumber")), xtrim(.Item("Salesman")), xtrim(.Item("DueDate")), xtrim(.Item("Courier")),
                    xtrim(.Item("ConNote")), xtrim(.Item("Cartons")), xtrim(.Item("PackedBy")), xtrim(.Item("Weight")), "", CStr(Val(.Item("SubTotal") & "")),
                    CStr(Val(.Item("Freight") & "")), "", CStr(Val(.Item("GST") & "")), CStr(Val(.Item("Total") & "")), xtrim(.Item("Message")), "", xtrim(.Item("DueDate")),
                    "0", "0", "0", xtrim(.Item("UserID")), "", xtrim(.Item("Area")), "", "",
                    "CHLWEB", "", "", "", "", "", "", xtrim(.Item("PmtMethod")), "", "1", "0",
                    "0", "I", "", "1", GLSalesCtrl, "", "", "", "", "", "", "", "0"}

                    ' Index 50 is Tendered. A PmtMethod of "1" records the full Total as tendered.
                    If xtrim(.Item("PmtMethod")) = "1" Then pdbArr(50) = CStr(Val(.Item("Total") & "")) 'Cash

                    ' Index 63 is InvPaid. Any PmtMethod other than "9" marks the full Total as
                    ' paid.
                    If xtrim(.Item("PmtMethod")) <> "9" Then pdbArr(63) = CStr(Val(.Item("Total") & ""))
                    pdbTransList.Add(Join(pdbArr, "~_"))
                End With
            Next

            ' Only the first PbstransDT row is sent. An empty PbstransDT makes pdbTransList(1)
            ' throw, and the exception comes back as a "!" message.
            finalString = pdbTransList(0) & "~|" & pdbTransList(1)
            ' "~~" separates the header block from the line block. Within each block, "~|"
            ' separates rows and "~_" separates fields.
            SaveString = finalString & "~~" & tmpStr

            ' "<", ">" and "&" in any field, such as names or descriptions, are replaced by "(",
            ' ")" and "^" before the data goes into the ds= parameter.
            SaveString = SaveString.Replace("<", "(")
            SaveString = SaveString.Replace(">", ")")
            SaveString = SaveString.Replace("&", "^")

            IE.dbLocation = share.pbsvbLcn
            IE.TransactionID = "IE"

            IE.dxTransaction = "f=updatetransactiondx&ds=" & SaveString
            IE.ProcessTransaction()

            ' IE.Status decides the result, and anything not starting with "!" counts as success.
            If Mid(IE.Status, 1, 1) = "!" Then
                Return IE.Status
            Else
                Return IE.TransactionID
            End If
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 of dsPBST is read or written, so it must have at least one row. OrdExGST is
    ''' compared case-insensitively with "true".
    ''' </summary>
    Public Sub CalcPbstransTotals(ByVal dsPBST As DataTable, ByVal dsStkT As DataTable, ByVal OrdExGST As String)
        OrdExGST = LCase(OrdExGST)
        Dim calcTotal As Double, moduloDiff As Double
        Dim rw As Integer = 0, freight As Double, rowTotal As Double = 0, rowGST As Double = 0, pbsTmp As String

        With dsPBST
            pbsTmp = "SUB:" & Val(.Rows(0).Item("SubTotal") & "") & "  Total:" & Val(.Rows(0).Item("Total") & "") & "  GST:" & Val(.Rows(0).Item("GST") & "") & "  Frg:" & Val(.Rows(0).Item("Freight") & "")
        End With
        For rw = 0 To dsStkT.Rows.Count - 1
            ' When gstInc is False, Price and RefPrice are divided by 1.1. The later steps then
            ' treat Nett as excluding GST, while gstInc True strips GST from Nett at GSTRate.
            If gstInc = False Then
                dsStkT.Rows(rw).Item("Price") = Val(dsStkT.Rows(rw).Item("Price") & "") / 1.1
                dsStkT.Rows(rw).Item("RefPrice") = Val(dsStkT.Rows(rw).Item("RefPrice") & "") / 1.1
            End If
            dsStkT.Rows(rw).Item("Nett") = Val(dsStkT.Rows(rw).Item("Price") & "") * Val(dsStkT.Rows(rw).Item("Supp") & "")
            If gstInc = True Then
                rowTotal += Val(dsStkT.Rows(rw).Item("Nett") & "") / ((100 + GSTRate) / 100)
            Else
                rowTotal += Val(dsStkT.Rows(rw).Item("Nett") & "")
            End If

            If gstInc = True Then
                rowGST += Val(dsStkT.Rows(rw).Item("Nett") & "") / ((100 + GSTRate) / GSTRate)
            Else
                rowGST += Val(dsStkT.Rows(rw).Item("Nett") & "") * (GSTRate / 100)
            End If
        Next rw
        ' Freight is treated as GST-inclusive for the GST sum, and it is converted to its ex-GST
        ' amount only when gstInc is False.
        rowGST += Val(dsPBST.Rows(0).Item("Freight") & "") / ((100 + GSTRate) / GSTRate)
        If gstInc = False Then dsPBST.Rows(0).Item("Freight") = Math.Round(Val(dsPBST.Rows(0).Item("Freight") & "") / ((100 + GSTRate) / 100), 2)
        freight = Val(dsPBST.Rows(0).Item("Freight") & "")
        dsPBST.Rows(0).Item("Subtotal") = Math.Round(rowTotal, 2)
        ' When the order is ex-GST, GST is zeroed and the subtotal and freight are raised by 1.1.
        If OrdExGST = "true" Then
            rowGST = 0
            freight = freight * 1.1
            rowTotal = rowTotal * 1.1
            dsPBST.Rows(0).Item("Subtotal") = Math.Round(rowTotal, 2)
        End If
        ' GST is stored here, before the difference adjustment below, so that adjustment reaches
        ' Total but not the stored GST.
        dsPBST.Rows(0).Item("GST") = Math.Round(rowGST, 2)

        ' The value is formatted to at most three decimals, then truncated (not rounded) to cents.
        ' For example, 123.456 gives 12345.6, which truncates to 12345 and yields 123.45.
        calcTotal = CDbl(Format(rowTotal + freight + rowGST, "0.00#"))
        calcTotal = Math.Truncate(Math.Round(calcTotal * 100, 4)) / 100

        ' A supplied Total above zero is kept by folding its difference from calcTotal into
        ' rowGST. Example with gstInc False and GSTRate 10: price 110 becomes 100, freight 11
        ' gives GST 1 and becomes 10, line GST is 10, calcTotal is 121, the difference is 0 and
        ' Total stays 121.
        If Val(dsPBST.Rows(0).Item("Total") & "") > 0 Then
            moduloDiff = Val(dsPBST.Rows(0).Item("Total") & "") - calcTotal
            moduloDiff = Math.Round(moduloDiff, 4)
            If moduloDiff <> 0 Then
                rowGST += moduloDiff
            End If
        End If
        ' In the GST-inclusive case, freight is added here as freight / 1.1, not at the full
        ' amount used in calcTotal.
        If gstInc = False Then dsPBST.Rows(0).Item("Total") = rowTotal + freight + rowGST Else dsPBST.Rows(0).Item("Total") = rowTotal + (freight / 1.1) + rowGST
        ' All four header amounts end rounded to two decimals, whichever branch set them.
        dsPBST.Rows(0).Item("Total") = Math.Round(dsPBST.Rows(0).Item("Total"), 2)
        dsPBST.Rows(0).Item("Subtotal") = Math.Round(dsPBST.Rows(0).Item("Subtotal"), 2)
        dsPBST.Rows(0).Item("GST") = Math.Round(dsPBST.Rows(0).Item("GST"), 2)
        dsPBST.Rows(0).Item("Freight") = Math.Round(dsPBST.Rows(0).Item("Freight"), 2)

    End Sub

End Class
