' Posts a goods-in transaction, identified by trnID, to the stock tables by building SQL Server
' UPDATE and INSERT statements as text and running each one through writeD. StkUpdateSQL works in
' a fixed order. With Recall "R" it first takes off the quantities and values of the Stktrans rows
' posted before. It then adds the current TrnList lines to Product, the monthly ProdGrph totals
' and, for a commitment area, ProdCsgn and CsgnGrph. After that it copies the resulting stock onto
' Stktrans, syncs ProdLcn, and records supplier and supplier-order details. The steps share
' sqlFields and sqlUpdate as scratch text and expect trnID, DueDateDT, SupplierCode, CsgnList and
' recBatchNo to be set beforehand.
Partial Public Class UpdateGoodsin
    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' SQL literal, so O'Neil becomes
    ''' O''Neil; Nothing becomes an empty string, giving the literal ''.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
    'Sub StkUpdateSQL - Stock Update Stktrans but not commitment records here
    Private Function StkUpdateSQL() As Boolean
        ' Any writeD call that returns False throws with PBS.errorMessage appended. The Catch
        ' below turns that into a False result, so the first failing statement skips every
        ' statement after it.
        Try
            ' Reversal: TrnList lines with StktransUID > 0 point at Stktrans rows posted earlier.
            ' Their Supp and Nett are subtracted here, so the add-back further down does not count
            ' the earlier receipt twice.
            If Recall = "R" Then
                sqlFields = ""
                ' Nett is subtracted as a value, while the add side further down uses
                ' PreTaxPrice*Supp.
                sqlFields += "  Product.InStkQty = IsNull(Product.InStkQty,0) - Stktrans.Supp"
                sqlFields += "  ,Product.PurQtyMtd = IsNull(Product.PurQtyMtd,0) - Stktrans.Supp"
                sqlFields += "  ,Product.PurQtyYtd = IsNull(Product.PurQtyYtd,0) - Stktrans.Supp"
                sqlFields += "  ,Product.PurValMtd = IsNull(Product.PurValMtd,0) - Stktrans.Nett"
                sqlFields += "  ,Product.PurValYtd = IsNull(Product.PurValYtd,0) - Stktrans.Nett"
                ' SQL Server SET expressions read the row as it was before the update, so the old
                ' InStkQty is used and Supp is subtracted again here. For example, InStkQty 10,
                ' Supp 4 and AveCost 2.5 give InStkVal (10-4)*2.5 = 15. AveCost itself is left
                ' unchanged.
                sqlFields += "  ,Product.InStkVal = (IsNull(Product.InStkQty,0) - Stktrans.Supp) * Product.AveCost"
                ' The inner join through StktransUID limits the reversal to lines that have a
                ' matching Stktrans row; other lines are skipped.
                sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join Product on Product.Part = TrnList.Part"
                sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0 "
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("Product Update:" & PBS.errorMessage)
                End If

                'Update Stock Value Because Average Cost does not change
                sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select Distinct TrnList.Part, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList where TrnList.id ='" & SqlText(trnID) & "'"
                sqlUpdate += " and TrnList.Part >'.' and  not exists (Select ProdGrph.Part from ProdGrph "
                sqlUpdate += " where ProdGrph.Part = TrnList.Part and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If

                sqlFields = ""
                sqlFields += " ProdGrph.PurchQty = IsNull(ProdGrph.PurchQty,0) - Stktrans.Supp"
                sqlFields += ", ProdGrph.PurchVal = IsNull(ProdGrph.PurchVal,0) - Stktrans.Nett"
                ' The amounts are taken off the month and year of the current DueDateDT.
                sqlUpdate = "Update ProdGrph set  " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner Join ProdGrph on ProdGrph.Part = TrnList.Part " _
                        & " where TrnList.id ='" & SqlText(trnID) & "' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If
                '** Update with product Commitment Here
                ' Here if Commitment Total that has been recalled 
                If CsgnYN And CsgnList > "" Then
                    'Insert Part  Commitment
                    sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select Distinct TrnList.Part, '" & SqlText(CsgnList) & "' from TrnList inner Join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlText(trnID) & "'"
                    sqlUpdate += " and TrnList.Part >'.' and not exists (Select ProdCsgn.Part from ProdCsgn"
                    sqlUpdate += " where ProdCsgn.Part = TrnList.Part and ProdCsgn.Area ='" & SqlText(CsgnList) & "')"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                    End If


                    sqlFields = ""
                    sqlFields += "  ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0)  - Stktrans.Supp"
                    sqlFields += "  ,ProdCsgn.PurQtyMtd = IsNull(ProdCsgn.PurQtyMtd,0)  - Stktrans.Supp"
                    sqlFields += "  ,ProdCsgn.PurQtyYtd = IsNull(ProdCsgn.PurQtyYtd,0)  - Stktrans.Supp"
                    sqlFields += "  ,ProdCsgn.PurValMtd = IsNull(ProdCsgn.PurValMtd,0) - Stktrans.Nett"
                    sqlFields += "  ,ProdCsgn.PurValYtd = IsNull(ProdCsgn.PurValYtd,0)  - Stktrans.Nett"
                    ' Uses the old ProdCsgn.InStkQty, as on the Product line above, valued at
                    ' Product.AveCost, which the reversal did not change.
                    sqlFields += "  ,ProdCsgn.InStkVal = (IsNull(ProdCsgn.InStkQty,0) - Stktrans.Supp) * Product.AveCost"
                    sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part inner Join Product on Product.Part = ProdCsgn.Part" _
                            & " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.Part >'.' and Area ='" & SqlText(CsgnList) & "'"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("TrnList Update:" & PBS.errorMessage)
                    End If

                    ' Same ensure-row step for the per-area monthly totals, keyed on part, area,
                    ' year and month.
                    sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select Distinct TrnList.Part, '" & SqlText(CsgnList) & "'," & Year(DueDateDT) & ", " & Month(DueDateDT)
                    sqlUpdate += " from TrnList"
                    sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "'"
                    sqlUpdate += " and  not exists (Select CsgnGrph.Part from CsgnGrph where CsgnGrph.Part = TrnList.Part"
                    sqlUpdate += " and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & SqlText(CsgnList) & "')"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("CsgnGrph Update:" & PBS.errorMessage)
                    End If

                    sqlFields = ""
                    sqlFields += " CsgnGrph.PurchQty = IsNull(CsgnGrph.PurchQty,0)  - Stktrans.Supp"
                    sqlFields += ", CsgnGrph.PurchVal = IsNull(CsgnGrph.PurchVal,0) - Stktrans.Nett"
                    ' Area here is matched against CsgnList, so only that area's monthly row is
                    ' reduced.
                    sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner Join CsgnGrph on CsgnGrph.Part = TrnList.Part  where"
                    sqlUpdate += " TrnList.id ='" & SqlText(trnID) & "' and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and Area ='" & SqlText(CsgnList) & "'"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                    End If
                End If                 'End Commitmentment
            End If
            ' Posting of the current lines starts here for both recall and normal runs. Supp is
            ' always added to InStkQty, even when the cost and price columns below are skipped.
            sqlFields = ""
            sqlFields += "  Product.InStkQty = IsNull(Product.InStkQty,0) + TrnList.Supp"
            ' VB gives Not a higher precedence than And, so this reads (GITfr <> 1) And (KitMfg =
            ' 0). Purchase totals, costs and prices change only for that case.
            If Not GITfr = 1 And KitMfg = 0 Then
                ' Purchase value adds PreTaxPrice*Supp, so 5 units at 3.20 add 16.00 to both the
                ' month-to-date and year-to-date values.
                If Not DontUpdateSupplier Then
                    sqlFields += "  ,Product.PurQtyMtd = IsNull(Product.PurQtyMtd,0) + TrnList.Supp"
                    sqlFields += "  ,Product.PurQtyYtd = IsNull(Product.PurQtyYtd,0) + TrnList.Supp"
                    sqlFields += "  ,Product.PurValMtd = IsNull(Product.PurValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                    sqlFields += "  ,Product.PurValYtd = IsNull(Product.PurValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                End If
                ' A line with Supp of 0 or less leaves both columns as they were. As in
                ' StkUpdateDAO, AllocQty keeps the last cost from before this receipt. LastCost
                ' spreads freight over the units: price 10, freight 6, Supp 3 gives 10 + 6/3 = 12.
                sqlFields += ",Product.LastCost = CASE WHEN (TrnList.Supp>0) THEN TrnList.PreTaxPrice + TrnList.Freight/TrnList.Supp ELSE Product.LastCost END"
                sqlFields += ",Product.AllocQty = CASE WHEN (TrnList.Supp>0) THEN Product.LastCost ELSE Product.AllocQty END"
                'Update Currentcost
                If UpdateCurrentCost Then
                    ' With ActivePartsOnly set, CurrCost only ever rises: CurrCost 8 with price 7
                    ' stays 8, and with price 9 it becomes 9. In both modes the line needs Supp >
                    ' 0 and PrefSupp equal to SupplierCode or blank. A NULL CurrCost makes the
                    ' comparison unknown, so the ELSE branch keeps it.
                    If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                        sqlFields += ",Product.CurrCost = CASE WHEN (TrnList.Supp>0 and (Product.PrefSupp='" & SqlText(SupplierCode) & "' or (Product.PrefSupp Is NULL or Product.PrefSupp =''))  and TrnList.PreTaxPrice>Product.CurrCost ) THEN TrnList.PreTaxPrice ELSE Product.CurrCost END"
                    Else
                        sqlFields += ",Product.CurrCost = CASE WHEN (TrnList.Supp>0 and (Product.PrefSupp='" & SqlText(SupplierCode) & "' or (Product.PrefSupp Is NULL or Product.PrefSupp =''))  ) THEN TrnList.PreTaxPrice ELSE Product.CurrCost END"
                    End If
                End If
                ' Falls back to the receipt price when the cost or stock is zero, negative or
                ' NULL, or when stock plus this receipt is not positive. The SET expressions read
                ' InStkQty from before this update. Otherwise it takes a weighted average:
                ' AveCost 10, InStkQty 6, Supp 2, price 13 gives (6*10 + 2*13)/8 = 86/8 = 10.75.
                sqlFields += ",Product.AveCost = CASE WHEN (isnull(Product.AveCost,0) <=0 or isnull(Product.InStkQty,0) <=0 or isnull(Product.InStkQty,0)+TrnList.Supp <=0 ) "
                sqlFields += " THEN TrnList.PreTaxPrice "
                sqlFields += " ELSE ( isnull(Product.InStkQty,0) * isnull(Product.AveCost,0) + TrnList.Supp*TrnList.PreTaxPrice) / (isnull(Product.InStkQty,0)+TrnList.Supp)"
                sqlFields += " END"
                ' Uses the same fallback test as AveCost. In the fallback, all stock is valued at
                ' the receipt price: InStkQty 0, Supp 5 and price 4 give 20. Otherwise the receipt
                ' value is added to the old value: 6*10 + 2*13 = 86, which equals the new AveCost
                ' 10.75 times 8 units.
                sqlFields += "  ,Product.InStkVal = CASE WHEN (isnull(Product.AveCost,0) <=0 or isnull(Product.InStkQty,0) <=0 or isnull(Product.InStkQty,0)+TrnList.Supp <=0 ) THEN (isnull(Product.InStkQty,0)+TrnList.Supp)*TrnList.PreTaxPrice ELSE isnull(Product.InStkQty,0)*isnull(Product.AveCost,0) + TrnList.Supp*TrnList.PreTaxPrice END"
                ' Replaces NULL prices with 0 for Price1 to Price6.
                sqlFields += " ,Product.Price1 = IsNull(Product.Price1,0)"
                sqlFields += " ,Product.Price2 = IsNull(Product.Price2,0)"
                sqlFields += " ,Product.Price3 = IsNull(Product.Price3,0)"
                sqlFields += " ,Product.Price4 = IsNull(Product.Price4,0)"
                sqlFields += " ,Product.Price5 = IsNull(Product.Price5,0)"
                sqlFields += " ,Product.Price6 = IsNull(Product.Price6,0)"
                ' The comparison reads Price1 to Price3 as they were before this statement, not
                ' the zeros set just above, so a NULL product price makes the test unknown and
                ' leaves PriceUpdated as it was. Dates are written as dd/MMM/yyyy text.
                sqlFields += " ,Product.PriceUpdated = CASE WHEN (TrnList.Price1 <> Product.Price1 or TrnList.Price2 <> Product.Price2 or TrnList.Price3 <> Product.Price3) THEN '" & DueDateDT.ToString("dd/MMM/yyyy") & "' ELSE Product.PriceUpdated END"
            End If

            ' Last purchase date, supplier and invoice number change for any non-kit receipt with
            ' Supp > 0, including when GITfr is 1.
            If KitMfg = 0 Then
                sqlFields += ",Product.LPurDate = CASE WHEN (TrnList.Supp>0) THEN  '" & DueDateDT.ToString("dd/MMM/yyyy") & "' ELSE Product.LPurDate END"
                sqlFields += ",Product.LastSupp = CASE WHEN (TrnList.Supp>0) THEN  '" & SqlText(SupplierCode) & "' ELSE Product.LastSupp END"
                sqlFields += ",Product.LastGIInvoice = CASE WHEN (TrnList.Supp>0) THEN  '" & SqlText(PBS.getO(pbsO, 1, "InvNo")) & "' ELSE Product.LastGIInvoice END"
            End If
            ' LastModified takes PBSDateDT rather than DueDateDT.
            sqlFields += "  ,Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            ' Str puts a leading space before non-negative numbers and Trim removes it. This batch
            ' number is also what selects the Stktrans rows in the non-recall update below.
            sqlFields += "  ,Product.batchNo = " & Trim(Str(recBatchNo))
            ' The UpdatePrefSupp option counts as on for "1" or for "true" in any letter case.
            If PBS.getO(pbsO, 1, "UpdatePrefSupp") = "1" Or LCase(PBS.getO(pbsO, 1, "UpdatePrefSupp")) = "true" Then sqlFields += "  ,Product.PrefSupp = '" & SqlText(SupplierCode) & "'"
            ' With ActivePartsOnly set, every part received is marked active.
            If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then sqlFields += ",Active = 1"
            ' All of the collected SET clauses run as one statement, so every expression sees the
            ' Product row as it was before this receipt.
            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Product on Product.Part = TrnList.Part " _
                & " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.Part > '.'"
            If Not writeD(sqlUpdate) Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If
            ' Runs as its own statement because of its own filter: IsDate returning 0 means no
            ' valid first-purchase date yet, so a date that is already set is kept.
            sqlUpdate = "Update Product set Product.FPurDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "' from TrnList inner Join Product on Product.Part = TrnList.Part " _
                & " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.PArt > '.' and isDate(Product.FPurDate)= 0"
            If Not writeD(sqlUpdate) Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If
            ' Ensures this month's ProdGrph row exists for the add side. This is needed even
            ' without a recall, because the earlier insert ran only in the recall branch.
            sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select Distinct TrnList.Part, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList where TrnList.id ='" & SqlText(trnID) & "'"
            sqlUpdate += " and TrnList.Part >'.' and  not exists (Select ProdGrph.Part from ProdGrph "
            sqlUpdate += " where ProdGrph.Part = TrnList.Part and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
            If Not writeD(sqlUpdate) Then
                Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            End If

            sqlFields = ""
            sqlFields += " ProdGrph.PurchQty = IsNull(ProdGrph.PurchQty,0) + TrnList.Supp"
            sqlFields += ", ProdGrph.PurchVal = IsNull(ProdGrph.PurchVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
            ' Joins TrnList directly with no Stktrans join, so every line of trnID adds to the
            ' month, whether it was posted before or not.
            sqlUpdate = "Update ProdGrph set  " & sqlFields & " from TrnList inner Join ProdGrph on ProdGrph.Part = TrnList.Part " _
                    & " where TrnList.id ='" & SqlText(trnID) & "' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
            If Not writeD(sqlUpdate) Then
                Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            End If
            '** Update with product Commitment Here
            ' Here if Commitment Total that has been recalled 
            If CsgnYN And CsgnList > "" Then
                'Insert Part  Commitment
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select Distinct TrnList.Part, '" & SqlText(CsgnList) & "' from TrnList inner Join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlText(trnID) & "'"
                sqlUpdate += " and TrnList.Part >'.' and not exists (Select ProdCsgn.Part from ProdCsgn"
                sqlUpdate += " where ProdCsgn.Part = TrnList.Part and ProdCsgn.Area ='" & SqlText(CsgnList) & "')"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If


                sqlFields = ""
                sqlFields += "  ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0) + TrnList.Supp"
                sqlFields += "  ,ProdCsgn.PurQtyMtd = IsNull(ProdCsgn.PurQtyMtd,0) + TrnList.Supp"
                sqlFields += "  ,ProdCsgn.PurQtyYtd = IsNull(ProdCsgn.PurQtyYtd,0) + TrnList.Supp"
                sqlFields += "  ,ProdCsgn.PurValMtd = IsNull(ProdCsgn.PurValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields += "  ,ProdCsgn.PurValYtd = IsNull(ProdCsgn.PurValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                ' Product.AveCost has already been updated by the Product statement above, so the
                ' new cost is used. For example, area stock 3, Supp 2 and AveCost 10.75 give
                ' (3+2)*10.75 = 53.75.
                sqlFields += "  ,ProdCsgn.InStkVal = (IsNull(ProdCsgn.InStkQty,0) + TrnList.Supp) * Product.AveCost"
                sqlFields += "  ,ProdCsgn.LPurDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlFields += "  ,ProdCsgn.FPurDate = CASE WHEN (isDate(ProdCsgn.FPurDate)= 0) THEN  '" & DueDateDT.ToString("dd/MMM/yyyy") & "' ELSE ProdCsgn.FPurDate END"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part inner Join Product on Product.Part = ProdCsgn.Part" _
                        & " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.Part >'.' and Area ='" & SqlText(CsgnList) & "'"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("TrnList Update:" & PBS.errorMessage)
                End If

                ' Ensures the area's monthly CsgnGrph row exists before the additive update.
                sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select Distinct TrnList.Part, '" & SqlText(CsgnList) & "'," & Year(DueDateDT) & ", " & Month(DueDateDT)
                sqlUpdate += " from TrnList"
                sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "'"
                sqlUpdate += " and  not exists (Select CsgnGrph.Part from CsgnGrph where CsgnGrph.Part = TrnList.Part"
                sqlUpdate += " and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & SqlText(CsgnList) & "')"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("CsgnGrph Update:" & PBS.errorMessage)
                End If

                sqlFields = ""
                sqlFields += " CsgnGrph.PurchQty = IsNull(CsgnGrph.PurchQty,0) + TrnList.Supp"
                sqlFields += ", CsgnGrph.PurchVal = IsNull(CsgnGrph.PurchVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
                ' The area's monthly purchases grow by Supp and by PreTaxPrice*Supp for each line
                ' of trnID.
                sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from TrnList inner Join CsgnGrph on CsgnGrph.Part = TrnList.Part  where"
                sqlUpdate += " TrnList.id ='" & SqlText(trnID) & "' and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and Area ='" & SqlText(CsgnList) & "'"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If


            End If                 'End Commitmentment

            'Update Stktrans with total stock and commitment
            If Recall = "R" Then
                ' Copies the Product total, after all the changes above, onto Stktrans. In a
                ' recall only parts with a TrnList line whose StktransUID is 0 are touched;
                ' otherwise rows are picked by recBatchNo.
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part where Stktrans.id ='" & SqlText(trnID) & "' "
                sqlUpdate += " and exists (Select TrnList.Part from TrnList where TrnList.id = Stktrans.id and TrnList.Part = Stktrans.Part and TrnList.StktransUID = 0)"
            Else
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part where Stktrans.id ='" & SqlText(trnID) & "' "
                sqlUpdate += " and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
            End If

            If Not writeD(sqlUpdate) Then
                Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
            End If

            ' For a commitment, WHQty takes the area quantity from ProdCsgn for CsgnList, using
            ' the same recall and batch selection as InStkQty.
            If CsgnYN Then
                If Recall = "R" Then
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
                    sqlUpdate += "  where StkTrans.id ='" & SqlText(trnID) & "' and ProdCsgn.Area = '" & SqlText(CsgnList) & "'"
                    sqlUpdate += " and exists (Select TrnList.Part from TrnList where TrnList.id = Stktrans.id and TrnList.Part = Stktrans.Part and TrnList.StktransUID = 0)"
                Else
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
                    sqlUpdate += "  where StkTrans.id ='" & SqlText(trnID) & "' and ProdCsgn.Area = '" & SqlText(CsgnList) & "'"
                    sqlUpdate += " and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
                End If

                If Not writeD(sqlUpdate) Then
                    Throw New Exception("Stktrans.WHQty Update:" & PBS.errorMessage)
                End If

            End If

            ' Location quantities are kept only when the SyncLocationQty setting is on. Without a
            ' commitment, the location comes from Product.Location.
            If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                'Now check if study not exists in ProdLcn then file it 
                If Not CsgnYN Then
                    sqlUpdate = "Insert Into ProdLcn (Part, Location) Select Distinct TrnList.Part, Product.Location from TrnList inner join Product On Product.Part=TrnList.Part "
                    sqlUpdate += " where TrnList.ID ='" & SqlText(trnID) & "'"
                    sqlUpdate += " and TrnList.Part >'.' and not exists (Select ProdLcn.Part from ProdLcn"
                    sqlUpdate += " where ProdLcn.Part = Product.Part and ProdLcn.Location = Product.Location )"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("Location Update:" & PBS.errorMessage)
                    End If

                    ' LastUpdated uses the machine's current date from Now.Date, not DueDateDT.
                    sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) + TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                    sqlUpdate += " from Product inner Join TrnList on Product.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = Product.Part"
                    sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "' and ProdLcn.Location = Product.Location"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                    End If

                Else
                    ' With a commitment, the location comes from the ProdCsgn row for CsgnList,
                    ' while the Area column of the new row is filled from CsgnFrom. The NOT EXISTS
                    ' test matches on part and location only.
                    sqlUpdate = "Insert Into ProdLcn (Part, Area, Location) Select Distinct TrnList.Part, '" & SqlText(CsgnFrom) & "', ProdCsgn.Location from TrnList inner join ProdCsgn On ProdCsgn.Part=TrnList.Part "
                    sqlUpdate += " where TrnList.ID ='" & SqlText(trnID) & "'"
                    sqlUpdate += " and TrnList.Part >'.' and ProdCsgn.Area = '" & SqlText(CsgnList) & "' and not exists (Select ProdLcn.Part from ProdLcn"
                    sqlUpdate += " where ProdLcn.Part = ProdCsgn.Part and ProdLcn.Location = ProdCsgn.Location )"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("Location Update:" & PBS.errorMessage)
                    End If

                    ' Adds Supp to the location row that matches the ProdCsgn location for area
                    ' CsgnList.
                    sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) + TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                    sqlUpdate += " from ProdCsgn inner Join TrnList on ProdCsgn.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = ProdCsgn.Part"
                    sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "' and ProdLcn.Location = ProdCsgn.Location and ProdCsgn.Area = '" & SqlText(CsgnList) & "'"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                    End If

                End If
            End If

            'Write SUpplier by Order Number as Parts may change

            If GITfr = 0 And Not DontUpdateSupplier Then
                ' Keeps one ProdAlt row per supplier, part and supplier part (RefPart), creating
                ' it when missing.
                sqlUpdate = "Insert into ProdAlt (SuppCode, SuppProd, SuppPart)"
                sqlUpdate += " Select '" & SqlText(SupplierCode) & "',TrnList.Part, TrnList.RefPart"
                sqlUpdate += " from TrnList where TrnList.id ='" & SqlText(trnID) & "'"
                sqlUpdate += " and not exists (Select SuppCode from ProdAlt"
                sqlUpdate += " where ProdAlt.SuppProd = TrnList.Part and ProdAlt.SuppPart = TrnList.RefPart and ProdAlt.SuppCode = '" & SqlText(SupplierCode) & "' )"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("BackOrder Update:" & PBS.errorMessage)
                End If
                sqlFields = ""
                ' Records the latest cost, date and invoice from this receipt; SuppFOB is set only
                ' when UpdateCurrentCost is on.
                sqlFields += "ProdAlt.SuppCost = TrnList.PreTaxPrice"
                sqlFields += ",ProdAlt.SuppDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlFields += ",ProdAlt.SuppInv = '" & SqlText(Trim(PBS.getO(pbsO, 1, "InvNo"))) & "'"
                If UpdateCurrentCost Then
                    sqlFields += ",ProdAlt.SuppFOB =TrnList.PreTaxPrice"
                End If
                sqlUpdate = "Update ProdAlt Set " & sqlFields & " from TrnList inner Join ProdAlt on ProdAlt.SuppProd = TrnList.Part "
                sqlUpdate += " where trnList.ID = '" & SqlText(trnID) & "' and ProdAlt.SuppPart = TrnList.RefPart and ProdAlt.SuppCode = '" & SqlText(SupplierCode) & "'"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("ProdAlt Update:" & PBS.errorMessage)
                End If
            End If
            ' Supplier-order lines in SOInv are marked 'GI' only when an invoice number was given.
            ' Lines match on part, on the supplier code from pbsO and on the OrderNo value from
            ' pbsO.
            If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then
                sqlFields = ""
                sqlFields += " OrderNumber = '" & SqlText(Trim(PBS.getO(pbsO, 1, "OrderNumber"))) & "'"
                sqlFields += ",InvoiceNumber = '" & SqlText(Trim(PBS.getO(pbsO, 1, "InvNo"))) & "'"
                sqlFields += ",DateSupplied ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlFields += ",QtySupplied = TrnList.Supp"
                sqlFields += ",PriceSupplied = TrnList.PreTaxPrice"
                sqlFields += ",Status ='GI'"
                sqlUpdate = "Update SOInv set " & sqlFields & " from TrnList inner Join SOInv on SOInv.OrderNumber = '" & SqlText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "' and SOInv.Part = TrnList.Part and SOInv.SuppCode = '" & SqlText(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "'"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("SOInv Update:" & PBS.errorMessage)
                End If
            End If

            ' Reached only when every statement ran without writeD reporting a failure.
            Return True
        Catch ex As Exception
            ' Any exception ends here, including those raised for failed statements and any raised
            ' while reading the settings rows. Its message replaces PBS.errorMessage for the
            ' caller.
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
