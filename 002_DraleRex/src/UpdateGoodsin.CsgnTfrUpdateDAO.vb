' Records goods received in two ways: as stock transaction rows copied from the TrnList lines, and
' as a consignment transfer received into a location. TrnUpdateSQL builds one INSERT…SELECT (plus
' an UPDATE on recall) from header values in row 1 of pbsO and runs it through writeD.
' CsgnTfrUpdateDAO walks the received lines in stkO from index 1. For each line it moves quantity
' out of the TRNST area into the CsgnList area and recalculates average cost with a share of
' freight. It then refreshes the product row, marks the matching CG transfer records in the
' trn999DB database, and adds a CT row. Both functions share sqlUpdate, recBatchNo and
' errorMessage, and report failure by returning False with the reason in errorMessage.
Partial Public Class UpdateGoodsin
    ''' <summary>
    ''' Copies every TrnList row whose id equals trnID into Stktrans in one statement. The per-line
    ''' columns come from TrnList and the header columns are literals repeated for every row.
    ''' Returns True only if each writeD call succeeds.
    ''' </summary>
    Private Function TrnUpdateSQL() As Boolean
        Try
            ' The column list is positional and must match the SELECT list below one for one (38
            ' columns each); for example TrnList.PkSize lands in PackSize.
            sqlFields = "ID,TrnType,Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit,PackSize"
            sqlFields &= ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax,GST"
            sqlFields &= ",Reference,OrderNo,InvNo,PackSlip,DueDate,SalesMan,DeptCode,UserID,TaxStatus"
            sqlFields &= ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"
            sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"
            ' Str puts a leading space before a positive number and Trim removes it, so batch 1234
            ' gives the ID 'GI1234'.
            sqlUpdate = sqlUpdate & " Select 'GI" & Trim(Str(recBatchNo)) & "'"
            sqlUpdate &= ",'GI'"
            sqlUpdate &= ",TrnList.Lne"
            sqlUpdate &= ",TrnList.Part"
            sqlUpdate &= ",TrnList.[Desc]"
            sqlUpdate &= ",TrnList.Ord"
            sqlUpdate &= ",TrnList.Supp"
            sqlUpdate &= ",TrnList.BkOrd"
            sqlUpdate &= ",TrnList.TaxCode"
            sqlUpdate &= ",TrnList.RefPrice"
            sqlUpdate &= ",TrnList.Disc"
            sqlUpdate &= ",TrnList.Price"
            sqlUpdate &= ",TrnList.Nett"
            sqlUpdate &= ",TrnList.Cost"
            sqlUpdate &= ",TrnList.Profit"
            sqlUpdate &= ",TrnList.PkSize"
            sqlUpdate &= ",TrnList.SerialNo"
            sqlUpdate &= ",TrnList.RefNote"
            sqlUpdate &= ",TrnList.PartsLabour"
            sqlUpdate &= ",TrnList.PreTaxPrice"
            sqlUpdate &= ",TrnList.TaxPrice"
            sqlUpdate &= ",TrnList.Freight"
            sqlUpdate &= ",TrnList.SalesTax"
            sqlUpdate &= ",TrnList.SalesTax"
            ' Header values are embedded as quoted literals with single quotes doubled, so a
            ' supplier code containing an apostrophe still forms one SQL string.
            sqlUpdate &= ",'" & Replace(Trim(SupplierCode), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "InvNo")), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "PackSlip")), "'", "''") & "'"
            sqlUpdate &= ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "SalesMan")), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "DeptCode")), "'", "''") & "'"
            sqlUpdate &= ",'" & Replace(Trim(getO(pbsO, 1, "UserID")), "'", "''") & "'"
            ' Only the first character of TaxNumber is stored in TaxStatus.
            sqlUpdate &= ",'" & Replace(Left(getO(pbsO, 1, "TaxNumber"), 1), "'", "''") & "'"
            ' Hour(Now) gives the current hour, 0 to 23, written unquoted as a number.
            sqlUpdate &= "," & Hour(Now)
            sqlUpdate &= "," & recBatchNo
            sqlUpdate &= ",'" & "GI" & "'"
            sqlUpdate &= ",'" & Replace(CsgnFrom, "'", "''") & "'"
            sqlUpdate &= ",'" & "" & "'" ' ToArea = blank
            ' On recall ("R") only lines not yet linked to a Stktrans row (StktransUID = 0) are
            ' inserted, and linked lines are refreshed by the UPDATE below. Otherwise every line
            ' for trnID is inserted.
            If Recall = "R" Then
                sqlUpdate &= " from TrnList where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID = 0"
            Else
                sqlUpdate &= " from TrnList where TrnList.id ='" & Replace(trnID, "'", "''") & "'"
            End If
            ' writeD returns False and leaves its reason in errorMessage; throwing sends control
            ' to the Catch, which keeps that text and returns False.
            If writeD(sqlUpdate) = False Then Throw New System.Exception("Stktrans Insert:" & errorMessage)
            If Recall = "R" Then
                ' Rewrites the item columns of Stktrans rows already linked through StktransUID
                ' with the edited TrnList values; ID, batch, hour and the header columns keep
                ' their stored values.
                sqlUpdate = "Update Stktrans set "
                sqlUpdate &= " Stktrans.Lne=TrnList.Lne"
                sqlUpdate &= ",Stktrans.PartsLabour=TrnList.PartsLabour"
                sqlUpdate &= ",Stktrans.Part=TrnList.Part"
                sqlUpdate &= ",Stktrans.[Desc]=TrnList.[Desc]"
                sqlUpdate &= ",Stktrans.Ord=TrnList.Ord"
                sqlUpdate &= ",Stktrans.Supp=TrnList.Supp"
                sqlUpdate &= ",Stktrans.BkOrd=TrnList.BkOrd"
                sqlUpdate &= ",Stktrans.TaxCode=TrnList.TaxCode"
                sqlUpdate &= ",Stktrans.RefPrice=TrnList.RefPrice"
                sqlUpdate &= ",Stktrans.Disc=TrnList.Disc"
                sqlUpdate &= ",Stktrans.Price=TrnList.Price"
                sqlUpdate &= ",Stktrans.PreTaxPrice=TrnList.PreTaxPrice"
                sqlUpdate &= ",Stktrans.Nett=TrnList.Nett"
                sqlUpdate &= ",Stktrans.Cost=TrnList.Cost"
                sqlUpdate &= ",Stktrans.Profit=TrnList.Profit"
                sqlUpdate &= ",Stktrans.SerialNo=TrnList.SerialNo"
                sqlUpdate &= ",Stktrans.RefNote=TrnList.RefNote"
                sqlUpdate &= " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
                sqlUpdate &= " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID > 0"
                If writeD(sqlUpdate) = False Then Throw New System.Exception("Order Stktrans Update:" & errorMessage)
            End If
            TrnUpdateSQL = True

        Catch e As Exception
            errorMessage = e.Message
            TrnUpdateSQL = False
        End Try
    End Function
    ''' <summary>
    ''' Receives a consignment transfer line by line. A line is processed only when its part code is
    ''' not blank and the part is found in Prodset. Any failure stops at the current line, returns
    ''' False with the message in errorMessage, and closes the open recordsets.
    ''' </summary>
    Private Function CsgnTfrUpdateDAO() As Boolean
        Dim pbs999set As DAO.Recordset = Nothing, Pbssql As String
        Dim trnset As DAO.Recordset = Nothing, pbstset As DAO.Recordset = Nothing
        Try
            Dim sp As String, tfrQty As Double, AveCostEx As Double, OldCost As Double, lineNo As Integer
            Dim previousInstkVal As Double, locnQty As Single
            Dim tfrLocnPosted As Boolean
            Dim openQty As Single, prevQty As Double, newQty As Single, totalQty As Double, supplyQty As Single, newtotalQty As Single, locnInstkQty As Double, prevLocnQty As Single
            ' Activated999 decides which database receives the new CT rows; the transfer records
            ' are always read through Pbsdb with an "in trn999DB" clause.
            If Activated999 = False Then
                pbstset = Pbsdb.OpenRecordset("StkTrans")
            Else
                pbstset = Pbodb.OpenRecordset("StkTrans")
            End If
            ' The transfer header is identified by "CG" plus the invoice number and by CustCode
            ' equal to the receiving location. Only the first match is marked with TOArea.
            pbs999set = Pbsdb.OpenRecordset("Select * from Pbstrans in " & trn999DB & " where ID='" & "CG" & Replace(Trim(getO(pbsO, 1, "InvNo")), "'", "''") & "' and CustCode = '" & Replace(Trim(CsgnList), "'", "''") & "'")
            If pbs999set.RecordCount > 0 Then
                pbs999set.MoveFirst()
                If EditRec(pbs999set) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                pbs999set.Fields("TOArea").Value = CsgnList
                If UpdateRec(pbs999set) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)

            Else
                ' missing From Consign Transfer
                ' Entry Not made
            End If
            ' Closed here on the normal path; if the Catch closes it again, CloseRecordsetQuietly
            ' absorbs the error.
            pbs999set.Close()
            tfrQty = 0
            lineNo = 1 ' line number
            ' Seek uses the current index, so Part must be selected before the loop seeks part
            ' codes.
            Prodset.Index = "Part"
            For i As Integer = 1 To stkO.Length - 1
                tfrLocnPosted = False

                ' A string comparison against 20 spaces, so empty or all-blank part codes are
                ' skipped.
                If getO(stkO, i, "Part") > Space(20) Then
                    sp = Trim(getO(stkO, i, "Part"))

                    Prodset.Seek("=", sp)

                    ' Parts not in the product file are skipped entirely: no quantity moves and no
                    ' CT row is written.
                    If Prodset.NoMatch = False Then
                        supplyQty = Val(getO(stkO, i, "Supp"))
                        AveCostEx = Val(getO(stkO, i, "PreTax"))

                        ' pro-rate and add-in freight
                        ' recalculate receiving location total cost
                        If Businfoset.Fields("BranchTransferFreight").Value = True And Val(getO(pbsO, 1, "Freight")) > 0 And Val(getO(pbsO, 1, "SubTotal")) > 0 And Val(getO(stkO, i, "Supp")) > 0 Then
                            ' Per-unit freight share is freight × line nett ÷ order subtotal ÷
                            ' quantity supplied. For example, 50 × 200 ÷ 1000 ÷ 10 = 1.00 per
                            ' unit. The guard above keeps both divisors above zero.
                            OldCost = Val(getO(pbsO, 1, "Freight")) * Val(getO(stkO, i, "Nett")) / Val(getO(pbsO, 1, "SubTotal")) / Val(getO(stkO, i, "Supp"))
                        Else
                            OldCost = 0
                        End If
                        ' CsgnSet is sought on part and area together. The TRNST row is reduced by
                        ' the supplied quantity and revalued at its unchanged AveCost. A newly
                        ' added TRNST row starts from zero, so it ends at minus the quantity
                        ' supplied.
                        CsgnSet.Seek("=", sp, "TRNST")
                        If CsgnSet.NoMatch = False Then
                            If EditRec(CsgnSet) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                        Else
                            If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                            CsgnSet.Fields("Part").Value = sp
                            CsgnSet.Fields("Area").Value = "TRNST"
                        End If
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(getO(stkO, i, "Supp"))
                        openQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                        newQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                        If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)

                        Dim cLocn As String = CsgnList
                        CsgnSet.Seek("=", sp, cLocn)
                        If CsgnSet.NoMatch = False Then
                            If EditRec(CsgnSet) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                        Else
                            If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                            CsgnSet.Fields("Part").Value = sp
                            CsgnSet.Fields("Area").Value = cLocn
                        End If
                        ' Captured before the quantity is added. previousInstkVal holds the prior
                        ' per-unit AveCost, not a stock value.
                        prevQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                        previousInstkVal = Val(CsgnSet.Fields("AveCost").Value & "")
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Val(getO(stkO, i, "Supp"))
                        newtotalQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                        ' Costs change only for a positive supplied quantity; otherwise the
                        ' quantity still moves and LastCost and AveCost stay as they were.
                        If supplyQty > 0 Then
                            CsgnSet.Fields("LastCost").Value = AveCostEx + OldCost
                            totalQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                            ' Weighted average of old stock and the landed cost (pre-tax plus
                            ' freight share). For example, 20 at 5.00 plus 10 at 7.00 gives (100 +
                            ' 70) ÷ 30 ≈ 5.67. A zero old cost, or a quantity below 1, takes the
                            ' landed cost outright.
                            If previousInstkVal = 0 Or prevQty < 1 Or totalQty < 1 Then
                                CsgnSet.Fields("AveCost").Value = AveCostEx + OldCost
                            Else

                                CsgnSet.Fields("AveCost").Value = (prevQty * previousInstkVal + (supplyQty * (AveCostEx + OldCost))) / totalQty

                            End If
                        End If
                        ' Stock value is recalculated after AveCost so it reflects the new
                        ' average.
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                        ' With SyncLocationQty on, blank bin locations on the area row and the
                        ' product default to "TBA" before updateLcnDAO records the quantity. The
                        ' CsgnWH area uses the product's bin and other areas use their own. Its
                        ' result is kept in rc but not tested here.
                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                CsgnSet.Fields("Location").Value = "TBA"
                            End If
                            If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                If EditRec(Prodset) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                                Prodset.Fields("Location").Value = "TBA"
                                If UpdateRec(Prodset) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                            End If
                            If cLocn = CsgnWH Then ' - so whole stock is received into WH
                                ' lineNo is set to 1 before the loop and not changed inside it, so
                                ' the quantity passed equals the supplied quantity.
                                rc = updateLcnDAO(sp, cLocn, Trim(Prodset.Fields("Location").Value & ""), Val(getO(stkO, i, "Supp")) * lineNo)
                            Else
                                rc = updateLcnDAO(sp, cLocn, Trim(CsgnSet.Fields("Location").Value & ""), Val(getO(stkO, i, "Supp")) * lineNo)
                            End If
                        End If
                        ' Saved after the Location default so both the quantity changes and the
                        ' bin go into one edit.
                        If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)



                        ' The product total is refreshed only after both area rows are saved.
                        If EditRec(Prodset) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                        Prodset.Fields("InStkQty").Value = getInStkQtyDAO(sp, "ALL", CsgnYN)
                        ' Total after receipt minus supplied quantity is taken as the quantity
                        ' held before this receipt.
                        locnQty = (Val(Prodset.Fields("InStkQty").Value & "") - supplyQty)
                        ' The product AveCost is recalculated only when a freight share applies.
                        ' For example, with a total of 30, 10 received and a prior cost of 5.00 at
                        ' 7.00 landed, the result is (20 × 5 + 10 × 7) ÷ 30 ≈ 5.67.
                        If OldCost > 0 Then
                            prevLocnQty = Val(Prodset.Fields("InStkQty").Value & "")
                            locnInstkQty = Val(Prodset.Fields("AveCost").Value & "")
                            If locnInstkQty = 0 Or locnQty < 1 Or prevLocnQty < 1 Then
                                Prodset.Fields("AveCost").Value = AveCostEx + OldCost
                            Else

                                Prodset.Fields("AveCost").Value = (locnQty * locnInstkQty + (supplyQty * (AveCostEx + OldCost))) / prevLocnQty

                            End If
                        End If
                        If UpdateRec(Prodset) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)

                        ' Update entry in 999 StkTrans where it exists
                        Pbssql = "Select * from Stktrans in " & trn999DB & " where ID='" & "CG" & Replace(Trim(getO(pbsO, 1, "InvNo")), "'", "''") & "' and Reference = '" & Replace(Trim(CsgnList), "'", "''") & "' and Part ='" & Replace(Prodset.Fields("Part").Value & "", "'", "''") & "'"
                        trnset = Pbsdb.OpenRecordset(Pbssql)
                        If trnset.RecordCount > 0 Then
                            trnset.MoveFirst()
                            If EditRec(trnset) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                            trnset.Fields("TOArea").Value = CsgnList
                            trnset.Fields("EnteredFrom").Value = "GI"
                            trnset.Fields("Status").Value = "F" ' as GI is headed up as Complete at 999
                            trnset.Fields("LastModified").Value = PBSDateDT
                            If UpdateRec(trnset) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                        End If
                        ' trnset is opened and closed once per line, so the Catch only needs to
                        ' close the one from the failing line.
                        trnset.Close()
                        ' One CT row is added per processed line, all sharing the ID "CT" plus the
                        ' batch number. _TransactionID therefore holds that ID after any line is
                        ' written.
                        If AddNewRec(pbstset) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                        pbstset.Fields("ID").Value = "CT" & Trim(Str(recBatchNo))
                        _TransactionID = pbstset.Fields("ID").Value
                        pbstset.Fields("FromArea").Value = CsgnFrom ' this is consignment location being received
                        pbstset.Fields("TOArea").Value = CsgnList
                        ' Text copied from the header or product is cut with Left to the column's
                        ' Size, so long values are truncated rather than rejected.
                        If Trim(getO(pbsO, 1, "InvNo")) > "" Then pbstset.Fields("InvNo").Value = Left(Trim(getO(pbsO, 1, "InvNo")) & "", pbstset.Fields("InvNo").Size)
                        pbstset.Fields("Reference").Value = CsgnList

                        pbstset.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                        If Trim(getO(pbsO, 1, "OrderNo")) > "" Then pbstset.Fields("OrderNo").Value = Left(Trim(getO(pbsO, 1, "OrderNo")), pbstset.Fields("OrderNo").Size)
                        pbstset.Fields("TrnType").Value = "CT"
                        pbstset.Fields("Part").Value = Prodset.Fields("Part").Value & ""
                        If Prodset.Fields("Descr").Value & "" > "" Then pbstset.Fields("Desc").Value = Left(Prodset.Fields("Descr").Value & "", pbstset.Fields("Desc").Size)
                        pbstset.Fields("Ord").Value = Val(getO(stkO, i, "Ord"))
                        pbstset.Fields("Supp").Value = Val(getO(stkO, i, "Supp"))
                        pbstset.Fields("Price").Value = Val(getO(stkO, i, "PreTax"))
                        pbstset.Fields("PreTaxPrice").Value = Val(getO(stkO, i, "PreTax"))
                        ' Transfers carry no tax: Price and PreTaxPrice both take the pre-tax unit
                        ' value, and SalesTax and GST are zero.
                        pbstset.Fields("SalesTax").Value = 0
                        pbstset.Fields("GST").Value = 0
                        pbstset.Fields("Nett").Value = Val(getO(stkO, i, "Nett"))
                        ' InStkQty records the product total after this receipt, and WHQty the
                        ' receiving area's quantity after it.
                        pbstset.Fields("InStkQty").Value = Val(Prodset.Fields("InStkQty").Value & "")
                        pbstset.Fields("WHQty").Value = newtotalQty
                        pbstset.Fields("BatchNo").Value = recBatchNo
                        If UpdateRec(pbstset) = False Then Throw New System.Exception("Error CsgnTfrUpdate " & errorMessage)
                    End If
                End If
            Next
            ' Closed here only on success; on failure the Catch closes it quietly.
            pbstset.Close()
            CsgnTfrUpdateDAO = True
        Catch e As Exception
            errorMessage = e.Message
            CsgnTfrUpdateDAO = False
            CloseRecordsetQuietly(pbstset)
            CloseRecordsetQuietly(trnset)
            CloseRecordsetQuietly(pbs999set)
        End Try
    End Function
    ''' <summary>
    ''' Closes a recordset while ignoring Nothing and any error from Close, so cleanup after a
    ''' failure cannot replace the message already stored in errorMessage.
    ''' </summary>
    Private Sub CloseRecordsetQuietly(ByVal rs As DAO.Recordset)
        If rs Is Nothing Then Exit Sub
        Try
            rs.Close()
        Catch ex As Exception
            ' Already closed
        End Try
    End Sub
End Class
