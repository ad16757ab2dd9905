' Turns kits received on a goods-in batch into component usage and then re-costs each kit from its
' parts. For each batch row that is a known kit, every component line in the Kit table is drawn
' out of stock in Prodset, or in CsgnSet when consignment areas are on. Monthly usage goes to
' PGrphSet and CsgnGrphSet, and a "KM" movement row goes to GIStkSet. KitCost is accumulated while
' the components are walked, and it then sets the kit's LastCost, CurrCost and weighted AveCost,
' so the component loop must run before the kit record is edited. The recordsets, the stkO and
' pbsO row arrays and the date and area settings are class state that must be open and loaded
' before this runs.
Imports System.IO
Imports System.Web

Partial Public Class UpdateGoodsin

    ''' <summary>
    ''' Returns True when the loop finishes. A failed add, edit or save throws an exception, its
    ''' message ends up in PBS.errorMessage, and the result is False.
    ''' </summary>
    Private Function UpdateKitsDAO() As Boolean
        'Function to add subtransaction details to GIStk and Prod
        Try

            'DAO Version
            Dim recQty, KitQty, InStkQtyOld, InStkQtyNew, OldKitQty, NewQty As Single
            ' KitCost is the cost of one kit, built as the sum of AveCost * KitQty over its
            ' components. For example, two of a part at 3.00 plus one of a part at 4.00 gives
            ' 10.00.
            Dim KitCost As Double = 0
            Dim Amt, KitAveCost, xAveCost, OldAveCost As Double
            Dim CurrPart, LineText, CurrCsgn, Txt, updatedPart As String
            Dim BatchNo, lineM As Integer
            Dim AbsAmt As Double
            Dim rdo As DAO.Recordset
            Dim kitQuery As DAO.QueryDef

            ' The loop starts at 1, so the entry at index 0 of stkO is never treated as a batch
            ' line.
            For BatchNo = 1 To stkO.Length - 1

                updatedPart = PBS.getO(stkO, BatchNo, "Part")

                ' KitCost is cleared for each row so one kit's component cost never carries into
                ' the next kit.
                KitCost = 0
                ' Every row uses the same area, CsgnList. An empty value sends all stock changes
                ' down the non-consignment branch.
                CurrCsgn = CsgnList

                CurrPart = Trim(PBS.getO(stkO, BatchNo, "Part"))
                ' Supp holds the quantity of kits received. Val turns a blank or non-numeric value
                ' into 0, which causes the row to be skipped.
                recQty = Val(PBS.getO(stkO, BatchNo, "Supp"))

                ' After Trim, an empty code compares as less than twenty spaces, so blank parts
                ' are skipped along with zero quantities. This jump passes rdo.Close because no
                ' recordset has been opened for the row yet.
                If Trim(CurrPart) <= Space(20) Or recQty = 0 Then GoTo NextKitx


                'Does kit exist
                KitInvSet.Seek("=", CurrPart)
                ' A part counts as a kit only when it has both a KitInvSet entry and a Prodset
                ' record. Otherwise the row is left untouched.
                If KitInvSet.NoMatch Then GoTo NextKitx

                Prodset.Seek("=", CurrPart)
                If Prodset.NoMatch Then GoTo NextKitx

                'If this is ordered stock, then don't update usage
                If recQty = 0 Then GoTo NextKitx


                'We have a kit, now decompile it and open corresponding line as a recordset
                Txt = "PARAMETERS pKitCode Text; SELECT * FROM Kit Where KitCode = pKitCode"
                ' An unnamed QueryDef is built for each kit, and the code is passed as a parameter
                ' rather than joined into the SQL text.
                kitQuery = Pbsdb.CreateQueryDef("", Txt)
                kitQuery.Parameters("pKitCode").Value = CurrPart
                rdo = kitQuery.OpenRecordset()

                'transfer contents of table on file to a recordset in memory
                If rdo.RecordCount > 0 Then
                    ' DAO reports a full RecordCount only after moving to the last record.
                    ' MoveFirst then returns to the start so the loop visits every component line.
                    rdo.MoveLast()
                    rdo.MoveFirst()

                    'load stock items into GIStk tbl

                    For L As Integer = 1 To rdo.RecordCount
                        ' lineM is a multiplier held at 1, so each quantity below equals KitQty *
                        ' recQty. For example, KitQty 2 on a receipt of 5 kits draws 10 units.
                        lineM = 1
                        'Retrieve components from Kit tbl
                        LineText = Trim(rdo.Fields("KitPart").Value & "")
                        KitQty = Val(rdo.Fields("KitQty").Value & "")

                        Prodset.Seek("=", LineText)
                        ' The GoTo lands on MoveNext, so a component that is blank or has no
                        ' Prodset record is skipped and the loop still advances.
                        If Prodset.NoMatch Or LineText <= Space(20) Then GoTo NextKitLinex

                        ' Prodset stays in edit mode for this component until UpdateRec further
                        ' down. The consignment branch saves CsgnSet in between.
                        If PBS.EditRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        InStkQtyOld = Val(Prodset.Fields("InStkQty").Value & "")
                        InStkQtyNew = 0

                        ' Month-to-date and year-to-date usage both grow by the consumed quantity.
                        ' Sales counters grow only when the business setting counts usage as
                        ' sales.
                        Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + KitQty * recQty * lineM
                        Prodset.Fields("UseQtyYtd").Value = Val(Prodset.Fields("UseQtyYtd").Value & "") + KitQty * recQty * lineM
                        If Businfoset.Fields("SalesIncludeUsage").Value = True Then 'Sales include usage
                            Prodset.Fields("SalQtyMtd").Value = Val(Prodset.Fields("SalQtyMtd").Value & "") + KitQty * recQty * lineM
                            Prodset.Fields("SalQtyYtd").Value = Val(Prodset.Fields("SalQtyYtd").Value & "") + KitQty * recQty * lineM
                        End If

                        InStkQtyNew = Val(Prodset.Fields("InstkQty").Value & "")

                        ' When consignment is on and an area is chosen, the movement is booked on
                        ' the component's area record. That record is created on first use with
                        ' Part and Area filled in.
                        If CsgnYN And CurrCsgn <> "" Then
                            CsgnSet.Seek("=", LineText, CurrCsgn)
                            If CsgnSet.NoMatch Then
                                If PBS.AddNewRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                CsgnSet.Fields("Part").Value = LineText
                                CsgnSet.Fields("Area").Value = CurrCsgn
                            Else
                                If PBS.EditRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If

                            CsgnSet.Fields("UseQtyMtd").Value = Val(CsgnSet.Fields("UseQtyMtd").Value & "") + KitQty * recQty * lineM
                            CsgnSet.Fields("UseQtyYtd").Value = Val(CsgnSet.Fields("UseQtyYtd").Value & "") + KitQty * recQty * lineM
                            If Businfoset.Fields("SalesIncludeUsage").Value = True Then 'Sales include usage
                                CsgnSet.Fields("SalQtyMtd").Value = Val(CsgnSet.Fields("SalQtyMtd").Value & "") + KitQty * recQty * lineM
                                CsgnSet.Fields("SalQtyYtd").Value = Val(CsgnSet.Fields("SalQtyYtd").Value & "") + KitQty * recQty * lineM
                            End If

                            ' The area's stock drops by the consumed quantity, and its stock value
                            ' is recomputed at the area's own AveCost.
                            If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - KitQty * recQty * lineM
                            AbsAmt = Val(CsgnSet.Fields("InStkQty").Value & "")
                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                            If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    ' Blank locations are set to "TBA" before the location
                                    ' quantity is drawn down with a negative amount.
                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    ' Stock drawn from the warehouse area uses the product's
                                    ' location; any other area uses the area record's location.
                                    If CsgnFrom = CsgnWH Then 'From warehouse OK
                                        rc = updateLcnDAO(LineText, CsgnFrom, Trim(Prodset.Fields("Location").Value & ""), -KitQty * recQty * lineM)
                                    Else
                                        rc = updateLcnDAO(LineText, CsgnFrom, Trim(CsgnSet.Fields("Location").Value & ""), -KitQty * recQty * lineM)
                                    End If
                                End If
                            End If

                            If PBS.UpdateRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                            ' CsgnSet is repositioned on the component's warehouse record to read
                            ' that area's quantity.
                            CsgnSet.Seek("=", LineText, CsgnWH)
                            'Update overall stock now to enable update of average cost - added 13/10/2014
                            If Not CsgnSet.NoMatch Then
                                InStkQtyNew = Val(CsgnSet.Fields("InStkqty").Value & "")
                            Else
                                InStkQtyNew = 0
                            End If
                            updatedPart = LineText
                            ' The product total comes from getInStkQtyDAO over "ALL" areas, and
                            ' this call runs after the area record has been saved.
                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(updatedPart, "ALL", CsgnYN)

                        Else
                            ' Without consignment, the product's location quantity is drawn down
                            ' and its own InStkQty is reduced directly.
                            If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    rc = updateLcnDAO(LineText, "", Trim(Prodset.Fields("Location").Value & ""), -KitQty * recQty * lineM)
                                End If
                            End If

                            If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("InStkqty").Value & "") - KitQty * recQty * lineM
                            InStkQtyNew = Val(Prodset.Fields("InstkQty").Value & "") 'New stock qty
                        End If


                        ' Stock value is rebuilt from the updated quantity times the component's
                        ' AveCost. This method never changes a component's AveCost.
                        Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                        ' Amt is the cost of this component within one kit. It also becomes the
                        ' Cost on the KM row, and KitCost sums these amounts over all lines.
                        Amt = Val(Prodset.Fields("AveCost").Value & "") * KitQty
                        If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then KitCost += Amt
                        InStkQtyOld = Val(Prodset.Fields("InStkQty").Value & "") 'save new stk level

                        ' This save closes the Prodset edit opened above. The graph and
                        ' transaction writes below use their own recordsets.
                        If PBS.UpdateRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                        'update product group file & kit file
                        Mth = Month(DueDateDT)
                        Yr = Year(DueDateDT)
                        updatedPart = LineText

                        ' There is one usage row per part, year and month. A missing row is added
                        ' with its key fields before the quantity is added to it.
                        PGrphSet.Seek("=", updatedPart, Yr, Mth)
                        If PGrphSet.NoMatch Then
                            If PBS.AddNewRec(PGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            PGrphSet.Fields("Part").Value = updatedPart
                            PGrphSet.Fields("Year").Value = Yr
                            PGrphSet.Fields("Month").Value = Mth
                        Else
                            If PBS.EditRec(PGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                        PGrphSet.Fields("UsageQty").Value = Val(PGrphSet.Fields("UsageQty").Value & "") + KitQty * recQty * lineM
                        If PBS.UpdateRec(PGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                        If CsgnYN Then
                            ' The area usage row is keyed on CsgnList and is written whenever
                            ' CsgnYN is set, including when the area is empty and the area stock
                            ' branch above was skipped.
                            CsgnGrphSet.Seek("=", updatedPart, CsgnList, Yr, Mth)
                            If CsgnGrphSet.NoMatch Then
                                If PBS.AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                CsgnGrphSet.Fields("Part").Value = updatedPart
                                CsgnGrphSet.Fields("Area").Value = CsgnList
                                CsgnGrphSet.Fields("Year").Value = Yr
                                CsgnGrphSet.Fields("Month").Value = Mth
                            Else
                                If PBS.EditRec(CsgnGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                            CsgnGrphSet.Fields("UsageQty").Value = Val(CsgnGrphSet.Fields("UsageQty").Value & "") + KitQty * recQty * lineM
                            If PBS.UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If

                        'Load Goodsin3 trn transaction
                        If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                            If PBS.AddNewRec(GIStkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                            ' Every KM row for this batch shares the same ID and header fields, so
                            ' rows are told apart only by Part and quantity.
                            PBS.Qtrn(GIStkSet, "ID", "KM" & Trim(PBS.getO(pbsO, 1, "InvNo")))
                            PBS.Qtrn(GIStkSet, "Reference", Trim(PBS.getO(pbsO, 1, "SuppCode")))
                            PBS.Qtrn(GIStkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNumber")))
                            PBS.Qtrn(GIStkSet, "InvNo", PBS.getO(pbsO, 1, "InvNo"))

                            ' The due date is stored as text in day/short-month/year form.
                            PBS.Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                            PBS.Qtrn(GIStkSet, "TrnType", "KM")
                            PBS.Qtrn(GIStkSet, "Part", LineText)
                            ' A negative Supp records the component leaving stock. The ID is "KM"
                            ' plus the invoice number, and the header fields come from row 1 of
                            ' velvatixO.
                            PBS.Qtrn(GIStkSet, "Supp", -KitQty * recQty * lineM)
                            PBS.Qtrn(GIStkSet, "Cost", Amt)
                            ' InStkQty records the total over all areas and WHQty the quantity in
                            ' the current area. Both are read after the component record has been
                            ' saved.
                            PBS.Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(LineText, "ALL", CsgnYN))
                            PBS.Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(LineText, CurrCsgn, CsgnYN))
                            ' recBatchNo ties the row to the goods-in batch. FromArea is set only
                            ' when the info record has consignment switched on.
                            PBS.Qtrn(GIStkSet, "BatchNo", recBatchNo)

                            PBS.Qtrn(GIStkSet, "EnteredFrom", "GI")

                            If Infoset.Fields("CsgnYN").Value = True Then PBS.Qtrn(GIStkSet, "FromArea", Trim(CsgnList))


                            If PBS.UpdateRec(GIStkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                        End If
NextKitLinex:
                        rdo.MoveNext()
                    Next
                End If
                ' Prodset is sought again because the component loop moved it off the kit's
                ' record.
                lineM = 1
                Prodset.Seek("=", CurrPart)

                If Not Prodset.NoMatch Then

                    InStkQtyNew = 0
                    InStkQtyOld = Val(Prodset.Fields("InStkQty").Value & "")

                    If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                        ' The kit is edited only after all its components are processed, so
                        ' KitCost holds the full cost of one kit.
                        If PBS.EditRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                        KitAveCost = Val(Prodset.Fields("AveCost").Value & "")
                        OldKitQty = Val(Prodset.Fields("InStkQty").Value & "") 'save original stk level
                        ' NewQty is used only for averaging. The kit's stored InStkQty is not
                        ' raised here, so the stock value below uses the quantity already on the
                        ' record.
                        NewQty = OldKitQty + recQty * lineM
                        xAveCost = KitCost
                        Prodset.Fields("LastCost").Value = KitCost
                        ' CurrCost follows KitCost only in POS mode, while LastCost always does.
                        If Pbsinfoset.Fields("POS").Value = True Then Prodset.Fields("CurrCost").Value = KitCost
                        ' The kit takes KitCost outright when it has no average cost yet, one or
                        ' fewer in stock, or a resulting quantity under one. Otherwise the cost is
                        ' weighted: 10 on hand at 5.00 plus 2 received at 8.00 gives (50 + 16) /
                        ' 12 = 5.50.
                        If KitAveCost = 0 Or OldKitQty <= 1 Or NewQty < 1 Then 'New == old, credit only
                            Prodset.Fields("AveCost").Value = KitCost
                        Else
                            Prodset.Fields("AveCost").Value = (OldKitQty * KitAveCost + recQty * lineM * KitCost) / NewQty
                        End If
                        ' AveCost is written first, so the stock value reflects the new average.
                        Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        InStkQtyNew = Val(Prodset.Fields("InStkQty").Value & "")

                        If CsgnYN And CurrCsgn <> "" Then
                            ' The kit's area record is found or created in the same way as the
                            ' components' records.
                            CsgnSet.Seek("=", CurrPart, CurrCsgn)
                            If CsgnSet.NoMatch Then
                                If PBS.AddNewRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                CsgnSet.Fields("Part").Value = CurrPart
                                CsgnSet.Fields("Area").Value = CurrCsgn
                            Else
                                If PBS.EditRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If

                            Dim CsgnAveCost As Double = Val(CsgnSet.Fields("AveCost").Value & "")
                            Dim CsgnStkQty As Double = Val(CsgnSet.Fields("InStkQty").Value & "")
                            Dim CsgnNewQty As Double = CsgnStkQty + recQty * lineM
                            xAveCost = KitCost
                            If Pbsinfoset.Fields("POS").Value = True Then CsgnSet.Fields("CurrCost").Value = KitCost
                            CsgnSet.Fields("LastCost").Value = KitCost
                            ' This applies the same weighting rule using the area's own quantity
                            ' and average cost. For example, an empty area, or one holding a
                            ' single kit, simply takes KitCost.
                            If CsgnAveCost = 0 Or CsgnStkQty <= 1 Or CsgnNewQty < 1 Then 'New == old, credit only
                                CsgnSet.Fields("AveCost").Value = KitCost
                            Else
                                CsgnSet.Fields("AveCost").Value = (CsgnStkQty * CsgnAveCost + recQty * lineM * KitCost) / CsgnNewQty
                            End If

                            AbsAmt = Val(CsgnSet.Fields("InStkQty").Value & "")

                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                If CsgnFrom = CsgnWH Then 'From warehouse OK
                                    ' The kit's location quantity grows by the received quantity,
                                    ' which mirrors the component draw with the opposite sign.
                                    rc = updateLcnDAO(CurrPart, CsgnFrom, Trim(Prodset.Fields("Location").Value & ""), recQty * lineM)
                                Else
                                    rc = updateLcnDAO(CurrPart, CsgnFrom, Trim(CsgnSet.Fields("Location").Value & ""), recQty * lineM)
                                End If
                            End If

                            If PBS.UpdateRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                            CsgnSet.Seek("=", CurrPart, CsgnWH)
                            If Not CsgnSet.NoMatch Then
                                InStkQtyNew = Val(CsgnSet.Fields("InStkqty").Value & "")
                            Else
                                InStkQtyNew = 0
                            End If

                            updatedPart = CurrPart
                            ' The kit's product total is refreshed from all areas after its area
                            ' record has been saved.
                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(updatedPart, "ALL", CsgnYN)
                        Else
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                ' Without consignment, only the location quantity is moved for the
                                ' kit. Its InStkQty is kept as read.
                                rc = updateLcnDAO(CurrPart, "", Trim(Prodset.Fields("Location").Value & ""), recQty * lineM)
                            End If
                            InStkQtyNew = Val(Prodset.Fields("InstkQty").Value & "") 'New stock qty
                        End If

                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                        OldAveCost = Val(Prodset.Fields("AveCost").Value & "")
                        InStkQtyOld = Val(Prodset.Fields("InStkQty").Value & "")
                        ' This save ends the kit edit opened above, including any location and
                        ' active-flag changes.
                        If PBS.UpdateRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                    End If
                End If
                ' The kit's component recordset is closed only for rows that reached the Kit
                ' query. Earlier skips never open one.
                rdo.Close()

NextKitx:
            Next


            ' This point is reached only when every batch row has finished without an exception.
            UpdateKitsDAO = True
        Catch ex As Exception
            ' The message of whatever was thrown is kept for the caller, including the wrapped
            ' PBS.errorMessage texts.
            PBS.errorMessage = ex.Message
            UpdateKitsDAO = False
            Exit Function
        End Try
    End Function

End Class
