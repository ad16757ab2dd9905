' Posts each line of an invoice, credit note or transfer to the stock records. For every row of
' stkO it works out tax, ex-tax value and profit, recosts stocked items and moves on-hand
' quantity. It also updates the running sales or usage totals and the monthly history, for the
' product and, when consignment areas are on, for the area record too. Lines tied to a customer
' order release the ordered quantity and either void the order row or cut it down to the
' back-ordered remainder. Invoice-wide totals in shared fields are reset at the start and built up
' line by line, so they are only complete once the function returns True.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Drawing.Printing

Partial Public Class UpdateInvoice

    ''' <summary>
    ''' Returns True when every line is posted. On the first failure it stops, leaves the message in
    ''' errorMessage and returns False; records already written for earlier lines are not undone
    ''' here.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean

        'stkO(p, 0)="YN"
        'stkO(p, 1)="Del"
        'stkO(p, 2)=item part code
        'stkO(p, 3)=item description
        'stkO(p, 4)=supplied
        'stkO(p, 5)=backorder
        'stkO(p, 6)=cost
        'stkO(p, 7)=unit price inc
        'stkO(p, 8)=inc nett
        'stkO(p, 9)=GSTCode
        'stkO(p, 10)=profit
        'stkO(p, 11)=Unique invoice ID
        'stkO(p, 13)=invoice id for credit note trans
        'Remove record from BO order file if  SuppQty>0 & BO system


        'stkO(p, 17)=applyuid: invoice no to apply credit note against
        'par p=p index-used to display more than one line
        '20/5/2013 add Qty adjustment to local stock file

        Try
            ' r is the sign applied to quantities and values written to the stock totals: 1 for
            ' invoices and transfers, -1 for credit notes, so a credit puts stock back and
            ' reverses sales.
            Dim r As Integer
            Dim prodQty As Single
            r = 1
            ' These shared invoice totals must start at zero because the loop only ever adds to
            ' them.
            InvProfit = 0
            COGS = 0
            NSCOGS = 0
            RetailTax = 0
            InvLabour = 0
            InvParts = 0
            PartSalesTax = 0

            If InvType = "C" Then r = -1
            ' The index has to be set before any Seek on Prodset, because the seek below matches
            ' on the part code alone.
            Prodset.Index = "Part"
            ' Items counts the part lines that actually supplied something, meaning a quantity
            ' above 0.01.
            Items = 0
            ' Rows start at 1; row 0 of stkO is never posted.
            For p = 1 To stkO.Length - 1

                Dim partCode As String

                partCode = getO(stkO, p, "Part")

                Dim FileUpdate As Boolean = False
                Dim updateLcnQty, Qty, BOQty As Single
                Dim UnitCost, UnitPrice, Nett, NettEx, Profit, GSTCode As Double
                Dim SalVal, PftVal, PftPc As Double

                ' Val turns blank or non-numeric cells into 0, so a line with no supplied quantity
                ' gives zero profit and moves no stock.
                Qty = Val(getO(stkO, p, "Supp"))
                BOQty = Val(getO(stkO, p, "Bord"))
                UnitCost = Val(getO(stkO, p, "UnitCost")) 'cost
                UnitPrice = Val(getO(stkO, p, "Price")) 'unit price inc
                Nett = Val(getO(stkO, p, "Nett")) 'inc nett
                ' GSTCode holds the tax percentage looked up for the line's tax code, not the code
                ' itself.
                GSTCode = TaxpcDAO(getO(stkO, p, "TaxCode"))

                Dim TaxVal As Double
                ' With GSTInvPrice 0 the tax is added on top of Nett; otherwise Nett already
                ' includes the tax and only the tax part is taken out.
                If GSTInvPrice = 0 Then
                    ' Example: Nett 100 and rate 10 give TaxVal 10, and Nett stays the ex-tax
                    ' value.
                    TaxVal = Nett * GSTCode / 100
                    ' An EXEMPT tax number on the invoice header wipes the tax for every line,
                    ' whatever the line's code.
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then
                        TaxVal = 0
                    End If
                    ' First-pass profit uses the cost on the line as given. For stocked parts it
                    ' is worked out again further down after recosting, so this value only stands
                    ' for lines that skip that block.
                    Profit = Qty * (UnitPrice - UnitCost)
                    putO(stkO, p, "Profit", Profit)
                    NettEx = Nett 'changed 27/08/2012
                Else
                    ' Tax taken back out of an inclusive amount: Nett 110 at rate 10 gives 110 /
                    ' 1.1 × 0.1 = 10, so NettEx is 100.
                    TaxVal = Nett / ((100 + GSTCode) / 100) * GSTCode / 100
                    If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then
                        TaxVal = 0
                    End If
                    ' In tax-inclusive mode the whole line's tax is taken off the gross margin,
                    ' since UnitPrice includes tax.
                    Profit = Qty * (UnitPrice - UnitCost) - TaxVal
                    putO(stkO, p, "Profit", Profit)
                    NettEx = Nett - TaxVal
                End If

                Dim DueDate As String
                ' DueDate is read here but the monthly history below keys on DueDateDT instead.
                DueDate = Trim(getO(pbsO, 1, "DueDate"))

                'Prod ===============================================================================================

                If partCode > Space(20) Or getO(stkO, p, "Desc") > Space(100) Then
                    'labour profit reporting start 
                    RetailTax = RetailTax + Val(getO(stkO, p, "RetailTax"))
                    ' PartSalesTax, InvLabour and InvParts are built from every line with a part
                    ' or a description, stocked or not.
                    PartSalesTax = PartSalesTax + TaxVal
                    ' Lines with only a description, or with tax code L, count as labour; all
                    ' other lines count as parts.
                    If partCode <= Space(20) Or
                                getO(stkO, p, "TaxCode") = "L" Then
                        InvLabour = InvLabour + Nett
                    Else
                        InvParts = InvParts + Nett
                    End If
                End If

                '19/2/13 condition on part > 0
                If partCode > Space(20) Then

                    ' Only part lines count toward Items, and only when they supply more than a
                    ' rounding amount.
                    If Qty > 0.01 Then Items = Items + 1

                    Dim newrec As Boolean
                    newrec = False

                    ' Seek leaves Prodset positioned on the matching product, and NoMatch tells
                    ' whether one was found; products missing from the file skip every stock
                    ' update below.
                    Prodset.Seek("=", partCode)

                    If Not Prodset.NoMatch And (partCode > Space(20)) Then '19/2/13 condition on part > 0
                        ' FileUpdate tells TrnUpdateDAO later whether a product record was found
                        ' and posted for this line.
                        FileUpdate = True

                        ' prodQty is the on-hand figure later used for LocalQty. With consignment
                        ' areas on, it is taken from the warehouse area record (CsgnWH) instead,
                        ' and is 0 when the warehouse has no record.
                        prodQty = Val(Prodset.Fields("InStkQty").Value & "")
                        If CsgnYN = True Then
                            CsgnSet.Seek("=", partCode, CsgnWH)
                            If CsgnSet.NoMatch <> True Then prodQty = Val(CsgnSet.Fields("InStkqty").Value & "") Else prodQty = 0
                        End If

                        ' The product record is opened for editing here and stays in edit until
                        ' the UpdateRec further down, so every field change in between is saved
                        ' together.
                        If EditRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                        ' A credit note carrying a positive cost and tied to an earlier line (UID
                        ' or ApplyUID) keeps the cost it was sold at instead of being recosted.
                        If InvType = "C" And Val(getO(stkO, p, "UnitCost")) > 0 And (Val(getO(stkO, p, "UID")) > 0 Or Trim(getO(stkO, p, "ApplyUID")) > "") Then
                            UnitCost = Val(getO(stkO, p, "UnitCost"))
                        Else
                            'Recost using incoming inventory 

                            If Val(Prodset.Fields("AveCost").Value & "") <> 0 And Prodset.Fields("ZeroStock").Value = False Then
                                ' When the sale takes more than is in stock, the cost is split.
                                ' The stock on hand goes at AveCost and the shortfall at the
                                ' line's cost. Example: Qty 10, InStkQty 4, line cost 5, AveCost 3
                                ' gives (6 × 5 + 4 × 3) / 10 = 4.2.
                                If Businfoset.Fields("ReCostItem").Value = True And Qty > 0 And Qty > Val(Prodset.Fields("InStkQty").Value & "") Then 'condition added 2 Sept to split cost between two qty's on 0 stock when qty is > instkqty
                                    updateLcnQty = Val(Prodset.Fields("InStkQty").Value & "")
                                    ' Negative stock counts as none on hand, so the whole quantity
                                    ' is costed at the line cost and the division stays by Qty.
                                    If updateLcnQty < 0 Then updateLcnQty = 0 'fix 28/7/2015
                                    UnitCost = ((Qty - updateLcnQty) * UnitCost + (updateLcnQty * Val(Prodset.Fields("AveCost").Value & ""))) / Qty
                                Else
                                    UnitCost = Val(Prodset.Fields("AveCost").Value & "")
                                End If
                                ' The recosted figure is written back to the line so later readers
                                ' of UnitCost, including the area profit below, see the same cost.
                                putO(stkO, p, "UnitCost", UnitCost)

                            End If

                        End If

                        If InvType = "C" And ApplyInvoiceNo > "" Then
                        End If

                        ' A blank tax code on the line is filled from the product so the stored
                        ' transaction carries one.
                        If getO(stkO, p, "TaxCode") = "" Then putO(stkO, p, "TaxCode", Trim(Prodset.Fields("TaxCode").Value & ""))

                        ' Retail tax for the line is spread over the units and added to unit cost.
                        ' Example: RetailTax 2 on Qty 4 adds 0.5 per unit. A zero quantity skips
                        ' this to avoid dividing by zero. The added amount stays in the local cost
                        ' and is not written back to the line.
                        If Qty <> 0 Then UnitCost = UnitCost + Val(getO(stkO, p, "RetailTax")) / Qty
                        If GSTInvPrice = 0 Then
                            ' Profit is worked out again with the recosted, tax-loaded cost and
                            ' overwrites the first-pass value stored in the line.
                            Profit = Qty * (UnitPrice - UnitCost)
                            putO(stkO, p, "Profit", Profit)
                            NettEx = Nett 'changed 27/08/2012
                        Else
                            Profit = Qty * (UnitPrice - UnitCost) - TaxVal
                            putO(stkO, p, "Profit", Profit)
                            NettEx = Nett - TaxVal
                        End If

                        ' Items not held in stock add their cost to both COGS and NSCOGS at the
                        ' line's own cost. The quantity is not signed by r here.
                        If Prodset.Fields("ZeroStock").Value = True Then
                            COGS = COGS + Qty * UnitCost
                            NSCOGS = NSCOGS + Qty * UnitCost
                        End If

                        ' Stock is only moved when the invoice header asks for it and the item is
                        ' a stocked one. Qrec gets the negated signed quantity, so a sale takes
                        ' stock out and a credit puts it back.
                        If Val(getO(pbsO, 1, "AdjustStock")) = 1 And Prodset.Fields("ZeroStock").Value = False Then
                            Qrec(Prodset, "InStkQty", , -(Qty * r))

                            ' Stocked items add to COGS at the product's average cost, not at the
                            ' recosted line cost.
                            COGS = COGS + Qty * Val(Prodset.Fields("AveCost").Value & "")

                            ' prodQty is read again after the adjustment so LocalQty reflects the
                            ' new on-hand figure in the non-consignment path.
                            prodQty = Val(Prodset.Fields("InStkQty").Value & "")

                            If CsgnYN = True Then
                                ' The area record for the selling area (CsgnList) is used here,
                                ' unlike the warehouse lookup above. If none exists, one is
                                ' created with its Part and Area key fields set.
                                CsgnSet.Seek("=", partCode, CsgnList)

                                If CsgnSet.NoMatch <> True Then
                                    If EditRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                Else
                                    If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                    CsgnSet.Fields("Part").Value = partCode
                                    CsgnSet.Fields("Area").Value = CsgnList
                                End If


                                If InvType = "T" Then

                                    If Businfoset.Fields("TIUsage").Value = False Then
                                    Else
                                    End If
                                Else
                                    ' Area sales totals get the same signed quantity, ex-tax value
                                    ' and profit as the product totals.
                                    Qrec(CsgnSet, "SalQtyMtd", , Qty * r) '20/5/2013 
                                    Qrec(CsgnSet, "SalQtyYtd", , Qty * r)
                                    Qrec(CsgnSet, "SalValMtd", , NettEx * r)
                                    Qrec(CsgnSet, "SalValYtd", , NettEx * r)

                                    Dim UsedUnitCost, UsedProfit As Double
                                    ' The area profit starts from the line's stored cost, which
                                    ' may have been recosted above but does not include the retail
                                    ' tax loading.
                                    UsedUnitCost = Val(getO(stkO, p, "UnitCost"))
                                    UsedProfit = Profit

                                    If Businfoset.Fields("CsgnLocalCosts").Value = True Then
                                        ' With CsgnLocalCosts on, the area's own average cost is
                                        ' used when it is above half a cent; a zero or tiny area
                                        ' cost falls back to the line cost.
                                        If Val(CsgnSet.Fields("AveCost").Value & "") > 0.005 Then UsedUnitCost = Val(CsgnSet.Fields("AveCost").Value & "")   '30/10/2013 added catch for zero or low AveCost in csgn site
                                        If GSTInvPrice = 0 Then
                                            UsedProfit = Qty * (UnitPrice - UsedUnitCost)
                                        Else
                                            UsedProfit = Qty * (UnitPrice - UsedUnitCost) - TaxVal
                                        End If
                                    End If

                                    Qrec(CsgnSet, "PftValMtd", , UsedProfit * r)
                                    Qrec(CsgnSet, "PftValYtd", , UsedProfit * r)

                                    ' Last-sale date is always overwritten; the first-sale date is
                                    ' only set when the field does not already hold a valid date.
                                    CsgnSet.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    If IsDate(CsgnSet.Fields("FSaleDate").Value) = False Then
                                        CsgnSet.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    End If
                                End If

                                'from AP module
                                Qrec(CsgnSet, "InStkQty", , -(Qty * r))
                                ' Cost fields the area does not yet have are copied from the
                                ' product, so stock values below are not left at zero cost.
                                If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then _
                                    CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then _
                                                          CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                ' Stock value and local (uncommitted) quantity are derived after
                                ' the quantity change: LocalQty = InStkQty − CustOrdQty, and each
                                ' value is that quantity × AveCost.
                                CsgnSet.Fields("InStkVal").Value = Val(CsgnSet.Fields("InStkQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                ' CsgnQty is a shared field left holding the selling area's new
                                ' on-hand quantity.
                                CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                                CsgnSet.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                If IsDate(CsgnSet.Fields("FSaleDate").Value) = False Then
                                    CsgnSet.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                End If

                                SalVal = Val(CsgnSet.Fields("SalValMtd").Value & "")
                                PftVal = Val(CsgnSet.Fields("PftValMtd").Value & "")
                                PftPc = 0
                                ' Profit percent is profit over sales × 100. For example 25 profit
                                ' on 100 sales gives 25; zero sales gives 0 instead of dividing by
                                ' zero.
                                If SalVal <> 0 Then PftPc = PftVal * 100 / SalVal
                                CsgnSet.Fields("PftPcMtd").Value = PftPc

                                SalVal = Val(CsgnSet.Fields("SalValYtd").Value & "")
                                PftVal = Val(CsgnSet.Fields("PftValYtd").Value & "")
                                PftPc = 0
                                If SalVal <> 0 Then PftPc = PftVal * 100 / SalVal
                                CsgnSet.Fields("PftPcYtd").Value = PftPc
                                'end of AP module  

                                If Businfoset.Fields("SyncLocationQty").Value = True Then

                                    ' With location sync on, blank locations become TBA so
                                    ' updateLcnDAO always gets a location name.
                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"


                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"

                                    ' Sales from the warehouse area move stock at the product's
                                    ' location; other areas use the area record's own location.
                                    If CsgnList = CsgnWH Then
                                        rc = CInt(updateLcnDAO(partCode, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), -(Qty * r)))
                                    Else
                                        rc = CInt(updateLcnDAO(partCode, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), -(Qty * r)))
                                    End If

                                End If

                                ' The area record is saved before the warehouse seek below moves
                                ' CsgnSet to a different record.
                                If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                CsgnSet.Seek("=", partCode, CsgnWH)

                                If CsgnSet.NoMatch <> True Then
                                    ' In consignment mode LocalQty for the product is based on
                                    ' warehouse stock only, so prodQty is taken from the warehouse
                                    ' record after the update.
                                    prodQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                Else
                                    prodQty = 0
                                End If

                                ' The product's InStkQty is replaced with the total from
                                ' getInStkQtyDAO across all areas, which discards the Qrec change
                                ' made above in this path.
                                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(partCode, "ALL", CsgnYN) '22/2/11 
                            Else

                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"

                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    ' Without consignment areas the location update passes an
                                    ' empty area name.
                                    rc = CInt(updateLcnDAO(partCode, "", Trim(Prodset.Fields("Location").Value & ""), -(Qty * r)))
                                End If
                            End If
                            ' These are only worked out when stock was adjusted; otherwise the
                            ' product's stock value and local figures are left as they were.
                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            Prodset.Fields("LocalQty").Value = prodQty - Val(Prodset.Fields("CustOrdQty").Value & "")
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                        End If

                        ' The first-sale date is only set once, on the first posting that finds no
                        ' valid date there.
                        If Not IsDate(Prodset.Fields("FSaleDate").Value) Then
                            Prodset.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        End If

                        ' Transfers do not count as sales. With TIUsage off they reduce purchases
                        ' for the month; with it on they add to usage.
                        If InvType = "T" Then
                            If Businfoset.Fields("TIUsage").Value = False Then
                                Prodset.Fields("PurQtyMtd").Value = Val(Prodset.Fields("PurQtyMtd").Value & "") - Qty * r 'fix 31/10/11 changing NUM to Prodset.Fields
                                Prodset.Fields("PurValMtd").Value = Prodset.Fields("PurValMtd").Value - Nett * r

                            Else
                                Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + Qty * r 'fix 31/10/11 changing NUM to Prodset.Fields
                                Prodset.Fields("UseQtyYtd").Value = Prodset.Fields("UseQtyYtd").Value + Qty * r

                            End If

                        Else ' changed to add SalValMthd 29/10/09
                            ' Invoices and credit notes both go through here, with r making
                            ' credits reduce the month and year totals.
                            Prodset.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                            Qrec(Prodset, "SalQtyMtd", , Qty * r) '20/5/2013 
                            Qrec(Prodset, "SalQtyYtd", , Qty * r)
                            Qrec(Prodset, "SalValMtd", , NettEx * r)
                            Qrec(Prodset, "SalValYtd", , NettEx * r)
                            Qrec(Prodset, "PftValMtd", , Profit * r)
                            Qrec(Prodset, "PftValYtd", , Profit * r)
                        End If


                        'from AP module
                        SalVal = Val(Prodset.Fields("SalValMtd").Value & "")
                        ' Same profit-percent rule as for the area record, now over the product's
                        ' updated totals.
                        PftVal = Val(Prodset.Fields("PftValMtd").Value & "")
                        PftPc = 0
                        If SalVal <> 0 Then PftPc = PftVal * 100 / SalVal
                        Prodset.Fields("PftPcMtd").Value = PftPc

                        SalVal = Val(Prodset.Fields("SalValYtd").Value & "")
                        PftVal = Val(Prodset.Fields("PftValYtd").Value & "")
                        PftPc = 0
                        If SalVal <> 0 Then PftPc = PftVal * 100 / SalVal
                        Prodset.Fields("PftPcYtd").Value = PftPc
                        'end of (from AP module)

                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                        ' The product's edit is committed here, together with the batch number
                        ' that tags this posting run.
                        Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        Prodset.Fields("BatchNo").Value = recBatchNo
                        If UpdateRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                        ' Mth and Yr are shared fields. The history month comes from the invoice
                        ' due date, not the posting date PBSDateDT.
                        Mth = DueDateDT.Month
                        Yr = DueDateDT.Year

                        ' A monthly history row is keyed by part, year and month; a missing one is
                        ' added with its key fields set before the totals are applied.
                        PGrphSet.Seek("=", partCode, Yr, Mth)
                        If PGrphSet.NoMatch <> True Then
                            If EditRec(PGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                        Else
                            If AddNewRec(PGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                            PGrphSet.Fields("Part").Value = partCode
                            PGrphSet.Fields("Year").Value = Yr
                            PGrphSet.Fields("Month").Value = Mth
                        End If

                        If InvType = "T" Then
                            If Businfoset.Fields("TIUsage").Value = False Then
                                ' Transfer history records negative purchases or positive usage
                                ' without the r sign, since r is only -1 for credit notes.
                                Qrec(PGrphSet, "PurchQty", , Qty * -1)
                                Qrec(PGrphSet, "PurchVal", , Nett * -1)
                            Else
                                Qrec(PGrphSet, "UsageQty", , Qty * 1)
                            End If
                        Else
                            ' Sales history is signed by r, so a credit note in the same month
                            ' nets off the earlier sale.
                            Qrec(PGrphSet, "SalesQty", , Qty * r)
                            Qrec(PGrphSet, "SalesVal", , NettEx * r)
                            Qrec(PGrphSet, "ProfitVal", , Profit * r)
                        End If

                        ' The same monthly history is then kept per area when consignment areas
                        ' are on.
                        If UpdateRec(PGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                        'Code to handle Customer Groups
                        If CsgnYN = True Then
                            Mth = DueDateDT.Month
                            Yr = DueDateDT.Year
                            ' The per-area history is keyed by part, area, year and month, using
                            ' the selling area CsgnList.
                            CsgnGrphSet.Seek("=", partCode, CsgnList, Yr, Mth)
                            If CsgnGrphSet.NoMatch <> True Then
                                If EditRec(CsgnGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                            Else
                                If AddNewRec(CsgnGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                CsgnGrphSet.Fields("Part").Value = partCode
                                CsgnGrphSet.Fields("Area").Value = CsgnList
                                CsgnGrphSet.Fields("Year").Value = Yr
                                CsgnGrphSet.Fields("Month").Value = Mth
                            End If

                            ' Per-area history follows the same transfer and sales split as the
                            ' product history above.
                            If InvType = "T" Then
                                If Businfoset.Fields("TIUsage").Value = False Then
                                    Qrec(CsgnGrphSet, "PurchQty", , Qty * -1)
                                    Qrec(CsgnGrphSet, "PurchVal", , Nett * -1)
                                Else
                                    Qrec(CsgnGrphSet, "UsageQty", , Qty * 1)
                                End If
                            Else
                                Qrec(CsgnGrphSet, "SalesQty", , Qty * r)
                                Qrec(CsgnGrphSet, "SalesVal", , NettEx * r)
                                Qrec(CsgnGrphSet, "ProfitVal", , Profit * r)
                            End If

                            ' The area history row is committed here, whether it was edited or
                            ' newly added.
                            If UpdateRec(CsgnGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                        End If

                        '===============================================================================================================

                        If (InvType = "I" Or InvType = "T") And Val(getO(stkO, p, "UID")) > 0 Then
                            ' Invoice and transfer lines that carry a customer-order UID release
                            ' that order.
                            COrderSet.Seek("=", Val(getO(stkO, p, "UID")))
                            If COrderSet.NoMatch <> True Then
                                ' trnSource is taken only from the first line's order.
                                If p = 1 Then trnSource = Trim(COrderSet.Fields("Source").Value & "")
                                ' PriceInc is the order's price, used to value the quantities
                                ' released from the customer-order and back-order totals.
                                Dim PriceInc As Double = Val(COrderSet.Fields("Price").Value & "")

                                ' Prodset was saved above, so it is opened for editing again
                                ' before the order totals change.
                                If EditRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                'if csgn system
                                Dim ordCsgn As Boolean = CsgnYN = True And Trim(COrderSet.Fields("FromArea").Value & "") > ""
                                ' ordCsgn means the order names the area it came from; that area's
                                ' record is edited alongside the product.
                                If ordCsgn Then
                                    CsgnSet.Seek("=", partCode, COrderSet.Fields("FromArea").Value & "")
                                    If EditRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                End If

                                ' With the back-order system on, order rows are either customer
                                ' orders (CO) or back orders (BO), and only the matching total is
                                ' reduced.
                                If Infoset.Fields("BOSystem").Value = True Then
                                    'Apply invoice In Stkord file remove InvSet Item from stkorder file
                                    If COrderSet.Fields("Trntype").Value & "" = "CO" Then

                                        ' The full ordered quantity and its value at PriceInc are
                                        ' released, not just the quantity supplied now.
                                        Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                        Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (Val(COrderSet.Fields("Ord").Value & "") * PriceInc)
                                        ' With COSupply on, committed stock drops by the order's
                                        ' supplied quantity.
                                        If Infoset.Fields("COSupply").Value = True Then
                                            Prodset.Fields("CommitQty").Value = Val(Prodset.Fields("CommitQty").Value & "") - Val(COrderSet.Fields("Supp").Value & "")

                                        End If

                                        If ordCsgn Then 'added customer group
                                            CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                            CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - (Val(COrderSet.Fields("Ord").Value & "") * PriceInc)
                                        End If
                                    End If

                                    If COrderSet.Fields("Trntype").Value & "" = "BO" Then

                                        ' A back-order row releases its back-ordered quantity and
                                        ' value.
                                        Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") - Val(COrderSet.Fields("BkOrd").Value & "")
                                        Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") - (Val(COrderSet.Fields("BkOrd").Value & "") * PriceInc)

                                        If ordCsgn Then '  might not be complete to csgn
                                            CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") - Val(COrderSet.Fields("BkOrd").Value & "")
                                            CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") - (Val(COrderSet.Fields("BkOrd").Value & "") * PriceInc)
                                        End If
                                    End If
                                Else
                                    'BO system = 0
                                    Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "") + BOQty
                                    ' The value kept for the outstanding remainder uses the line's
                                    ' UnitPrice, while the released amount uses the order's own
                                    ' price.
                                    Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (Val(COrderSet.Fields("Ord").Value & "") * PriceInc) + (BOQty * UnitPrice)

                                    If ordCsgn Then
                                        CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "") + BOQty
                                        CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - (Val(COrderSet.Fields("Ord").Value & "") * PriceInc) + (BOQty * UnitPrice)
                                    End If

                                    ' With COSupply off, committed stock is set to 0 rather than
                                    ' reduced.
                                    If Infoset.Fields("COSupply").Value = True Then
                                        Prodset.Fields("CommitQty").Value = Val(Prodset.Fields("CommitQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "") + BOQty
                                    Else
                                        Prodset.Fields("CommitQty").Value = 0
                                    End If
                                End If

                                ' Releases larger than the running totals are clamped to zero so
                                ' the totals never go negative.
                                If Val(Prodset.Fields("CustOrdQty").Value & "") < 0 Then Prodset.Fields("CustOrdQty").Value = 0
                                If Val(Prodset.Fields("CustOrdVal").Value & "") < 0 Then Prodset.Fields("CustOrdVal").Value = 0

                                If ordCsgn Then
                                    If Val(CsgnSet.Fields("CustOrdQty").Value & "") < 0 Then CsgnSet.Fields("CustOrdQty").Value = 0
                                    If Val(CsgnSet.Fields("CustOrdVal").Value & "") < 0 Then CsgnSet.Fields("CustOrdVal").Value = 0

                                    ' The area's local quantity is refreshed from its current
                                    ' stock less the new customer-order figure.
                                    CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - CsgnSet.Fields("CustOrdQty").Value
                                    ' The area's local value is priced at the product's average
                                    ' cost.
                                    CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                                End If
                                If ordCsgn Then

                                    ' The area record is saved only when one was opened for
                                    ' editing above.
                                    If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                End If

                                ' Committed stock that fell below zero is clamped to zero as well.
                                If Val(Prodset.Fields("CommitQty").Value & "") < 0 Then Prodset.Fields("CommitQty").Value = 0

                                ' Product LocalQty uses prodQty, which is warehouse stock in
                                ' consignment mode and the product's stock otherwise.
                                Prodset.Fields("LocalQty").Value = prodQty - Prodset.Fields("CustOrdQty").Value
                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'done 31/10/09



                                Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                                Prodset.Fields("BatchNo").Value = recBatchNo
                                ' With the back-order system on, a supplied order row is voided
                                ' unless Activated999 is set. It gets ID and TrnType XX, zero
                                ' quantities and the invoice number as its reference.
                                If Infoset.Fields("BOSystem").Value = True Then
                                    'Remove record from BO order file if SuppQty = 0 & BO system
                                    If Activated999 = False Then 'JQUERY

                                        If EditRec(COrderSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                        COrderSet.Fields("ID").Value = "XX"
                                        COrderSet.Fields("TrnType").Value = "XX"
                                        COrderSet.Fields("Ord").Value = 0
                                        COrderSet.Fields("Nett").Value = 0
                                        COrderSet.Fields("CutQty").Value = 0
                                        COrderSet.Fields("CommitQty").Value = 0
                                        COrderSet.Fields("Supp").Value = 0
                                        COrderSet.Fields("BkOrd").Value = 0
                                        COrderSet.Fields("SelectYN").Value = False
                                        COrderSet.Fields("RefNote").Value = Trim(InvoiceNo)

                                        If UpdateRec(COrderSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                    End If

                                Else

                                    If EditRec(COrderSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                    ' Without the back-order system, a fully supplied order row is
                                    ' voided the same way. The row is still saved after EditRec
                                    ' even when Activated999 skips the void.
                                    If BOQty = 0 Then

                                        If Activated999 = False Then 'JQUERY
                                            COrderSet.Fields("ID").Value = "XX"
                                            COrderSet.Fields("TrnType").Value = "XX"
                                            COrderSet.Fields("Ord").Value = 0
                                            COrderSet.Fields("Nett").Value = 0
                                            COrderSet.Fields("CutQty").Value = 0
                                            COrderSet.Fields("CommitQty").Value = 0
                                            COrderSet.Fields("Supp").Value = 0
                                            COrderSet.Fields("BkOrd").Value = 0
                                            COrderSet.Fields("SelectYN").Value = False
                                            COrderSet.Fields("RefNote").Value = Trim(InvoiceNo)
                                        End If

                                    Else

                                        ' A part-supplied order is rewritten to hold only the
                                        ' back-ordered remainder, as both ordered and supplied
                                        ' quantity, valued at the line price.
                                        COrderSet.Fields("Ord").Value = BOQty
                                        COrderSet.Fields("Nett").Value = BOQty * UnitPrice
                                        COrderSet.Fields("CutQty").Value = 0
                                        COrderSet.Fields("CommitQty").Value = 0
                                        COrderSet.Fields("Supp").Value = BOQty
                                        COrderSet.Fields("BkOrd").Value = 0
                                        COrderSet.Fields("SelectYN").Value = False
                                        COrderSet.Fields("RefNote").Value = Trim(InvoiceNo)

                                    End If
                                    If UpdateRec(COrderSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                End If

                                ' The product changes made for the order are committed last, after
                                ' the order row is saved.
                                If UpdateRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                            End If

                        End If

                        ' With the back-order system on, a back order on this line gets its own BO
                        ' transaction. Its quantity and value are added to the product and to the
                        ' selling area's record.
                        If Infoset.Fields("BOSystem").Value = True Then
                            If BOQty > 0 And (InvType = "I" Or InvType = "T") Then
                                ' FileUpdate is passed on so the BO transaction knows a product
                                ' record was posted.
                                If TrnUpdateDAO(BOSet, p, "BO", FileUpdate) = False Then Throw New System.Exception("Error TrnUpdate " & errorMessage)
                                If EditRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                Qrec(Prodset, "BkOrdQty", , BOQty * 1)
                                Qrec(Prodset, "BkOrdVal", , BOQty * UnitPrice)
                                UpdateRec(Prodset) '12/3/12 added.changes to prod file were being lost

                                If CsgnYN = True Then
                                    ' The selling area gets its own back-order record, created
                                    ' with Part and Area if missing.
                                    CsgnSet.Seek("=", partCode, CsgnList)

                                    If CsgnSet.NoMatch <> True Then
                                        If EditRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                        CsgnSet.Fields("Part").Value = partCode
                                        CsgnSet.Fields("Area").Value = CsgnList
                                    End If

                                    ' The back order is valued at the line's UnitPrice.
                                    CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") + BOQty
                                    CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") + (BOQty * UnitPrice)

                                    If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                            End If
                        End If

                        ' When the invoice comes from a pack slip, the matching pack-slip row for
                        ' this customer, slip and part is marked supplied with status IE.
                        If Trim(getO(pbsO, 1, "PackSlip")) > "" Then

                            ' The part key is read from the product record Prodset is positioned
                            ' on, not from the line.
                            COInvSet.Seek("=", Trim(getO(pbsO, 1, "CustCode")), Trim(getO(pbsO, 1, "PackSlip")), Trim(Prodset.Fields("Part").Value & ""))

                            If COInvSet.NoMatch <> True Then

                                If EditRec(COInvSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                                ' The order number is only overwritten when the header has one.
                                If Trim(getO(pbsO, 1, "OrderNumber")) > "" Then COInvSet.Fields("OrderNumber").Value = Trim(getO(pbsO, 1, "OrderNumber"))

                                COInvSet.Fields("InvoiceNumber").Value = InvoiceNo
                                COInvSet.Fields("DateSupplied").Value = DueDateDT.ToString("dd/MMM/yyyy")

                                ' The row records the quantity and price as invoiced, not the
                                ' quantities from the pack slip.
                                COInvSet.Fields("QtySupplied").Value = Qty
                                COInvSet.Fields("PriceSupplied").Value = UnitPrice
                                COInvSet.Fields("Status").Value = "IE"

                                ' A pack-slip row that cannot be found is left alone and does not
                                ' cause an error.
                                If UpdateRec(COInvSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                            End If

                        End If

                    End If
                    'at 1. If Part > Space(20) Then removed 27/2/13
                End If

                ' Every line adds to InvProfit, including lines with no part, which keep their
                ' first-pass profit. The value is not signed by r.
                InvProfit = InvProfit + Profit


                ' Each line is then written as a stock transaction: TI for transfers and IE
                ' otherwise.
                If InvType = "T" Then

                    If TrnUpdateDAO(StkSet, p, "TI", FileUpdate) = False Then Throw New System.Exception("Error-TrnUpdate " & errorMessage)


                Else
                    ' When the test combining Activated999 with the line's UID passes and the
                    ' back-order rule allows it, the IE transaction is written through the
                    ' customer-order record set. Otherwise it goes to StkSet.
                    If ((Activated999 And Val(getO(stkO, p, "UID"))) > 0) And (Infoset.Fields("BOSystem").Value = True Or
                               (Infoset.Fields("BOSystem").Value = False And BOQty = 0)) Then
                        If TrnUpdateDAO(COrderSet, p, "IE", FileUpdate) = False Then Throw New System.Exception("Error-TrnUpdate " & errorMessage)
                    Else
                        If TrnUpdateDAO(StkSet, p, "IE", FileUpdate) = False Then Throw New System.Exception("Error-TrnUpdate " & errorMessage)
                    End If

                End If

                ' A credit note line that names the invoice it applies to adds its quantity to
                ' RfcQty on that invoice's matching part transaction.
                If InvType = "C" Then 'mark apply credit note against invoice 2/5/11
                    If Trim(getO(stkO, p, "ApplyUID")) > "" And partCode > Space(20) Then
                        Dim rfcRecords As DAO.Recordset
                        Dim Sel As String
                        Dim rfcQuery As DAO.QueryDef
                        ' A numeric ApplyUID matches the transaction's UID column; any other text
                        ' matches its ID column.
                        If Val(Trim(getO(stkO, p, "ApplyUID"))) > 0 Then
                            '1Sep17 changed from Invno to id
                            Sel = "PARAMETERS pApplyUID Double, pPart Text; Select * from Stktrans in " & trn999DB & "  where UID = [pApplyUID] and Part = [pPart]"
                            rfcQuery = Pbsdb.CreateQueryDef("", Sel)
                            rfcQuery.Parameters("pApplyUID").Value = Val(Trim(getO(stkO, p, "ApplyUID")))
                        Else
                            Sel = "PARAMETERS pApplyUID Text, pPart Text; Select * from Stktrans in " & trn999DB & "  where ID = [pApplyUID] and Part = [pPart]"
                            rfcQuery = Pbsdb.CreateQueryDef("", Sel)
                            rfcQuery.Parameters("pApplyUID").Value = Trim(getO(stkO, p, "ApplyUID"))

                        End If
                        rfcQuery.Parameters("pPart").Value = partCode
                        rfcRecords = rfcQuery.OpenRecordset()
                        ' When the original transaction is not found, nothing is booked and no
                        ' error is raised.
                        If rfcRecords.RecordCount > 0 Then
                            If EditRec(rfcRecords) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                            rfcRecords.Fields("RfcQty").Value = Val(rfcRecords.Fields("rfcQty").Value & "") + Qty
                            If UpdateRec(rfcRecords) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)

                        End If
                        ' The recordset and the temporary query are closed for every credit line
                        ' that ran the lookup.
                        rfcRecords.Close()
                        rfcQuery.Close()
                    End If
                End If

            Next p

            ' Only InvProfit and COGS are rounded to the cent; the other totals keep their full
            ' precision.
            InvProfit = Rounding(InvProfit, 0.01)
            COGS = Rounding(COGS, 0.01)
            Return (True)

        Catch ex As Exception
            ' Any failure in a helper, a seek or a field access ends up here, so callers see only
            ' False plus the message.
            errorMessage = ex.Message
            Return (False)
        End Try

    End Function


End Class
