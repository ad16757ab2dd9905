' Posts a received goods-in document into stock. StkUpdateDAO walks the lines of stkO, and for
' each part found in Prodset it updates the product's quantity, purchase totals, costs and sell
' prices. It then updates area stock and locations, supplier order quantities, monthly purchase
' history, the supplier cross-reference and the supplier order invoice row, and writes a GI
' transaction row with serial numbers and job tracking. Header values such as InvNo and OrderNo
' are read from index 1 of pbsO. The code depends on class-level state: the open recordsets, the
' flags Recall, GITfr, KitMfg, CsgnYN and DontUpdateSupplier, SupplierCode, DueDateDT and
' recBatchNo. Each record is put in edit or added, changed, and saved before its recordset is
' sought again, and any failed step throws, which ends in a False result with errorMessage set.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.IO.StringReader
Imports System.Xml.serialization
Imports System.Random
Imports DraleRex.PBS
Imports DAO
Imports ACE = Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop

Imports System.Threading.Thread
Imports System.Drawing
Imports System.Data.OleDb
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography

Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class UpdateGoodsin




    ''' <summary>
    ''' Returns True once every line has been posted, and False with errorMessage set as soon as any
    ''' step fails. Every Seek below needs its recordset opened as a table with an Index whose key
    ''' order matches the values passed, as DAO requires.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        ' TSupp is the quantity supplied on the line. SQty is the quantity of an earlier posting
        ' being replaced on a recall. TOrd first holds the new stock quantity and is later reused
        ' as the amount to take off the supplier order.
        Dim TSupp As Single, TOrd As Single, SQty As Single
        ' TCost starts as the ex-tax unit price and, in the purchase branch, gains the per-unit
        ' freight. SQtyVal is the value of the earlier posting, which is subtracted on a recall.
        Dim TNett As Double, TCost As Double, UnitFreight As Double, SQtyVal As Double
        Dim OldValu As Double, NewValu As Double, mStr As String

        ' Area-level stock quantity and average cost as they were before this line, kept for the
        ' weighted average of the area record.
        Dim xCSgnAveCost As Single, xCSgnInStkQty As Single
        ' xAveCost and xInStkQty hold the product's figures before this line changes them.
        ' xNewInStkQty holds the quantity after the change.
        Dim xAveCost As Single, xInStkQty As Single, xNewInStkQty As Single, xi As Integer
        Dim SOIndex As Integer


        Dim ln As String

        ' Key value for the supplier cross-reference Seek, taken from the product record rather
        ' than from the line.
        Dim AltsetSeek As String

        '18 Jul 2011
        'create GIStock transaction, everything here is same as Invoice's Item
        StkUpdateDAO = True

        ' Snapshot of CsgnList used as the area key for the area history rows and for the WHQty
        ' lookup.
        mStr = CsgnList

        ' NSCogs is reset on every call and collects, across all lines, the net purchase value of
        ' products flagged ZeroStock.
        NSCogs = 0
        Try



            ' Index 0 of stkO is not a stock line; lines start at 1, and header values come from
            ' index 1 of velvatixO.
            For xi = 1 To stkO.Length - 1
                ' A part code that is empty or only blanks compares at or below twenty spaces, so
                ' the line is skipped without writing anything.
                If getO(stkO, xi, "Part") <= Space(20) Then Continue For
                ln = getO(stkO, xi, "Part")

                ' When the part is not in Prodset, the whole line is skipped, including its GI
                ' transaction row.
                Prodset.Seek("=", ln)

                If Not (Prodset.NoMatch) Then

                    TSupp = Val(getO(stkO, xi, "Supp"))
                    TNett = Val(getO(stkO, xi, "Nett"))

                    ' The product stays in edit mode from here until it is saved after the area
                    ' and location work, so every product field set in between goes out in one
                    ' write.
                    If EditRec(Prodset) = False Then
                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                    End If

                    ' TCost is changed only in the purchase branch. For transfers or kit
                    ' manufacture it stays at the ex-tax price for the area costs and the GI
                    ' Price.
                    TCost = Val(getO(stkO, xi, "PreTax")) 'Ex Tax Price
                    UnitFreight = 0
                    SQty = 0
                    SQtyVal = 0

                    ' A recall re-posts an existing receipt. The earlier GI row found by UID
                    ' supplies the old quantity and value, so later totals move only by the
                    ' difference. For example, an earlier 10 at 5.00 replaced by 12 gives SQty 10
                    ' and SQtyVal 50, and stock rises by 2.
                    If Recall = "R" Then

                        If Val(getO(stkO, xi, "UID")) > 0 Then
                            GIStkSet.Seek("=", Val(getO(stkO, xi, "UID")))
                            If Not (GIStkSet.NoMatch) Then
                                SQty = Val(GIStkSet.Fields("Supp").Value & "")
                                SQtyVal = Val(GIStkSet.Fields("Supp").Value & "") * Val(GIStkSet.Fields("Price").Value & "")
                                ' The supplier order date is cleared only when the ShowSODate
                                ' setting is on.
                                If (Businfoset.Fields("ShowSODate").Value = True) Then Prodset.Fields("SuppordDate").Value = System.DBNull.Value
                                'no date for backorder coz mo work

                            End If
                        End If
                    End If

                    ' These figures are read before InstkQty is overwritten, because the weighted
                    ' average below needs the stock and cost held before this line.
                    xAveCost = Val(Prodset.Fields("AveCost").Value & "")
                    xInStkQty = Val(Prodset.Fields("InStkQty").Value & "")


                    'rem update totals
                    TOrd = xInStkQty + (TSupp - SQty)
                    ' Example: stock 20, 12 supplied, 10 from the earlier posting gives 22. The
                    ' area path later replaces this with the total from getInStkQtyDAO.
                    Prodset.Fields("InstkQty").Value = TOrd

                    'update local supplier code only for purchase
                    If TSupp > 0 And KitMfg = 0 Then
                        Prodset.Fields("LastSupp").Value = SupplierCode
                        Prodset.Fields("LPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        ' Mid cuts the invoice number to the column's defined Size so the value
                        ' fits the field.
                        Prodset.Fields("LastGIInvoice").Value = Mid(getO(pbsO, 1, "InvNo"), 1, Prodset.Fields("LastGIInvoice").Size)
                    End If

                    ' The first purchase date is set only while the field does not yet hold a
                    ' date, so later receipts keep the original.
                    If IsDate(Prodset.Fields("FPurDate").Value) = False Then Prodset.Fields("FpurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                    ' The header flag counts as set when it is "1" or "true" in any letter case.
                    ' PrefSupp may then change before the current-cost check below reads it.
                    If getO(pbsO, 1, "UpdatePrefSupp") = "1" Or LCase(getO(pbsO, 1, "UpdatePrefSupp")) = "true" Then
                        Prodset.Fields("PrefSupp").Value = SupplierCode
                    End If

                    ' The purchase path (totals, costing and price changes) is skipped when GITfr
                    ' is 1 and during kit manufacture.
                    If Not (GITfr = 1) And KitMfg = 0 Then
                        If DontUpdateSupplier = False Then
                            If Prodset.Fields("ZeroStock").Value = True Then
                                ' Only products flagged ZeroStock add to NSCogs, using the same
                                ' new-minus-earlier value as the totals.
                                NSCogs = NSCogs + TNett - SQtyVal
                            End If
                            ' Totals are given the change TSupp - SQty, not the full quantity, so a
                            ' recall does not count the earlier posting twice.
                            Qrec(Prodset, "PurQtyMtd", "", TSupp - SQty)
                            Qrec(Prodset, "PurQtyYtd", "", TSupp - SQty)
                            Qrec(Prodset, "PurValMtd", "", TNett - SQtyVal)
                            Qrec(Prodset, "PurValYtd", "", TNett - SQtyVal)
                        End If

                        If TSupp > 0 Then
                            ' AllocQty is filled from the LastCost still on the record, before a
                            ' new LastCost is written further down.
                            Prodset.Fields("AllocQty").Value = Val(Prodset.Fields("LastCost").Value & "")

                        End If

                        '  rem update Costing
                        '  rem 28/08/98 bugfix for units of order
                        If TSupp > 0 Then
                            ' Freight is spread per unit and added to the cost. Example: freight
                            ' 20 on 10 units adds 2.00, so a 5.00 ex-tax price gives a LastCost of
                            ' 7.00. TSupp > 0 guards the division.
                            UnitFreight = (Val(getO(stkO, xi, "Freight"))) / TSupp

                        Else
                            UnitFreight = 0
                        End If

                        ' LastCost includes freight. CurrCost, set below, uses the ex-tax price
                        ' without freight.
                        If TSupp > 0 Then Prodset.Fields("LastCost").Value = TCost + UnitFreight

                        '  rem update Current cost from purchase only if not called via Assembly Calculator
                        If UpdateCurrentCost And TSupp > 0 Then
                            ' CurrCost changes only in three cases: the CurrCostOnlyPrefSupp
                            ' setting is off, the trimmed and uppercased preferred supplier equals
                            ' SupplierCode, or no preferred supplier is recorded.
                            If Businfoset.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(Prodset.Fields("PrefSupp").Value & "")) = SupplierCode Or Trim(Prodset.Fields("PrefSupp").Value & "") = "" Then
                                ' With MarkupHigherOnly on, the current cost can only rise. For
                                ' example, a CurrCost of 6.00 and a price of 5.50 leaves 6.00,
                                ' while a price of 6.50 replaces it.
                                If TCost > Val(Prodset.Fields("CurrCost").Value & "") Or Pbsinfoset.Fields("MarkupHigherOnly").Value = False Then
                                    Prodset.Fields("CurrCost").Value = TCost
                                End If

                            End If
                        End If

                        ' From here TCost includes freight. The average cost, the area costs and
                        ' the GI Price all use this loaded figure.
                        TCost = TCost + UnitFreight
                        ' The quantity is read back after the update above, so it already includes
                        ' TSupp - SQty.
                        xNewInStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                        'rem update AveCost
                        If (xAveCost = 0) Or (xInStkQty < 1) Or xNewInStkQty < 1 Then
                            Prodset.Fields("AveCost").Value = TCost
                        Else
                            If SQty = 0 Then
                                ' Weighted average. Example: 20 held at 4.00 plus 10 received at
                                ' 7.00 gives (80 + 70) / 30 = 5.00.
                                Prodset.Fields("AveCost").Value = ((xInStkQty * xAveCost) + (TSupp * TCost)) / xNewInStkQty
                            Else
                                ' On a recall the earlier posting's value is removed first.
                                ' Example: 20 held at 5.00 with an earlier 10 worth 50, now 12 at
                                ' 5.00: OldValu is 50, new stock is 22, and the average is (50 +
                                ' 60) / 22 = 5.00.
                                OldValu = (xInStkQty * xAveCost) - SQtyVal
                                Prodset.Fields("AveCost").Value = ((OldValu + (TSupp * TCost)) / xNewInStkQty)
                            End If
                        End If
                        'rem update Sell price
                        If Infoset.Fields("PriceLvl2").Value = False Then
                            Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price1").Value & "")
                        Else
                            Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price2").Value & "")
                        End If

                        ' The price-changed date is stamped only when one of the first three
                        ' prices differs. Changes to prices 4 to 6 alone leave it as it was.
                        If (Val(Prodset.Fields("Price1").Value & "") <> Val(getO(stkO, xi, "Price1"))) Or _
                            (Val(Prodset.Fields("Price2").Value & "") <> Val(getO(stkO, xi, "Price2"))) Or _
                            (Val(Prodset.Fields("Price3").Value & "") <> Val(getO(stkO, xi, "Price3"))) Then
                            Prodset.Fields("PriceUpdated").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        End If

                        ' All six prices are overwritten with the line's values whenever the
                        ' purchase path runs.
                        Prodset.Fields("Price1").Value = Val(getO(stkO, xi, "Price1"))
                        Prodset.Fields("Price2").Value = Val(getO(stkO, xi, "Price2"))
                        Prodset.Fields("Price3").Value = Val(getO(stkO, xi, "Price3"))
                        Prodset.Fields("Price4").Value = Val(getO(stkO, xi, "Price4"))
                        Prodset.Fields("Price5").Value = Val(getO(stkO, xi, "Price5"))
                        Prodset.Fields("Price6").Value = Val(getO(stkO, xi, "Price6"))

                        ' Markup is replaced only when the line carries a non-blank value.
                        If Trim(getO(stkO, xi, "MU")) > "" Then Prodset.Fields("Markup").Value = Trim(getO(stkO, xi, "MU"))

                    End If
                    '---------------------------------------
                    '  rem ** Update Cost Area Stock (P/Cost/Ave)*****
                    If CsgnYN = True Then
                        ' Area stock is kept per part and area. A missing row for this area is
                        ' created with its key fields filled in.
                        CsgnSet.Seek("=", ln, CsgnList)
                        If Not (CsgnSet.NoMatch) Then
                            If EditRec(CsgnSet) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If
                        Else
                            If AddNewRec(CsgnSet) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If

                            CsgnSet.Fields("Part").Value = ln
                            CsgnSet.Fields("Area").Value = CsgnList
                        End If


                        ' The area's quantity and average are captured before InStkQty is changed
                        ' below, for the same weighted-average rule as the product.
                        xCSgnAveCost = Val(CsgnSet.Fields("AveCost").Value & "")

                        xCSgnInStkQty = Val(CsgnSet.Fields("InStkQty").Value & "")

                        ' Unlike the product totals, the area totals and quantity move by the same
                        ' differences even for transfers, kit manufacture or DontUpdateSupplier.
                        Qrec(CsgnSet, "PurQtyMtd", "", TSupp - SQty)
                        Qrec(CsgnSet, "PurQtyYtd", "", TSupp - SQty)
                        Qrec(CsgnSet, "PurValMtd", "", TNett - SQtyVal)
                        Qrec(CsgnSet, "PurValYtd", "", TNett - SQtyVal)
                        'need update lcn stk per area for specific supplier
                        Qrec(CsgnSet, "InStkQty", "", TSupp - SQty)


                        '          rem if updating cost
                        If TSupp > 0 Then

                            ' Both area costs take TCost, which carries freight only when the
                            ' purchase path ran for this line.
                            CsgnSet.Fields("CurrCost").Value = TCost
                            CsgnSet.Fields("LastCost").Value = TCost

                            ' Same rule as the product: reset to TCost when there is no usable
                            ' earlier stock or average, otherwise a weighted average that drops an
                            ' earlier posting on a recall.
                            xNewInStkQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                            '            rem update Ave Cost
                            If (xCSgnAveCost = 0) Or (xCSgnInStkQty < 1) Or (xNewInStkQty < 1) Then
                                CsgnSet.Fields("AveCost").Value = TCost
                            Else
                                If SQty = 0 Then
                                    CsgnSet.Fields("AveCost").Value = ((xCSgnInStkQty * xCSgnAveCost) + (TSupp * TCost)) / xNewInStkQty
                                Else
                                    NewValu = (xCSgnInStkQty * xCSgnAveCost) - SQtyVal
                                    CsgnSet.Fields("AveCost").Value = ((NewValu + (TSupp * TCost)) / xNewInStkQty)
                                End If
                            End If
                        End If

                        ' The area value is quantity times average cost, unless the ZeroStock
                        ' block just below clears it.
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                        ' A ZeroStock product keeps its area quantities, values and costs at zero
                        ' whatever was received.
                        If (Prodset.Fields("ZeroStock").Value = True) Then
                            CsgnSet.Fields("InStkVal").Value = 0
                            CsgnSet.Fields("InStkQty").Value = 0
                            CsgnSet.Fields("LocalQty").Value = 0
                            CsgnSet.Fields("LocalVal").Value = 0
                            CsgnSet.Fields("AveCost").Value = 0
                            CsgnSet.Fields("LastCost").Value = 0
                        End If


                        CsgnSet.Fields("LPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If IsDate(CsgnSet.Fields("FPurDate").Value) = False Then CsgnSet.Fields("FPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                        xCSgnInStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")

                        ' With SyncLocationQty on, the bin location moves by the same difference.
                        ' Blank locations are first set to "TBA", so updateLcnDAO always receives
                        ' a location name.
                        If (Businfoset.Fields("SyncLocationQty").Value = True) Then
                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                            If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                            ' The warehouse area uses the product's own location, while every
                            ' other area uses the location stored on its area row.
                            If CsgnList = CsgnWH Then
                                If updateLcnDAO(ln, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), TSupp - SQty) = False Then

                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                            Else
                                If updateLcnDAO(ln, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), TSupp - SQty) = False Then

                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                            End If
                        End If

                        ' The area row must be saved here, because the Seek that follows moves the
                        ' current record and DAO drops unsaved edits when the record changes.
                        If UpdateRec(CsgnSet) = False Then
                            Throw New System.Exception("Error StkUpdate " & errorMessage)
                        End If

                        ' Reads the warehouse area quantity for this part, or 0 when it has no
                        ' area row.
                        CsgnSet.Seek("=", ln, CsgnWH)
                        If Not (CsgnSet.NoMatch) Then
                            xCSgnInStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                        Else
                            xCSgnInStkQty = 0
                        End If


                        ' In area mode the product quantity becomes the total across all areas
                        ' from getInStkQtyDAO, replacing the figure set earlier. The product is
                        ' still in edit mode, so the change is saved with the rest.
                        Prodset.Fields("InStkQty").Value = getInStkQtyDAO(ln, "ALL", CsgnYN)
                    Else '      rem else for Csgn
                        ' Without areas, only the product's location is moved, by the same
                        ' new-minus-earlier quantity.
                        If (Businfoset.Fields("SyncLocationQty").Value = True) Then
                            If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"

                            If updateLcnDAO(ln, "", Trim(Prodset.Fields("Location").Value & ""), TSupp - SQty) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If
                        End If
                        xInStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                    End If


                    ' The value is recomputed from the final quantity and average, and then
                    ' cleared for ZeroStock products.
                    Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                    If (Prodset.Fields("ZeroStock").Value = True) Then
                        Prodset.Fields("InStkVal").Value = 0
                        Prodset.Fields("InStkQty").Value = 0
                        Prodset.Fields("LocalQty").Value = 0
                        Prodset.Fields("LocalVal").Value = 0
                        Prodset.Fields("AveCost").Value = 0
                        Prodset.Fields("LastCost").Value = 0
                    End If

                    ' With ActivePartsOnly set, receiving a part marks it active again.
                    If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                    Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                    ' The batch number is read before the recall branch below can reload
                    ' recBatchNo, so this product keeps the value held at this point.
                    Prodset.Fields("BatchNo").Value = recBatchNo

                    ' Saving here writes every product change made since EditRec, including the
                    ' area total and the zeroing.
                    If UpdateRec(Prodset) = False Then
                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                    End If

                    ' Update Stock on order
                    If Recall = "E" Then
                        If Val(getO(stkO, xi, "UID")) > 0 Then
                            TOrd = TSupp
                            If Val(getO(stkO, xi, "Ord")) > 0 Then
                                TOrd = Val(getO(stkO, xi, "Ord")) - Val(getO(stkO, xi, "BOrd"))
                            End If
                            If TOrd < 0 Then TOrd = 0

                            SOIndex = xi
                            If SOReduceDAO(Val(getO(stkO, xi, "UID")), TOrd) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)

                            End If
                        End If
                    End If
                    'rem ** Update Group Sales Record

                    If GITfr = 0 And KitMfg = 0 Then
                        If DontUpdateSupplier = False Then


                            ' Monthly purchase history is keyed by part, year and month of
                            ' DueDateDT, and the row is created when it is missing.
                            Mth = Month(DueDateDT)
                            Yr = Year(DueDateDT)
                            PGrphSet.Seek("=", ln, Yr, Mth)
                            If Not (PGrphSet.NoMatch) Then
                                If EditRec(PGrphSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                            Else
                                If AddNewRec(PGrphSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                                PGrphSet.Fields("Part").Value = ln
                                PGrphSet.Fields("Year").Value = Yr
                                PGrphSet.Fields("Month").Value = Mth
                            End If

                            ' History moves by the same new-minus-earlier quantity and value, so a
                            ' recall does not double the month.
                            Qrec(PGrphSet, "PurchQty", "", TSupp - SQty)
                            Qrec(PGrphSet, "PurchVal", "", TNett - SQtyVal)


                            If UpdateRec(PGrphSet) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If

                            If CsgnYN = True Then
                                ' Area history uses the CsgnList snapshot taken at the start as
                                ' its area key.
                                CsgnGrphSet.Seek("=", ln, mStr, Yr, Mth)
                                If Not (CsgnGrphSet.NoMatch) Then
                                    If EditRec(CsgnGrphSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If
                                Else
                                    If AddNewRec(CsgnGrphSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If
                                    CsgnGrphSet.Fields("Part").Value = ln
                                    CsgnGrphSet.Fields("Area").Value = mStr
                                    CsgnGrphSet.Fields("Year").Value = Yr
                                    CsgnGrphSet.Fields("Month").Value = Mth
                                End If

                                Qrec(CsgnGrphSet, "PurchQty", "", TSupp - SQty)
                                Qrec(CsgnGrphSet, "PurchVal", "", TNett - SQtyVal)


                                If UpdateRec(CsgnGrphSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                            End If
                        End If 'not dontupdatesupplier
                    End If


                    ' The supplier cross-reference is kept only for non-transfers with a positive
                    ' supplied quantity while DontUpdateSupplier is off.
                    If GITfr = 0 And Val(getO(stkO, xi, "Supp")) > 0 And (DontUpdateSupplier = False) Then
                        If Val(getO(stkO, xi, "Supp")) > 0 Then
                            AltsetSeek = Prodset.Fields("Part").Value & ""
                            Altset.Seek("=", AltsetSeek, SupplierCode)
                            If Not (Altset.NoMatch) Then
                                If EditRec(Altset) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If

                            Else
                                If AddNewRec(Altset) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If

                                ' A new cross-reference row takes SuppProd from the line's part
                                ' and SuppCode from SupplierCode, cut to the column size.
                                Altset.Fields("SuppProd").Value = getO(stkO, xi, "Part")
                                Altset.Fields("SuppCode").Value = Mid(SupplierCode, 1, Altset.Fields("SuppCode").Size)

                            End If

                            If getO(stkO, xi, "SuppPart") > "" Then
                                Altset.Fields("SuppPart").Value = getO(stkO, xi, "SuppPart")
                            End If

                            ' SuppCost always takes the ex-tax line price without freight. SuppFOB
                            ' is set only when UpdateCurrentCost is on.
                            Altset.Fields("SuppCost").Value = Val(getO(stkO, xi, "PreTax"))
                            If UpdateCurrentCost Then
                                Altset.Fields("SuppFOB").Value = Val(getO(stkO, xi, "PreTax"))
                            End If

                            If getO(pbsO, 1, "InvNo") > "" Then Altset.Fields("SuppInv").Value = Mid(getO(pbsO, 1, "InvNo"), 1, Altset.Fields("SuppInv").Size)
                            Altset.Fields("SuppDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                            If UpdateRec(Altset) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If
                        End If
                    End If
                    ' When an invoice number is present, the supplier order row for this supplier,
                    ' order number and part is marked as received with status "GI" and the
                    ' supplied quantity and price. When no such row exists, nothing is written.
                    If Trim(getO(pbsO, 1, "InvNo")) > "" Then
                        SOInvSet.Seek("=", SupplierCode, getO(pbsO, 1, "OrderNo"), getO(stkO, xi, "Part"))
                        If Not (SOInvSet.NoMatch) Then
                            If EditRec(SOInvSet) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            Else
                                If getO(pbsO, 1, "InvNo") > "" Then SOInvSet.Fields("InvoiceNumber").Value = getO(pbsO, 1, "InvNo")
                                SOInvSet.Fields("DateSupplied").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                SOInvSet.Fields("QtySupplied").Value = Val(getO(stkO, xi, "Supp"))
                                SOInvSet.Fields("PriceSupplied").Value = Val(getO(stkO, xi, "PreTax"))
                                SOInvSet.Fields("Status").Value = "GI"
                                If UpdateRec(SOInvSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                            End If
                        End If
                    End If

                    ' rem Update Sales Summary File
                    If (Val(getO(stkO, xi, "Supp")) <> 0 Or (Val(getO(stkO, xi, "Ord")) <> 0) Or Val(getO(stkO, xi, "UID")) > 0) Then

                        ' A GI row is written when the line has a supplied or ordered quantity or
                        ' a UID. A recall with a UID edits the earlier row in place and loads its
                        ' batch number into recBatchNo, which the later lines of this call then
                        ' use too.
                        If (Recall = "R") And (Val(getO(stkO, xi, "UID")) > 0) Then
                            GIStkSet.Seek("=", Val(getO(stkO, xi, "UID")))
                            If Not (GIStkSet.NoMatch) Then
                                If EditRec(GIStkSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                                recBatchNo = Val(GIStkSet.Fields("BatchNo").Value & "")
                            Else
                                ' When the recall finds no earlier row, a fresh one is added as
                                ' for a normal receipt.
                                If AddNewRec(GIStkSet) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                            End If

                        Else
                            If AddNewRec(GIStkSet) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If
                        End If 'recall R

                        ' Str puts a leading space before a positive number, and Trim removes it,
                        ' so the ID is "GI" followed directly by the batch digits.
                        GIStkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
                        ' Text fields are cut with Mid or Left to each column's Size before
                        ' assignment.
                        If getO(pbsO, 1, "InvNo") > "" Then GIStkSet.Fields("InvNo").Value = Mid(getO(pbsO, 1, "InvNo") & "", 1, GIStkSet.Fields("InvNo").Size)
                        GIStkSet.Fields("Reference").Value = SupplierCode
                        GIStkSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        GIStkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        If getO(pbsO, 1, "OrderNo") > "" Then GIStkSet.Fields("OrderNo").Value = Mid(getO(pbsO, 1, "OrderNo"), 1, GIStkSet.Fields("OrderNo").Size)
                        GIStkSet.Fields("TrnType").Value = "GI"
                        If getO(stkO, xi, "Part") > "" Then GIStkSet.Fields("Part").Value = Trim(getO(stkO, xi, "Part"))
                        If getO(stkO, xi, "Desc") > "" Then GIStkSet.Fields("Desc").Value = Trim(Mid(getO(stkO, xi, "Desc"), 1, GIStkSet.Fields("Desc").Size))
                        GIStkSet.Fields("Ord").Value = Val(getO(stkO, xi, "Ord"))
                        GIStkSet.Fields("Supp").Value = Val(getO(stkO, xi, "Supp"))
                        GIStkSet.Fields("BkOrd").Value = Val(getO(stkO, xi, "BOrd"))
                        ' Price holds TCost, which includes freight after the purchase path, while
                        ' PreTaxPrice keeps the raw line price. The line's SalesTax is written to
                        ' both SalesTax and GST.
                        GIStkSet.Fields("Price").Value = TCost
                        GIStkSet.Fields("PreTaxPrice").Value = Val(getO(stkO, xi, "PreTax"))
                        GIStkSet.Fields("SalesTax").Value = Val(getO(stkO, xi, "SalesTax"))
                        GIStkSet.Fields("GST").Value = Val(getO(stkO, xi, "SalesTax"))
                        GIStkSet.Fields("Nett").Value = Val(getO(stkO, xi, "Nett"))

                        If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then GIStkSet.Fields("Grpcode").Value = Mid(Prodset.Fields("GrpCode").Value & "", 1, GIStkSet.Fields("Grpcode").Size)


                        ' The location defaults to the product's. For an area other than the
                        ' warehouse it is replaced by that area's location when one is set.
                        If Trim(Prodset.Fields("Location").Value & "") > "" Then GIStkSet.Fields("Location").Value = Mid(Prodset.Fields("Location").Value & "", 1, GIStkSet.Fields("Location").Size)


                        If CsgnList > "" And CsgnList <> CsgnWH Then
                            CsgnSet.Seek("=", Trim(getO(stkO, xi, "Part")), CsgnList)
                            If Not (CsgnSet.NoMatch) Then
                                If Trim(CsgnSet.Fields("Location").Value & "") > "" Then
                                    GIStkSet.Fields("Location").Value = Mid(Trim(CsgnSet.Fields("Location").Value & ""), 1, GIStkSet.Fields("Location").Size)
                                End If
                            Else
                                'new record

                            End If
                        End If
                        If getO(stkO, xi, "PackSlip") > "" Then GIStkSet.Fields("PackSlip").Value = Trim(getO(stkO, xi, "PackSlip"))

                        If getO(stkO, xi, "PKSize") > "" Then GIStkSet.Fields("PackSize").Value = Mid(getO(stkO, xi, "PkSize"), 1, GIStkSet.Fields("PackSize").Size)
                        If getO(stkO, xi, "Reference") > "" Then GIStkSet.Fields("LaybyRef").Value = Mid(getO(stkO, xi, "Reference"), 1, GIStkSet.Fields("LaybyRef").Size)

                        ' Both quantities are read after the product and area rows have been
                        ' saved. InStkQty covers all areas, and WHQty covers only the area in
                        ' mStr.
                        GIStkSet.Fields("Instkqty").Value = getInStkQtyDAO(getO(stkO, xi, "Part"), "ALL", CsgnYN)
                        GIStkSet.Fields("WHQty").Value = getInStkQtyDAO(getO(stkO, xi, "Part"), mStr, CsgnYN)

                        If getO(stkO, xi, "SuppPart") > "" Then GIStkSet.Fields("SuppPart").Value = getO(stkO, xi, "SuppPart")
                        If Not Val(getO(stkO, xi, "Freight")) = 0 Then GIStkSet.Fields("Freight").Value = Val(getO(stkO, xi, "Freight"))
                        ' Lne records the line's index within stkO.
                        GIStkSet.Fields("Lne").Value = xi
                        GIStkSet.Fields("KitUpdated").Value = True

                        If PBSUser > "" Then GIStkSet.Fields("UserID").Value = Mid(PBSUser, 1, GIStkSet.Fields("UserID").Size)
                        GIStkSet.Fields("PartsLabour").Value = "P"
                        GIStkSet.Fields("BatchNo").Value = recBatchNo


                        ' FromArea is CsgnList in area mode and CsgnWH otherwise, each written
                        ' only when non-empty.
                        If CsgnYN Then
                            If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                        Else
                            If CsgnWH > "" Then GIStkSet.Fields("FromArea").Value = CsgnWH
                        End If
                        Dim mstrNumbers As String = Trim(getO(stkO, xi, "SerialNo"))
                        Dim mStr1 As String
                        Dim xChr As String
                        Dim xc As Integer


                        ' SerialNo keeps the first serial, marked with "+" when more follow. For
                        ' example, "A1,A2,A3" gives "A1+". The full list goes to SerialNumbers,
                        ' cut to the column size.
                        If mstrNumbers > "" Then
                            xc = InStr(mstrNumbers, ",")
                            If xc > 0 Then
                                GIStkSet.Fields("SerialNo").Value = Left(Mid(mstrNumbers, 1, xc - 1) & "+", GIStkSet.Fields("SerialNo").Size)
                            Else
                                GIStkSet.Fields("SerialNo").Value = Left(mstrNumbers, GIStkSet.Fields("SerialNo").Size)
                            End If


                            GIStkSet.Fields("SerialNumbers").Value = Left(mstrNumbers, GIStkSet.Fields("SerialNumbers").Size)

                            'necessary to update individual serial numbers when they have been assigned
                            If Businfoset.Fields("GITrackSerialNumbers").Value = True Then
                                Dim i As Integer
                                Dim SerialSet As DAO.Recordset

                                ' The serial table is opened for each line and closed after its
                                ' rows are added.
                                SerialSet = Pbsdb.OpenRecordset("SerialNumbers")
                                mStr1 = ""

                                ' The list is split by hand: characters build up in mStr1 until a
                                ' comma or the last character, and then one row is added. For
                                ' example, "A1,A2" gives rows "A1" and "A2". Characters other than
                                ' commas, including spaces, are kept as given.
                                For i = 1 To Len(mstrNumbers)

                                    xChr = Mid(mstrNumbers, i, 1)
                                    If xChr = "," Or i = Len(mstrNumbers) Then
                                        If i = Len(mstrNumbers) Then mStr1 = mStr1 & xChr

                                        AddNewRec(SerialSet)
                                        SerialSet.Fields("SerialNumber").Value = mStr1
                                        SerialSet.Fields("Part").Value = Trim(getO(stkO, xi, "Part"))
                                        SerialSet.Fields("SuppCode").Value = SupplierCode
                                        SerialSet.Fields("PurchaseDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                        SerialSet.Fields("PurchaseInvoice").Value = getO(pbsO, 1, "InvNo")
                                        SerialSet.Fields("Reference").Value = getO(pbsO, 1, "OrderNo")
                                        UpdateRec(SerialSet)
                                        mStr1 = ""

                                    Else
                                        mStr1 = mStr1 & xChr
                                    End If
                                Next
                                SerialSet.Close()
                            End If
                        End If

                        ' The GI row is saved only after the serial rows, and a failure here
                        ' aborts the rest of the document.
                        If UpdateRec(GIStkSet) = False Then
                            Throw New System.Exception("Error StkUpdate " & errorMessage)
                        End If

                        'currently 10/02/2011 activetracking is stock item based
                        If Pbsinfoset.Fields("GIJCActiveTracking").Value = True Then
                            ' Job tracking runs only when the supplied quantity is positive and at
                            ' least the ordered quantity. It then sets status "R" on the stock
                            ' transaction whose ID is the code plus PackSlip for this part, in two
                            ' databases.
                            If Val(getO(stkO, xi, "Supp")) >= Val(getO(stkO, xi, "Ord")) And Val(getO(stkO, xi, "Supp")) > 0 Then 'reset the qty supplied for the job
                                Dim JCTranSet As DAO.Recordset
                                Dim JCQuery As DAO.QueryDef
                                ' A parameter query carries the ID and part, so the values are not
                                ' joined into the SQL text. Only the current record of the result
                                ' is edited.
                                JCQuery = Pbsdb.CreateQueryDef("", "PARAMETERS pID Text ( 255 ), pPart Text ( 255 ); Select * from stktrans where id = pID and Part = pPart")
                                JCQuery.Parameters("pID").Value = "JC" & Trim(getO(stkO, xi, "PackSlip"))
                                JCQuery.Parameters("pPart").Value = Trim(getO(stkO, xi, "Part"))
                                JCTranSet = JCQuery.OpenRecordset()
                                If JCTranSet.RecordCount > 0 Then
                                    If EditRec(JCTranSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If

                                    JCTranSet.Fields("Status").Value = "R"
                                    If UpdateRec(JCTranSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If
                                End If

                                ' The same lookup runs against Pbodb with the "CO" prefix, and
                                ' that row gets the same status change.
                                JCQuery = Pbodb.CreateQueryDef("", "PARAMETERS pID Text ( 255 ), pPart Text ( 255 ); Select * from stktrans where id = pID and Part = pPart")
                                JCQuery.Parameters("pID").Value = "CO" & Trim(getO(stkO, xi, "PackSlip"))
                                JCQuery.Parameters("pPart").Value = Trim(getO(stkO, xi, "Part"))
                                JCTranSet = JCQuery.OpenRecordset()
                                If JCTranSet.RecordCount > 0 Then
                                    If EditRec(JCTranSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If

                                    JCTranSet.Fields("Status").Value = "R"
                                    If UpdateRec(JCTranSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If
                                End If
                                JCTranSet.Close()
                            End If

                        End If
                    End If

                    ' With AveVehicleCosts on, parts whose code starts with "MCN-" have their
                    ' average cost recalculated after all other updates for the line.
                    If (Businfoset.Fields("AveVehicleCosts").Value = True) Then

                        If (Mid(Prodset.Fields("Part").Value & "", 1, 4) = "MCN-") Then
                            'rem ** Average Costs
                            If AveVehiclesCostDAO(Prodset.Fields("Part").Value) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If

                        End If
                    End If

                End If


            Next
            ' Reached only when no step threw for any line.
            StkUpdateDAO = True
        Catch Ex As Exception
            ' The Catch stores the message and returns False. It undoes nothing, so rows saved
            ' before the failure stay written.
            errorMessage = Ex.Message
            StkUpdateDAO = False
        End Try
    End Function


End Class
