' Posts the lines of one stock transaction, keyed by trnID, into the stock tables. It builds T-SQL
' insert and update statements as strings and runs each through writeD in a fixed order. When
' Recall is "R", it first subtracts the quantities and values of the earlier Stktrans rows linked
' from TrnList. It then adds the current TrnList lines to Product, to the monthly ProdGrph totals
' and, for consignment areas, to ProdCsgn and CsgnGrph, before refreshing Stktrans snapshots,
' location, supplier and SOInv rows. Later steps read what earlier ones wrote, and any failure
' stops the sequence and returns False with the reason in PBS.errorMessage.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System.Data

Partial Public Class UpdateKitMfg

    ''' <summary>
    ''' Returns True only if every statement it chose to run succeeded. Nothing here rolls back
    ''' statements that already ran, so a failure partway leaves the earlier changes applied. All
    ''' inputs come from class state: trnID, DueDateDT, PBSDateDT, CsgnYN, CsgnList, CsgnFrom,
    ''' recBatchNo, GITfr, KitMfg, the cost and supplier flags, the pbsO options and the first row
    ''' of PbsinfoDS and BusinfoDS.
    ''' </summary>
    Private Function StkUpdateSQL() As Boolean
        'Function to Update Target Values from given SQL Statement
        Try
            ' The recall pass undoes the earlier posting before the current lines are added again
            ' below. It uses Stktrans.Supp and Stktrans.Nett from the earlier rows, so the
            ' reversal matches what was posted then, not the edited TrnList values.
            If Recall = "R" Then
                'Stkupdate    Subtract back quantity to safenost 
                sqlFields = ""
                ' Every right-hand side in a T-SQL SET reads the row as it was before this
                ' statement, so all six columns are computed from the same starting values.
                sqlFields = sqlFields & "  Product.InStkQty = IsNull(Product.InStkQty,0) - Stktrans.Supp"
                sqlFields = sqlFields & "  ,Product.PurQtyMtd = IsNull(Product.PurQtyMtd,0) - Stktrans.Supp"
                sqlFields = sqlFields & "  ,Product.PurQtyYtd = IsNull(Product.PurQtyYtd,0) - Stktrans.Supp"
                sqlFields = sqlFields & "  ,Product.PurValMtd = IsNull(Product.PurValMtd,0) - Stktrans.Nett"
                sqlFields = sqlFields & "  ,Product.PurValYtd = IsNull(Product.PurValYtd,0) - Stktrans.Nett"
                ' The value is recomputed from the old quantity minus Supp, not read from the new
                ' InStkQty. With InStkQty 10, Supp 4 and AveCost 3 it becomes (10-4)*3 = 18.
                sqlFields = sqlFields & "  ,Product.InStkVal = (IsNull(Product.InStkQty,0) - Stktrans.Supp) * Product.AveCost"
                sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join Product on Product.Part = TrnList.Part"
                ' StktransUID above zero limits the reversal to lines that point at an earlier
                ' Stktrans row. Lines with 0 are new and are picked out separately when Stktrans
                ' is refreshed further down.
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0 "
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Product Update:" & PBS.errorMessage)
                End If

                'Has to Create the ProdGrph 
                sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select TrnList.Part, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList where TrnList.id ='" & SqlQuote(trnID) & "'"
                ' A month row must exist before the update below, because that update joins
                ' ProdGrph with an inner join and would skip a part that has no row for the
                ' DueDateDT year and month. The not-exists test stops a second row being added for
                ' the same part and month.
                sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and  not exists (Select ProdGrph.Part from ProdGrph where ProdGrph.Part = TrnList.Part and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If
                'Update the Value in the ProdGrph
                sqlFields = ""
                sqlFields = sqlFields & " ProdGrph.PurchQty = IsNull(ProdGrph.PurchQty,0) - Stktrans.Supp"
                sqlFields = sqlFields & ", ProdGrph.PurchVal = IsNull(ProdGrph.PurchVal,0) - Stktrans.Nett"
                ' The reversal is booked in the month of DueDateDT, not in the month of the
                ' original Stktrans row.
                sqlUpdate = "Update ProdGrph set  " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner Join ProdGrph on ProdGrph.Part = TrnList.Part  where TrnList.id ='" & SqlQuote(trnID) & "' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If

                ' Consignment tables are touched only when the flag is set and an area code is
                ' present. The same two conditions guard the posting block below.
                If CsgnYN And CsgnList > "" Then
                    sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & SqlQuote(CsgnList) & "' from TrnList inner Join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlQuote(trnID) & "'"
                    sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and not exists (Select ProdCsgn.Part from ProdCsgn"
                    sqlUpdate = sqlUpdate & " where ProdCsgn.Part = TrnList.Part and ProdCsgn.Area ='" & SqlQuote(CsgnList) & "')"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                    End If
                    'Now Update the Stock
                    sqlFields = ""
                    sqlFields = sqlFields & "  ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0)  - Stktrans.Supp"
                    sqlFields = sqlFields & "  ,ProdCsgn.PurQtyMtd = IsNull(ProdCsgn.PurQtyMtd,0)  - Stktrans.Supp"
                    sqlFields = sqlFields & "  ,ProdCsgn.PurQtyYtd = IsNull(ProdCsgn.PurQtyYtd,0)  - Stktrans.Supp"
                    sqlFields = sqlFields & "  ,ProdCsgn.PurValMtd = IsNull(ProdCsgn.PurValMtd,0) - Stktrans.Nett"
                    sqlFields = sqlFields & "  ,ProdCsgn.PurValYtd = IsNull(ProdCsgn.PurValYtd,0)  - Stktrans.Nett"
                    ' Product.AveCost here is still the average from before the new posting,
                    ' because the Product update that recomputes it runs later.
                    sqlFields = sqlFields & "  ,ProdCsgn.InStkVal = (IsNull(ProdCsgn.InStkQty,0) - Stktrans.Supp) * Product.AveCost"
                    sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part inner Join Product on Product.Part = ProdCsgn.Part"
                    sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.Part >'.' and Area ='" & SqlQuote(CsgnList) & "'"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("TrnList Update:" & PBS.errorMessage)
                    End If
                    'Has to Create the CsgnGrph 
                    sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select TrnList.Part, '" & SqlQuote(CsgnList) & "'," & Year(DueDateDT) & ", " & Month(DueDateDT)
                    sqlUpdate = sqlUpdate & " from TrnList"
                    sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "'"
                    sqlUpdate = sqlUpdate & " and  not exists (Select CsgnGrph.Part from CsgnGrph where CsgnGrph.Part = TrnList.Part"
                    sqlUpdate = sqlUpdate & " and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & SqlQuote(CsgnList) & "')"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("CsgnGrph Update:" & PBS.errorMessage)
                    End If
                    'Update the Value in the CsgnGrph
                    sqlFields = ""
                    sqlFields = sqlFields & " CsgnGrph.PurchQty = IsNull(CsgnGrph.PurchQty,0)  - Stktrans.Supp"
                    sqlFields = sqlFields & ", CsgnGrph.PurchVal = IsNull(CsgnGrph.PurchVal,0) - Stktrans.Nett"
                    sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner Join CsgnGrph on CsgnGrph.Part = TrnList.Part  where"
                    sqlUpdate = sqlUpdate & " TrnList.id ='" & SqlQuote(trnID) & "' and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and Area ='" & SqlQuote(CsgnList) & "'"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                    End If
                End If
            End If
            ' The main posting always adds TrnList.Supp to on-hand stock. The cost, purchase-total
            ' and price columns are added only when GITfr is not 1 and KitMfg is 0.
            sqlFields = ""
            sqlFields = sqlFields & "  Product.InStkQty = IsNull(Product.InStkQty,0) + TrnList.Supp"
            If GITfr <> 1 And KitMfg = 0 Then
                ' With DontUpdateSupplier set, costs and averages still change, but the month and
                ' year purchase totals are left alone.
                If DontUpdateSupplier = False Then
                    sqlFields = sqlFields & "  ,Product.PurQtyMtd = IsNull(Product.PurQtyMtd,0) + TrnList.Supp"
                    sqlFields = sqlFields & "  ,Product.PurQtyYtd = IsNull(Product.PurQtyYtd,0) + TrnList.Supp"
                    sqlFields = sqlFields & "  ,Product.PurValMtd = IsNull(Product.PurValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                    sqlFields = sqlFields & "  ,Product.PurValYtd = IsNull(Product.PurValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                End If
                ' Freight is spread over the quantity received. With a price of 5, Freight 2 and
                ' Supp 4, LastCost becomes 5 + 2/4 = 5.5. The Supp>0 test keeps the division from
                ' running on a zero quantity.
                sqlFields = sqlFields & ",Product.LastCost = CASE WHEN (TrnList.Supp>0) THEN TrnList.PreTaxPrice + TrnList.Freight/TrnList.Supp END"
                sqlFields = sqlFields & ",Product.AllocQty = Product.AllocQty"
                If UpdateCurrentCost Then
                    ' With ActivePartsOnly set, the current cost can only rise. A receipt priced
                    ' below the present CurrCost leaves it unchanged.
                    If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                        sqlFields = sqlFields & ",Product.CurrCost = CASE WHEN (TrnList.Supp>0 and (Product.PrefSupp='" & SqlQuote(CustomerCode) & "' or (Product.PrefSupp Is NULL or Product.PrefSupp ='')) and TrnList.PreTaxPrice>Product.CurrCost ) THEN TrnList.PreTaxPrice ELSE Product.CurrCost END"
                    Else
                        ' Without that option, any positive receipt from the preferred supplier,
                        ' or for a part with no preferred supplier, replaces CurrCost with the
                        ' line price.
                        sqlFields = sqlFields & ",Product.CurrCost = CASE WHEN (TrnList.Supp>0 and (Product.PrefSupp='" & SqlQuote(CustomerCode) & "' or (Product.PrefSupp Is NULL or Product.PrefSupp =''))  ) THEN TrnList.PreTaxPrice ELSE Product.CurrCost END"
                    End If
                End If
                ' InStkQty here is the level before this update. The divide is reached only when
                ' AveCost and InStkQty are above zero and InStkQty plus Supp is above zero;
                ' otherwise the line price becomes the average. With InStkQty 6,
                ' AveCost 4 and 4 received at 5: (6*4 + 4*5)/10 = 4.4.
                sqlFields = sqlFields & ",Product.AveCost = CASE WHEN (isnull(Product.AveCost,0) <=0 or isnull(Product.InStkQty,0) <=0 or isnull(Product.InStkQty,0)+TrnList.Supp <=0 ) "
                sqlFields = sqlFields & " THEN TrnList.PreTaxPrice "
                sqlFields = sqlFields & " ELSE ( isnull(Product.InStkQty,0) * isnull(Product.AveCost,0) + TrnList.Supp*TrnList.PreTaxPrice) / (Product.InStkQty + TrnList.Supp)"
                sqlFields = sqlFields & " END"
                ' This uses the same fallback test as AveCost, so the stock value stays equal to
                ' the new quantity times the new average. From the example above, 6*4 + 4*5 = 44 =
                ' 10*4.4. With no stock on hand, receiving 3 at 5 gives 3*5 = 15.
                sqlFields = sqlFields & "  ,Product.InStkVal = CASE WHEN (isnull(Product.AveCost,0) <=0 or isnull(Product.InStkQty,0) <=0 or isnull(Product.InStkQty,0)+TrnList.Supp <=0) THEN (isnull(Product.InStkQty,0)+TrnList.Supp)*TrnList.PreTaxPrice ELSE isnull(Product.InStkQty,0)*Product.AveCost + TrnList.Supp*TrnList.PreTaxPrice END"
                ' These assignments replace NULL selling prices with 0.
                sqlFields = sqlFields & " ,Product.Price1 = IsNull(Product.Price1,0)"
                sqlFields = sqlFields & " ,Product.Price2 = IsNull(Product.Price2,0)"
                sqlFields = sqlFields & " ,Product.Price3 = IsNull(Product.Price3,0)"
                sqlFields = sqlFields & " ,Product.Price4 = IsNull(Product.Price4,0)"
                sqlFields = sqlFields & " ,Product.Price5 = IsNull(Product.Price5,0)"
                sqlFields = sqlFields & " ,Product.Price6 = IsNull(Product.Price6,0)"
                ' The test compares the incoming Price1 to Price3 with the values stored before
                ' this update. A comparison with a NULL is never true, so a part whose stored
                ' price was NULL is not marked as updated by that column.
                sqlFields = sqlFields & " ,Product.PriceUpdated = CASE WHEN (TrnList.Price1 <> Product.Price1 or TrnList.Price2 <> Product.Price2 or TrnList.Price3 <> Product.Price3) THEN '" & DueDateDT.ToString("dd/MMM/yyyy") & "' ELSE Product.PriceUpdated END"
            End If
            ' Kit manufacturing lines change stock and the audit columns but not the last-purchase
            ' details.
            If KitMfg = 0 Then
                sqlFields = sqlFields & ",Product.LPurDate = CASE WHEN (TrnList.Supp>0) THEN  '" & DueDateDT.ToString("dd/MMM/yyyy") & "' END"
                sqlFields = sqlFields & ",Product.LastSupp = CASE WHEN (TrnList.Supp>0) THEN  '" & SqlQuote(CustomerCode) & "' END"
                ' The invoice number comes from the InvNo option in pbsO. The same value later
                ' decides whether SOInv is updated.
                sqlFields = sqlFields & ",Product.LastGIInvoice = CASE WHEN (TrnList.Supp>0) THEN  '" & SqlQuote(PBS.getO(pbsO, 1, "InvNo")) & "' END"
            End If
            ' LastModified uses PBSDateDT, while the purchase dates in this method use DueDateDT.
            sqlFields = sqlFields & "  ,Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            ' Str puts a leading space before non-negative numbers, so Trim removes it before the
            ' value goes into the SQL text.
            sqlFields = sqlFields & "  ,Product.batchNo = " & Trim(Str(recBatchNo))
            ' The option is accepted either as "1" or as "true" in any letter case.
            If PBS.getO(pbsO, 1, "UpdatePrefSupp") = "1" Or LCase(PBS.getO(pbsO, 1, "UpdatePrefSupp")) = "true" Then
                sqlFields = sqlFields & "  ,Product.PrefSupp = '" & SqlQuote(CustomerCode) & "'"
            End If
            If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                sqlFields = sqlFields & ",Active = 1"
            End If

            ' Part > '.' leaves out blank part codes and any code that sorts at or before '.'.
            ' Only TrnList lines whose part already exists in Product are changed, because of the
            ' inner join.
            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Product on Product.Part = TrnList.Part  where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.Part > '.'"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If
            ' The first-purchase date is set only while FPurDate does not yet hold a valid date,
            ' so it keeps the earliest receipt. Later receipts leave it alone.
            sqlUpdate = "Update Product set Product.FPurDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "' from TrnList inner Join Product on Product.Part = TrnList.Part  where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.PArt > '.' and isDate(Product.FPurDate)= 0"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If

            'Has to Create the ProdGrph 
            sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select TrnList.Part, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList where TrnList.id ='" & SqlQuote(trnID) & "'"
            ' This repeats the month-row creation for the current posting. In a recall, the row
            ' usually exists already from the reversal step, and the not-exists test then inserts
            ' nothing.
            sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and  not exists (Select ProdGrph.Part from ProdGrph where ProdGrph.Part = TrnList.Part and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            End If
            'Update the Value in the ProdGrph
            sqlFields = ""
            sqlFields = sqlFields & " ProdGrph.PurchQty = IsNull(ProdGrph.PurchQty,0) + TrnList.Supp"
            sqlFields = sqlFields & ", ProdGrph.PurchVal = IsNull(ProdGrph.PurchVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
            ' The purchase value is price times quantity and leaves out freight. The LastCost
            ' calculation above, by contrast, includes freight.
            sqlUpdate = "Update ProdGrph set  " & sqlFields & " from TrnList inner Join ProdGrph on ProdGrph.Part = TrnList.Part  where TrnList.id ='" & SqlQuote(trnID) & "' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
            If writeD(sqlUpdate) = False Then
                Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            End If

            ' Product and ProdCsgn are updated by separate statements, so the Product update has
            ' already run when this block starts.
            If CsgnYN And CsgnList > "" Then
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & SqlQuote(CsgnList) & "' from TrnList inner Join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlQuote(trnID) & "'"
                sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and not exists (Select ProdCsgn.Part from ProdCsgn"
                sqlUpdate = sqlUpdate & " where ProdCsgn.Part = TrnList.Part and ProdCsgn.Area ='" & SqlQuote(CsgnList) & "')"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If
                'Now Update the Stock
                sqlFields = ""
                sqlFields = sqlFields & "  ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0) + TrnList.Supp"
                sqlFields = sqlFields & "  ,ProdCsgn.PurQtyMtd = IsNull(ProdCsgn.PurQtyMtd,0) + TrnList.Supp"
                sqlFields = sqlFields & "  ,ProdCsgn.PurQtyYtd = IsNull(ProdCsgn.PurQtyYtd,0) + TrnList.Supp"
                sqlFields = sqlFields & "  ,ProdCsgn.PurValMtd = IsNull(ProdCsgn.PurValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields = sqlFields & "  ,ProdCsgn.PurValYtd = IsNull(ProdCsgn.PurValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                ' Product.AveCost at this point is the new average just written to Product. The
                ' consignment stock is therefore valued at the post-receipt average times its new
                ' quantity.
                sqlFields = sqlFields & "  ,ProdCsgn.InStkVal = (IsNull(ProdCsgn.InStkQty,0) + TrnList.Supp) * Product.AveCost"
                sqlFields = sqlFields & "  ,ProdCsgn.LPurDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                ' Like Product.FPurDate, the consignment first-purchase date is written only when
                ' it is not yet a valid date. LPurDate is overwritten on every posting.
                sqlFields = sqlFields & "  ,ProdCsgn.FPurDate = CASE WHEN (isDate(ProdCsgn.FPurDate)= 0) THEN  '" & DueDateDT.ToString("dd/MMM/yyyy") & "' ELSE ProdCsgn.FPurDate END"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part inner Join Product on Product.Part = ProdCsgn.Part"
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.Part >'.' and Area ='" & SqlQuote(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("TrnList Update:" & PBS.errorMessage)
                End If
                'Has to Create the CsgnGrph 
                sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select TrnList.Part, '" & SqlQuote(CsgnList) & "'," & Year(DueDateDT) & ", " & Month(DueDateDT)
                sqlUpdate = sqlUpdate & " from TrnList"
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "'"
                sqlUpdate = sqlUpdate & " and  not exists (Select CsgnGrph.Part from CsgnGrph where CsgnGrph.Part = TrnList.Part"
                sqlUpdate = sqlUpdate & " and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & SqlQuote(CsgnList) & "')"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("CsgnGrph Update:" & PBS.errorMessage)
                End If
                'Update the Value in the CsgnGrph
                sqlFields = ""
                sqlFields = sqlFields & " CsgnGrph.PurchQty = IsNull(CsgnGrph.PurchQty,0) + TrnList.Supp"
                sqlFields = sqlFields & ", CsgnGrph.PurchVal = IsNull(CsgnGrph.PurchVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from TrnList inner Join CsgnGrph on CsgnGrph.Part = TrnList.Part  where"
                sqlUpdate = sqlUpdate & " TrnList.id ='" & SqlQuote(trnID) & "' and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and Area ='" & SqlQuote(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If
            End If
            ' This copies the on-hand level after posting into the Stktrans rows, so it must run
            ' after the Product update. In a recall only the new lines, where StktransUID is 0,
            ' are refreshed. Otherwise the rows of the current recBatchNo are chosen.
            If Recall = "R" Then
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part inner Join TrnList on TrnList.id = Stktrans.id and TrnList.Part = Stktrans.Part where Stktrans.id ='" & SqlQuote(trnID) & "' "
                sqlUpdate = sqlUpdate & " and TrnList.StktransUID = 0"
            Else
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part where Stktrans.id ='" & SqlQuote(trnID) & "' "
                sqlUpdate = sqlUpdate & " and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
            End If
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
            End If
            ' WHQty takes the same kind of snapshot from the consignment area's stock, chosen by
            ' the same recall or batch rules as InStkQty.
            If CsgnYN = True Then
                If Recall = "R" Then
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part inner Join TrnList on TrnList.id = Stktrans.id and TrnList.Part = Stktrans.Part "
                    sqlUpdate = sqlUpdate & "  where StkTrans.id ='" & SqlQuote(trnID) & "' and ProdCsgn.Area = '" & SqlQuote(CsgnList) & "'"
                    sqlUpdate = sqlUpdate & " and TrnList.StktransUID = 0"
                Else
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
                    sqlUpdate = sqlUpdate & "  where StkTrans.id ='" & SqlQuote(trnID) & "' and ProdCsgn.Area = '" & SqlQuote(CsgnList) & "'"
                    sqlUpdate = sqlUpdate & " and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
                End If
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Stktrans.WHQty Update:" & PBS.errorMessage)
                End If
            End If
            ' Location quantities are kept only when the business option SyncLocationQty is on.
            ' The location comes from Product for ordinary stock and from ProdCsgn for consignment
            ' stock.
            If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                If CsgnYN = False Then
                    ' Distinct keeps a part that appears on several lines from producing duplicate
                    ' location rows in this insert.
                    sqlUpdate = "Insert Into ProdLcn (Part, Location) Select Distinct TrnList.Part, Product.Location from TrnList inner join Product On Product.Part=TrnList.Part "
                    sqlUpdate = sqlUpdate & " where TrnList.ID ='" & SqlQuote(trnID) & "'"
                    sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and not exists (Select ProdLcn.Part from ProdLcn"
                    sqlUpdate = sqlUpdate & " where ProdLcn.Part = Product.Part and ProdLcn.Location = Product.Location )"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("Location Update:" & PBS.errorMessage)
                    End If

                    ' LastUpdated is set from today's date, not from DueDateDT.
                    sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) + TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                    sqlUpdate = sqlUpdate & " from Product inner Join TrnList on Product.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = Product.Part"
                    sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and ProdLcn.Location = Product.Location"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                    End If
                Else
                    ' The new row's Area comes from CsgnFrom, while the ProdCsgn row that supplies
                    ' the Location is chosen by CsgnList.
                    sqlUpdate = "Insert Into ProdLcn (Part, Area, Location) Select Distinct TrnList.Part, '" & SqlQuote(CsgnFrom) & "', ProdCsgn.Location from TrnList inner join ProdCsgn On ProdCsgn.Part=TrnList.Part "
                    sqlUpdate = sqlUpdate & " where TrnList.ID ='" & SqlQuote(trnID) & "'"
                    sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and ProdCsgn.Area = '" & SqlQuote(CsgnList) & "' and not exists (Select ProdLcn.Part from ProdLcn"
                    sqlUpdate = sqlUpdate & " where ProdLcn.Part = ProdCsgn.Part and ProdLcn.Location = ProdCsgn.Location )"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("Location Update:" & PBS.errorMessage)
                    End If

                    ' Stock is added to the location row whose Location matches the part's
                    ' ProdCsgn location in the CsgnList area.
                    sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) + TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                    sqlUpdate = sqlUpdate & " from ProdCsgn inner Join TrnList on ProdCsgn.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = ProdCsgn.Part"
                    sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and ProdLcn.Location = ProdCsgn.Location and ProdCsgn.Area = '" & SqlQuote(CsgnList) & "'"
                    If writeD(sqlUpdate) = False Then
                        Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                    End If
                End If
            End If
            ' This test is narrower than the GITfr <> 1 test above. For example, a GITfr of 2
            ' updates Product costs but leaves the supplier cross-reference alone.
            If GITfr = 0 And DontUpdateSupplier = False Then
                ' A cross-reference row for this supplier (CustomerCode), part and supplier part
                ' number (RefPart) is created first, so that the update below always finds a row.
                sqlUpdate = "Insert into ProdAlt (SuppCode, SuppProd, SuppPart)"
                sqlUpdate = sqlUpdate & " Select '" & SqlQuote(CustomerCode) & "',TrnList.Part, TrnList.RefPart"
                sqlUpdate = sqlUpdate & " from TrnList where TrnList.id ='" & SqlQuote(trnID) & "'"
                sqlUpdate = sqlUpdate & " and not exists (Select SuppCode from ProdAlt"
                sqlUpdate = sqlUpdate & " where ProdAlt.SuppProd = TrnList.Part and ProdAlt.SuppPart = TrnList.RefPart and ProdAlt.SuppCode = '" & SqlQuote(CustomerCode) & "' )"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("BackOrder Update:" & PBS.errorMessage)
                End If
                sqlFields = ""
                ' The supplier's last cost, date and invoice are overwritten with this receipt's
                ' values. SuppFOB follows the price only when UpdateCurrentCost is set.
                sqlFields = sqlFields & "ProdAlt.SuppCost = TrnList.PreTaxPrice"
                sqlFields = sqlFields & ",ProdAlt.SuppDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlFields = sqlFields & ",ProdAlt.SuppInv = '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "InvNo"))) & "'"
                If UpdateCurrentCost Then
                    sqlFields = sqlFields & ",ProdAlt.SuppFOB =TrnList.PreTaxPrice"
                End If
                sqlUpdate = "Update ProdAlt Set " & sqlFields & " from TrnList inner Join ProdAlt on ProdAlt.SuppProd = TrnList.Part "
                sqlUpdate = sqlUpdate & " where trnList.ID = '" & SqlQuote(trnID) & "' and ProdAlt.SuppPart = TrnList.RefPart and ProdAlt.SuppCode = '" & SqlQuote(CustomerCode) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("ProdAlt Update:" & PBS.errorMessage)
                End If

            End If
            ' SOInv is updated only when the options carry an invoice number that is not blank.
            If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then
                'Update the SOInv Line with Order Number and Filled Quantity
                sqlFields = ""
                sqlFields = sqlFields & " OrderNumber = '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNumber"))) & "'"
                sqlFields = sqlFields & ",InvoiceNumber = '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "InvNo"))) & "'"
                sqlFields = sqlFields & ",DateSupplied ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlFields = sqlFields & ",QtySupplied = TrnList.Supp"
                sqlFields = sqlFields & ",PriceSupplied = TrnList.PreTaxPrice"
                sqlFields = sqlFields & ",Status ='GI'"
                ' Rows are found by the OrderNo option, the part and the SuppCode option.
                ' OrderNumber is then written from the separate OrderNumber option.
                sqlUpdate = "Update SOInv set " & sqlFields & " from TrnList inner Join SOInv on SOInv.OrderNumber = '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and SOInv.Part = TrnList.Part and SOInv.SuppCode = '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("SOInv Update:" & PBS.errorMessage)
                End If
            End If

            ' True is reached only after every statement chosen above reported success through
            ' writeD.
            Return True
        Catch ex As Exception
            ' ex.Message already holds the step label plus the writeD message, and it replaces
            ' PBS.errorMessage for the caller.
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
