' Posts each stock line of the current order or quote from stkO to the DAO recordsets: product and
' consignment totals, the open-order file, stock order records and, optionally, serial number
' rows. For an edited order line that differs from its stored record, the old part's quantity and
' value are first taken out of Prodset and CsgnSet and the new ones are then added. Lines
' retrieved from a quote, or with no UID, are only added, and nothing is taken out. Every line
' then writes, updates or deletes its StkOrderSet record. The shared InvProfit, COGS and NSCOGS
' are reset and built up per line, and any failure is caught so that the function returns False
' with the message in PBS.errorMessage.
Partial Public Class UpdateCustomerOrder
    Private Function StkUpdateDAO() As Boolean

        ' These totals belong to the class and are read elsewhere. Zeroing them first makes each
        ' call report this order's figures only, because every line below adds to them rather than
        ' setting them.
        InvProfit = 0
        COGS = 0
        NSCOGS = 0

        Try
            Dim ItemCode, ItemCodeO, CustomerLoc As String
            If CsgnFrom = "" Then CustomerLoc = CsgnList
            If CsgnFrom <> "" Then CustomerLoc = CsgnList
            Dim ItemQty, PartQty, suppQty, BkOrdQty, CustomerQty, InStkQty, WHQty, QSuppQty, ExInstkQty As Single
            Dim Price, PartPrice, CsgnPrice, UnitCost, QtyNett, PartNett, Nett, UnitRefPrice As Double
            Dim Profit, QuoteProfit As Double
            Dim i, qi, Lne As Integer
            InvProfit = 0

            ' Process Stock Items on current Order
            Dim QuoteItem, ItemChanged, Quote As Boolean
            Dim sw As New Stopwatch()
            sw.Start()

            ' Lines are read from index 1 to Length-1, so index 0 of stkO is never processed. Each
            ' field is fetched by name through PBS.getO and passed through Val, so a blank or
            ' non-numeric value becomes 0.
            For i = 1 To stkO.Length() - 1

                ItemCodeO = Trim(PBS.getO(stkO, i, "Part"))
                ItemQty = Val(PBS.getO(stkO, i, "Ord"))

                suppQty = Val(PBS.getO(stkO, i, "Supp"))
                BkOrdQty = Val(PBS.getO(stkO, i, "BOrd"))
                UnitRefPrice = Val(PBS.getO(stkO, i, "RefPrice"))
                Price = Val(PBS.getO(stkO, i, "Price"))
                UnitCost = Val(PBS.getO(stkO, i, "UnitCost"))
                Nett = Val(PBS.getO(stkO, i, "Nett"))
                ' Profit uses the supplied quantity, not the ordered one. For example, Price
                ' 12.50, UnitCost 8.00 and Supp 4 give (12.50 - 8.00) * 4 = 18.00, which is later
                ' stored on the record and added to InvProfit.
                Profit = (Price - UnitCost) * suppQty
                Lne = Val(PBS.getO(stkO, i, "Lne"))
                ItemChanged = False

                'first blank line may have price so must trap out
                If ItemCodeO > Space(20) Then

                    ' ItemCodeO > Space(20) is a string comparison, and a trimmed empty code sorts
                    ' below twenty spaces. Blank lines therefore skip the stock totals and the
                    ' Items count, but they still reach the open-order and stock order writes
                    ' further down.
                    Items = Items + 1

                    'retrieve original order record UID for this stock item
                    If QOType = "O" And CsgnFrom = "" Then
                        ' Only order entries (QOType "O") that are not consignment transfers
                        ' (CsgnFrom empty) change stock totals. A line with a UID on an order not
                        ' retrieved from a quote is compared with its stored record. Otherwise,
                        ' when the order came from a quote or the line has no UID yet, the Else
                        ' branch adds the line as new.
                        If RetrievedFromQuote = 0 And Val(PBS.getO(stkO, i, "UID")) > 0 Then
                            StkOrderSet.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                            ' A UID with no stored record is fatal. The exception skips all
                            ' remaining lines, and the function returns False with this text in
                            ' PBS.errorMessage.
                            If StkOrderSet.NoMatch Then Throw New Exception("Order not found with UID " & Val(PBS.getO(stkO, i, "UID")))
                            'if stock item or qty changed then process items changed

                            If ItemCodeO <> Trim(StkOrderSet.Fields("Part").Value & "") Or _
                                ItemQty <> Val(StkOrderSet.Fields("Ord").Value & "") Or _
                                 Price <> Val(StkOrderSet.Fields("Price").Value & "") Or _
                                 Trim(StkOrderSet.Fields("Trntype").Value & "") = "BO" Or _
                                 CsgnList <> Trim(StkOrderSet.Fields("FromArea").Value & "") Then

                                ' The stored values are reversed when the part, ordered quantity,
                                ' price or area changed, or when the stored record is a back
                                ' order. The stored part and its FromArea (falling back to
                                ' CsgnList) pick the rows to reduce. When nothing changed, this
                                ' line adds nothing to Prodset, CsgnSet, COGS or NSCOGS.
                                ItemCode = Trim(StkOrderSet.Fields("Part").Value & "")
                                CustomerLoc = CsgnList
                                If Trim(StkOrderSet.Fields("FromArea").Value & "") > "" Then CustomerLoc = Trim(StkOrderSet.Fields("FromArea").Value & "")

                                Prodset.Seek("=", ItemCode)
                                If Not Prodset.NoMatch Then

                                    InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                    If CsgnYN Then
                                        CsgnSet.Seek("=", ItemCode, CsgnWH)
                                        If Not CsgnSet.NoMatch Then
                                            InStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                        Else
                                            InStkQty = 0
                                        End If
                                    End If

                                    ' Every recordset write follows EditRec or AddNewRec, then
                                    ' field assignments, then UpdateRec. A False return from any
                                    ' of these becomes an exception carrying PBS.errorMessage,
                                    ' which ends the loop.
                                    If PBS.EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                                    ' A stored CO line is taken out of the job-order totals when
                                    ' it was Suspended, and out of the customer-order totals
                                    ' otherwise. The value removed is the old price times the old
                                    ' ordered quantity, so price 5 with Ord 10 subtracts 10 from
                                    ' the quantity and 50 from the value.
                                    If StkOrderSet.Fields("Trntype").Value & "" = "CO" Then
                                        If StkOrderSet.Fields("Suspended").Value = True Then
                                            Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & "")
                                        Else
                                            Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & "")
                                        End If
                                    End If
                                    ' A stored back-order record is reversed with its BkOrd
                                    ' quantity rather than Ord. For example, BkOrd 3 at price 5
                                    ' removes 3 from BkOrdQty and 15 from BkOrdVal.
                                    If StkOrderSet.Fields("Trntype").Value & "" = "BO" Then
                                        Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") - Val(StkOrderSet.Fields("BkOrd").Value & "")
                                        Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") - Val(StkOrderSet.Fields("Price").Value & "") * Val(StkOrderSet.Fields("BkOrd").Value & "")
                                    End If
                                    If PBS.UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                                    If CsgnYN Then
                                        CsgnSet.Seek("=", ItemCode, CustomerLoc)
                                        If Not CsgnSet.NoMatch Then

                                            If PBS.EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                            ' Before the old area row is reduced, any of its costs
                                            ' that are zero are filled from the product record's
                                            ' positive costs. An area row therefore picks up costs
                                            ' the first time it is edited here.
                                            If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                            If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                            If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")

                                            'reduce quantities on original transaction
                                            If StkOrderSet.Fields("Trntype").Value & "" = "CO" Then
                                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & "")
                                            End If
                                            If StkOrderSet.Fields("Trntype").Value & "" = "BO" Then
                                                CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") - Val(StkOrderSet.Fields("BkOrd").Value & "")
                                                CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("BkOrd").Value & "")
                                            End If
                                            If PBS.UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                                        End If
                                    End If

                                End If

                                'add new quantities for current Trx
                                CustomerLoc = CsgnList
                                ' The new side uses the screen's part ItemCodeO and area CsgnList,
                                ' not the stored ones. A change of part or area therefore moves
                                ' the quantity from the old rows to the new ones instead of
                                ' adjusting one row.
                                Prodset.Seek("=", ItemCodeO)
                                If Not Prodset.NoMatch Then

                                    ItemChanged = True
                                    ' Both cost totals use the supplied quantity times the unit
                                    ' cost, and NSCOGS counts only parts flagged ZeroStock. For
                                    ' example, Supp 4 at cost 8.00 adds 32.00 to COGS, and also to
                                    ' NSCOGS for a ZeroStock part.
                                    COGS = COGS + (suppQty * UnitCost)
                                    If Prodset.Fields("ZeroStock").Value = True Then
                                        NSCOGS = NSCOGS + (suppQty * UnitCost)
                                    End If

                                    InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                    If CsgnYN Then
                                        CsgnSet.Seek("=", ItemCodeO, CsgnWH)
                                        If Not CsgnSet.NoMatch Then
                                            InStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                        Else
                                            InStkQty = 0
                                        End If
                                    End If

                                    If PBS.EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    ' The stored record's Suspended flag sends the new quantity to
                                    ' job-order totals or to customer-order totals. The value
                                    ' added uses the ordered quantity ItemQty, not the supplied
                                    ' quantity used for COGS.
                                    If StkOrderSet.Fields("Suspended").Value = True Then
                                        Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") + ItemQty
                                        Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") + Price * ItemQty
                                    Else
                                        Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") + ItemQty
                                        Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") + Price * ItemQty
                                    End If

                                    If PBS.UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    If CsgnYN Then

                                        ' Area rows are keyed by part and area. When the new area
                                        ' has no row, one is added with Part copied from Prodset
                                        ' and Area set. The quantity and value are then added
                                        ' either way, and a new row's empty totals read as 0
                                        ' through Val(... & "").
                                        CsgnSet.Seek("=", ItemCodeO, CustomerLoc)
                                        If Not CsgnSet.NoMatch Then

                                            If PBS.EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                        Else
                                            If PBS.AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                            CsgnSet.Fields("Part").Value = Trim(Prodset.Fields("Part").Value & "")
                                            CsgnSet.Fields("Area").Value = CustomerLoc
                                        End If
                                        CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") + ItemQty
                                        CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") + Price * ItemQty

                                        If PBS.UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    End If
                                End If
                            End If
                        Else
                            'record previously retrieved from a quote, so create order records for all stock items
                            'add new quantities for current Trx
                            CustomerLoc = CsgnList
                            ' The same posting as the changed-line path, except that the quantity
                            ' always goes to the customer-order totals, with no Suspended check.
                            ' No stored record is read or reduced in this branch.
                            Prodset.Seek("=", ItemCodeO)
                            If Not Prodset.NoMatch Then

                                ItemChanged = True
                                COGS = COGS + (suppQty * UnitCost)
                                If Prodset.Fields("ZeroStock").Value = True Then
                                    NSCOGS = NSCOGS + (suppQty * UnitCost)
                                End If

                                InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                If CsgnYN Then
                                    CsgnSet.Seek("=", ItemCodeO, CsgnWH)
                                    If Not CsgnSet.NoMatch Then
                                        InStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                    Else
                                        InStkQty = 0
                                    End If
                                End If

                                If PBS.EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                                Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") + ItemQty
                                Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") + ItemQty * Price
                                If PBS.UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                If CsgnYN Then

                                    CsgnSet.Seek("=", ItemCodeO, CustomerLoc)
                                    If Not CsgnSet.NoMatch Then

                                        If PBS.EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    Else
                                        If PBS.AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                        CsgnSet.Fields("Part").Value = Trim(Prodset.Fields("Part").Value & "")
                                        CsgnSet.Fields("Area").Value = CustomerLoc
                                    End If

                                    CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") + ItemQty
                                    CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") + Price * ItemQty

                                    If PBS.UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            End If
                        End If
                    End If
                Else
                    ItemChanged = False
                End If

                'Add to open order file
                If QOType = "O" Then
                    If QOType = "O" Then
                        ' Open-order rows are keyed by customer, trimmed pack slip and part. An
                        ' existing row is overwritten rather than duplicated, so two screen lines
                        ' with the same part share one row and the later line's values remain. Lne
                        ' here is the loop index i, not the line's own Lne field.
                        COInvSet.Seek("=", CustomerCode, Trim(PackSlipNo), ItemCodeO)
                        If Not COInvSet.NoMatch Then
                            If PBS.EditRec(COInvSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        Else
                            If PBS.AddNewRec(COInvSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                        COInvSet.Fields("CustCode").Value = CustomerCode
                        ' Pack slip, order number, part, description and customer part are written
                        ' only when non-blank. Editing an existing row therefore keeps its earlier
                        ' values where the screen has blanks.
                        If Trim(PackSlipNo) > "" Then COInvSet.Fields("PackSlip").Value = Trim(PackSlipNo)
                        If Trim(OrderNo) > "" Then COInvSet.Fields("OrderNumber").Value = OrderNo
                        If ItemCodeO > "" Then COInvSet.Fields("Part").Value = ItemCodeO
                        If Trim(PBS.getO(stkO, i, "Desc")) > "" Then COInvSet.Fields("Description").Value = Left(Trim(PBS.getO(stkO, i, "Desc")), COInvSet.Fields("Description").Size)
                        If Trim(PBS.getO(stkO, i, "PackSlip")) > "" Then COInvSet.Fields("CustomerPart").Value = Trim(PBS.getO(stkO, i, "PackSlip"))
                        ' The due date is stored as text in "dd/MMM/yyyy" form, and QtyOrdered
                        ' takes the supplied quantity rather than the ordered quantity.
                        COInvSet.Fields("DateOrdered").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        COInvSet.Fields("QtyOrdered").Value = suppQty
                        COInvSet.Fields("PriceOrdered").Value = Price
                        COInvSet.Fields("Lne").Value = i
                        COInvSet.Fields("Status").Value = "CO"
                        If PBS.UpdateRec(COInvSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    End If
                End If

                'add StockOrder record for current Trx
                If Trim(PBS.getO(stkO, i, "Desc")) = "Deleted" And Val(PBS.getO(stkO, i, "UID")) > 0 Then
                    StkOrderSet.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                    If StkOrderSet.NoMatch Then Throw New Exception("Order not found with UID " & Val(PBS.getO(stkO, i, "UID")))
                    If PBS.DeleteRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                Else
                    ' A line with a UID updates its existing record in place. A line without one
                    ' gets a new record, whose UID the next save will carry back on the line.
                    If Val(PBS.getO(stkO, i, "UID")) > 0 Then
                        StkOrderSet.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                        If StkOrderSet.NoMatch Then Throw New Exception("Order not found with UID " & Val(PBS.getO(stkO, i, "UID")))
                        If PBS.EditRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    Else
                        If PBS.AddNewRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    End If

                    ' The ID combines the transaction type with the trimmed pack slip. For
                    ' example, pack slip " 1042" gives "CO1042" for an order and "QT1042" for a
                    ' quote.
                    If QOType = "O" Then
                        StkOrderSet.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                        StkOrderSet.Fields("TrnType").Value = "CO"
                    Else
                        StkOrderSet.Fields("ID").Value = "QT" & Trim(PackSlipNo)
                        StkOrderSet.Fields("TrnType").Value = "QT"
                    End If
                    StkOrderSet.Fields("SelectYN").Value = False
                    StkOrderSet.Fields("Reference").Value = CustomerCode
                    ' Text values are cut with Left to the column's defined Size, so a long order
                    ' number or description is stored truncated to the column width.
                    If OrderNo > "" Then StkOrderSet.Fields("OrderNo").Value = Left(OrderNo, StkOrderSet.Fields("OrderNo").Size)
                    StkOrderSet.Fields("PackSlip").Value = Left(PackSlipNo & "", StkOrderSet.Fields("PackSlip").Size)

                    ' DueDate is set only while it is still empty, so the first save's date
                    ' survives later edits. ShipDate and LastModified are rewritten on every save.
                    If IsDBNull(StkOrderSet.Fields("DueDate").Value) Then StkOrderSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    StkOrderSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                    If PBSUser > "" Then StkOrderSet.Fields("UserID").Value = Left(PBSUser, StkOrderSet.Fields("UserID").Size)
                    StkOrderSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then StkOrderSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), StkOrderSet.Fields("SalesMan").Size)

                    If ItemCodeO > "" Then StkOrderSet.Fields("Part").Value = Left(ItemCodeO, StkOrderSet.Fields("Part").Size)
                    If Trim(PBS.getO(stkO, i, "Desc")) > "" Then StkOrderSet.Fields("Desc").Value = Left(Trim(PBS.getO(stkO, i, "Desc")), StkOrderSet.Fields("Desc").Size)
                    If Trim(PBS.getO(stkO, i, "TaxCode")) > "" Then StkOrderSet.Fields("TaxCode").Value = Left(Trim(PBS.getO(stkO, i, "TaxCode")) & "", StkOrderSet.Fields("TaxCode").Size)

                    StkOrderSet.Fields("Ord").Value = ItemQty
                    StkOrderSet.Fields("Supp").Value = suppQty
                    StkOrderSet.Fields("BkOrd").Value = BkOrdQty
                    StkOrderSet.Fields("BatchNo").Value = recBatchNo
                    StkOrderSet.Fields("RefPrice").Value = UnitRefPrice
                    If Trim(PBS.getO(stkO, i, "Disc")) > "" Then StkOrderSet.Fields("Disc").Value = Left(Trim(PBS.getO(stkO, i, "Disc")), StkOrderSet.Fields("Disc").Size)

                    StkOrderSet.Fields("Price").Value = Price
                    StkOrderSet.Fields("InvPrice").Value = Price
                    StkOrderSet.Fields("Nett").Value = Nett
                    StkOrderSet.Fields("PartsLabour").Value = "P"
                    If RefNote > "" Then StkOrderSet.Fields("RefNote").Value = Left(RefNote, StkOrderSet.Fields("RefNote").Size)
                    ' FOB is the line nett plus its sales tax. For example, Nett 50.00 with
                    ' SalesTax 7.50 stores 57.50.
                    StkOrderSet.Fields("FOB").Value = Nett + Val(PBS.getO(stkO, i, "SalesTax"))
                    StkOrderSet.Fields("Status").Value = "O"
                    StkOrderSet.Fields("Cost").Value = Val(PBS.getO(stkO, i, "UnitCost"))

                    If Trim(PBS.getO(stkO, i, "PromoNote")) > "" Then
                        StkOrderSet.Fields("PromoLine").Value = True
                        StkOrderSet.Fields("PromoNote").Value = Left(Trim(PBS.getO(stkO, i, "PromoNote")), StkOrderSet.Fields("PromoNote").Size)
                    End If
                    StkOrderSet.Fields("RetailTax").Value = Val(PBS.getO(stkO, i, "RetailTax"))

                    StkOrderSet.Fields("Profit").Value = Profit
                    ' InvProfit grows for every line not deleted, blank or unchanged lines
                    ' included. COGS, by contrast, grows only on lines that went through the
                    ' stock-total posting above.
                    InvProfit = InvProfit + Profit

                    ' A non-blank customer part replaces the RefNote written from the order-level
                    ' note above.
                    If Trim(PBS.getO(stkO, i, "customerPart")) > "" Then StkOrderSet.Fields("RefNote").Value = Left(Trim(PBS.getO(stkO, i, "customerPart")), StkOrderSet.Fields("RefNote").Size)

                    'DutyRate set to weight of item. HAVE "Weight" field in item table

                    StkOrderSet.Fields("DutyRate").Value = Val(PBS.getO(stkO, i, "Weight"))
                    ' FromArea normally holds CsgnList. For a transfer (CsgnFrom set), FromArea is
                    ' overwritten with the source area and CsgnList becomes ToArea.
                    If CsgnList > "" Then
                        StkOrderSet.Fields("FromArea").Value = Left(CsgnList, StkOrderSet.Fields("FromArea").Size)
                    End If
                    If CsgnFrom > "" Then
                        StkOrderSet.Fields("FromArea").Value = Left(CsgnFrom, StkOrderSet.Fields("FromArea").Size)
                        StkOrderSet.Fields("ToArea").Value = Left(CsgnList, StkOrderSet.Fields("ToArea").Size)
                    End If
                    StkOrderSet.Fields("EnteredFrom").Value = "CO"
                    StkOrderSet.Fields("Lne").Value = Lne

                    ' SalesTax is a line total, so it is divided by ItemQty to get a per-unit
                    ' figure. With tax-inclusive prices, a non-exempt customer with Price 11.50,
                    ' SalesTax 3.00 and 2 units gets PreTaxPrice 11.50 - 1.50 = 10.00 and GST
                    ' 3.00. An exempt customer, or a zero quantity, leaves PreTaxPrice equal to
                    ' Price.
                    If GSTIncPrice = False Then
                        StkOrderSet.Fields("PreTaxPrice").Value = Price
                    Else
                        StkOrderSet.Fields("PreTaxPrice").Value = Price
                        If ItemQty = 0 Then
                        Else
                            If Custset.Fields("GSTExempt").Value = False Then
                                StkOrderSet.Fields("PreTaxPrice").Value = Price - Val(PBS.getO(stkO, i, "SalesTax")) / ItemQty
                                StkOrderSet.Fields("GST").Value = Val(PBS.getO(stkO, i, "SalesTax"))
                            End If
                        End If
                    End If

                    ' With tax-exclusive prices, TaxPrice adds the per-unit tax, so Price 10.00
                    ' with SalesTax 3.00 on 2 units gives 11.50. A zero quantity skips the
                    ' division and leaves TaxPrice unset. With tax-inclusive prices, TaxPrice is
                    ' simply Price.
                    If GSTIncPrice = False Then
                        If ItemQty = 0 Then
                        Else
                            StkOrderSet.Fields("TaxPrice").Value = Price + Val(PBS.getO(stkO, i, "SalesTax")) / ItemQty
                        End If
                    Else
                        StkOrderSet.Fields("TaxPrice").Value = Price
                    End If
                    StkOrderSet.Fields("TaxPerc").Value = Left(TaxpcDAO(Trim(PBS.getO(stkO, i, "TaxCode"))), StkOrderSet.Fields("TaxPerc").Size)

                    ' The trimmed Status value packs three fields by position: characters 1-2 are
                    ' the status, 3-12 LaybyRef and 13-22 LaybyOrd. Each slice is written only
                    ' when it sorts above a single space, so a short value updates only the
                    ' leading fields.
                    If Mid(Trim(PBS.getO(stkO, i, "Status")), 1, 2) > " " Then StkOrderSet.Fields("Status").Value = Mid(Trim(PBS.getO(stkO, i, "Status")), 1, 2)
                    If Mid(Trim(PBS.getO(stkO, i, "Status")), 3, 10) > " " Then StkOrderSet.Fields("LaybyRef").Value = Mid(Trim(PBS.getO(stkO, i, "Status")), 3, 10)
                    If Mid(Trim(PBS.getO(stkO, i, "Status")), 13, 10) > " " Then StkOrderSet.Fields("LaybyOrd").Value = Mid(Trim(PBS.getO(stkO, i, "Status")), 13, 10)

                    ' Several serial numbers arrive comma-separated. SerialNo keeps the first one
                    ' with "+" appended, so "A1,A2,A3" stores "A1+", while SerialNumbers keeps the
                    ' whole list, each cut to its column size.
                    Dim SerialNos = Trim(PBS.getO(stkO, i, "SerialNo"))
                    'Allow for multiple serial numbers
                    If SerialNos > "" Then
                        Dim R, J As Integer
                        Dim E As String
                        R = InStr(SerialNos, ",")
                        Dim Q = SerialNos.Length()
                        If R > 0 Then StkOrderSet.Fields("SerialNo").Value = Left(Mid(SerialNos, 1, R - 1) & "+", StkOrderSet.Fields("SerialNo").Size) Else StkOrderSet.Fields("SerialNo").Value = Left(SerialNos, StkOrderSet.Fields("SerialNo").Size)
                        StkOrderSet.Fields("SerialNumbers").Value = Left(SerialNos, StkOrderSet.Fields("SerialNumbers").Size)
                        ' When tracking is on, the list is scanned one character at a time. Each
                        ' comma closes a number, and the final character is appended to close the
                        ' last one, so "A1,A2,A3" adds three SerialNumbers rows stamped with the
                        ' header's customer, order and pack slip. Text after a comma keeps any
                        ' leading space, so "A1, A2" stores " A2".
                        If Businfoset.Fields("TrackSerialNumbers").Value = True Then
                            Dim Serialset As DAO.Recordset
                            Serialset = Pbsdb.OpenRecordset("SerialNumbers")
                            Dim SerialNumber As String
                            SerialNumber = ""
                            R = 0
                            For J = 1 To Q
                                E = Mid(SerialNos, J, 1)
                                If E = "," Or J = Q Then
                                    If J = Q Then SerialNumber = SerialNumber & E
                                    R = R + 1
                                    PBS.AddNewRec(Serialset)
                                    Serialset.Fields("SerialNumber").Value = SerialNumber
                                    Serialset.Fields("Part").Value = Trim(PBS.getO(stkO, i, "Part"))
                                    Serialset.Fields("CustCode").Value = PBS.getO(pbsO, 1, "CustCode")
                                    Serialset.Fields("SaleDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                    Serialset.Fields("Reference").Value = PBS.getO(pbsO, 1, "OrderNo")
                                    Serialset.Fields("SaleInvoice").Value = PBS.getO(pbsO, 1, "PackSlipNo")

                                    PBS.UpdateRec(Serialset)
                                    SerialNumber = ""
                                Else
                                    SerialNumber = SerialNumber & E
                                End If
                            Next
                            Serialset.Close()
                        End If
                    End If

                    StkOrderSet.Fields("StockOrder").Value = StockOrder

                    If ItemCodeO > "" Then
                        ' Product details are copied onto the record. PackSize joins the first 6
                        ' characters of UnitSale, a space and the first 3 of UnitQty, so "Box" and
                        ' "12" give "Box 12".
                        Prodset.Seek("=", ItemCodeO)
                        If Not Prodset.NoMatch Then
                            If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Prodset.Fields("Location").Value & "", StkOrderSet.Fields("Location").Size)
                            If Trim(Prodset.Fields("PackSize").Value & "") > "" Then StkOrderSet.Fields("AltPart").Value = Left(Prodset.Fields("PackSize").Value & "", StkOrderSet.Fields("AltPart").Size)
                            If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then StkOrderSet.Fields("GrpCode").Value = Left(Prodset.Fields("GrpCode").Value & "", StkOrderSet.Fields("GrpCode").Size)
                            If Trim(Prodset.Fields("SubGroup").Value & "") > "" Then StkOrderSet.Fields("SubGroup").Value = Left(Prodset.Fields("SubGroup").Value & "", StkOrderSet.Fields("SubGroup").Size)
                            If Trim(Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3)) > "" Then StkOrderSet.Fields("PackSize").Value = Left(Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3), StkOrderSet.Fields("PackSize").Size)
                            If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(Prodset.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)

                            ' Location starts from the product. A non-blank location on the area
                            ' row for CustomerLoc (CsgnList at this point) overrides it. At the
                            ' main warehouse CsgnWH, a blank or "TBA" row location falls back to
                            ' the product's location.
                            If CsgnYN Then 'original item
                                CsgnSet.Seek("=", ItemCodeO, CustomerLoc)
                                If Not CsgnSet.NoMatch Then
                                    If Trim(CsgnSet.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(CsgnSet.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)

                                    If CustomerLoc = CsgnWH And (Trim(CsgnSet.Fields("Location").Value & "") = "" Or Trim(CsgnSet.Fields("Location").Value & "") = "TBA") Then
                                        If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(Prodset.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                                    End If
                                End If
                            End If

                            ' On-hand figures are stored as a snapshot at save time: stock across
                            ' all areas and stock in the line's area, both computed by
                            ' getInStkQtyDAO.
                            StkOrderSet.Fields("InStkQty").Value = getInStkQtyDAO(ItemCodeO, "ALL", CsgnYN)
                            StkOrderSet.Fields("WHQty").Value = getInStkQtyDAO(ItemCodeO, CustomerLoc, CsgnYN)
                        End If

                    End If
                    ' This one update saves the edit or new record opened above, with every field
                    ' set, including the product lookups just made.
                    If PBS.UpdateRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                End If

            Next i
            'code to check time taken to load values which appears to be lengthy
            sw.Stop()

            ' Returning True tells the caller that every line posted. The Catch turns any failure
            ' into False and leaves the reason in PBS.errorMessage for the caller to show.
            StkUpdateDAO = True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            StkUpdateDAO = False
        End Try
    End Function
End Class
