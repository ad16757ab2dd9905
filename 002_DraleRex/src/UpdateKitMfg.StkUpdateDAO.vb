' Posts one kit-manufacture ("KM") or job-card ("JC") transaction for a kit part made from
' component lines. The header comes from row 1 of pbsO (type, kit part, kit quantity, UID,
' customer and order details). The components come from rows 1 onward of stkO. Each component
' adjusts product, consignment-area and monthly usage figures on the shared recordsets Prodset,
' CsgnSet, PGrphSet and CsgnGrphSet, and writes a GIStkSet row. Their average costs add up to tot,
' a per-kit cost. After the loop, tot drives the kit's moving average cost and its own header
' GIStkSet row. JobNo and recBatchNo are fixed before the loop and stamped on every row; any
' failure surfaces as a False result with PBS.errorMessage set.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data.OleDb

Partial Public Class UpdateKitMfg

    Private Function StkUpdateDAO() As Boolean
        ' sign stays 1 throughout this method. It multiplies every posted quantity, so -1 would
        ' reverse each usage, stock and job-order posting in one place.
        Dim sign As Integer = 1
        Dim transactionId As String = PBS.getO(pbsO, 1, "TransactionType")  ' KM or JC
        Dim kitPart As String = Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "KitPart"))   ' the kit part
        ' kitqty is the number of kits built. Val turns non-numeric or blank text into 0, which
        ' makes every quantity posting below 0 while costs are still written.
        Dim kitqty As Single = Microsoft.VisualBasic.Val(PBS.getO(pbsO, 1, "KitQty"))
        Try
            ' JCDeleteRowsDAO runs before anything is posted. If it returns False, its
            ' PBS.errorMessage is rethrown and the method returns False without touching stock.
            If Not JCDeleteRowsDAO() Then Throw New System.Exception(PBS.errorMessage)
            Dim i As Integer
            Dim Part As String
            Dim Qty As Single
            Dim iuid As Double
            Dim comp As Double, lineValue, tot As Double, n As Single
            ' A header UID above 0 means the transaction row already exists, so its job number and
            ' batch number are reused rather than drawn again.
            iuid = Microsoft.VisualBasic.Val(PBS.getO(pbsO, 1, "UID"))
            If iuid > 0 Then
                GIStkSet.Seek("=", iuid)
                If GIStkSet.NoMatch Then
                    Throw New System.Exception("UID not found : " & iuid)
                End If
                ' The stored ID is the two-letter type followed by the job number, so Mid from
                ' position 3 drops the prefix: an ID of "JC1234" gives JobNo "1234", keeping at
                ' most 10 characters.
                JobNo = Mid(Microsoft.VisualBasic.Trim(GIStkSet.Fields("ID").Value & ""), 3, 10)
                recBatchNo = Val(GIStkSet.Fields("BatchNo").Value & "")
            Else
                ' New job cards draw both a job number from the "J" series and a batch number. Kit
                ' manufacture draws only a batch number, so JobNo keeps whatever value it already
                ' had.
                If transactionId = "JC" Then
                    JobNo = NextNumberSeriesDAO("J", -1)
                    recBatchNo = NextBatchNoDAO(-1)
                End If
                If transactionId = "KM" Then
                    recBatchNo = NextBatchNoDAO(-1)
                End If
            End If
            ' Index 0 of stkO is skipped; component lines start at 1.
            For i = 1 To stkO.Length - 1
                ' The string comparison against 20 spaces skips empty or all-blank part codes, so
                ' such lines post nothing and write no row.
                If PBS.getO(stkO, i, "Part") > Space(20) Then
                    Part = PBS.getO(stkO, i, "Part")
                    Qty = Microsoft.VisualBasic.Val(PBS.getO(stkO, i, "Qty"))
                    iuid = Microsoft.VisualBasic.Val(PBS.getO(stkO, i, "UID"))
                    ' When an existing transaction row was a job card, its job-order quantity is
                    ' backed out first, so that reposting it does not count the quantity twice.
                    ' The reversal uses the quantity stored on that row.
                    If iuid > 0 Then
                        GIStkSet.Seek("=", iuid)
                        If Not GIStkSet.NoMatch Then
                            ' Only job-card rows carry an open job-order quantity. Rows of any
                            ' other type are reposted without a reversal.
                            If GIStkSet.Fields("TrnType").Value & "" = "JC" Then
                                Prodset.Seek("=", GIStkSet.Fields("Part").Value & "")
                                If Not Prodset.NoMatch Then
                                    If PBS.EditRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                                    ' JCOrdVal is always recomputed from the new JCOrdQty times
                                    ' the product's current AveCost rather than adjusted by a
                                    ' value, so it tracks the latest cost.
                                    Prodset.Fields("JCOrdQty").Value = Microsoft.VisualBasic.Val(Prodset.Fields("JCOrdQty").Value & "") - Microsoft.VisualBasic.Val(GIStkSet.Fields("Ord").Value & "")
                                    Prodset.Fields("JCOrdVal").Value = Microsoft.VisualBasic.Val(Prodset.Fields("JCOrdQty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                                    If PBS.UpdateRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                                    ' The consignment reversal uses the area stored on the old row
                                    ' (FromArea), which may differ from the area being posted to
                                    ' now.
                                    If CsgnYN And GIStkSet.Fields("FromArea").Value & "" > "" Then
                                        CsgnSet.Seek("=", GIStkSet.Fields("Part").Value & "", GIStkSet.Fields("FromArea").Value & "")
                                        If Not CsgnSet.NoMatch Then
                                            If PBS.EditRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                                            CsgnSet.Fields("JCOrdQty").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("JCOrdQty").Value & "") - Microsoft.VisualBasic.Val(GIStkSet.Fields("Ord").Value & "")
                                            CsgnSet.Fields("JCOrdVal").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("JCOrdQty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                                            If PBS.UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The component product row must exist; if the seek fails, the line is passed
                    ' over entirely, with no usage, stock or transaction row.
                    Prodset.Seek("=", Part)
                    If Not Prodset.NoMatch And Part > Space(20) Then
                        If PBS.EditRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                        If transactionId = "KM" Then
                            ' Usage is Qty per kit times kits built: 3 per kit with kitqty 5 adds
                            ' 15 to both month-to-date and year-to-date usage.
                            Prodset.Fields("UseQtyMtd").Value = Microsoft.VisualBasic.Val(Prodset.Fields("UseQtyMtd").Value & "") + Qty * kitqty * sign
                            Prodset.Fields("UseQtyYtd").Value = Microsoft.VisualBasic.Val(Prodset.Fields("UseQtyYtd").Value & "") + Qty * kitqty * sign
                            If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                Prodset.Fields("SalQtyMtd").Value = Microsoft.VisualBasic.Val(Prodset.Fields("SalQtyMtd").Value & "") + Qty * kitqty * sign
                                Prodset.Fields("SalQtyYtd").Value = Microsoft.VisualBasic.Val(Prodset.Fields("SalQtyYtd").Value & "") + Qty * kitqty * sign
                            End If
                        End If
                        If transactionId = "JC" Then
                            Prodset.Fields("JCOrdQty").Value = Microsoft.VisualBasic.Val(Prodset.Fields("JCOrdQty").Value & "") + Qty * kitqty * sign
                            Prodset.Fields("JCOrdVal").Value = Microsoft.VisualBasic.Val(Prodset.Fields("JCOrdQty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                        End If
                        ' With consignment on and an area selected, stock moves on the area
                        ' record, and the product total is re-derived from all areas afterwards.
                        If CsgnYN And CsgnList <> "" Then

                            CsgnSet.Seek("=", Part, CsgnList)
                            If Not CsgnSet.NoMatch Then
                                If PBS.EditRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                            Else
                                ' A missing part/area pair is created on the spot with only its
                                ' key fields, so the additions below start from Val of an empty
                                ' field, which is 0.
                                If PBS.AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                                CsgnSet.Fields("Part").Value = Part
                                CsgnSet.Fields("Area").Value = CsgnList
                            End If
                            If transactionId = "KM" Then
                                CsgnSet.Fields("UseQtyMtd").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("UseQtyMtd").Value & "") + Qty * kitqty * sign
                                CsgnSet.Fields("UseQtyYtd").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("UseQtyYtd").Value & "") + Qty * kitqty * sign
                                If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                    CsgnSet.Fields("SalQtyMtd").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("SalQtyMtd").Value & "") + Qty * kitqty * sign
                                    CsgnSet.Fields("SalQtyYtd").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("SalQtyYtd").Value & "") + Qty * kitqty * sign
                                End If
                                ' Kit manufacture consumes components, so area stock drops by Qty
                                ' times kitqty. The area value is repriced at the product's
                                ' average cost, not an area cost.
                                CsgnSet.Fields("InStkQty").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("InStkQty").Value & "") - Qty * kitqty * sign
                                CsgnSet.Fields("InstkVal").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("InStkqty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    If Microsoft.VisualBasic.Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                    If Microsoft.VisualBasic.Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    ' When posting from the warehouse area, the bin location comes
                                    ' from the product record; from any other area, it comes from
                                    ' the consignment row. Either way, blanks are first replaced
                                    ' by "TBA".
                                    If CsgnFrom = CsgnWH Then
                                        rc = updateLcnDAO(Part, CsgnFrom, Microsoft.VisualBasic.Trim(Prodset.Fields("Location").Value & ""), -Qty * kitqty * sign)
                                    Else
                                        rc = updateLcnDAO(Part, CsgnFrom, Microsoft.VisualBasic.Trim(CsgnSet.Fields("Location").Value & ""), -Qty * kitqty * sign)
                                    End If
                                End If
                            End If
                            If transactionId = "JC" Then
                                CsgnSet.Fields("JCOrdQty").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("JCOrdQty").Value & "") + Qty * kitqty * sign
                                CsgnSet.Fields("JCOrdVal").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("JCOrdQty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                            End If
                            If PBS.UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                            ' Once the area row is saved, the product's on-hand quantity is
                            ' replaced by getInStkQtyDAO over "ALL" areas rather than reduced
                            ' directly.
                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)
                            Prodset.Fields("InStkVal").Value = Microsoft.VisualBasic.Val(Prodset.Fields("InStkQty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                        Else
                            ' Amend OnHand/OnOrder
                            If transactionId = "KM" And Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Microsoft.VisualBasic.Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                rc = updateLcnDAO(Part, "", Microsoft.VisualBasic.Trim(Prodset.Fields("Location").Value & ""), -Qty * kitqty * sign)
                            End If
                            ' Without consignment areas, kit manufacture reduces stock on hand
                            ' directly on the product record.
                            If transactionId = "KM" Then Prodset.Fields("Instkqty").Value = Microsoft.VisualBasic.Val(Prodset.Fields("InStkqty").Value & "") - Qty * kitqty * sign
                            ' Job cards leave on-hand quantity unchanged here; only the value is
                            ' refreshed against the current average cost.
                            Prodset.Fields("InStkVal").Value = Microsoft.VisualBasic.Val(Prodset.Fields("InStkQty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                        End If

                        ' Value is recomputed again after either branch, so it always matches the
                        ' final InStkQty and AveCost before the product is saved.
                        Prodset.Fields("InstkVal").Value = Microsoft.VisualBasic.Val(Prodset.Fields("InStkqty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                        ' lineValue is the cost of one kit's worth of this component (AveCost
                        ' times per-kit Qty, not times kitqty). For example, 4 units at 2.5 plus 3
                        ' units at 1 gives tot = 13 per kit.
                        lineValue = Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "") * Qty
                        tot = tot + lineValue

                        If PBS.UpdateRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                        ' Amend ProdGraph
                        If transactionId = "KM" Then
                            ' Monthly usage is bucketed by the month and year of DueDateDT, not
                            ' the posting time, and only for kit manufacture.
                            Mth = Month(DueDateDT)
                            Yr = Year(DueDateDT)
                            Part = Part

                            ' The graph row is keyed by part, year and month, and is created when
                            ' absent so the first usage in a month starts from 0.
                            PGrphSet.Seek("=", Part, Yr, Mth)
                            If Not PGrphSet.NoMatch Then
                                If PBS.EditRec(PGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                            Else
                                If PBS.AddNewRec(PGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                                PGrphSet.Fields("Part").Value = Part
                                PGrphSet.Fields("Year").Value = Yr
                                PGrphSet.Fields("Month").Value = Mth
                            End If
                            PGrphSet.Fields("UsageQty").Value = Microsoft.VisualBasic.Val(PGrphSet.Fields("UsageQty").Value & "") + Qty * kitqty * sign

                            If PBS.UpdateRec(PGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                            ' The area graph is keyed by CsgnList even when CsgnList is empty,
                            ' since only CsgnYN is tested here.
                            If CsgnYN Then
                                CsgnGrphSet.Seek("=", Part, CsgnList, Yr, Mth)
                                If Not CsgnGrphSet.NoMatch Then
                                    If PBS.EditRec(CsgnGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                                Else
                                    If PBS.AddNewRec(CsgnGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                                    CsgnGrphSet.Fields("Part").Value = Part
                                    CsgnGrphSet.Fields("Area").Value = CsgnList
                                    CsgnGrphSet.Fields("Year").Value = Yr
                                    CsgnGrphSet.Fields("Month").Value = Mth
                                End If
                                CsgnGrphSet.Fields("UsageQty").Value = Microsoft.VisualBasic.Val(CsgnGrphSet.Fields("UsageQty").Value & "") + Qty * kitqty * sign
                                If PBS.UpdateRec(CsgnGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                        End If

                        ' The UID is re-read from the line because iuid was reused by the reversal
                        ' step above. A UID of 0 adds a new transaction row; otherwise the
                        ' existing row is edited in place.
                        iuid = Microsoft.VisualBasic.Val(PBS.getO(stkO, i, "UID"))
                        If iuid = 0 Then
                            If PBS.AddNewRec(GIStkSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                        Else
                            GIStkSet.Seek("=", iuid)
                            If GIStkSet.NoMatch Then
                                Throw New System.Exception("UID not found : " & iuid)
                            End If
                            If PBS.EditRec(GIStkSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                        If transactionId = "KM" Then
                            ' Kit-manufacture rows are identified by batch number and job-card
                            ' rows by job number. This same ID is later published as PostingID and
                            ' _TransactionID.
                            PBS.Qtrn(GIStkSet, "ID", transactionId & Microsoft.VisualBasic.Trim(Str(recBatchNo)))
                        Else
                            PBS.Qtrn(GIStkSet, "ID", transactionId & JobNo)
                        End If
                        PBS.Qtrn(GIStkSet, "Reference", Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "CustCode")))
                        If Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then PBS.Qtrn(GIStkSet, "OrderNo", Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "OrderNo")))
                        If Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PBS.Qtrn(GIStkSet, "SalesMan", Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "SalesMan")))
                        If JobNo > "" Then PBS.Qtrn(GIStkSet, "InvNo", JobNo)
                        PBS.Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                        PBS.Qtrn(GIStkSet, "TrnType", transactionId)
                        ' Component rows get status "KC" while the kit's own row gets "K", which
                        ' is how the two kinds of rows in one posting are told apart.
                        PBS.Qtrn(GIStkSet, "Status", "KC")
                        PBS.Qtrn(GIStkSet, "Part", Part)
                        If Microsoft.VisualBasic.Trim(Prodset.Fields("Descr").Value & "") > "" Then PBS.Qtrn(GIStkSet, "Desc", Microsoft.VisualBasic.Trim(Prodset.Fields("Descr").Value & ""))
                        PBS.Qtrn(GIStkSet, "SuppPart", kitPart)
                        ' Ord and Supp hold the total component quantity for all kits. Nett is
                        ' cost times that quantity, for example 2.5 × 4 × 5 = 50.
                        PBS.Qtrn(GIStkSet, "Ord", Qty * kitqty * sign)
                        If transactionId = "KM" Then
                            PBS.Qtrn(GIStkSet, "Supp", Qty * kitqty * sign)
                            PBS.Qtrn(GIStkSet, "Nett", Val(Prodset.Fields("AveCost").Value & "") * Qty * kitqty)
                        End If
                        PBS.Qtrn(GIStkSet, "Price", Val(Prodset.Fields("AveCost").Value & ""))
                        ' Both balances are read after the product and area rows are saved.
                        ' InStkQty is the total over all areas; WHQty covers only the posting
                        ' area.
                        PBS.Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(Part, "ALL", CsgnYN))
                        PBS.Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(Part, CsgnList, CsgnYN))
                        PBS.Qtrn(GIStkSet, "BatchNo", recBatchNo)
                        PBS.Qtrn(GIStkSet, "EnteredFrom", "KM")
                        ' FromArea is written directly when an area is chosen, and again through
                        ' Qtrn when the Infoset consignment flag is on.
                        If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                        If Infoset.Fields("CsgnYN").Value = True Then PBS.Qtrn(GIStkSet, "FromArea", Microsoft.VisualBasic.Trim(CsgnList))
                        If PBS.UpdateRec(GIStkSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)

                    End If
                End If
            Next
            ' The kit is a receipt, so it is added with a positive kitqty times sign.
            sign = 1
            Prodset.Seek("=", kitPart)
            If Not Prodset.NoMatch Then
                If PBS.EditRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                ' Moving Average Cost
                ' Usage before receipt 
                '   average cost before receipt (based on t-1 usages)
                comp = Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                '   quantity on the shelf before receipt (based on t-1 usages)
                n = Microsoft.VisualBasic.Val(Prodset.Fields("InStkQty").Value & "")
                '   pick which quanitty to use for Moving Average Cost calculation
                Dim adjustedInstkQty As Single = (n + (kitqty * sign))
                ' tot is the summed per-kit component cost and becomes the unit cost of the kit;
                ' LastCost gets this unit cost.
                lineValue = tot
                If transactionId = "KM" Then
                    Prodset.Fields("LastCost").Value = tot
                    ' The cost is rebased to tot when there is no prior cost, one unit or less on
                    ' hand, or the result would leave less than one unit. This avoids averaging
                    ' against an empty or negative stock.
                    If comp = 0 Or n <= 1 Or adjustedInstkQty < 1 Then
                        Prodset.Fields("AveCost").Value = tot   ' rebased
                    Else
                        ' Weighted moving average of old stock and new kits. For example, 10 on
                        ' hand at 12 plus 5 kits at 13 gives (120 + 65) / 15 = 12.333.
                        Prodset.Fields("AveCost").Value = ((n * comp + (kitqty * sign * tot)) / (adjustedInstkQty))
                    End If
                    ' The product quantity becomes old quantity plus kits made. With consignment
                    ' on, it is later overwritten by the all-area total once the area row is
                    ' saved.
                    Prodset.Fields("InstkQty").Value = adjustedInstkQty
                    Prodset.Fields("InstkVal").Value = Microsoft.VisualBasic.Val(Prodset.Fields("InStkqty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                End If

                ' The kit's area record follows the same moving-average rules, using the area's
                ' own cost and quantity. A missing area row is created with zero figures, which
                ' forces a rebase to tot.
                If CsgnYN And CsgnList <> "" Then
                    CsgnSet.Seek("=", kitPart, CsgnList)
                    If Not CsgnSet.NoMatch Then
                        If PBS.EditRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                    Else
                        If PBS.AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                        CsgnSet.Fields("Part").Value = kitPart
                        CsgnSet.Fields("Area").Value = CsgnList
                    End If

                    ' Moving Average Cost
                    ' Usage before receipt 
                    Dim compC As Double = Microsoft.VisualBasic.Val(CsgnSet.Fields("AveCost").Value & "")
                    '   quantity on the shelf before receipt (based on t-1 usages)
                    Dim nC As Double = Microsoft.VisualBasic.Val(CsgnSet.Fields("InStkQty").Value & "")
                    '   pick which quanitty to use for Moving Average Cost calculation
                    Dim adjustedInstkQtyC As Double = (nC + (kitqty * sign))

                    lineValue = tot
                    If transactionId = "KM" Then
                        CsgnSet.Fields("LastCost").Value = tot
                        ' Same rebase test as for the product record, applied to the area's
                        ' figures.
                        If compC = 0 Or nC <= 1 Or adjustedInstkQtyC < 1 Then
                            CsgnSet.Fields("AveCost").Value = tot   ' rebased
                        Else
                            CsgnSet.Fields("AveCost").Value = ((nC * compC + (kitqty * sign * tot)) / (adjustedInstkQtyC))
                        End If
                        CsgnSet.Fields("InStkQty").Value = adjustedInstkQtyC
                        ' Area value is priced at the product's AveCost, which was already updated
                        ' above for kit manufacture, not at the area's new AveCost.
                        CsgnSet.Fields("InstkVal").Value = Microsoft.VisualBasic.Val(CsgnSet.Fields("InStkqty").Value & "") * Microsoft.VisualBasic.Val(Prodset.Fields("AveCost").Value & "")
                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                            If Microsoft.VisualBasic.Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                            If Microsoft.VisualBasic.Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                            ' The location quantity rises by the kits made. It uses the product
                            ' location for the warehouse area and the area's own location
                            ' otherwise.
                            If CsgnFrom = CsgnWH Then
                                rc = updateLcnDAO(kitPart, CsgnFrom, Microsoft.VisualBasic.Trim(Prodset.Fields("Location").Value & ""), kitqty * sign)
                            Else
                                rc = updateLcnDAO(kitPart, CsgnFrom, Microsoft.VisualBasic.Trim(CsgnSet.Fields("Location").Value & ""), kitqty * sign)
                            End If
                        End If
                    End If
                    If PBS.UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
                    ' The product quantity is read only after the area row is saved with
                    ' UpdateRec.
                    Prodset.Fields("InStkQty").Value = getInStkQtyDAO(kitPart, "ALL", CsgnYN)

                Else
                    ' Amend OnHand/OnOrder
                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                        If Microsoft.VisualBasic.Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                        ' Without consignment, only the bin location is adjusted here, because
                        ' InStkQty was already set to adjustedInstkQty above.
                        If transactionId = "KM" Then rc = updateLcnDAO(kitPart, "", Microsoft.VisualBasic.Trim(Prodset.Fields("Location").Value & ""), kitqty * sign)
                    End If
                End If

                ' The kit product is saved once, after both cost and quantity are final. If
                ' kitPart is not found, none of this runs, but the header row below is still
                ' written.
                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                If PBS.UpdateRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)

            End If
            ' The header row uses the header UID from pbsO: 0 adds a new kit row, otherwise the
            ' existing one is re-edited.
            iuid = Microsoft.VisualBasic.Val(PBS.getO(pbsO, 1, "UID"))
            If iuid = 0 Then
                If PBS.AddNewRec(GIStkSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
            Else
                GIStkSet.Seek("=", iuid)
                If GIStkSet.NoMatch Then
                    Throw New System.Exception("UID not found : " & iuid)
                End If
                If PBS.EditRec(GIStkSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)
            End If
            If transactionId = "KM" Then
                PBS.Qtrn(GIStkSet, "ID", transactionId & Microsoft.VisualBasic.Trim(Str(recBatchNo)))
            Else
                PBS.Qtrn(GIStkSet, "ID", transactionId & JobNo)
            End If
            PBS.Qtrn(GIStkSet, "Reference", Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "CustCode")))
            If Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then PBS.Qtrn(GIStkSet, "OrderNo", Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "OrderNo")))
            If Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PBS.Qtrn(GIStkSet, "SalesMan", Microsoft.VisualBasic.Trim(PBS.getO(pbsO, 1, "SalesMan")))

            If JobNo > "" Then PBS.Qtrn(GIStkSet, "InvNo", JobNo)
            PBS.Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
            PBS.Qtrn(GIStkSet, "TrnType", transactionId)
            ' Status "K" marks the kit row. It shares ID, batch number and job number with its
            ' "KC" component rows.
            PBS.Qtrn(GIStkSet, "Status", "K")
            PBS.Qtrn(GIStkSet, "Part", kitPart)
            ' Prodset still reflects the seek on kitPart, so a description is copied only when the
            ' kit product was found.
            If Not Prodset.NoMatch AndAlso Microsoft.VisualBasic.Trim(Prodset.Fields("Descr").Value & "") > "" Then PBS.Qtrn(GIStkSet, "Desc", Microsoft.VisualBasic.Trim(Prodset.Fields("Descr").Value & ""))
            PBS.Qtrn(GIStkSet, "Ord", kitqty * sign)
            If transactionId = "KM" Then
                PBS.Qtrn(GIStkSet, "Supp", kitqty * sign)
                ' Nett is the per-kit cost times kits built: tot 13 with kitqty 5 gives 65. Price
                ' is the per-kit cost.
                PBS.Qtrn(GIStkSet, "Nett", tot * kitqty * sign)
            End If
            PBS.Qtrn(GIStkSet, "Price", tot)
            PBS.Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(kitPart, "ALL", CsgnYN))
            PBS.Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(kitPart, CsgnList, CsgnYN))
            PBS.Qtrn(GIStkSet, "BatchNo", recBatchNo)
            PBS.Qtrn(GIStkSet, "EnteredFrom", "KM")
            If CsgnList > "" Then PBS.Qtrn(GIStkSet, "FromArea", Microsoft.VisualBasic.Trim(CsgnList))
            If PBS.UpdateRec(GIStkSet) = False Then Throw New System.Exception("Error UpdateKits " & PBS.errorMessage)

            ' PostingID and _TransactionID carry the same ID that was stamped on every row of this
            ' posting, so callers can find them.
            If transactionId = "KM" Then
                PostingID = transactionId & Microsoft.VisualBasic.Trim(Str(recBatchNo))
                _TransactionID = transactionId & Microsoft.VisualBasic.Trim(Str(recBatchNo))
            Else
                PostingID = transactionId & Microsoft.VisualBasic.Trim(JobNo)
                _TransactionID = transactionId & Microsoft.VisualBasic.Trim(JobNo)
            End If

            ' True is returned only after every row has been saved. This method has no rollback of
            ' its own, so rows saved before a failure are not undone here.
            StkUpdateDAO = True
        Catch ex As Exception
            ' Every failure, including "UID not found", ends here: its message replaces
            ' PBS.errorMessage and the method returns False.
            PBS.errorMessage = ex.Message
            StkUpdateDAO = False
        End Try

    End Function

End Class
