' Posts a kit-manufacture ("KM") or job-card ("JC") transaction against the DAO recordsets shared
' by the UpdateKitMfg class. The header comes from array pbsO and the lines from array stkO. For
' each line with a known kit code it reads the kit's component list from the Kit table. For each
' component it adjusts the product record and, optionally, a consignment-area record, writes usage
' history for KM, and appends one inventory transaction. It then updates the assembly product's
' quantity and cost and appends one transaction for the assembly. A previously posted JobNo is
' reversed and a batch number (and, for a new JC, a job number) is allocated before any line is
' posted; success sets PostingID and _TransactionID, and any failure becomes a False return with
' the message in PBS.errorMessage.
Imports System.Data.SqlClient

Imports System.IO

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Web.HttpContext

Partial Public Class UpdateKitMfg

    ''' <summary>
    ''' Returns True after all lines are posted and False on the first error. It relies on the
    ''' class's recordsets being open as indexed tables so that Seek works with the keys used here.
    ''' It also relies on DueDateDT, CsgnYN, CsgnList, CsgnFrom and CsgnWH being set by the caller.
    ''' </summary>
    Private Function UpdateKitsDAO() As Boolean
        Dim tCost, tQty As Single
        Dim OldBalCost, OldInStkQty, NewBal As Single
        ' Per-kit material cost of the current line: the sum over components of AveCost times
        ' KitQty. It is reset for every line and feeds the assembly's LastCost, its AveCost and
        ' the transaction Price.
        Dim TotMaterialCost As Double = 0
        Dim LineMatval, tAveCost, tLastCost As Double
        Dim ky1, ky2, ky4, ky5 As String
        ' rMul is set to 1 before every use, so each quantity below is effectively KitQty times
        ' the line Qty.
        Dim i, rMul, j As Int32
        Dim tStr As String

        Dim rst As DAO.Recordset = Nothing
        ' Row 1 of the header supplies the transaction type; only "KM" and "JC" are distinguished,
        ' and any other value skips both the KM-only and the JC-only branches.
        Dim tType As String = Trim(PBS.getO(pbsO, 1, "TransactionType"))

        Try

            'Do this for both Jc & KitCompAssembly
            JobNo = Trim(PBS.getO(pbsO, 1, "JobNo") & "")

            ' A non-blank JobNo means this job card was posted before, so its earlier postings are
            ' reversed through ReverseJCDAO before the new ones are written, and a fresh batch
            ' number is taken.
            If JobNo > "" Then
                ReverseJCDAO("JC" & JobNo) 'First Reverse Previous JC
                recBatchNo = NextBatchNoDAO(-1)
            Else
                'Auto Allocate JobNo for new JC
                If tType = "JC" Then JobNo = NextNumberSeriesDAO("J", -1) : recBatchNo = NextBatchNoDAO(-1)
                ' With no JobNo, JC gets a new job number from the "J" series plus a batch number,
                ' and KM gets only a batch number; for other types recBatchNo is not assigned
                ' here.
                If tType = "KM" Then recBatchNo = NextBatchNoDAO(-1)
            End If

            'Loop Through Lines..
            For i = 1 To stkO.Length - 1
                ' Rows start at index 1, so row 0 of stkO is never posted.
                ky1 = PBS.getO(stkO, i, "Part")

                TotMaterialCost = 0

                ' ky5 holds the consignment area for the whole run; an empty CsgnList sends every
                ' component down the non-consignment path.
                ky5 = CsgnList

                ky2 = Trim(PBS.getO(stkO, i, "Part"))
                ' Val reads only the leading numeric part of the text, so a non-numeric quantity
                ' becomes 0 and the line is skipped below.
                tQty = Val(PBS.getO(stkO, i, "Qty"))
                ' Comparing the trimmed code with twenty spaces rejects blank part codes; zero
                ' quantities are skipped, but negative quantities pass and post in the opposite
                ' direction.
                If Trim(ky2) > Space(20) And tQty <> 0 Then

                    ' Only codes present in both KitInvSet and Prodset are processed; an unknown
                    ' code is skipped without raising an error.
                    KitInvSet.Seek("=", ky2)
                    If Not KitInvSet.NoMatch Then
                        'Update Product Rcd..(as material usage...then reset it to 0 (zero)
                        Prodset.Seek("=", ky2)
                        If Not Prodset.NoMatch Then

                            If tQty <> 0 Then

                                'Get the Kit Material lists & subtract th components..
                                'Get Kit Cost & Margin...

                                tStr = "SELECT * FROM Kit Where KitCode = '" & Replace(ky2, "'", "''") & "'"
                                ' Apostrophes are doubled so a kit code containing a quote still
                                ' forms a valid SQL literal.
                                rst = Pbsdb.OpenRecordset(tStr)
                                If rst.RecordCount() > 0 Then

                                    ' DAO reports an exact RecordCount only after the recordset
                                    ' has been traversed, so MoveLast runs before the count drives
                                    ' the component loop, and MoveFirst returns to the start.
                                    rst.MoveLast(0)
                                    rst.MoveFirst()

                                    For j = 1 To rst.RecordCount

                                        rMul = 1
                                        ky4 = Trim(rst.Fields("KitPart").Value & "")
                                        ' Despite its name, tCost is the component quantity per
                                        ' kit (KitQty); for example, KitQty 2 with a line Qty of 5
                                        ' gives 2 × 5 × 1 = 10 units in every quantity update
                                        ' below.
                                        tCost = Val(rst.Fields("KitQty").Value & "")
                                        Dim lineQty As Double = Val(PBS.getO(stkO, i, "UID"))

                                        Prodset.Seek("=", ky4)
                                        ' Components missing from Prodset, or with blank codes,
                                        ' are skipped without a transaction and add nothing to
                                        ' TotMaterialCost.
                                        If Not Prodset.NoMatch And ky4 > Space(20) Then

                                            'Check Material... is in Stock
                                            If PBS.EditRec(Prodset) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If

                                            If tType = "KM" Then     'KitMaterial
                                                ' KM consumes material, so the usage counters grow;
                                                ' the same quantity is added to the sales counters
                                                ' only when the business setting SalesIncludeUsage
                                                ' is on.
                                                Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + (tCost * tQty * rMul)
                                                Prodset.Fields("UseQtyYtd").Value = Val(Prodset.Fields("UseQtyYtd").Value & "") + (tCost * tQty * rMul)
                                                If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                    Prodset.Fields("SalQtyMtd").Value = Val(Prodset.Fields("SalQtyMtd").Value & "") + (tCost * tQty * rMul)
                                                    Prodset.Fields("SalQtyYtd").Value = Val(Prodset.Fields("SalQtyYtd").Value & "") + (tCost * tQty * rMul)
                                                End If
                                            End If
                                            If tType = "JC" Then
                                                ' A job card only commits material: the JC on-order
                                                ' quantity rises and its value is recalculated from
                                                ' the new total at the current AveCost, while
                                                ' InStkQty is left unchanged.
                                                Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") + (tCost * tQty * rMul)
                                                Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Update Value is Ext Value as well..
                                            End If

                                            OldInStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                            OldBalCost = Val(Prodset.Fields("InstkQty").Value & "")

                                            If CsgnYN And ky5 <> "" Then

                                                ' The consignment row is keyed by component and
                                                ' area; when missing it is created with its key
                                                ' fields, so the updates below start from empty
                                                ' values, which Val treats as 0.
                                                CsgnSet.Seek("=", ky4, ky5)
                                                If Not CsgnSet.NoMatch Then
                                                    If PBS.EditRec(CsgnSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                Else
                                                    If PBS.AddNewRec(CsgnSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                    CsgnSet.Fields("Part").Value = ky4
                                                    CsgnSet.Fields("Area").Value = ky5
                                                End If

                                                If tType = "KM" Then 'KitMaterial
                                                    CsgnSet.Fields("UseQtyMtd").Value = Val(CsgnSet.Fields("UseQtyMtd").Value & "") + (tCost * tQty * rMul)
                                                    CsgnSet.Fields("UseQtyYtd").Value = Val(CsgnSet.Fields("UseQtyYtd").Value & "") + (tCost * tQty * rMul)
                                                    If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                        CsgnSet.Fields("SalQtyMtd").Value = Val(CsgnSet.Fields("SalQtyMtd").Value & "") + (tCost * tQty * rMul)
                                                        CsgnSet.Fields("SalQtyYtd").Value = Val(CsgnSet.Fields("SalQtyYtd").Value & "") + (tCost * tQty * rMul)
                                                    End If
                                                    CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - (tCost * tQty * rMul)
                                                    ' Stock value is the new quantity times the
                                                    ' product's AveCost, not a cost held on the
                                                    ' consignment row.
                                                    CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Update Value is Ext Value as well..

                                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                        ' Blank locations default to "TBA" so updateLcnDAO
                                                        ' always gets a location. The location comes from
                                                        ' the product when the source area is the warehouse
                                                        ' CsgnWH, and from the consignment row otherwise;
                                                        ' the negative quantity removes stock.
                                                        If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                        If CsgnFrom = CsgnWH Then
                                                            rc = updateLcnDAO(ky4, CsgnFrom, Trim(Prodset.Fields("Location").Value & ""), -tCost * tQty * rMul)
                                                        Else
                                                            rc = updateLcnDAO(ky4, CsgnFrom, Trim(CsgnSet.Fields("Location").Value & ""), -tCost * tQty * rMul)
                                                        End If
                                                    End If
                                                End If

                                                If tType = "JC" Then
                                                    CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") + (tCost * tQty * rMul)
                                                    ' For JC the consignment row's on-order quantity
                                                    ' rises the same way as the product's, valued at the
                                                    ' product's AveCost.
                                                    CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Update Value is Ext Value as well..
                                                End If

                                                ' The consignment row is saved before the product
                                                ' total is refreshed from getInStkQtyDAO.
                                                If PBS.UpdateRec(CsgnSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If

                                                ' With consignment, the product's InStkQty is not
                                                ' decremented directly; it is replaced by the total
                                                ' that getInStkQtyDAO returns for all areas.
                                                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(ky4, "ALL", CsgnYN)
                                                Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                            Else

                                                ' Without consignment only KM moves stock: the
                                                ' location quantity and the product InStkQty drop by
                                                ' the component quantity, while JC leaves both as
                                                ' they were.
                                                If tType = "KM" And Businfoset.Fields("SyncLocationQty").Value = True Then
                                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                    rc = updateLcnDAO(ky4, "", Trim(Prodset.Fields("Location").Value & ""), -tCost * tQty * rMul)
                                                End If

                                                ' Without consignment kit manufacture decrements the
                                                ' product quantity directly.
                                                If tType = "KM" Then Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("InStkqty").Value & "") - (tCost * tQty * rMul)
                                                Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                            End If

                                            ' Value is computed again after either branch, so
                                            ' InstkVal matches the final quantity at AveCost.
                                            Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Update Value is Ext Value as well..
                                            ' With ActivePartsOnly set, every part touched by a
                                            ' posting is marked active.
                                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                            'Accumulate material cost of the kit..
                                            LineMatval = Val(Prodset.Fields("AveCost").Value & "") * tCost
                                            TotMaterialCost += LineMatval

                                            If PBS.UpdateRec(Prodset) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If

                                            If tType = "KM" Then 'KitMaterial
                                                ' Usage history is bucketed by the month and year of
                                                ' DueDateDT, not by the current date.
                                                Mth = Month(DueDateDT)
                                                Yr = Year(DueDateDT)

                                                'Save New Pgrph Record..
                                                ky1 = ky4 'Save the Product Code...
                                                ' ky1 is reused as the component code for the
                                                ' history keys; one PGrphSet row per part, year and
                                                ' month accumulates UsageQty and is created on first
                                                ' use.
                                                PGrphSet.Seek("=", ky1, Yr, Mth)
                                                If Not PGrphSet.NoMatch Then
                                                    If PBS.EditRec(PGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                Else
                                                    If PBS.AddNewRec(PGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                    PGrphSet.Fields("Part").Value = ky1
                                                    PGrphSet.Fields("Year").Value = Yr
                                                    PGrphSet.Fields("Month").Value = Mth
                                                End If

                                                PGrphSet.Fields("UsageQty").Value = Val(PGrphSet.Fields("UsageQty").Value & "") + (tCost * tQty * rMul)

                                                If PBS.UpdateRec(PGrphSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If

                                                If CsgnYN Then
                                                    ' With consignment on, a parallel history row keyed
                                                    ' by part, area, year and month gets the same usage;
                                                    ' the area here is CsgnList, the same value as ky5.
                                                    CsgnGrphSet.Seek("=", ky1, CsgnList, Yr, Mth)
                                                    If Not CsgnGrphSet.NoMatch Then
                                                        If PBS.EditRec(CsgnGrphSet) = False Then
                                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                        End If
                                                    Else
                                                        If PBS.AddNewRec(CsgnGrphSet) = False Then
                                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                        End If
                                                        CsgnGrphSet.Fields("Part").Value = ky1
                                                        CsgnGrphSet.Fields("Area").Value = CsgnList
                                                        CsgnGrphSet.Fields("Year").Value = Yr
                                                        CsgnGrphSet.Fields("Month").Value = Mth
                                                    End If
                                                    CsgnGrphSet.Fields("UsageQty").Value = Val(CsgnGrphSet.Fields("UsageQty").Value & "") + (tCost * tQty * rMul)
                                                    If PBS.UpdateRec(CsgnGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                End If
                                            End If

                                            'Update Inventory TransactionsSet...
                                            'Debit COGS_General, Credit Stock
                                            If PBS.AddNewRec(GIStkSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If

                                            ' KM transactions are identified by the type plus the
                                            ' batch number, and JC transactions by the type plus
                                            ' the job number; the same form is stored in PostingID
                                            ' at the end.
                                            If tType = "KM" Then
                                                PBS.Qtrn(GIStkSet, "ID", tType & Trim(Str(recBatchNo)))
                                            Else
                                                PBS.Qtrn(GIStkSet, "ID", tType & JobNo)
                                            End If
                                            ' Header values from row 1 of pbsO are copied onto
                                            ' every transaction; the optional ones are written
                                            ' only when non-blank.
                                            PBS.Qtrn(GIStkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then PBS.Qtrn(GIStkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNo")))
                                            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PBS.Qtrn(GIStkSet, "SalesMan", Trim(PBS.getO(pbsO, 1, "SalesMan")))
                                            If JobNo > "" Then PBS.Qtrn(GIStkSet, "InvNo", JobNo)
                                            ' The date is stored as text in dd/MMM/yyyy form,
                                            ' using the current culture's month abbreviations.
                                            PBS.Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                            PBS.Qtrn(GIStkSet, "TrnType", tType)
                                            PBS.Qtrn(GIStkSet, "Part", ky4)

                                            If Trim(Prodset.Fields("Descr").Value & "") > "" Then PBS.Qtrn(GIStkSet, "Desc", Trim(Prodset.Fields("Descr").Value & ""))
                                            ' SuppPart carries the kit code, so each component row
                                            ' can be traced to its assembly.
                                            PBS.Qtrn(GIStkSet, "SuppPart", ky2) 'Kit Code
                                            ' Ord holds the component quantity for both types;
                                            ' Supp and Nett (quantity times AveCost) are filled
                                            ' only for KM, where 10 units at 3 give a Nett of 30.
                                            PBS.Qtrn(GIStkSet, "Ord", tCost * tQty * rMul)
                                            If tType = "KM" Then 'KitMaterial
                                                PBS.Qtrn(GIStkSet, "Supp", tCost * tQty * rMul)
                                                PBS.Qtrn(GIStkSet, "Nett", Val(Prodset.Fields("AveCost").Value & "") * tCost * tQty * rMul)
                                            End If

                                            PBS.Qtrn(GIStkSet, "Price", Val(Prodset.Fields("AveCost").Value & "")) 'Average Value of the product

                                            ' InStkQty records the all-area total after this
                                            ' posting, and WHQty the quantity in area ky5.
                                            PBS.Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(ky4, "ALL", CsgnYN))
                                            PBS.Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(ky4, ky5, CsgnYN))
                                            PBS.Qtrn(GIStkSet, "BatchNo", recBatchNo)
                                            ' Component rows get status "BC" and the assembly row
                                            ' gets "B"; EnteredFrom is "KM" for both KM and JC.
                                            PBS.Qtrn(GIStkSet, "Status", "BC")
                                            PBS.Qtrn(GIStkSet, "EnteredFrom", "KM")
                                            If CsgnList > "" Then
                                                PBS.Qtrn(GIStkSet, "FromArea", Trim(CsgnList)) 'Component from Area
                                            End If

                                            If PBS.UpdateRec(GIStkSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If

                                        End If
                                        ' MoveNext sits outside the component check, so skipped
                                        ' components still advance the cursor and the loop runs
                                        ' exactly RecordCount times.
                                        rst.MoveNext()
                                    Next
                                End If

                                ' Prodset was moved to component rows above, so it is sought again
                                ' on the kit code before the assembly is updated.
                                rMul = 1
                                'And Update Assembly Now as well..
                                Prodset.Seek("=", ky2)
                                If Not Prodset.NoMatch Then
                                    If PBS.EditRec(Prodset) = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If

                                    tAveCost = Val(Prodset.Fields("AveCost").Value & "")

                                    OldInStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                    ' NewBal adds the quantity made to the assembly's stock; for
                                    ' JC it is computed, but the stock is not written.
                                    NewBal = OldInStkQty + (tQty * rMul)

                                    tLastCost = TotMaterialCost
                                    If tType = "KM" Then 'KitMaterial ..is complete
                                        Prodset.Fields("LastCost").Value = TotMaterialCost
                                        ' AveCost is replaced outright by TotMaterialCost when
                                        ' there is no prior cost, at most one unit on hand, or a
                                        ' resulting balance below one. Otherwise it is weighted:
                                        ' 10 on hand at 11 plus 5 kits at 12 gives (110 + 60) / 15
                                        ' ≈ 11.33.
                                        If tAveCost = 0 Or OldInStkQty <= 1 Or NewBal < 1 Then
                                            Prodset.Fields("AveCost").Value = TotMaterialCost
                                        Else
                                            Prodset.Fields("AveCost").Value = ((OldInStkQty * tAveCost) + (tQty * rMul * TotMaterialCost)) / NewBal
                                        End If
                                        Prodset.Fields("InstkQty").Value = NewBal
                                        Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Update Value is Ext Value as well..
                                    End If

                                    'Update Component in CsgnSet File as well... InStkQty only...
                                    'Dont update JC new month Qty...
                                    If CsgnYN And ky5 <> "" Then
                                        ' The assembly's consignment row in area ky5 is found or
                                        ' created for both KM and JC; for JC it is saved without
                                        ' further changes.
                                        CsgnSet.Seek("=", ky2, ky5)
                                        If Not CsgnSet.NoMatch Then
                                            If PBS.EditRec(CsgnSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                        Else
                                            If PBS.AddNewRec(CsgnSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            CsgnSet.Fields("Part").Value = ky2
                                            CsgnSet.Fields("Area").Value = ky5
                                        End If

                                        If tType = "KM" Then 'KitMaterial
                                            Dim CsgnOldCost As Double = Val(CsgnSet.Fields("AveCost").Value & "")
                                            Dim CsgnOldQty As Double = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            Dim CsgnNewBal As Double = CsgnOldQty + (tQty * rMul)

                                            tLastCost = TotMaterialCost
                                            CsgnSet.Fields("LastCost").Value = TotMaterialCost
                                            ' The consignment row keeps its own weighted average,
                                            ' computed from its own quantity and cost with the
                                            ' same replacement rule as the product.
                                            If CsgnOldCost = 0 Or CsgnOldQty <= 1 Or CsgnNewBal < 1 Then
                                                CsgnSet.Fields("AveCost").Value = TotMaterialCost
                                            Else
                                                CsgnSet.Fields("AveCost").Value = ((CsgnOldQty * CsgnOldCost) + (tQty * rMul * TotMaterialCost)) / CsgnNewBal
                                            End If
                                            CsgnSet.Fields("InStkQty").Value = CsgnNewBal
                                            ' Its value, however, uses the product's AveCost that
                                            ' was just set above.
                                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Update Value is Ext Value as well..

                                            'Sync Location Info
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"

                                                ' The positive quantity adds the finished kits to
                                                ' the location, chosen the same way as for
                                                ' components.
                                                If CsgnFrom = CsgnWH Then
                                                    rc = updateLcnDAO(ky2, CsgnFrom, Trim(Prodset.Fields("Location").Value & ""), tQty * rMul)
                                                Else
                                                    rc = updateLcnDAO(ky2, CsgnFrom, Trim(CsgnSet.Fields("Location").Value & ""), tQty * rMul)
                                                End If
                                            End If
                                        End If

                                        If PBS.UpdateRec(CsgnSet) = False Then
                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If

                                        ' As with components, the product's InStkQty is replaced
                                        ' by the all-area total after the consignment row is
                                        ' saved.
                                        Prodset.Fields("InStkQty").Value = getInStkQtyDAO(ky2, "ALL", CsgnYN)
                                    Else
                                        ' Without consignment only the location sync remains here;
                                        ' for KM the product quantity was already set to NewBal
                                        ' above.
                                        If tType = "KM" Then 'KitMaterial
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                rc = updateLcnDAO(ky2, "", Trim(Prodset.Fields("Location").Value & ""), tQty * rMul)
                                            End If
                                        End If
                                    End If

                                    If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                    If PBS.UpdateRec(Prodset) = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                End If

                                ' The assembly must exist from here on, so a missing product now
                                ' raises instead of being skipped, and Prodset is left on the
                                ' assembly for the description below.
                                Prodset.Seek("=", ky2)
                                If Prodset.NoMatch Then
                                    Throw New Exception("Product:" & ky2 & " not found...")
                                End If

                                'Write Transaction Records..
                                'Credit KitAssembly + Cost
                                If PBS.AddNewRec(GIStkSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If

                                If tType = "KM" Then
                                    PBS.Qtrn(GIStkSet, "ID", tType & Trim(Str(recBatchNo)))
                                Else
                                    PBS.Qtrn(GIStkSet, "ID", tType & JobNo)
                                End If
                                PBS.Qtrn(GIStkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then PBS.Qtrn(GIStkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNo")))
                                If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PBS.Qtrn(GIStkSet, "SalesMan", Trim(PBS.getO(pbsO, 1, "SalesMan")))
                                If JobNo > "" Then PBS.Qtrn(GIStkSet, "InvNo", JobNo)
                                PBS.Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                PBS.Qtrn(GIStkSet, "TrnType", tType)
                                PBS.Qtrn(GIStkSet, "Status", "B")
                                PBS.Qtrn(GIStkSet, "Part", ky2)

                                If Trim(Prodset.Fields("Descr").Value & "") > "" Then PBS.Qtrn(GIStkSet, "Desc", Trim(Prodset.Fields("Descr").Value & ""))
                                ' Ord is the number of kits. For KM, Nett is the per-kit material
                                ' cost times the kits (for example 12 × 5 = 60), and Price is the
                                ' per-kit cost.
                                PBS.Qtrn(GIStkSet, "Ord", tQty * rMul)
                                If tType = "KM" Then 'KitMaterial
                                    PBS.Qtrn(GIStkSet, "Supp", tQty * rMul)
                                    PBS.Qtrn(GIStkSet, "Nett", TotMaterialCost * tQty * rMul)
                                End If

                                PBS.Qtrn(GIStkSet, "Price", TotMaterialCost) 'Material cost of the kit

                                PBS.Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(ky2, "ALL", CsgnYN))
                                ' WHQty uses CsgnList, the same area as ky5 used for the
                                ' components.
                                PBS.Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(ky2, CsgnList, CsgnYN))
                                PBS.Qtrn(GIStkSet, "BatchNo", recBatchNo)
                                PBS.Qtrn(GIStkSet, "EnteredFrom", "KM")
                                If CsgnList > "" Then
                                    PBS.Qtrn(GIStkSet, "FromArea", Trim(CsgnList)) 'Component from Area
                                End If

                                If PBS.UpdateRec(GIStkSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If

                                ' The kit recordset is closed for each line, since the next line
                                ' opens a new one.
                                rst.Close()
                                rst = Nothing
                            End If
                        End If
                    End If
                End If

            Next

            'Types are KM/JC,AS.
            If tType = "KM" Then
                ' PostingID and _TransactionID get the same ID that was written on the
                ' transactions: the batch number for KM, the job number otherwise.
                PostingID = tType & Trim(Str(recBatchNo))
                _TransactionID = tType & Trim(Str(recBatchNo))
            Else
                PostingID = tType & Trim(JobNo)
                _TransactionID = tType & Trim(JobNo)
            End If

            Return True

        Catch ex As Exception
            ' Any failure, whether from a DAO helper or a thrown message, ends the whole posting;
            ' the message is kept in PBS.errorMessage for the caller, and the open kit recordset
            ' is closed.
            PBS.errorMessage = ex.Message
            If rst IsNot Nothing Then rst.Close()
            Return False
        End Try

    End Function


End Class
