' Posts a goods-in transaction that contains kits: it costs each kit line from its components,
' takes the components out of stock, puts the kit items into stock at that cost, and writes
' matching stock history and period totals. All of the work is a fixed sequence of SQL statements,
' each built as text in the shared sqlUpdate and sqlFields buffers and run through writeD.
' Settings are read from the first row of BusinfoDS and PbsinfoDS. The order of steps matters,
' because later statements read the KitCost, stock quantities and averages that earlier ones
' wrote.
Imports System.Web
Imports System.Data.SqlClient

Partial Public Class UpdateGoodsin


    ''' <summary>
    ''' Returns True only if every statement succeeds. The first failing statement ends the run, and
    ''' its labelled message is left in PBS.errorMessage.
    ''' </summary>
    Private Function UpdateKitsSQL() As Boolean
        Try
            ' Single quotes are doubled so that the id and area can sit inside the quoted SQL
            ' literals used in every statement below.
            Dim trnIDText As String = Replace(trnID, "'", "''")
            Dim csgnText As String = Replace(CsgnList, "'", "''")
            ' This CTE sums KitQty*AveCost over each line's components, grouped by line, and
            ' stores the total as that line's KitCost. For example, components A (qty 2, cost 3)
            ' and B (qty 1, cost 4) give 10. Lines with no matching Kit or Product rows are not
            ' updated, and isnull turns a null sum into 0.
            sqlUpdate = ""
            sqlUpdate = sqlUpdate & "WITH TrnSupp as "
            sqlUpdate = sqlUpdate & " (SELECT Lne,TrnList.Part, isnull(SUM(KitQty*AveCost) ,0) as KitTotal FROM TrnList"
            sqlUpdate = sqlUpdate & " INNER JOIN Kit ON TrnList.Part = Kit.KitCode "
            sqlUpdate = sqlUpdate & " INNER JOIN Product ON Product.Part=Kit.KitPart"
            sqlUpdate = sqlUpdate & " WHERE TrnList.id ='" & trnIDText & "' GROUP BY TrnList.Lne,TrnList.Part)"
            sqlUpdate = sqlUpdate & " Update TrnList SET TrnList.KitCost= TrnSupp.KitTotal"
            sqlUpdate = sqlUpdate & " From TrnList inner Join TrnSupp on TrnList.Lne = TrnSupp.Lne"
            sqlUpdate = sqlUpdate & " where TrnList.id ='" & trnIDText & "'"

            ' writeD reports failure by returning False. The step label is added in front of
            ' PBS.errorMessage so the Catch block can tell which statement failed.
            If Not writeD(sqlUpdate) Then Throw New System.Exception("KitCost Update:" & PBS.errorMessage)

            sqlFields = ""
            ' Each component loses Supp*KitQty. For example, 5 kits needing 2 of a part take 10
            ' off that part's stock, and the same amount is added to usage.
            sqlFields = sqlFields & " Product.InstkQty = Product.InStkQty - TrnList.Supp * Kit.KitQty "
            sqlFields = sqlFields & ",Product.UseQtyMtd = Product.UseQtyMtd + TrnList.Supp * Kit.KitQty "
            sqlFields = sqlFields & ",Product.UseQtyYtd = Product.UseQtyYtd + TrnList.Supp * Kit.KitQty "
            ' When SalesIncludeUsage is set, component consumption also counts towards sales
            ' quantities, here and in every graph and consignment step below.
            If BusinfoDS.Tables(0).Rows(0).Item("SalesIncludeUsage") = True Then
                sqlFields = sqlFields & ",Product.SalQtyMtd = Product.SalQtyMtd + TrnList.Supp * Kit.KitQty "
                sqlFields = sqlFields & ",Product.SalQtyYtd = Product.SalQtyYtd + TrnList.Supp * Kit.KitQty "
            End If

            ' SQL Server evaluates SET expressions against the row's values before the update, so
            ' the new quantity is written out again here instead of reading the InStkQty set
            ' above.
            sqlFields = sqlFields & ", Product.InStkVal = (Product.InStkQty - TrnList.Supp * Kit.KitQty)*Product.AveCost"
            sqlFields = sqlFields & ", Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                sqlFields = sqlFields & ",Active = 1"
            End If
            ' Only parts that are components of a kit on this transaction are matched, through
            ' TrnList to Kit to Product.
            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join Product on Product.Part = Kit.KitPart where TrnList.id ='" & trnIDText & "'"
            If Not writeD(sqlUpdate) Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)

            'now ProdGrph
            sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select distinct Kit.KitPart, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & trnIDText & "' and TrnList.Part >'.'"
            ' Missing ProdGrph rows for the due month are inserted before the update, because the
            ' UPDATE below uses an inner join and would skip any component that has no row for
            ' that year and month. Only lines whose Part sorts after '.' are included.
            sqlUpdate = sqlUpdate & " and not exists (Select ProdGrph.Part from ProdGrph where ProdGrph.Part = Kit.KitPart and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
            If Not writeD(sqlUpdate) Then Throw New System.Exception("ProdCsgn Update:" & PBS.errorMessage)
            sqlFields = ""
            sqlFields = sqlFields & " ProdGrph.UsageQty = ProdGrph.UsageQty + TrnList.Supp * Kit.KitQty"
            If BusinfoDS.Tables(0).Rows(0).Item("SalesIncludeUsage") = True Then
                sqlFields = sqlFields & ", ProdGrph.SalesQty = ProdGrph.SalesQty + TrnList.Supp * Kit.KitQty"
            End If
            ' The update is limited to the due-date year and month, so only the period row that
            ' was just ensured changes.
            sqlUpdate = "Update ProdGrph set  " & sqlFields & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join ProdGrph on ProdGrph.Part = Kit.KitPart where TrnList.id ='" & trnIDText & "' and TrnList.Part >'.' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
            If Not writeD(sqlUpdate) Then Throw New System.Exception("ProdGrph Update:" & PBS.errorMessage)

            ' When CsgnYN is set, the same deduction is repeated for the consignment area in
            ' csgnText, in ProdCsgn and CsgnGrph.
            If CsgnYN = True Then
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select distinct Kit.KitPart, '" & csgnText & "' from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & trnIDText & "'"
                sqlUpdate = sqlUpdate & " and not exists (Select ProdCsgn.Part from ProdCsgn where ProdCsgn.Part = Kit.KitPart and ProdCsgn.Area = '" & csgnText & "' )"
                If Not writeD(sqlUpdate) Then Throw New System.Exception("ProdCsgn Update:" & PBS.errorMessage)
                sqlFields = ""
                sqlFields = sqlFields & " ProdCsgn.InstkQty = ProdCsgn.InStkQty -TrnList.Supp * Kit.KitQty "
                sqlFields = sqlFields & ",ProdCsgn.UseQtyMtd = ProdCsgn.UseQtyMtd + TrnList.Supp * Kit.KitQty "
                sqlFields = sqlFields & ",ProdCsgn.UseQtyYtd = ProdCsgn.UseQtyYtd + TrnList.Supp * Kit.KitQty "
                If BusinfoDS.Tables(0).Rows(0).Item("SalesIncludeUsage") = True Then
                    sqlFields = sqlFields & ",ProdCsgn.SalQtyMtd = ProdCsgn.SalQtyMtd + TrnList.Supp * Kit.KitQty "
                    sqlFields = sqlFields & ",ProdCsgn.SalQtyYtd = ProdCsgn.SalQtyYtd + TrnList.Supp * Kit.KitQty "
                End If
                ' The consignment value is priced at Product.AveCost, which is why Product is
                ' joined in the statement below.
                sqlFields = sqlFields & ", ProdCsgn.InStkVal = (ProdCsgn.InStkQty - TrnList.Supp * Kit.KitQty)*Product.AveCost"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join ProdCsgn on ProdCsgn.Part = Kit.KitPart inner join Product on Product.Part = Kit.KitPart where ProdCsgn.Area = '" & csgnText & "' and TrnList.id ='" & trnIDText & "'"
                If Not writeD(sqlUpdate) Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)

                'Now do the CsgnGrph
                sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select distinct Kit.KitPart, '" & csgnText & "', " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & trnIDText & "' and TrnList.Part >'.'"
                ' As with ProdGrph, the row for this part, area and month is created first so the
                ' following joined update has a row to change.
                sqlUpdate = sqlUpdate & " and not exists (Select CsgnGrph.Part from CsgnGrph where CsgnGrph.Part = Kit.KitPart and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & csgnText & "')"
                If Not writeD(sqlUpdate) Then Throw New System.Exception("ProdCsgn Update:" & PBS.errorMessage)
                sqlFields = ""
                sqlFields = sqlFields & " CsgnGrph.UsageQty = CsgnGrph.UsageQty  + TrnList.Supp * Kit.KitQty"
                If BusinfoDS.Tables(0).Rows(0).Item("SalesIncludeUsage") = True Then
                    sqlFields = sqlFields & ", CsgnGrph.SalesQty = CsgnGrph.SalesQty  + TrnList.Supp * Kit.KitQty"
                End If
                sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner Join CsgnGrph on CsgnGrph.Part = Kit.KitPart  where TrnList.id ='" & trnIDText & "' and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & csgnText & "'"
                If Not writeD(sqlUpdate) Then Throw New System.Exception("CsgnGrph Update:" & PBS.errorMessage)
            End If

            'do this bit for Kits back into the trn lines
            If PbsinfoDS.Tables(0).Rows(0).Item("SupressKitTrn") = False Then
                ' One Stktrans row is written per kit component with TrnType 'KM' and an ID of
                ' 'KM' plus the invoice number. Supp is negated so the history records an outflow,
                ' and the cost is the component's cost per kit.
                sqlUpdate = "Insert Into Stktrans (ID,Lne,Reference,OrderNo,InvNo,DueDate,TrnType,Part,Supp,Cost,InstkQty,BatchNo,EnteredFrom,FromArea) "
                sqlUpdate = sqlUpdate & " Select 'KM" & Replace(Trim(PBS.getO(pbsO, 1, "InvNo")), "'", "''") & "'"
                sqlUpdate = sqlUpdate & ",TrnList.Lne"
                sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "SuppCode")), "'", "''") & "'"
                sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "OrderNumber")), "'", "''") & "'"
                sqlUpdate = sqlUpdate & ",'" & Replace(PBS.getO(pbsO, 1, "InvNo"), "'", "''") & "'"
                sqlUpdate = sqlUpdate & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlUpdate = sqlUpdate & ",'KM'"
                sqlUpdate = sqlUpdate & ",TrnList.Part"
                sqlUpdate = sqlUpdate & ",TrnList.Supp*Kit.KitQty*-1"
                sqlUpdate = sqlUpdate & ",Product.AveCost*Kit.KitQty"
                ' The InStkQty written here is refreshed with the final figure later in this
                ' method, after all stock updates have run.
                sqlUpdate = sqlUpdate & ",Product.InStkQty"
                sqlUpdate = sqlUpdate & "," & recBatchNo
                sqlUpdate = sqlUpdate & ",'IE'"
                sqlUpdate = sqlUpdate & ",'" & csgnText & "'"
                sqlUpdate = sqlUpdate & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join Product on Product.Part = Kit.KitPart where TrnList.id ='" & trnIDText & "'"
                If Not writeD(sqlUpdate) Then Throw New System.Exception("Kit Trn Update:" & PBS.errorMessage)
            End If

            ' Do the TrnLst components, we use the KitCost to re-value stock.
            ' Therefore if KitCost=0 that stock has been re-valued to Zero Cost!
            sqlFields = ""
            ' The kit products themselves are now added to stock and valued at the KitCost
            ' calculated in the first step. That step must run first, or these figures would use a
            ' stale KitCost.
            sqlFields = sqlFields & " Product.InstkQty = Product.InStkQty + TrnList.Supp "
            sqlFields = sqlFields & " ,Product.CurrCost = TrnList.KitCost"
            sqlFields = sqlFields & " ,Product.LastCost = TrnList.KitCost"
            ' Falls back to KitCost when there is no positive average or fewer than one unit
            ' was held before Supp is added. Otherwise it blends the two, e.g. InStkQty 6, Supp
            ' 4, AveCost 5, KitCost 8 gives (6*5 + 4*8)/(6+4) = 6.2.
            sqlFields = sqlFields & " ,Product.AveCost = CASE WHEN (AveCost<=0 or InStkQty <1) THEN TrnList.KitCost ELSE (InStkQty*AveCost + TrnList.Supp*KitCost)/(InStkQty+TrnList.Supp)  END"
            ' The value is built from the pre-update quantity and average. Continuing the example,
            ' 6*5 + 4*8 = 62, which equals the new quantity of 10 times the new average of 6.2.
            sqlFields = sqlFields & ", Product.InStkVal = CASE WHEN (AveCost<=0 or InStkQty <1) THEN (InStkQty+TrnList.Supp)*TrnList.KitCost ELSE InStkQty*AveCost + TrnList.Supp*KitCost END"
            sqlFields = sqlFields & ", Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                sqlFields = sqlFields & ",Active = 1"
            End If
            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & trnIDText & "'"
            ' Only lines with KitCost above -1 are treated as kit lines in this and every later
            ' kit step. Lines at -1 or below are left unchanged.
            sqlUpdate = sqlUpdate & " and TrnList.KitCost > -1"
            If Not writeD(sqlUpdate) Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)

            If CsgnYN = True Then
                ' The kit part's consignment row is created if it is missing, so the update that
                ' follows can find it.
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & csgnText & "' from TrnList where TrnList.id ='" & trnIDText & "' and TrnList.KitCost > -1"
                sqlUpdate = sqlUpdate & " and not exists (Select ProdCsgn.Part from ProdCsgn"
                sqlUpdate = sqlUpdate & " where ProdCsgn.Area = '" & csgnText & " ' and ProdCsgn.Part = TrnList.Part )"
                If Not writeD(sqlUpdate) Then Throw New System.Exception("ProdCsgn Update:" & PBS.errorMessage)
                sqlFields = ""
                sqlFields = sqlFields & " ProdCsgn.InstkQty = ProdCsgn.InStkQty + TrnList.Supp "
                sqlFields = sqlFields & " ,ProdCsgn.CurrCost = TrnList.KitCost"
                sqlFields = sqlFields & " ,ProdCsgn.LastCost = TrnList.KitCost"
                ' Here the fallback applies when InStkQty is 1 or less, not below 1 as for
                ' Product. So a holding of exactly 1 takes the KitCost here but is blended in
                ' Product.
                sqlFields = sqlFields & " ,ProdCsgn.AveCost = CASE WHEN (AveCost<=0 or InStkQty <=1) THEN TrnList.KitCost ELSE (InStkQty*AveCost + TrnList.Supp*KitCost)/(InStkQty+TrnList.Supp)  END"
                sqlFields = sqlFields & ", ProdCsgn.InStkVal = CASE WHEN (AveCost<=0 or InStkQty <=1) THEN (InStkQty+TrnList.Supp)*TrnList.KitCost ELSE InStkQty*AveCost + TrnList.Supp*KitCost END"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part"
                sqlUpdate = sqlUpdate & " where ProdCsgn.Area = '" & csgnText & " ' and TrnList.id ='" & trnIDText & "' and TrnList.KitCost > -1 "
                If Not writeD(sqlUpdate) Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)
            End If

            ' A second 'KM' history row is written for each kit line: a positive Supp at KitCost,
            ' recording the kits coming into stock.
            If PbsinfoDS.Tables(0).Rows(0).Item("SupressKitTrn") = False Then
                sqlUpdate = "Insert Into Stktrans (ID,Lne,Reference,OrderNo,InvNo,DueDate,TrnType,Part,Supp,Cost,InstkQty,BatchNo,EnteredFrom,FromArea) "
                sqlUpdate = sqlUpdate & " Select 'KM" & Replace(PBS.getO(pbsO, 1, "InvNo"), "'", "''") & "'"
                sqlUpdate = sqlUpdate & ",TrnList.Lne"
                sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "SuppCode")), "'", "''") & "'"
                sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "OrderNumber")), "'", "''") & "'"
                sqlUpdate = sqlUpdate & ",'" & Replace(PBS.getO(pbsO, 1, "InvNo"), "'", "''") & "'"
                sqlUpdate = sqlUpdate & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlUpdate = sqlUpdate & ",'KM'"
                sqlUpdate = sqlUpdate & ",TrnList.Part"
                sqlUpdate = sqlUpdate & ",TrnList.Supp"
                sqlUpdate = sqlUpdate & ",TrnList.KitCost"
                sqlUpdate = sqlUpdate & ",Product.InStkQty"
                sqlUpdate = sqlUpdate & "," & recBatchNo
                sqlUpdate = sqlUpdate & ",'IE'"
                sqlUpdate = sqlUpdate & ",'" & csgnText & "'"
                sqlUpdate = sqlUpdate & " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & trnIDText & "'"
                sqlUpdate = sqlUpdate & " and TrnList.KitCost > -1"
                If Not writeD(sqlUpdate) Then Throw New System.Exception("Kit Trn Update:" & PBS.errorMessage)
            End If

            If PbsinfoDS.Tables(0).Rows(0).Item("SupressKitTrn") = False Then
                ' Every 'KM' row in this batch is stamped with the part's on-hand quantity after
                ' all of the changes above.
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part"
                sqlUpdate = sqlUpdate & " where Stktrans.id ='KM" & Replace(PBS.getO(pbsO, 1, "InvNo"), "'", "''") & "' and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
                If Not writeD(sqlUpdate) Then Throw New System.Exception("Stktrans.InStkQty:" & PBS.errorMessage)

                If CsgnYN = True Then
                    ' WHQty takes the area's consignment quantity, matched on the area in
                    ' csgnText.
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
                    sqlUpdate = sqlUpdate & " where Stktrans.id = 'KM" & Replace(PBS.getO(pbsO, 1, "InvNo"), "'", "''") & "' and ProdCsgn.Area = '" & csgnText & "' and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
                    If Not writeD(sqlUpdate) Then Throw New System.Exception("Stktrans.WHQty Update:" & PBS.errorMessage)
                End If
            End If

            'Update the Kit Trnlist Costs
            sqlUpdate = "Update TrnList set TrnList.Cost = Product.AveCost*TrnList.Supp, TrnList.Profit= (TrnList.PreTaxPrice*Supp) - (Product.AveCost*TrnList.Supp)"
            ' Cost and profit use the AveCost just written to Product. For example, Supp 4 at
            ' AveCost 6.2 gives Cost 24.8, and at PreTaxPrice 12 the profit is 48 - 24.8 = 23.2.
            sqlUpdate = sqlUpdate & " from TrnList inner Join Product on Product.Part = TrnList.Part"
            sqlUpdate = sqlUpdate & " where  TrnList.id ='" & trnIDText & "' and TrnList.KitCost > -1 "
            If Not writeD(sqlUpdate) Then Throw New System.Exception("Kit ReCost:" & PBS.errorMessage)

            Return True

        Catch ex As Exception
            ' Every thrown step message, and any other exception, ends up here, where it is copied
            ' to PBS.errorMessage for the caller.
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function


End Class
