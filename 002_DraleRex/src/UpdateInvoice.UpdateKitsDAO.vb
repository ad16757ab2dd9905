' Builds kits named on invoice lines. For each kit it takes the components out of stock, books
' their usage, then adds the built quantity to the kit part with a new average cost. UpdateKitsDAO
' walks the line rows in stkO and finds each kit's component rows by seeking KitInvset, then
' stepping forward while KitCode matches. It updates the product (Prodset), per-area (CsgnSet),
' monthly usage (PGrphSet, CsgnGrphSet) and stock transaction (StkSet) recordsets, each through
' EditRec or AddNewRec, then field writes, then UpdateRec. Component costs add up into
' KitTotalCost during the component loop, so the kit is costed only after that loop. Credit
' invoices (InvType "C") reverse the signed quantities through K = -1.
Imports System.Runtime.InteropServices.Marshal
Imports System.Text.RegularExpressions
Imports System.Globalization 'for DateTimeStyles

Partial Public Class UpdateInvoice

    '----------------------------------------
    Private Function UpdateKitsDAO() As Boolean
        '----------------------------------------
        Try
            ' Cost of one kit, summed from component average costs times their per-kit quantity;
            ' it is reset to 0 for each invoice line.
            Dim KitTotalCost As Double = 0
            Dim KitQty As Single
            Dim Part As String
            Dim KitPart As String
            ' Quantity of kits to build for the current line; it may be cut down to the shortfall
            ' against stock before any component is touched.
            Dim Supp As Single  'kit qty used (allows 6 decimals)
            Dim STKLevel As Single
            Dim InStock As Single
            Dim WHStock As Single
            ' Sign multiplier: 1 for normal invoices and -1 for credit invoices, so one set of
            ' formulas both builds and unbuilds.
            Dim K As Integer
            Dim KitCost As Double
            ' Row 0 of stkO is skipped, so line rows are read from index 1; an array of length 0
            ' or 1 gives no iterations.
            For isub = 1 To stkO.Length - 1 'do all lc we could have called this recursively
                KitPart = PBS.getO(stkO, isub, "Part")
                KitTotalCost = 0
                Dim StkWarehouse As String
                ' Chooses the area whose stock moves: invoices of type "X" move stock out of
                ' CsgnFrom, all others use CsgnList.
                If InvType = "X" Then StkWarehouse = CsgnFrom Else StkWarehouse = CsgnList
                Part = Trim(PBS.getO(stkO, isub, "Part"))
                ' Val gives 0 for blank or non-numeric text, so such lines fail the Supp <> 0 test
                ' below and are not built.
                Supp = Val(PBS.getO(stkO, isub, "Supp"))

                Dim buildit As Boolean = True

                'If build only kits flagged prompt in invoice
                If Businfoset.Fields("KitBuildPrompt").Value = True Then
                    ' With prompting on, only a BuildKit value of exactly "N" stops the build; any
                    ' other value leaves buildit True.
                    If PBS.getO(stkO, isub, "BuildKit") = "N" Then buildit = False
                End If

                ' A trimmed part code compares above twenty spaces when its first character sorts
                ' after a space, so blank part codes are skipped along with zero quantities and
                ' lines marked not to build.
                If Trim(Part) > Space(20) And Supp <> 0 And buildit = True Then

                    If CsgnYN = True Then
                        ' The warehouse comparison ignores case. When kits may not be built from
                        ' consignment stock and the area is not the main warehouse CsgnWH, the
                        ' method returns True at once, so this line and every later line are left
                        ' unbuilt.
                        If Infoset.Fields("KitFromCsgn").Value = False And UCase(StkWarehouse) <> UCase(CsgnWH) Then
                            'If this is already a Kitted Part cannot build as not all in WHSE with stock ?
                            Return True
                        End If
                    End If
                    ' An exact seek places KitInvset on the first component row for this kit; the
                    ' loop below relies on rows for the same KitCode following each other in index
                    ' order.
                    KitInvset.Seek("=", Part)

                    'Dont analyse to KitCode as may start with same code eg 101 and 1012
                    If KitInvset.NoMatch = False Then
                        ' The kit must also exist as a product; if it does not, the line is passed
                        ' over with no stock change.
                        Prodset.Seek("=", Part)
                        If Prodset.NoMatch = False Then
                            ' When stock-level checking is on, only the part of the quantity not
                            ' already in stock is built.
                            If Pbsinfoset.Fields("KitCheckStockLvl").Value = True Then
                                STKLevel = Val(Prodset.Fields("instkqty").Value & "")
                                If CsgnYN = True Then
                                    'now checks only from warehouse not allocation
                                    CsgnSet.Seek("=", Part, StkWarehouse)
                                    If CsgnSet.NoMatch = False Then
                                        ' In consignment mode the level comes from the kit's row
                                        ' for the stock area; with no row, the level is 0 and the
                                        ' full quantity is built.
                                        STKLevel = Val(CsgnSet.Fields("instkqty").Value & "")
                                    Else
                                        STKLevel = 0
                                    End If
                                End If
                                ' Negative stock counts as none, so the build is never raised
                                ' above the invoiced quantity; e.g. Supp 5 with level -2 still
                                ' builds 5.
                                If STKLevel < 0 Then STKLevel = 0
                                Dim QtyAvail As Single
                                QtyAvail = 0
                                ' Shortfall: Supp 5 with level 3 gives 2 to build; with level 7,
                                ' QtyAvail stays 0, Supp becomes 0 and the build below is skipped.
                                If Supp > STKLevel Then QtyAvail = Supp - STKLevel
                                Supp = QtyAvail
                            End If
                            'If Parts is not a manual build
                            If Prodset.Fields("KitManual").Value = False And Supp <> 0 Then  'means stock not there
                                ' EOF is tested first so the field read never runs past the last
                                ' row; the loop ends at the first row whose KitCode differs from
                                ' the kit part.
                                Do While Not KitInvset.EOF AndAlso Trim(KitInvset.Fields("KitCode").Value & "") = Trim(Part)
                                    K = 1 'update instock +1
                                    If InvType = "C" Then K = -1 'update instock -1
                                    Dim pt As String = Trim(KitInvset.Fields("KitPart").Value & "")
                                    ' Quantity of this component used per kit; every stock and
                                    ' usage change below is KitQty * Supp * K, e.g. 2 per kit
                                    ' times 3 kits gives 6.
                                    KitQty = Val(KitInvset.Fields("KitQty").Value & "")
                                    ' Seeking moves Prodset off the kit's row onto the
                                    ' component's, which is why the kit is sought again after the
                                    ' loop.
                                    Prodset.Seek("=", pt)  'update stock balances
                                    If pt > Space(20) And Prodset.NoMatch = False Then
                                        Dim CompCost As Double
                                        ' EditRec must come before any field write on Prodset; the
                                        ' matching UpdateRec further down saves the component row.
                                        If EditRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        InStock = Val(Prodset.Fields("InStkQty").Value & "")
                                        WHStock = 0
                                        If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                            ' Month-to-date and year-to-date usage rise by the
                                            ' component quantity consumed; on a credit K makes
                                            ' this a decrease.
                                            Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + (KitQty * Supp * K)
                                            Prodset.Fields("UseQtyYtd").Value = Val(Prodset.Fields("UseQtyYtd").Value & "") + (KitQty * Supp * K)
                                            If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                Prodset.Fields("SalQtyMtd").Value = Val(Prodset.Fields("SalQtyMtd").Value & "") + (KitQty * Supp * K)
                                                Prodset.Fields("SalQtyYtd").Value = Val(Prodset.Fields("SalQtyYtd").Value & "") + (KitQty * Supp * K)
                                            End If
                                            ' LocalQty and LocalVal set here are replaced further
                                            ' down once the new stock figure is known.
                                            Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InstkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                            WHStock = Val(Prodset.Fields("InstkQty").Value & "")
                                            'can only Consign or de-Consign a part(kit) and not the kitted components
                                            If CsgnYN = True And StkWarehouse <> "" Then
                                                ' Looks up the component's row for the stock area;
                                                ' if none exists a new row is added and keyed by
                                                ' part and area before its quantities are updated.
                                                CsgnSet.Seek("=", pt, StkWarehouse)
                                                If CsgnSet.NoMatch = False Then
                                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                Else
                                                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    CsgnSet.Fields("Part").Value = pt
                                                    CsgnSet.Fields("Area").Value = StkWarehouse
                                                End If
                                                CsgnSet.Fields("UseQtyMtd").Value = Val(CsgnSet.Fields("UseQtyMtd").Value & "") + (KitQty * Supp * K)
                                                CsgnSet.Fields("UseQtyYtd").Value = Val(CsgnSet.Fields("UseQtyYtd").Value & "") + (KitQty * Supp * K)
                                                If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                    CsgnSet.Fields("SalQtyMtd").Value = Val(CsgnSet.Fields("SalQtyMtd").Value & "") + (KitQty * Supp * K)
                                                    CsgnSet.Fields("SalQtyYtd").Value = Val(CsgnSet.Fields("SalQtyYtd").Value & "") + (KitQty * Supp * K)
                                                End If
                                                ' Components leave the area's stock: KitQty 2, Supp
                                                ' 3, K 1 takes 6 off; on a credit the same 6 are put
                                                ' back.
                                                CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - (KitQty * Supp * K)
                                                ' CsgnQty is set only in the consignment branches of
                                                ' this method and is written to the transaction as
                                                ' WHQty.
                                                CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                                CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                    ' Blank bin locations are filled with "TBA" first,
                                                    ' so the location update below always gets a
                                                    ' non-blank bin.
                                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                    'sync bins from kit to comp
                                                    'sync up the picking bin = no group needed for kitted components
                                                    If CsgnFrom = CsgnWH Then    'loc based either picking or sales bin
                                                        ' When stock moves from the main warehouse the
                                                        ' product's own bin is used; otherwise the area
                                                        ' row's bin is used. The quantity passed is negative
                                                        ' because components leave the bin.
                                                        rc = updateLcnDAO(pt, CsgnFrom, Trim(Prodset.Fields("Location").Value & ""), -KitQty * Supp * K)
                                                    Else
                                                        rc = updateLcnDAO(pt, CsgnFrom, Trim(CsgnSet.Fields("Location").Value & ""), -KitQty * Supp * K)
                                                    End If
                                                End If
                                                ' The area row is saved before CsgnSet is sought
                                                ' again below, since that seek moves the recordset
                                                ' off this row.
                                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                'allow for components kitted to kits(do not update original warehouse qty)
                                                'does not update child on ag/sb but does for grid
                                                CsgnSet.Seek("=", pt, CsgnWH)
                                                If Not CsgnSet.NoMatch Then
                                                    WHStock = Val(CsgnSet.Fields("InStkqty").Value & "")
                                                Else
                                                    WHStock = 0
                                                End If
                                                KitPart = pt
                                                ' In consignment mode the product total is not
                                                ' adjusted directly; it is replaced by
                                                ' getInStkQtyDAO over all areas, which runs only
                                                ' after the area row has been saved.
                                                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(KitPart, "ALL", CsgnYN)
                                            Else
                                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                    ' Without consignment the single bin on the product
                                                    ' row gets the negative quantity.
                                                    rc = updateLcnDAO(pt, "", Trim(Prodset.Fields("Location").Value & ""), -KitQty * Supp * K)
                                                End If
                                                ' Without consignment the component's product stock
                                                ' is reduced directly by the quantity used.
                                                Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("InStkqty").Value & "") - KitQty * Supp * K
                                                WHStock = Val(Prodset.Fields("InstkQty").Value & "")
                                            End If
                                            ' LocalQty here takes off customer orders only, based
                                            ' on WHStock: the main warehouse quantity in
                                            ' consignment mode, the product stock otherwise.
                                            Prodset.Fields("LocalQty").Value = WHStock - Val(Prodset.Fields("CustOrdQty").Value & "")
                                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                            Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                            ' Cost of this component for one kit; e.g. average
                                            ' cost 2.50 times KitQty 4 adds 10 to KitTotalCost.
                                            CompCost = Val(Prodset.Fields("AveCost").Value & "") * KitQty
                                            If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                                KitTotalCost = KitTotalCost + CompCost
                                            End If
                                            ' Stock after the change, recorded on the component's
                                            ' transaction.
                                            InStock = Val(Prodset.Fields("InStkQty").Value & "")
                                            If UpdateRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                        ' Usage is filed under the month and year of the invoice
                                        ' due date. Mth and Yr are not declared in this method.
                                        Mth = DueDateDT.Month
                                        Yr = DueDateDT.Year


                                        KitPart = pt
                                        ' Finds or creates the usage row keyed by part, year and
                                        ' month, then adds the signed component usage to it.
                                        PGrphSet.Seek("=", KitPart, Yr, Mth)

                                        If PGrphSet.NoMatch = False Then
                                            If EditRec(PGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        Else
                                            If AddNewRec(PGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            PGrphSet.Fields("Part").Value = KitPart
                                            PGrphSet.Fields("Year").Value = Yr
                                            PGrphSet.Fields("Month").Value = Mth
                                        End If
                                        PGrphSet.Fields("UsageQty").Value = Val(PGrphSet.Fields("UsageQty").Value & "") + (KitQty * Supp * K)
                                        If UpdateRec(PGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)


                                        'Store Consign Usage ??
                                        If CsgnYN = True Then
                                            ' Consignment usage is keyed on CsgnList, so for "X"
                                            ' transfers it is booked to the receiving list rather
                                            ' than to the area the stock left.
                                            CsgnGrphSet.Seek("=", KitPart, CsgnList, Yr, Mth)
                                            If CsgnGrphSet.NoMatch = False Then
                                                If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            Else
                                                If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                CsgnGrphSet.Fields("Part").Value = KitPart
                                                CsgnGrphSet.Fields("Area").Value = CsgnList
                                                CsgnGrphSet.Fields("Year").Value = Yr
                                                CsgnGrphSet.Fields("Month").Value = Mth
                                            End If
                                            CsgnGrphSet.Fields("UsageQty").Value = Val(CsgnGrphSet.Fields("UsageQty").Value & "") + (KitQty * Supp * K)
                                            If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If  'consign


                                        ' One "KM" stock transaction is written per component
                                        ' unless kit transactions are suppressed.
                                        If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                            If AddNewRec(StkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            Qtrn(StkSet, "ID", "KM" & Trim(InvoiceNo))
                                            Qtrn(StkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                            Qtrn(StkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNumber")))
                                            Qtrn(StkSet, "InvNo", InvoiceNo)
                                            Qtrn(StkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))      'invoice due date
                                            Qtrn(StkSet, "TrnType", "KM")
                                            Qtrn(StkSet, "Part", pt)
                                            ' Components are recorded as negative movements, e.g.
                                            ' -6 for KitQty 2 and Supp 3; credits record +6.
                                            Qtrn(StkSet, "Supp", -KitQty * Supp * K)
                                            Qtrn(StkSet, "Cost", CompCost)
                                            Qtrn(StkSet, "InStkQty", InStock)
                                            Qtrn(StkSet, "WHQty", CsgnQty)
                                            Qtrn(StkSet, "BatchNo", recBatchNo)
                                            Qtrn(StkSet, "EnteredFrom", "IE")
                                            ' FromArea defaults to CsgnList; for "X" transfers it
                                            ' is overwritten with CsgnFrom, and ToArea is set to
                                            ' CsgnList.
                                            If Infoset.Fields("CsgnYN").Value = True Then
                                                Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                                If InvType = "X" Then   'kit transfer
                                                    Qtrn(StkSet, "FromArea", Trim(CsgnFrom))     '20/08/2011
                                                    Qtrn(StkSet, "ToArea", Trim(CsgnList))
                                                End If
                                            End If
                                            If UpdateRec(StkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                    End If
                                    ' MoveNext sits outside the component checks, so skipped or
                                    ' unknown components still advance the loop; without it the
                                    ' loop would never end.
                                    KitInvset.MoveNext()
                                Loop ' End Do While Trim(KitInvSet.Fields("KitCode").Value & "") = Trim(Part)

                                '23/11/2011 Update Instock for kitted part itself-----------------
                                K = 1 'update instock +1
                                If InvType = "C" Then K = -1 'update instock -1
                                ' Prodset was left on the last component, so the kit row must be
                                ' sought again.
                                Prodset.Seek("=", Part)  'update stock balances
                                If Prodset.NoMatch = False Then
                                    WHStock = 0 'warehouse stock
                                    InStock = Val(Prodset.Fields("InStkQty").Value & "")
                                    If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                        If EditRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        Dim Wavcost As Double = Val(Prodset.Fields("AveCost").Value & "")
                                        Dim Wplatestock As Single = Val(Prodset.Fields("InStkQty").Value & "")
                                        ' New stock uses the shortfall-adjusted Supp, so only the
                                        ' kits actually built count toward the average cost.
                                        Dim Wnewstock As Single = Wplatestock + Supp * K
                                        '===================================
                                        Dim LastCost As Double = KitTotalCost
                                        ' Current and last cost both take the cost of one kit
                                        ' summed from its components in the loop.
                                        Prodset.Fields("CurrCost").Value = KitTotalCost
                                        Prodset.Fields("LastCost").Value = KitTotalCost

                                        ' With no usable history (zero average cost, at most 1 in
                                        ' stock, or under 1 after the build) the average simply
                                        ' becomes the kit cost.
                                        If Wavcost = 0 Or Wplatestock <= 1 Or Wnewstock < 1 Then
                                            Prodset.Fields("AveCost").Value = KitTotalCost
                                        Else
                                            ' Weighted average: 10 in stock at 11 plus 5 built at
                                            ' 12 gives (110 + 60) / 15 = 11.33; a credit of 5
                                            ' gives (110 - 60) / 5 = 10.
                                            Prodset.Fields("AveCost").Value = ((Wplatestock * Wavcost) + Supp * K * KitTotalCost) / Wnewstock
                                        End If
                                        ' This value is figured on stock before the build and is
                                        ' figured again, after the quantity changes, before the
                                        ' row is saved.
                                        Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        WHStock = Val(Prodset.Fields("InStkQty").Value & "")

                                        'Update Location Qty for kit itself
                                        If CsgnYN = True And StkWarehouse <> "" Then
                                            ' The kit's row in the stock area is found or created,
                                            ' keyed by part and area, in the same way as for
                                            ' components.
                                            CsgnSet.Seek("=", Part, StkWarehouse)
                                            If CsgnSet.NoMatch = False Then
                                                If EditRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            Else
                                                If AddNewRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                CsgnSet.Fields("Part").Value = Part
                                                CsgnSet.Fields("Area").Value = StkWarehouse
                                            End If

                                            ' The area row keeps its own average cost, using the
                                            ' same weighted formula and fallback as the product
                                            ' row.
                                            Dim Csgnavcost As Double = Val(CsgnSet.Fields("AveCost").Value & "")
                                            Dim Csgnplatestock As Double = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            Dim Csgnnewstock As Double = Csgnplatestock + Supp * K

                                            '====from KitInvset loop                '
                                            LastCost = KitTotalCost
                                            CsgnSet.Fields("CurrCost").Value = KitTotalCost
                                            CsgnSet.Fields("LastCost").Value = KitTotalCost

                                            If Csgnavcost = 0 Or Csgnplatestock <= 1 Or Csgnnewstock < 1 Then
                                                CsgnSet.Fields("AveCost").Value = KitTotalCost
                                            Else
                                                CsgnSet.Fields("AveCost").Value = ((Csgnplatestock * Csgnavcost) + Supp * K * KitTotalCost) / Csgnnewstock
                                            End If

                                            'end from kitinvset loop=======================================

                                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Supp * K
                                            ' The built kits arrive in the area; the quantity is
                                            ' positive here, the opposite sign to the component
                                            ' draw.
                                            CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                                            CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                            CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                'sync bins from kit to comp
                                                'sync up the picking bin = no group needed for kitted components
                                                If CsgnFrom = CsgnWH Then    'loc based either picking or sales bin
                                                    ' The kit's bin receives Supp * K, choosing the
                                                    ' product or area bin by the same rule as for
                                                    ' components.
                                                    rc = updateLcnDAO(Part, CsgnFrom, Trim(Prodset.Fields("Location").Value & ""), Supp * K)
                                                Else
                                                    rc = updateLcnDAO(Part, CsgnFrom, Trim(CsgnSet.Fields("Location").Value & ""), Supp * K)
                                                End If
                                            End If
                                            ' Saved before the seek below moves CsgnSet to the
                                            ' kit's main warehouse row.
                                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            'allow for components kitted to kits(do not update original warehouse qty)
                                            CsgnSet.Seek("=", Part, CsgnWH)
                                            If CsgnSet.NoMatch = False Then
                                                WHStock = Val(CsgnSet.Fields("InStkqty").Value & "")
                                            Else
                                                WHStock = 0
                                            End If
                                            KitPart = Part
                                            ' The kit's product stock becomes the total over all
                                            ' areas from getInStkQtyDAO, not an increment.
                                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(KitPart, "ALL", CsgnYN)
                                        Else
                                            'its not a consignment
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                ' Without consignment the kit's product bin and
                                                ' stock both rise by the built quantity.
                                                rc = updateLcnDAO(Part, "", Trim(Prodset.Fields("Location").Value & ""), Supp * K)
                                            End If
                                            Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("Instkqty").Value & "") + Supp * K
                                            WHStock = Val(Prodset.Fields("InStkQty").Value & "")
                                        End If

                                        ' LocalQty for the kit takes off only customer orders,
                                        ' from the main warehouse figure or the product stock.
                                        Prodset.Fields("LocalQty").Value = WHStock - Val(Prodset.Fields("CustOrdQty").Value & "")
                                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                                        Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        ' The kit transaction records the new average cost, not
                                        ' KitTotalCost.
                                        KitCost = Val(Prodset.Fields("AveCost").Value & "")
                                        ' Stock after the build, recorded on the kit's
                                        ' transaction.
                                        InStock = Val(Prodset.Fields("InStkQty").Value & "")
                                        If UpdateRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If

                                    ' The kit's own "KM" transaction records a positive Supp * K,
                                    ' balancing the negative component entries for the same build.
                                    If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                        If AddNewRec(StkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        Qtrn(StkSet, "ID", "KM" & Trim(InvoiceNo))
                                        Qtrn(StkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                        ' The order number here is read from the "OrderNo" field
                                        ' of pbsO, while the component transactions read
                                        ' "OrderNumber".
                                        Qtrn(StkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNo")))
                                        Qtrn(StkSet, "InvNo", InvoiceNo)      'original invoice
                                        Qtrn(StkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))      'invoice due date
                                        Qtrn(StkSet, "TrnType", "KM")
                                        Qtrn(StkSet, "Part", Part)
                                        Qtrn(StkSet, "Supp", Supp * K)
                                        Qtrn(StkSet, "Cost", KitCost)
                                        Qtrn(StkSet, "InStkQty", InStock)
                                        Qtrn(StkSet, "WHQty", CsgnQty)
                                        Qtrn(StkSet, "BatchNo", recBatchNo)
                                        Qtrn(StkSet, "EnteredFrom", "IE")
                                        If Infoset.Fields("CsgnYN").Value = True Then
                                            Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                            If InvType = "X" Then   'kit transfer
                                                Qtrn(StkSet, "FromArea", Trim(CsgnFrom))     '20/08/2011
                                                Qtrn(StkSet, "ToArea", Trim(CsgnList))
                                            End If
                                        End If
                                        If UpdateRec(StkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                End If
                                '----------------------------------------------------------------
                            End If
                        End If
                    End If
                End If
            Next
            'endsub
            Return True
        Catch ex As Exception
            ' Every failed EditRec, AddNewRec or UpdateRec throws, and the message is kept in
            ' PBS.errorMessage for the caller; nothing in this method undoes records already
            ' saved.
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
