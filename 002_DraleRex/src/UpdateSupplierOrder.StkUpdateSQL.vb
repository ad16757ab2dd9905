' Posts a supplier order's lines to the stock tables and hands out supplier order numbers.
' StkUpdateSQL walks the order lines in stkO and, for each line, updates Product and optionally
' ProdCsgn order totals, makes sure an SOInv row exists and then fills it, writes or rewrites the
' SO transaction in Stktrans, maintains ProdAlt, and flags matching customer, job or backorder
' transactions as ordered. A recalled order (Recall set, line UID above 0) first backs out its
' stored quantity when the part or quantity has changed. NextNumberSeriesDAO and
' NextNumberSeriesSQL build "Prefix & counter" from either a consignment area row or the Info row.
' They either peek at the next value or advance it together with recBatchNo. Both parts share
' class state such as CsgnList, CsgnFrom, SupplierCode, SupplierOrdNo and recBatchNo;
' NextNumberSeriesSQL assigns CsgnFrom from pbsO, and StkUpdateSQL later reads it.
Partial Public Class UpdateSupplierOrder

    ''' <summary>
    ''' Returns True once every line is posted. Any exception stops the loop at that line, copies
    ''' its message to PBS.errorMessage and returns False. This method begins no transaction of its
    ''' own.
    ''' </summary>
    Private Function StkUpdateSQL() As Boolean
        Try
            Dim color As Integer, m, Part, SuppPart As String, Lne As Integer, Ord As Single
            Dim ProdDS, prodcsgnDs As DataSet
            Dim PackSize As Single, UpdatePrice As Double, NettPrice As Double

            color = -1
            Dim Orderlines = stkO.Length - 1
            Dim CSGNFromYN As Boolean = False
            ' m holds the consignment area and filters every ProdCsgn read and write below.
            m = CsgnList
            For Lne = 1 To Orderlines
                Part = PBS.getO(stkO, Lne, "Part")
                SuppPart = PBS.getO(stkO, Lne, "SuppPart")
                ' Val turns blank or non-numeric text into 0, so an empty quantity counts as 0.
                Ord = Val(PBS.getO(stkO, Lne, "Ord"))
                UpdatePrice = Val(PBS.getO(stkO, Lne, "Price"))
                NettPrice = Val(PBS.getO(stkO, Lne, "Nett"))

                ProdDS = PBS.getD("Select Part,PrefSupp,GrpCode,SubGroup,Location,InStkQty,InStkVal,SuppOrdQty,SuppOrdVal,SOTrnMtd,SOTrnYtd,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost,PackSize,UnitSale,UnitQty,LastModified,SuppordDate from Product where Part ='" & SqlText(Part) & "'")

                ' A part missing from Product aborts the remaining lines through the Catch, so the
                ' method returns False.
                If ProdDS.Tables(0).Rows.Count = 0 Then Throw New System.Exception("Part " & Part & " not Found ...")
                ' String comparison against twenty spaces skips blank or space-only parts. A line
                ' is still processed with quantity 0 if it carries a UID, so an existing recalled
                ' line can be changed or deleted.
                If Part > Space(20) And (Ord <> 0 Or Val(PBS.getO(stkO, Lne, "UID")) > 0) Then
                    If Recall > "" And Val(PBS.getO(stkO, Lne, "UID")) > 0 Then

                        ' Reduce Supplier Order Counter with Only the SuppOrd value of the recalled items (
                        Dim STkTrnDs As DataSet
                        ' Reloads the stored transaction so the old part and quantity can be
                        ' compared with the edited line.
                        STkTrnDs = PBS.getD("Select UID, ID,Part, Ord, Supp, BkOrd, Price, Nett, Suspended, EnteredFrom from Stktrans where UID = " & Val(PBS.getO(stkO, Lne, "UID")))

                        If STkTrnDs.Tables(0).Rows.Count = 0 Then Throw New System.Exception("Order not found with UID " & Val(PBS.getO(stkO, Lne, "UID")))

                        Dim Stkdr As DataRow = STkTrnDs.Tables(0).Rows(0)
                        ' Backing out happens only when part or quantity differ. For example, old
                        ' Ord 10 and new Ord 12 on the same part subtract 10 here, and the update
                        ' below adds 12, a net change of 2.
                        If Part <> Stkdr("Part") Or Ord <> Val(Stkdr("ord") & "") Then
                            Dim OldPart As String = Trim(Stkdr("Part") & "")

                            prodcsgnDs = PBS.getD("Select Part,InStkQty,InStkVal,SuppOrdQty,SuppOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost,PackSize,UnitSale,UnitQty,GrpCode,SubGroup from Product where Part ='" & SqlText(OldPart) & "'")
                            If prodcsgnDs.Tables(0).Rows.Count > 0 Then

                                s = "Update Product Set"
                                s &= " SuppordQty = SuppordQty -" & Val(Stkdr("Ord") & "")
                                s &= ",SuppordVal = SuppordQty * AveCost"
                                s &= ",SOTrnMtd = SOTrnMtd - 1"
                                s &= ",SOTrnYtd = SOTrnYtd - 1"
                                s &= " where Part ='" & SqlText(OldPart) & "'"
                                writeD(s)
                                ' With consignment on, the old part's area row is reduced by the
                                ' same quantity and valued at that part's LastCost.
                                If CsgnYN Then
                                    c = "Update ProdCsgn Set"
                                    c &= " SuppordQty = SuppordQty - " & Val(Stkdr("Ord") & "")
                                    c &= ",SuppOrdVal = SuppordQty * " & Val(prodcsgnDs.Tables(0).Rows(0)("LastCost") & "")
                                    c &= " where Part ='" & SqlText(OldPart) & "' and Area ='" & SqlText(m) & "'"
                                    writeD(c)
                                End If

                            End If
                        End If
                    End If

                    ' Adds the line quantity to the product's outstanding supplier order and
                    ' counts one more order transaction for the month and year.
                    s = "Update Product Set"
                    s &= " SuppordQty = SuppordQty +" & Ord
                    s &= ",SuppordVal = SuppordQty * AveCost"
                    s &= ",SOTrnMtd = SOTrnMtd + 1"
                    s &= ",SOTrnYtd = SOTrnYtd + 1"

                    ' Only if Part is codefield as part or a new part number is given
                    If PbsinfoDS.Tables(0).Rows(0)("CodefieldasPart") = True Then
                        ' If SuppPart is not null or empty then Save the Supp Part to the Codefield in product
                        If SuppPart > "" Then
                            s &= ",Codefield = '" & SqlText(SuppPart) & "'"
                        End If
                        s &= ",CurrCost = " & UpdatePrice
                    End If
                    ' CurrCost also takes the line price when this supplier is the preferred
                    ' supplier, basecost is off and the order asks to update current cost. If both
                    ' blocks apply, the column is set twice to the same value.
                    If Trim(ProdDS.Tables(0).Rows(0)("PrefSupp") & "") = SupplierCode Then
                        If InfoDS.Tables(0).Rows(0)("basecost") = False Then
                            If Val(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = 1 Then
                                s &= ",CurrCost = " & UpdatePrice
                            End If
                        End If
                    End If
                    ' Only new lines (UID 0) stamp SuppOrdDate, so a recalled line keeps its first
                    ' order date.
                    If Val(PBS.getO(stkO, Lne, "UID")) = 0 Then s &= ",SuppOrdDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"

                    s &= " where Part ='" & SqlText(Part) & "'"
                    writeD(s)

                    If CsgnYN Then
                        Dim csgnDS As DataSet
                        csgnDS = PBS.getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost from ProdCsgn where Part ='" & SqlText(Part) & "' and Area ='" & SqlText(m) & "'")
                        ' The area row is created when missing, so the update that follows always
                        ' has a row to change.
                        If csgnDS.Tables(0).Rows.Count = 0 Then writeD("Insert Into ProdCsgn (Part, Area) Values ('" & SqlText(Part) & "','" & SqlText(m) & "')")

                        c = "Update ProdCsgn Set"
                        c &= " SuppordQty = SuppordQty + " & Ord
                        c &= ",SuppOrdVal = SuppordQty * " & Val(ProdDS.Tables(0).Rows(0)("LastCost") & "")
                        c &= " where Part ='" & SqlText(Part) & "' and Area ='" & SqlText(m) & "'"
                        writeD(c)
                    End If
                    Dim s_sql As DataSet

                    ' SOInv has one row per supplier, order number and part. A bare key row is
                    ' inserted if none exists, and the update fills it. Two lines with the same
                    ' part on one order therefore share one row, and the later line's values
                    ' remain.
                    s_sql = PBS.getD("Select * from SOInv where SuppCode ='" & SqlText(SupplierCode) & "' and OrderNumber ='" & SqlText(SupplierOrdNo) & "' and Part ='" & SqlText(Part) & "'")
                    If s_sql.Tables(0).Rows.Count = 0 Then writeD("Insert Into SOInv (SuppCode, OrderNumber, Part) Values ('" & SqlText(SupplierCode) & "','" & SqlText(SupplierOrdNo) & "','" & SqlText(Part) & "')")

                    s = "Update SOInv Set"
                    s &= " SuppCode = '" & SqlText(SupplierCode) & "'"
                    s &= ",OrderNumber = '" & SqlText(SupplierOrdNo) & "'"
                    s &= ",Part = '" & SqlText(Part) & "'"
                    s &= ",SupplierPart = '" & SqlText(SuppPart) & "'"
                    s &= ",DateOrdered ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                    s &= ",QtyOrdered =" & Ord
                    s &= ",PriceOrdered =" & UpdatePrice
                    s &= ",Lne =" & Lne ' For Worksheet Orders or Changed Orders
                    s &= ",Status ='SO'"
                    s &= " where SuppCode ='" & SqlText(SupplierCode) & "'"
                    s &= " and OrderNumber ='" & SqlText(SupplierOrdNo) & "'"
                    s &= " and Part ='" & SqlText(Part) & "'"
                    writeD(s)

                    Dim sDueDate As Date = DueDateDT
                    ' Transaction ID is "SO" plus the trimmed order number, e.g. order "1234"
                    ' gives "SO1234".
                    Dim SOId As String = "SO" & Trim(SupplierOrdNo)
                    ' If Value is deleted then delete the transactions
                    If Trim(PBS.getO(stkO, Lne, "Desc")) = "Deleted" And Recall > "" And Val(PBS.getO(stkO, Lne, "UID")) > 0 Then
                        writeD("Delete from Stktrans where UID = " & Val(PBS.getO(stkO, Lne, "UID")))
                    Else

                        ' For a recalled line, an existing valid ShipDate is kept as the ship
                        ' date; otherwise DueDateDT is used.
                        If Recall > "" And Val(PBS.getO(stkO, Lne, "UID")) > 0 Then
                            Dim StktrnDs2 As DataSet
                            StktrnDs2 = PBS.getD("Select UID, ID, DueDate,ShipDate, Ord, Supp, BkOrd, Price, Nett, Suspended, EnteredFrom from Stktrans where UID = " & Val(PBS.getO(stkO, Lne, "UID")))
                            If StktrnDs2.Tables(0).Rows.Count = 0 Then Throw New System.Exception("Order not found with UID " & Val(PBS.getO(stkO, Lne, "UID")))
                            If IsDate(StktrnDs2.Tables(0).Rows(0)("ShipDate")) Then
                                sDueDate = StktrnDs2.Tables(0).Rows(0)("ShipDate")
                            End If
                        Else
                            ' write Transactions
                            writeD("Insert Into Stktrans (ID, Lne) Values ('" & SqlText(SOId) & "'," & Lne & ")")
                        End If

                        s = "Update Stktrans Set"
                        s &= " ID ='" & SqlText(SOId) & "'"
                        s &= ",Reference = '" & SqlText(SupplierCode) & "'"
                        s &= ",RefNote ='" & SqlText(Trim(PBS.getO(pbsO, 1, "Reference"))) & "'"
                        s &= ",OrderNo = '" & SqlText(SupplierOrdNo) & "'"
                        s &= ",UserID = '" & SqlText(PBSUser) & "'"
                        s &= ",LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
                        s &= ",ShipDate = '" & sDueDate.ToString("dd/MMM/yyyy") & "'"
                        ' DueDate is written only for new lines, so recalled transactions keep
                        ' theirs.
                        If Val(PBS.getO(stkO, Lne, "UID")) = 0 Then s &= ",DueDate = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
                        s &= ",TrnType = 'SO'"
                        s &= ",PackSlip ='" & SqlText(Trim(PBS.getO(stkO, Lne, "PackSlip"))) & "'"
                        s &= ",Part = '" & SqlText(Part) & "'"
                        s &= ",SuppPart = '" & SqlText(SuppPart) & "'"
                        s &= ",[Desc] = '" & SqlText(Trim(PBS.getO(stkO, Lne, "Desc"))) & "'"
                        s &= ",Ord = " & Ord
                        ' Supp is set equal to Ord.
                        s &= ",Supp = " & Ord
                        s &= ",Price = " & UpdatePrice
                        s &= ",PreTaxPrice = " & UpdatePrice

                        s &= ",SalesTax = " & Val(PBS.getO(stkO, Lne, "SalesTax"))
                        s &= ",FOB = " & UpdatePrice
                        s &= ",Nett = " & NettPrice
                        s &= ",PartsLabour = 'P'"
                        ' A CsgnFrom value marks a transfer from CsgnFrom into CsgnList, entered
                        ' as 'TO'; otherwise CsgnList is the source and the entry is 'SO'.
                        If CsgnFrom > "" Then
                            s &= ",FromArea = '" & SqlText(CsgnFrom) & "'"
                            s &= ",ToArea = '" & SqlText(CsgnList) & "'"
                            s &= ",EnteredFrom = 'TO'"
                        Else
                            s &= ",FromArea = '" & SqlText(CsgnList) & "'"
                            s &= ",EnteredFrom = 'SO'"
                        End If
                        s &= ",GrpCode = '" & SqlText(Trim(ProdDS.Tables(0).Rows(0)("GrpCode") & "")) & "'"
                        s &= ",Location = '" & SqlText(Trim(ProdDS.Tables(0).Rows(0)("Location") & "")) & "'"
                        ' By default the pack divisor is the numeric PackSize, labelled like
                        ' "(6)".
                        PackSize = Val(ProdDS.Tables(0).Rows(0)("PackSize") & "")

                        Dim PackSizeString As String
                        PackSizeString = "(" & PackSize & ")"

                        ' With ROUnitQty on, UnitQty becomes the divisor and the label joins the
                        ' PackSize text with it, e.g. PackSize "BOX" and UnitQty 12 give "BOX
                        ' (12)".
                        If PbsinfoDS.Tables(0).Rows(0)("ROUnitQty") = True Then
                            PackSize = Val(ProdDS.Tables(0).Rows(0)("UnitQty") & "")
                            PackSizeString = Trim(ProdDS.Tables(0).Rows(0)("PackSize") & "") & " (" & PackSize & ")"
                        End If
                        ' Example: Ord 24, divisor 12 and price 1.50 give CutQty 2 and RefPrice
                        ' 18. A divisor of 1 or less, including 0, keeps Ord and the unit price
                        ' unchanged and avoids dividing by zero.
                        If PackSize > 1 Then
                            s &= ",CutQty = " & Ord / PackSize '                                       Added 09/10/2012
                            s &= ",RefPrice = " & UpdatePrice * PackSize '                             Added 09/10/2012
                            s &= ",PackSize = '" & SqlText(PackSizeString) & "'" '  Pack Size of 1 is overridden above with the units per pack
                        Else
                            s &= ",CutQty = " & Ord '                                       Added 09/10/2012
                            s &= ",RefPrice = " & UpdatePrice '                             Added 09/10/2012
                            s &= ",PackSize = '" & SqlText(PackSizeString) & "'" '  Pack Size of 1 is overridden above with the units per pack
                        End If
                        ' Products in subgroup "XX" skip ProdAlt altogether.
                        If UCase(Trim(ProdDS.Tables(0).Rows(0)("SubGroup") & "")) <> "XX" Then
                            Dim prodAltDS As DataSet
                            prodAltDS = PBS.getD("Select * from ProdAlt where SuppProd ='" & SqlText(Part) & "' and SuppCode ='" & SqlText(SupplierCode) & "'")
                            If prodAltDS.Tables(0).Rows.Count = 0 Then
                                writeD("Insert Into ProdAlt (Part, SuppCode) Values ('" & SqlText(Part) & "','" & SqlText(SupplierCode) & "')")
                            Else
                                ' An existing supplier alternative supplies its SuppBCode as
                                ' AltPart on the transaction.
                                s &= ",AltPart = '" & SqlText(Trim(prodAltDS.Tables(0).Rows(0)("SuppBCode") & "")) & "'"
                            End If

                            ' Update Alternative Part and Price. These fields are set as the Last Price Paid for the specified Supplier
                            ' Alternate Number is the Supplier Code entered as the Preferred Supplier or entered with the Order
                            c = "Update ProdAlt Set"
                            c &= " SuppCode ='" & SqlText(SupplierCode) & "'"
                            c &= ",SuppProd ='" & SqlText(Part) & "'"
                            c &= ",SuppPart ='" & SqlText(SuppPart) & "'"
                            c &= ",SuppFOB =" & UpdatePrice
                            c &= " Where SuppProd ='" & SqlText(Part) & "' and SuppCode ='" & SqlText(SupplierCode) & "'"
                            writeD(c)
                        End If
                        s &= ",Lne = " & Lne
                        ' Existing transactions are matched by UID. New ones are matched by the
                        ' SOId and line number used when they were inserted.
                        If Val(PBS.getO(stkO, Lne, "UID")) > 0 Then
                            s &= " where UID =" & Val(PBS.getO(stkO, Lne, "UID"))
                        Else    ' if UID not found (0) default to ID and Line number
                            s &= " where ID ='" & SqlText(SOId) & "' and Lne = " & Lne
                        End If
                        writeD(s)

                    End If
                    ' Check if item is on backorder -- 
                    If Val(PBS.getO(pbsO, 1, "ConsolidateOrders")) = 0 Then

                        If Ord > 0 And (Left(Trim(PBS.getO(stkO, Lne, "Reference")), 2) = "CO" Or Left(Trim(PBS.getO(stkO, Lne, "Reference")), 2) = "JC" Or Left(Trim(PBS.getO(stkO, Lne, "Reference")), 2) = "BO") Then
                            s = "Update Stktrans Set"
                            s &= " Status='O*'"
                            s &= ",LayByOrd = '" & SqlText(Trim(SupplierOrdNo)) & "'"
                            s &= ",LayByRef = '" & SqlText(Trim(SupplierCode)) & "'"
                            s &= " Where Part = '" & SqlText(Part) & "'"
                            ' Status values null or sorting at or below 'O' qualify. 'O*' sorts
                            ' after 'O', so transactions already flagged are not flagged again.
                            s &= " and (Status is Null or Status<='O') "

                            ' Modified 16/11/2015 to be only update the Stock transactions
                            s &= " and ID ='" & SqlText(Trim(PBS.getO(stkO, Lne, "Reference"))) & "'"
                            writeD(s)
                        End If
                    Else
                        ' Consolidate Orders
                        s = "Update Stktrans Set"
                        s &= " Status='O*'"
                        s &= ",LayByOrd = '" & SqlText(Trim(SupplierOrdNo)) & "'"
                        s &= ",LayByRef = '" & SqlText(Trim(SupplierCode)) & "'"
                        s &= " Where Part = '" & SqlText(Part) & "'"
                        s &= " and (Status is Null or Status<='O') "
                        s &= " and (ID Like 'CO%' or ID Like 'JC%' or ID Like 'BO%')"

                        writeD(s)

                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DAO form of the number series. UpdateCounter -1 increments and saves the counter. Any other
    ''' value only previews counter + 1. For example, a stored SuppOrdNo of 41 returns prefix plus
    ''' "42" either way, but only -1 saves 42. A QOI other than "O" leaves the number at 0, yet -1
    ''' still advances the batch number.
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String '"Q" or "O" 
        Dim i As Double

        ' Consignment areas keep their own counters only when an area is set and
        ' CsgnInvoiceNumbers is on. Otherwise the Info record supplies them.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnList)
            If csgnareaset.NoMatch = False Then
                ' 02 04 06 = O
                ' 01 03 05 = Q
                If UpdateCounter = -1 Then
                    PBS.EditRec(csgnareaset)
                    If QOI = "O" Then
                        ' Appending "" before Val makes a null field count as 0.
                        csgnareaset.Fields("SuppOrdNo").Value = Val(csgnareaset.Fields("SuppOrdNo").Value & "") + 1
                        i = Val(csgnareaset.Fields("SuppOrdNo").Value & "")
                    End If
                    ' recBatchNo is shared class state and receives the advanced batch number for
                    ' later use.
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(csgnareaset)
                Else
                    If QOI = "O" Then i = Val(csgnareaset.Fields("SuppOrdNo").Value & "") + 1
                End If
            Else
                ' An unknown area gives number 0, so the result is just the prefix followed by
                ' "0".
                i = 0
            End If
        Else
            If UpdateCounter = -1 Then
                PBS.EditRec(Infoset)
                If QOI = "O" Then
                    Infoset.Fields("SuppOrdNo").Value = Val(Infoset.Fields("SuppOrdNo").Value & "") + 1
                    i = Val(Infoset.Fields("SuppOrdNo").Value & "")
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            Else
                If QOI = "O" Then i = Val(Infoset.Fields("SuppOrdNo").Value & "") + 1
            End If
        End If

        ' Str puts a leading space before positive numbers, which Trim removes before joining to
        ' the prefix.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(i))

    End Function
    ''' <summary>
    ''' SQL form of the same series. It refreshes CsgnFrom from pbsO and uses that area's counters
    ''' when present, else CsgnList's. Unlike the DAO form, the batch number advances only when QOI
    ''' is "O".
    ''' </summary>
    Public Function NextNumberSeriesSQL(ByVal QOI As String, ByVal UpdateCounter As Integer) As String '"Q" or "O" 
        Dim i As Double
        Dim CsgnArea As String
        Dim dS As DataSet
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
        If CsgnList > "" And BusinfoDS.Tables(0).Rows(0)("CsgnInvoiceNumbers") <> False Then
            If CsgnFrom > "" Then
                CsgnArea = CsgnFrom
            Else
                CsgnArea = CsgnList
            End If
            dS = PBS.getD("Select * from CsgnArea where Area = '" & SqlText(CsgnArea) & "'")
            If dS.Tables(0).Rows.Count > 0 Then
                ' 02 04 06 = O
                ' 01 03 05 = Q
                If UpdateCounter = -1 Then
                    If QOI = "O" Then
                        ' The increment and the read happen in one UPDATE with OUTPUT inserted, so
                        ' the returned values are the ones this statement wrote, with no separate
                        ' read afterwards.
                        Dim counters = PBS.getD("Update CsgnArea set SuppOrdNo=SuppOrdNo + 1,BatchNo=BatchNo + 1 output inserted.SuppOrdNo, inserted.BatchNo where Area = '" & SqlText(CsgnArea) & "'").Tables(0).Rows(0)
                        i = Val(counters("SuppOrdNo"))
                        recBatchNo = Val(counters("BatchNo"))
                    End If
                Else
                    If QOI = "O" Then i = Val(PBS.getD("Select SuppOrdNo from CsgnArea where Area = '" & SqlText(CsgnArea) & "'").Tables(0).Rows(0)("SuppOrdNo")) + 1
                End If
            Else
                ' As in the DAO form, an unknown area yields number 0.
                i = 0
            End If
        Else
            If UpdateCounter = -1 Then
                If QOI = "O" Then
                    ' The Info update has no Where clause and changes every Info row. Only the
                    ' first output row supplies the values.
                    Dim counters = PBS.getD("Update Info set SuppOrdNo=SuppOrdNo + 1,RecBatchNo=RecBatchNo + 1 output inserted.SuppOrdNo, inserted.RecBatchNo").Tables(0).Rows(0)
                    i = Val(counters("SuppOrdNo"))
                    recBatchNo = Val(counters("RecBatchNo"))
                End If
            Else
                ' A preview reads the first Info row and adds 1 without writing anything.
                If QOI = "O" Then i = Val(PBS.getD("Select SuppOrdNo from Info").Tables(0).Rows(0)("SuppOrdNo")) + 1
            End If
        End If

        ' The prefix comes from the first BusInfo row, and Str's leading space is trimmed as in
        ' the DAO form.
        Return Trim(PBS.getD("Select Prefix from BusInfo").Tables(0).Rows(0)("Prefix") & "") & Trim(Str(i))

    End Function

End Class
