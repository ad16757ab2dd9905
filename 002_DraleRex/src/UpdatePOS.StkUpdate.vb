Partial Public Class UpdatePOS

    ''' <summary>
    ''' Posts each stkO line and writes it to stkset through TrnUpdate. Invoices and credits
    ''' (QOIType I/C) take stock out of Product and the CsgnIE area and add to sales, profit and
    ''' the monthly graphs; orders (O) add the outstanding quantity (Ord less Supp) to customer
    ''' orders, or to JC orders, as ProdReverse takes it off again; suspended sales and quotes only
    ''' write their lines. Returns False with errorMessage set on the first failure.
    ''' </summary>
    Private Function StkUpdate(stkset As DAO.Recordset) As Boolean

        ' Any Throw below, including one from a failed EditRec, AddNewRec or UpdateRec, lands in
        ' the Catch. Records already saved for earlier lines stay written, because no rollback
        ' happens here.
        Try
            ' r is the sign applied to every stock and sales delta. Selling 3 passes -3 to
            ' InStkQty and +3 to SalQtyMtd; a credit of 3 passes +3 and -3.
            Dim r As Integer = 1
            ' A credit note (r = -1) puts stock back and reduces sales, value and profit totals.
            If InvType = "C" Then r = -1
            ' TransType is handed to TrnUpdate for every line: IE for invoices and credits, CO for
            ' orders and suspended sales, QT for quotes.
            Dim TransType As String = "IE"
            If QOIType = "O" Or QOIType = "S" Then TransType = "CO"
            If QOIType = "Q" Then TransType = "QT"
            Dim Sale As Boolean = (QOIType = "I" Or QOIType = "C")
            ' The invoice totals are cleared only for a sale, so order, suspended and quote runs
            ' leave InvProfit, COGS and NSCOGS as they were.
            If Sale Then
                InvProfit = 0
                COGS = 0
                NSCOGS = 0
            End If
            ' Items is reset here and is not changed again in this method.
            Items = 0
            ' Custset is left on the invoice customer; its GSTExempt and Active fields are read
            ' for every line in the loop.
            Custset.Seek("=", Trim(getO(pbsO, 1, "CustCode")))
            ' Monthly graph buckets use the due date.
            Mth = DueDateDT.Month
            Yr = DueDateDT.Year

            ' Lines run from index 1 to the last index of stkO, so element 0 is never posted, and
            ' an array of length 1 posts nothing.
            For p As Integer = 1 To stkO.Length - 1
                Dim partCode As String = Trim(getO(stkO, p, "Part"))
                ' Val reads the leading number of the text, so a blank or non-numeric field gives
                ' 0.
                Dim Qty As Double = Val(getO(stkO, p, "Supp"))
                ' OrdQty is the quantity still outstanding. Ord 10 with Supp 4 gives 6, and it
                ' goes negative when more is supplied than ordered.
                Dim OrdQty As Double = Val(getO(stkO, p, "Ord")) - Qty
                Dim UnitCost As Double = Val(getO(stkO, p, "UnitCost"))
                Dim UnitPrice As Double = Val(getO(stkO, p, "Price"))
                Dim Nett As Double = Val(getO(stkO, p, "Nett"))
                ' TaxRate is a percentage, so 15 means 15%.
                Dim TaxRate As Double = Val(TaxpcDAO(getO(stkO, p, "TaxCode")))
                Dim TaxVal, NettEx, Profit, prodQty As Double
                Dim PartYN As Boolean = False

                ' Both shared fields are reset for each line, so a line without a product does not
                ' carry the previous part's location or area stock into TrnUpdate.
                ProductLocation = ""
                CsgnQty = 0
                ' A blank part code is never sought, so PartYN stays False and the line goes
                ' straight to TrnUpdate.
                If partCode > "" Then
                    Prodset.Seek("=", partCode)
                    PartYN = Not Prodset.NoMatch
                End If

                If PartYN Then
                    ' Prodset stays in edit mode through all branches below and is saved once,
                    ' further down, after LastModified and BatchNo are set.
                    If Not PBS.EditRec(Prodset) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                    If Sale Then
                        ' Stocked items are costed at AveCost. When more units go out than are on
                        ' hand and ReCostItem is on, the excess keeps the supplied cost.
                        If Val(Prodset.Fields("AveCost").Value & "") <> 0 And Prodset.Fields("ZeroStock").Value = False Then
                            ' The blend needs a positive quantity larger than the product's
                            ' on-hand; otherwise the line is costed at plain AveCost.
                            If Businfoset.Fields("ReCostItem").Value = True And Qty > 0 And Qty > Val(Prodset.Fields("InStkQty").Value & "") Then
                                Dim OnHand As Double = Val(Prodset.Fields("InStkQty").Value & "")
                                ' Negative stock counts as none on hand, so every unit sold takes
                                ' the supplied cost.
                                If OnHand < 0 Then OnHand = 0
                                ' Example: Qty 10, OnHand 4, supplied cost 5, AveCost 3 gives (6*5
                                ' + 4*3)/10 = 4.2 per unit.
                                UnitCost = ((Qty - OnHand) * UnitCost + (OnHand * Val(Prodset.Fields("AveCost").Value & ""))) / Qty
                            Else
                                UnitCost = Val(Prodset.Fields("AveCost").Value & "")
                            End If
                            ' The cost actually used is written back into stkO, so TrnUpdate
                            ' records it for this line.
                            PBS.putO(stkO, p, "UnitCost", UnitCost)
                        End If

                        ' Exclusive prices: Nett 100 at 15% gives TaxVal 15 and NettEx 100.
                        ' Inclusive prices: Nett 115 gives 115/1.15*0.15 = 15 and NettEx 100.
                        If Not GSTIncPrice Then
                            TaxVal = Nett * TaxRate / 100
                            NettEx = Nett
                        Else
                            TaxVal = Nett / ((100 + TaxRate) / 100) * TaxRate / 100
                            NettEx = Nett - TaxVal
                        End If
                        ' NettEx has already been worked out, so an exempt customer only changes
                        ' the tax taken off the profit below.
                        If Custset.Fields("GSTExempt").Value = True Then TaxVal = 0
                        ' Profit uses unit price and cost, not Nett. Qty 2 at price 10 and cost 6
                        ' gives 8.
                        Profit = Qty * (UnitPrice - UnitCost)
                        If GSTIncPrice Then Profit = Profit - TaxVal

                        ' ZeroStock items hold no stock: their cost goes to both COGS and NSCOGS
                        ' and no quantity moves.
                        If Prodset.Fields("ZeroStock").Value = True Then
                            COGS = COGS + Qty * UnitCost
                            NSCOGS = NSCOGS + Qty * UnitCost
                        Else
                            ' On-hand is changed first, so the InStkQty read back next is already
                            ' the level after this line.
                            Qrec(Prodset, "InStkQty", , -(Qty * r))
                            ' COGS uses the product's AveCost here, even when the blended UnitCost
                            ' above differs from it.
                            COGS = COGS + Qty * Val(Prodset.Fields("AveCost").Value & "")
                            ' prodQty feeds the product LocalQty below. The consignment branch
                            ' replaces it with warehouse stock.
                            prodQty = Val(Prodset.Fields("InStkQty").Value & "")

                            If CsgnYN Then
                                ' The area row is keyed on part and issuing area. A missing row is
                                ' created with just Part and Area before the totals are added.
                                CsgnSet.Seek("=", partCode, CsgnIE)
                                If CsgnSet.NoMatch = False Then
                                    If Not PBS.EditRec(CsgnSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                Else
                                    If Not PBS.AddNewRec(CsgnSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    CsgnSet.Fields("Part").Value = partCode
                                    CsgnSet.Fields("Area").Value = CsgnIE
                                End If
                                Qrec(CsgnSet, "SalQtyMtd", , Qty * r)
                                Qrec(CsgnSet, "SalQtyYtd", , Qty * r)
                                Qrec(CsgnSet, "SalValMtd", , NettEx * r)
                                Qrec(CsgnSet, "SalValYtd", , NettEx * r)
                                Qrec(CsgnSet, "PftValMtd", , Profit * r)
                                Qrec(CsgnSet, "PftValYtd", , Profit * r)
                                ' Area stock moves with the same sign as the product stock.
                                Qrec(CsgnSet, "InStkQty", , -(Qty * r))
                                ' Area costs still at zero are seeded from the product before the
                                ' area stock is valued.
                                If Val(CsgnSet.Fields("AveCost").Value & "") = 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                ' Area value is worked out after the AveCost seeding above, so a
                                ' new area row is not valued at zero cost.
                                CsgnSet.Fields("InStkVal").Value = Val(CsgnSet.Fields("InStkQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                ' CsgnQty keeps the issuing area's new on-hand for the rest of
                                ' this line's processing.
                                CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                ' Example: 10 on hand with 3 on customer order leaves a LocalQty
                                ' of 7.
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                CsgnSet.Fields("LSaleDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                                If IsDate(CsgnSet.Fields("FSaleDate").Value) = False Then CsgnSet.Fields("FSaleDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                                ' A zero sales total gives 0% rather than a division by zero.
                                ' PftValMtd 20 over SalValMtd 80 gives 25.
                                CsgnSet.Fields("PftPcMtd").Value = If(Val(CsgnSet.Fields("SalValMtd").Value & "") <> 0, Val(CsgnSet.Fields("PftValMtd").Value & "") * 100 / Val(CsgnSet.Fields("SalValMtd").Value & ""), 0)
                                CsgnSet.Fields("PftPcYtd").Value = If(Val(CsgnSet.Fields("SalValYtd").Value & "") <> 0, Val(CsgnSet.Fields("PftValYtd").Value & "") * 100 / Val(CsgnSet.Fields("SalValYtd").Value & ""), 0)
                                ' Blank locations become TBA before the location quantity moves. A
                                ' sale from the warehouse area uses the product's location, and
                                ' any other area uses its own.
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    If CsgnIE = CsgnWH Then
                                        rc = updateLcnDAO(partCode, CsgnIE, Trim(Prodset.Fields("Location").Value & ""), -(Qty * r))
                                    Else
                                        rc = updateLcnDAO(partCode, CsgnIE, Trim(CsgnSet.Fields("Location").Value & ""), -(Qty * r))
                                    End If
                                End If
                                ' Saved before the warehouse seek, which would drop an unsaved edit.
                                If Not PBS.UpdateRec(CsgnSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                ' After the area is saved, CsgnSet moves to the warehouse row. Its
                                ' stock, or 0 without a row, becomes the base for the product's
                                ' LocalQty.
                                CsgnSet.Seek("=", partCode, CsgnWH)
                                If CsgnSet.NoMatch = False Then prodQty = Val(CsgnSet.Fields("InStkQty").Value & "") Else prodQty = 0
                                ' With consignment the product on-hand is the total over all areas.
                                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(partCode, "ALL", CsgnYN)
                            Else
                                ' Without consignment a blank product location becomes TBA even
                                ' when SyncLocationQty is off.
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                If Businfoset.Fields("SyncLocationQty").Value = True Then rc = updateLcnDAO(partCode, "", Trim(Prodset.Fields("Location").Value & ""), -(Qty * r))
                            End If
                            ' Value and local figures are taken from the InStkQty now on the
                            ' record, which in the consignment path is the all-area total.
                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            Prodset.Fields("LocalQty").Value = prodQty - Val(Prodset.Fields("CustOrdQty").Value & "")
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        End If

                        ' The first sale date is set only once, while the last sale date moves on
                        ' every sale.
                        If Not IsDate(Prodset.Fields("FSaleDate").Value) Then Prodset.Fields("FSaleDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                        Prodset.Fields("LSaleDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                        ' The product's sales and profit totals move by the same signed amounts as
                        ' the area's.
                        Qrec(Prodset, "SalQtyMtd", , Qty * r)
                        Qrec(Prodset, "SalQtyYtd", , Qty * r)
                        Qrec(Prodset, "SalValMtd", , NettEx * r)
                        Qrec(Prodset, "SalValYtd", , NettEx * r)
                        Qrec(Prodset, "PftValMtd", , Profit * r)
                        Qrec(Prodset, "PftValYtd", , Profit * r)
                        Prodset.Fields("PftPcMtd").Value = If(Val(Prodset.Fields("SalValMtd").Value & "") <> 0, Val(Prodset.Fields("PftValMtd").Value & "") * 100 / Val(Prodset.Fields("SalValMtd").Value & ""), 0)
                        Prodset.Fields("PftPcYtd").Value = If(Val(Prodset.Fields("SalValYtd").Value & "") <> 0, Val(Prodset.Fields("PftValYtd").Value & "") * 100 / Val(Prodset.Fields("SalValYtd").Value & ""), 0)
                        ' With ActivePartsOnly set, any part that is sold is marked active.
                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                        ' InvProfit adds Profit without the r sign, and it is rounded only after
                        ' the loop.
                        InvProfit = InvProfit + Profit

                    ElseIf QOIType = "O" Then
                        ' Active customers, or the back-order system, order into CustOrd; others into JC.
                        Dim OrdField As String = "JCOrd"
                        ' OrdField is a name prefix: CustOrd updates CustOrdQty and CustOrdVal,
                        ' and JCOrd updates JCOrdQty and JCOrdVal.
                        If Custset.Fields("Active").Value = True Or Infoset.Fields("BOSystem").Value = True Then OrdField = "CustOrd"
                        ' Example: 6 outstanding at price 12.50 adds 6 to the quantity and 75 to
                        ' the value. A negative OrdQty reduces both.
                        Qrec(Prodset, OrdField & "Qty", , OrdQty)
                        Qrec(Prodset, OrdField & "Val", , OrdQty * UnitPrice)
                        ' LocalQty itself is not changed here; only its value is recalculated at
                        ' the current AveCost.
                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        ' The issuing area gets the same order quantity and value. Its row is
                        ' created first if it is missing.
                        If CsgnYN Then
                            CsgnSet.Seek("=", partCode, CsgnIE)
                            If CsgnSet.NoMatch = False Then
                                If Not PBS.EditRec(CsgnSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Else
                                If Not PBS.AddNewRec(CsgnSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                CsgnSet.Fields("Part").Value = partCode
                                CsgnSet.Fields("Area").Value = CsgnIE
                            End If
                            Qrec(CsgnSet, OrdField & "Qty", , OrdQty)
                            Qrec(CsgnSet, OrdField & "Val", , OrdQty * UnitPrice)
                            If Not PBS.UpdateRec(CsgnSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    End If

                    ' Every line with a product found, whatever its type, stamps the posting date
                    ' and batch before the product record is saved.
                    Prodset.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                    Prodset.Fields("BatchNo").Value = recBatchNo
                    ' ProductLocation is read after any TBA default above, so it matches what was
                    ' saved.
                    ProductLocation = Trim(Prodset.Fields("Location").Value & "")
                    ' This saves the product edit that has been open since the start of this line.
                    If Not PBS.UpdateRec(Prodset) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                    ' Graph rows are keyed on part, year and month, and the first sale in a month
                    ' creates the row.
                    If Sale Then
                        PGrphSet.Seek("=", partCode, Yr, Mth)
                        If PGrphSet.NoMatch = False Then
                            If Not PBS.EditRec(PGrphSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        Else
                            If Not PBS.AddNewRec(PGrphSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            PGrphSet.Fields("Part").Value = partCode
                            PGrphSet.Fields("Year").Value = Yr
                            PGrphSet.Fields("Month").Value = Mth
                        End If
                        ' The monthly graph takes the same signed quantity, net value and profit
                        ' as the product totals.
                        Qrec(PGrphSet, "SalesQty", , Qty * r)
                        Qrec(PGrphSet, "SalesVal", , NettEx * r)
                        Qrec(PGrphSet, "ProfitVal", , Profit * r)
                        If Not PBS.UpdateRec(PGrphSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                        If CsgnYN Then
                            ' The area graph adds the area to the key, so each area has its own
                            ' monthly row.
                            CsgnGrphSet.Seek("=", partCode, CsgnIE, Yr, Mth)
                            If CsgnGrphSet.NoMatch = False Then
                                If Not PBS.EditRec(CsgnGrphSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Else
                                If Not PBS.AddNewRec(CsgnGrphSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                CsgnGrphSet.Fields("Part").Value = partCode
                                CsgnGrphSet.Fields("Area").Value = CsgnIE
                                CsgnGrphSet.Fields("Year").Value = Yr
                                CsgnGrphSet.Fields("Month").Value = Mth
                            End If
                            Qrec(CsgnGrphSet, "SalesQty", , Qty * r)
                            Qrec(CsgnGrphSet, "SalesVal", , NettEx * r)
                            Qrec(CsgnGrphSet, "ProfitVal", , Profit * r)
                            If Not PBS.UpdateRec(CsgnGrphSet) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    End If

                    ' Prodset stays on this part for TrnUpdate; WHQty is the area's stock.
                    If CsgnYN And Not Sale Then CsgnQty = getInStkQtyDAO(partCode, CsgnIE, CsgnYN)
                End If

                ' TrnUpdate runs for every line, including non-stock lines with PartYN False. A
                ' failure there ends the posting with its own errorMessage.
                If Not TrnUpdate(stkset, p, TransType, PartYN) Then Throw New Exception("Error TrnUpdate " & errorMessage)
            Next

            ' The totals are built from unrounded per-line amounts and rounded to cents once, at
            ' the end.
            If Sale Then
                InvProfit = PBS.Rounding(InvProfit, 0.01)
                COGS = PBS.Rounding(COGS, 0.01)
            End If
            Return True

        Catch ex As Exception
            ' ex.Message carries the text from the Throw that stopped the loop, such as the PBS
            ' error from a failed record call.
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the kits sold on this invoice (AutoKit): for each line whose part has Kit rows and is
    ''' not KitManual, the components are taken out of stock (usage, area and graph updated) and the
    ''' kit is added back at the summed component cost, each movement written to stkset as a "KM"
    ''' line unless SupressKitTrn is set. With KitCheckStockLvl only the shortfall is built. A
    ''' credit (InvType "C") reverses every movement.
    ''' </summary>
    Private Function UpdateKits(stkset As DAO.Recordset) As Boolean

        ' Failures follow the same pattern as StkUpdate: the first Throw ends the run, and earlier
        ' saved records stay written.
        Try
            ' KitTotalCost is the cost of one kit built from its components; KitCost becomes the
            ' kit's resulting AveCost, which is passed to its KM line.
            Dim KitTotalCost, CompCost, KitCost As Double
            Dim KitQty, Supp, STKLevel, InStock, WHStock As Single
            Dim Part, pt As String
            ' K flips every movement for a credit: components come back into stock and the kit
            ' goes out.
            Dim K As Integer = 1
            If InvType = "C" Then K = -1
            ' Usage graph rows use the due date's month and year, as sales do in StkUpdate.
            Mth = DueDateDT.Month
            Yr = DueDateDT.Year

            For isub As Integer = 1 To stkO.Length - 1
                ' The total is reset for each line so component costs do not carry from one kit to
                ' the next.
                KitTotalCost = 0
                Part = Trim(getO(stkO, isub, "Part"))
                ' Supp may be cut down by the stock-level check before anything is built.
                Supp = Val(getO(stkO, isub, "Supp"))

                Dim buildit As Boolean = True
                ' With KitBuildPrompt on, a line marked BuildKit N is not built.
                If Businfoset.Fields("KitBuildPrompt").Value = True And getO(stkO, isub, "BuildKit") = "N" Then buildit = False

                ' If the consignment check below returns, it ends the whole method with True, so
                ' no later line is built either.
                If Part > "" And Supp <> 0 And buildit Then
                    ' Kits are built only from the warehouse unless KitFromCsgn is on.
                    If CsgnYN And Infoset.Fields("KitFromCsgn").Value = False And UCase(CsgnIE) <> UCase(CsgnWH) Then Return True

                    ' The seek leaves KitInvset on the first component row of this kit code.
                    ' NoMatch means the part is not a kit.
                    KitInvset.Seek("=", Part)
                    If KitInvset.NoMatch = False Then
                        Prodset.Seek("=", Part)
                        If Prodset.NoMatch = False Then
                            ' Only the shortfall is built. Supp 5 with 2 in stock builds 3; with 7
                            ' in stock it builds 0, and the line is skipped below.
                            If Pbsinfoset.Fields("KitCheckStockLvl").Value = True Then
                                STKLevel = Val(Prodset.Fields("InStkQty").Value & "")
                                If CsgnYN Then
                                    CsgnSet.Seek("=", Part, CsgnIE)
                                    ' Under consignment the issuing area's stock is used instead
                                    ' of the product total. An area without a row counts as 0.
                                    If CsgnSet.NoMatch = False Then STKLevel = Val(CsgnSet.Fields("InStkQty").Value & "") Else STKLevel = 0
                                End If
                                If STKLevel < 0 Then STKLevel = 0
                                If Supp > STKLevel Then Supp = Supp - STKLevel Else Supp = 0
                            End If

                            ' KitManual kits, and lines whose shortfall is zero, take no component
                            ' or kit movement.
                            If Prodset.Fields("KitManual").Value = False And Supp <> 0 Then
                                ' The Kit index keeps the component rows of one KitCode together.
                                Do While Trim(KitInvset.Fields("KitCode").Value & "") = Part
                                    pt = Trim(KitInvset.Fields("KitPart").Value & "")
                                    KitQty = Val(KitInvset.Fields("KitQty").Value & "")
                                    ' Prodset moves off the kit here, which is why the kit part is
                                    ' sought again once the components are done.
                                    Prodset.Seek("=", pt)
                                    ' A component with a blank code or no product is skipped, but
                                    ' KitInvset still moves to the next row.
                                    If pt > "" And Prodset.NoMatch = False Then
                                        If Not PBS.EditRec(Prodset) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        ' Component usage is KitQty times kits built. Three per
                                        ' kit for five kits gives 15, and a credit gives -15.
                                        Qrec(Prodset, "UseQtyMtd", , KitQty * Supp * K)
                                        Qrec(Prodset, "UseQtyYtd", , KitQty * Supp * K)
                                        If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                            Qrec(Prodset, "SalQtyMtd", , KitQty * Supp * K)
                                            Qrec(Prodset, "SalQtyYtd", , KitQty * Supp * K)
                                        End If
                                        ' With no issuing area, only the product stock moves,
                                        ' through the other branch.
                                        If CsgnYN And CsgnIE <> "" Then
                                            CsgnSet.Seek("=", pt, CsgnIE)
                                            If CsgnSet.NoMatch = False Then
                                                If Not PBS.EditRec(CsgnSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            Else
                                                If Not PBS.AddNewRec(CsgnSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                CsgnSet.Fields("Part").Value = pt
                                                CsgnSet.Fields("Area").Value = CsgnIE
                                            End If
                                            Qrec(CsgnSet, "UseQtyMtd", , KitQty * Supp * K)
                                            Qrec(CsgnSet, "UseQtyYtd", , KitQty * Supp * K)
                                            If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                Qrec(CsgnSet, "SalQtyMtd", , KitQty * Supp * K)
                                                Qrec(CsgnSet, "SalQtyYtd", , KitQty * Supp * K)
                                            End If
                                            ' The area stock falls by the component quantity, with
                                            ' the same sign as the usage above.
                                            Qrec(CsgnSet, "InStkQty", , -KitQty * Supp * K)
                                            CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            CsgnSet.Fields("InStkVal").Value = CsgnQty * Val(CsgnSet.Fields("AveCost").Value & "")
                                            ' The area's LocalQty takes off both customer and JC
                                            ' orders. The product's LocalQty below takes off
                                            ' customer orders only.
                                            CsgnSet.Fields("LocalQty").Value = CsgnQty - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                            CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                ' The location quantity moves in the CsgnIEFrom
                                                ' area. It uses the product's location when that
                                                ' area is the warehouse.
                                                If CsgnIEFrom = CsgnWH Then
                                                    rc = updateLcnDAO(pt, CsgnIEFrom, Trim(Prodset.Fields("Location").Value & ""), -KitQty * Supp * K)
                                                Else
                                                    rc = updateLcnDAO(pt, CsgnIEFrom, Trim(CsgnSet.Fields("Location").Value & ""), -KitQty * Supp * K)
                                                End If
                                            End If
                                            ' The area is saved before CsgnSet is moved to the
                                            ' warehouse row.
                                            If Not PBS.UpdateRec(CsgnSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            CsgnSet.Seek("=", pt, CsgnWH)
                                            If Not CsgnSet.NoMatch Then WHStock = Val(CsgnSet.Fields("InStkQty").Value & "") Else WHStock = 0
                                            ' Product on-hand is rebuilt as the total over all
                                            ' areas after the area change.
                                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(pt, "ALL", CsgnYN)
                                        Else
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                rc = updateLcnDAO(pt, "", Trim(Prodset.Fields("Location").Value & ""), -KitQty * Supp * K)
                                            End If
                                            ' Without consignment the product stock moves
                                            ' directly, and its new level serves as WHStock for
                                            ' LocalQty.
                                            Qrec(Prodset, "InStkQty", , -KitQty * Supp * K)
                                            WHStock = Val(Prodset.Fields("InStkQty").Value & "")
                                        End If
                                        Prodset.Fields("LocalQty").Value = WHStock - Val(Prodset.Fields("CustOrdQty").Value & "")
                                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                        ' Component cost of one kit unit; summed over the components.
                                        CompCost = Val(Prodset.Fields("AveCost").Value & "") * KitQty
                                        ' Example: 2 of a part at 1.25 plus 4 at 0.50 gives a
                                        ' KitTotalCost of 4.50.
                                        KitTotalCost = KitTotalCost + CompCost
                                        ' InStock is the component's level after this movement and
                                        ' goes on its KM line.
                                        InStock = Val(Prodset.Fields("InStkQty").Value & "")
                                        If Not PBS.UpdateRec(Prodset) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                                        ' The component's monthly usage row is created on first
                                        ' use in the month, like the sales graph rows.
                                        PGrphSet.Seek("=", pt, Yr, Mth)
                                        If PGrphSet.NoMatch = False Then
                                            If Not PBS.EditRec(PGrphSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        Else
                                            If Not PBS.AddNewRec(PGrphSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            PGrphSet.Fields("Part").Value = pt
                                            PGrphSet.Fields("Year").Value = Yr
                                            PGrphSet.Fields("Month").Value = Mth
                                        End If
                                        Qrec(PGrphSet, "UsageQty", , KitQty * Supp * K)
                                        If Not PBS.UpdateRec(PGrphSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                                        If CsgnYN Then
                                            CsgnGrphSet.Seek("=", pt, CsgnIE, Yr, Mth)
                                            If CsgnGrphSet.NoMatch = False Then
                                                If Not PBS.EditRec(CsgnGrphSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            Else
                                                If Not PBS.AddNewRec(CsgnGrphSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                CsgnGrphSet.Fields("Part").Value = pt
                                                CsgnGrphSet.Fields("Area").Value = CsgnIE
                                                CsgnGrphSet.Fields("Year").Value = Yr
                                                CsgnGrphSet.Fields("Month").Value = Mth
                                            End If
                                            Qrec(CsgnGrphSet, "UsageQty", , KitQty * Supp * K)
                                            If Not PBS.UpdateRec(CsgnGrphSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If

                                        ' Component lines carry a negative quantity and the
                                        ' per-kit component cost.
                                        If Not KitMovement(stkset, pt, -KitQty * Supp * K, CompCost, InStock) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                    ' The loop ends when the next row has another KitCode or EOF
                                    ' is reached, so it never reads past the last row.
                                    KitInvset.MoveNext()
                                    If KitInvset.EOF Then Exit Do
                                Loop

                                ' The kit itself goes into stock at the component total, averaged
                                ' with the stock already on hand.
                                Prodset.Seek("=", Part)
                                If Prodset.NoMatch = False Then
                                    If Not PBS.EditRec(Prodset) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    ' The old cost and stock are read before this receipt changes
                                    ' InStkQty.
                                    Dim Wavcost As Double = Val(Prodset.Fields("AveCost").Value & "")
                                    Dim Wplatestock As Single = Val(Prodset.Fields("InStkQty").Value & "")
                                    Dim Wnewstock As Single = Wplatestock + Supp * K
                                    Prodset.Fields("CurrCost").Value = KitTotalCost
                                    Prodset.Fields("LastCost").Value = KitTotalCost
                                    ' Example: AveCost 4 on 10 in stock, with 5 built at 7, gives
                                    ' (40 + 35)/15 = 5. A zero cost, one or fewer on hand, or
                                    ' under one after the receipt takes KitTotalCost as it stands.
                                    If Wavcost = 0 Or Wplatestock <= 1 Or Wnewstock < 1 Then
                                        Prodset.Fields("AveCost").Value = KitTotalCost
                                    Else
                                        Prodset.Fields("AveCost").Value = ((Wplatestock * Wavcost) + Supp * K * KitTotalCost) / Wnewstock
                                    End If
                                    If CsgnYN And CsgnIE <> "" Then
                                        CsgnSet.Seek("=", Part, CsgnIE)
                                        If CsgnSet.NoMatch = False Then
                                            If Not PBS.EditRec(CsgnSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        Else
                                            If Not PBS.AddNewRec(CsgnSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            CsgnSet.Fields("Part").Value = Part
                                            CsgnSet.Fields("Area").Value = CsgnIE
                                        End If
                                        ' The area keeps its own average cost under the same rule,
                                        ' from the area's stock and cost.
                                        Dim Csgnavcost As Double = Val(CsgnSet.Fields("AveCost").Value & "")
                                        Dim Csgnplatestock As Double = Val(CsgnSet.Fields("InStkQty").Value & "")
                                        Dim Csgnnewstock As Double = Csgnplatestock + Supp * K
                                        CsgnSet.Fields("CurrCost").Value = KitTotalCost
                                        CsgnSet.Fields("LastCost").Value = KitTotalCost
                                        If Csgnavcost = 0 Or Csgnplatestock <= 1 Or Csgnnewstock < 1 Then
                                            CsgnSet.Fields("AveCost").Value = KitTotalCost
                                        Else
                                            CsgnSet.Fields("AveCost").Value = ((Csgnplatestock * Csgnavcost) + Supp * K * KitTotalCost) / Csgnnewstock
                                        End If
                                        ' The built kits are added to the issuing area's stock,
                                        ' with the sign reversed for a credit.
                                        Qrec(CsgnSet, "InStkQty", , Supp * K)
                                        CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                        CsgnSet.Fields("InStkVal").Value = CsgnQty * Val(CsgnSet.Fields("AveCost").Value & "")
                                        CsgnSet.Fields("LocalQty").Value = CsgnQty - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                            If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                            ' As for components, the location quantity moves in
                                            ' the CsgnIEFrom area.
                                            If CsgnIEFrom = CsgnWH Then
                                                rc = updateLcnDAO(Part, CsgnIEFrom, Trim(Prodset.Fields("Location").Value & ""), Supp * K)
                                            Else
                                                rc = updateLcnDAO(Part, CsgnIEFrom, Trim(CsgnSet.Fields("Location").Value & ""), Supp * K)
                                            End If
                                        End If
                                        ' The area is saved before the warehouse seek, as for
                                        ' components above.
                                        If Not PBS.UpdateRec(CsgnSet) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        CsgnSet.Seek("=", Part, CsgnWH)
                                        If CsgnSet.NoMatch = False Then WHStock = Val(CsgnSet.Fields("InStkQty").Value & "") Else WHStock = 0
                                        ' The kit's product on-hand becomes the all-area total.
                                        Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)
                                    Else
                                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                                            If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                            rc = updateLcnDAO(Part, "", Trim(Prodset.Fields("Location").Value & ""), Supp * K)
                                        End If
                                        Qrec(Prodset, "InStkQty", , Supp * K)
                                        WHStock = Val(Prodset.Fields("InStkQty").Value & "")
                                    End If
                                    ' Value and local figures use the new AveCost and on-hand.
                                    Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                    Prodset.Fields("LocalQty").Value = WHStock - Val(Prodset.Fields("CustOrdQty").Value & "")
                                    Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                    If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                    ' The kit's KM line is costed at the new AveCost, not at
                                    ' KitTotalCost.
                                    KitCost = Val(Prodset.Fields("AveCost").Value & "")
                                    InStock = Val(Prodset.Fields("InStkQty").Value & "")
                                    If Not PBS.UpdateRec(Prodset) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                                ' The kit line has a positive quantity when building and a
                                ' negative one for a credit.
                                If Not KitMovement(stkset, Part, Supp * K, KitCost, InStock) Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                        End If
                    End If
                End If
            Next
            ' True is also returned when no line qualified for building.
            Return True

        Catch ex As Exception
            ' errorMessage is set from the exception, so callers read the reason from this field.
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes one "KM" kit movement line, unless PBSInfo.SupressKitTrn is set.
    ''' </summary>
    Private Function KitMovement(stkset As DAO.Recordset, thisPart As String, qty As Double, cost As Double, inStock As Single) As Boolean
        ' With SupressKitTrn set, True is returned and nothing is written, so callers carry on.
        If Pbsinfoset.Fields("SupressKitTrn").Value = True Then Return True
        ' A failed AddNewRec returns False, and UpdateKits then throws with PBS.errorMessage.
        If Not PBS.AddNewRec(stkset) Then Return False
        ' The ID is KM followed by the trimmed invoice number, while InvNo below is stored
        ' untrimmed.
        Qtrn(stkset, "ID", "KM" & Trim(InvoiceNo))
        ' Reference holds the customer code from the header.
        Qtrn(stkset, "Reference", Trim(getO(pbsO, 1, "CustCode")))
        Qtrn(stkset, "OrderNo", Trim(getO(pbsO, 1, "OrderNo")))
        Qtrn(stkset, "InvNo", InvoiceNo)
        Qtrn(stkset, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
        Qtrn(stkset, "TrnType", "KM")
        Qtrn(stkset, "Part", thisPart)
        ' qty arrives already signed by the caller: negative for components and positive for the
        ' kit when building.
        Qtrn(stkset, "Supp", qty)
        Qtrn(stkset, "Cost", cost)
        Qtrn(stkset, "InStkQty", inStock)
        ' WHQty comes from the shared CsgnQty, which UpdateKits sets to the area's on-hand after
        ' each consignment movement.
        Qtrn(stkset, "WHQty", CsgnQty)
        ' recBatchNo is the shared batch number of the current posting.
        Qtrn(stkset, "BatchNo", recBatchNo)
        Qtrn(stkset, "EnteredFrom", "POS")
        ' FromArea is filled only under consignment.
        If CsgnYN Then Qtrn(stkset, "FromArea", Trim(CsgnIE))
        ' The result of saving the new row is the method's result.
        Return PBS.UpdateRec(stkset)
    End Function

End Class
