' Posts the stock effects of building the kits listed on one transaction, identified by trnID, by
' sending a fixed sequence of SQL statements through writeD. It first prices each kit line from
' its components. It then draws the components out of Product and the monthly ProdGrph totals, and
' out of ProdCsgn and CsgnGrph when consignment is on. Finally it adds the built kits into stock
' at that price and recosts the lines. Shared fields such as sqlUpdate, sqlFields, trnID,
' InvoiceNo, DueDateDT and the Csgn settings carry the inputs, and the first rows of the settings
' tables switch optional columns and steps. The statements must run in order, because later ones
' read the KitCost, stock and average cost that earlier ones write.
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl

Partial Public Class UpdateInvoice

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal; for
    ''' example it's becomes it''s.
    ''' </summary>
    Private Function QuoteSql(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Returns True when every statement succeeds. The first failing writeD throws with a label
    ''' naming the step, and the catch copies the message into PBS.errorMessage and returns False,
    ''' so statements sent before the failure are not undone by this method.
    ''' </summary>
    Private Function UpdateKitsSQL() As Boolean
        Try
            'Fifth make the update function

            sqlUpdate = ""
            '----------------Get Total Value of Product
            sqlUpdate = sqlUpdate & "WITH TrnSupp as "
            ' Builds one row per kit line (Lne) of this transaction, summing KitQty*AveCost over
            ' the kit's component products, and isnull turns an empty sum into 0. For example,
            ' components of 2 at cost 3 and 1 at cost 10 give a KitTotal of 16.
            sqlUpdate = sqlUpdate & " (SELECT Lne,TrnList.Part, isnull(SUM(KitQty*AveCost) ,0) as KitTotal FROM TrnList"
            sqlUpdate = sqlUpdate & " INNER JOIN Kit ON TrnList.Part = Kit.KitCode "
            sqlUpdate = sqlUpdate & " INNER JOIN Product ON Product.Part=Kit.KitPart"
            sqlUpdate = sqlUpdate & " WHERE TrnList.id ='" & QuoteSql(trnID) & "' GROUP BY TrnList.Lne,TrnList.Part)"
            ' Only lines whose Part is a kit code appear in TrnSupp, so other lines keep the
            ' KitCost they already had, and later steps pick kit lines by KitCost > -1. This must
            ' run first because every later kit step reads the KitCost set here.
            sqlUpdate = sqlUpdate & " Update TrnList SET TrnList.KitCost= TrnSupp.KitTotal"
            sqlUpdate = sqlUpdate & " From TrnList inner Join TrnSupp on TrnList.Lne = TrnSupp.Lne"
            sqlUpdate = sqlUpdate & " where TrnList.id ='" & QuoteSql(trnID) & "'"
            ' The text before the colon names the failing step in the stored error message.
            If writeD(sqlUpdate) = False Then Throw New System.Exception("KitCost Update:" & PBS.errorMessage)

            '-----------------------------------------------------------------------------------------------


            'KitInstkQty
            sqlFields = ""
            ' The SET list for component stock lowers the quantity by the units used and raises
            ' the month and year usage totals by the same amount.
            sqlFields = sqlFields & " Product.InstkQty = Product.InStkQty - KitUse.UseQty "
            sqlFields = sqlFields & ",Product.UseQtyMtd = Product.UseQtyMtd + KitUse.UseQty "
            sqlFields = sqlFields & ",Product.UseQtyYtd = Product.UseQtyYtd + KitUse.UseQty "
            ' Settings come from the first row of the business info table; when SalesIncludeUsage
            ' is on, usage is also counted as sales.
            If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                sqlFields = sqlFields & ",Product.SalQtyMtd = Product.SalQtyMtd + KitUse.UseQty "
                sqlFields = sqlFields & ",Product.SalQtyYtd = Product.SalQtyYtd + KitUse.UseQty "
            End If
            ' SET expressions read the values from before the update, so the new quantity is
            ' written out again here to value the remaining stock at the component's average cost.
            sqlFields = sqlFields & ", Product.InStkVal = (Product.InStkQty - KitUse.UseQty)*Product.AveCost"
            ' LastModified uses PBSDateDT, while the graph periods below use DueDateDT, and the
            ' month abbreviation follows the current culture.
            sqlFields = sqlFields & ", Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            If PbsinfoDS.Tables(0).Rows(0)("ActivePartsOnly") = True Then
                sqlFields = sqlFields & ",Active = 1"
            End If

            ' One row per component, so a part used by several kit lines is counted in full.
            Dim kitUse As String = " from (Select Kit.KitPart, SUM(TrnList.Supp * Kit.KitQty) as UseQty from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & QuoteSql(trnID) & "' group by Kit.KitPart) as KitUse"
            ' kitUse starts with " from", so appending it completes an UPDATE…FROM over
            ' per-component totals; the same text is reused for ProdGrph, ProdCsgn and CsgnGrph
            ' below. For example, two lines of one kit with Supp 3 and 2, whose component has
            ' KitQty 4, give that part a UseQty of (3+2)*4 = 20.
            sqlUpdate = "Update Product set " & sqlFields & kitUse & " inner join Product on Product.Part = KitUse.KitPart"
            If writeD(sqlUpdate) = False Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)

            ' Update the ProdGrph record for Instock Qty
            sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select Distinct Kit.KitPart, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & QuoteSql(trnID) & "' and TrnList.Part >'.'"
            sqlUpdate = sqlUpdate & " and not exists (Select ProdGrph.Part from ProdGrph where ProdGrph.Part = Kit.KitPart and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
            If writeD(sqlUpdate) = False Then Throw New System.Exception("ProdCsgn Update:" & PBS.errorMessage)

            sqlFields = ""
            ' Adds the period's usage, and also sales when SalesIncludeUsage is on.
            sqlFields = sqlFields & " ProdGrph.UsageQty = ProdGrph.UsageQty + KitUse.UseQty"
            If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                sqlFields = sqlFields & ", ProdGrph.SalesQty = ProdGrph.SalesQty + KitUse.UseQty"
            End If

            ' This is restricted to DueDateDT's period; a part with no row for that period would
            ' be skipped by the inner join, which is why the insert runs first.
            sqlUpdate = "Update ProdGrph set  " & sqlFields & kitUse & " inner join ProdGrph on ProdGrph.Part = KitUse.KitPart where ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
            If writeD(sqlUpdate) = False Then Throw New System.Exception("ProdGrph Update:" & PBS.errorMessage)

            'If the Consignment option used then, Update the ProdCsgn for Instock Qty
            If CsgnYN = True Then
                ' Consignment mirror of the steps above for area CsgnList: ensure each component
                ' has a ProdCsgn row, then draw the stock from it.
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select Distinct Kit.KitPart, '" & QuoteSql(CsgnList) & "' from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & QuoteSql(trnID) & "'"
                sqlUpdate = sqlUpdate & " and not exists (Select ProdCsgn.Part from ProdCsgn where ProdCsgn.Part = Kit.KitPart and ProdCsgn.Area = '" & QuoteSql(CsgnList) & "' )"
                If writeD(sqlUpdate) = False Then Throw New System.Exception("ProdCsgn Update:" & PBS.errorMessage)

                sqlFields = ""
                sqlFields = sqlFields & " ProdCsgn.InstkQty = ProdCsgn.InStkQty -KitUse.UseQty "
                sqlFields = sqlFields & ",ProdCsgn.UseQtyMtd = ProdCsgn.UseQtyMtd + KitUse.UseQty "
                sqlFields = sqlFields & ",ProdCsgn.UseQtyYtd = ProdCsgn.UseQtyYtd + KitUse.UseQty "
                If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                    sqlFields = sqlFields & ",ProdCsgn.SalQtyMtd = ProdCsgn.SalQtyMtd + KitUse.UseQty "
                    sqlFields = sqlFields & ",ProdCsgn.SalQtyYtd = ProdCsgn.SalQtyYtd + KitUse.UseQty "
                End If
                ' Consignment stock is valued at the product's average cost, which is why Product
                ' is also joined into this update.
                sqlFields = sqlFields & ", ProdCsgn.InStkVal = (ProdCsgn.InStkQty - KitUse.UseQty)*Product.AveCost"

                sqlUpdate = "Update ProdCsgn set " & sqlFields & kitUse & " inner join ProdCsgn on ProdCsgn.Part = KitUse.KitPart inner join Product on Product.Part = KitUse.KitPart where ProdCsgn.Area = '" & QuoteSql(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)

                ' Update the CsgnGrph record for Instock Qty
                sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select Distinct Kit.KitPart, '" & QuoteSql(CsgnList) & "', " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & QuoteSql(trnID) & "' and TrnList.Part >'.'"
                sqlUpdate = sqlUpdate & " and not exists (Select CsgnGrph.Part from CsgnGrph where CsgnGrph.Part = Kit.KitPart and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & QuoteSql(CsgnList) & "')"
                If writeD(sqlUpdate) = False Then Throw New System.Exception("ProdCsgn Update:" & PBS.errorMessage)

                sqlFields = ""
                sqlFields = sqlFields & " CsgnGrph.UsageQty = CsgnGrph.UsageQty  + KitUse.UseQty"
                If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                    sqlFields = sqlFields & ", CsgnGrph.SalesQty = CsgnGrph.SalesQty  + KitUse.UseQty"
                End If
                ' Adds the usage, and the sales when enabled, to the area's row for DueDateDT's
                ' period.
                sqlUpdate = "Update CsgnGrph set  " & sqlFields & kitUse & " inner Join CsgnGrph on CsgnGrph.Part = KitUse.KitPart  where CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & QuoteSql(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then Throw New System.Exception("CsgnGrph Update:" & PBS.errorMessage)
            End If

            'THE KITS OF ANY ITEMS ON THE ORDER
            'Kit to be placed in the consignment area
            If PbsinfoDS.Tables(0).Rows(0)("SupressKitTrn") = False Then
                ' Writes one movement row per component of each kit line, all under the ID 'KM'
                ' plus the trimmed invoice number, with the customer code from pbsO as the
                ' Reference. The step is skipped when SupressKitTrn is set.
                sqlUpdate = "Insert Into Stktrans (ID,Lne,Reference,OrderNo,InvNo,DueDate,TrnType,Part,Supp,Cost,InstkQty,BatchNo,EnteredFrom,FromArea,ToArea) "
                sqlUpdate = sqlUpdate & " Select 'KM" & QuoteSql(Trim(InvoiceNo)) & "'"
                sqlUpdate = sqlUpdate & ",TrnList.Lne"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(Trim(PBS.getO(pbsO, 1, "CustCode"))) & "'"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(Trim(InvoiceNo)) & "'"
                sqlUpdate = sqlUpdate & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlUpdate = sqlUpdate & ",'KM'"
                sqlUpdate = sqlUpdate & ",TrnList.Part"
                ' The quantity is negative because stock leaves: a kit line with Supp 3 whose
                ' component has KitQty 2 records -6, costed at AveCost*KitQty.
                sqlUpdate = sqlUpdate & ",TrnList.Supp*Kit.KitQty*-1"
                sqlUpdate = sqlUpdate & ",Product.AveCost*Kit.KitQty"
                ' Product here is the component, already reduced above, so this is its quantity
                ' after the draw.
                sqlUpdate = sqlUpdate & ",Product.InStkQty"
                sqlUpdate = sqlUpdate & "," & recBatchNo
                sqlUpdate = sqlUpdate & ",'IE'"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(CsgnFrom) & "'"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(CsgnTo) & "'"
                sqlUpdate = sqlUpdate & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join Product on Product.Part = Kit.KitPart where TrnList.id ='" & QuoteSql(trnID) & "'"

                If writeD(sqlUpdate) = False Then Throw New System.Exception("Kit Trn Update:" & PBS.errorMessage)
            End If

            'THE KITS FO EACH RECORD WITH A NON BLANK PART ON THE ORDER
            'Kit to be placed in the consignment area
            sqlFields = ""
            ' Adds the built kits to the kit product's own stock and sets its current and last
            ' cost to the price computed at the start. Only kit lines, those with KitCost > -1,
            ' match.
            sqlFields = sqlFields & " Product.InstkQty = Product.InStkQty + TrnList.Supp "
            sqlFields = sqlFields & " ,Product.CurrCost = TrnList.KitCost"
            sqlFields = sqlFields & " ,Product.LastCost = TrnList.KitCost"
            ' Blends the stock already held at AveCost with Supp units at KitCost. For
            ' example, InStkQty 6 before the update, Supp 4, AveCost 5 and KitCost 8 give (6*5 + 4*8)/10 = 6.2.
            ' It falls back to KitCost when there is no usable average or fewer than one unit
            ' of earlier stock.
            sqlFields = sqlFields & " ,Product.AveCost = CASE WHEN (AveCost<=0 or InStkQty <1) THEN TrnList.KitCost ELSE (InStkQty*AveCost + TrnList.Supp*KitCost)/(InStkQty+TrnList.Supp)  END"
            sqlFields = sqlFields & ", Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            If PbsinfoDS.Tables(0).Rows(0)("ActivePartsOnly") = True Then
                sqlFields = sqlFields & ",Active = 1"
            End If

            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & QuoteSql(trnID) & "'"
            sqlUpdate = sqlUpdate & " and TrnList.KitCost > -1"
            If writeD(sqlUpdate) = False Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)
            ' Valued in a statement of its own, so it sees the quantity and cost set above.
            sqlUpdate = "Update Product set Product.InStkVal = Product.InStkQty*Product.AveCost from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & QuoteSql(trnID) & "' and TrnList.KitCost > -1"
            If writeD(sqlUpdate) = False Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)

            'If the Consignment option used then, Update the ProdCsgn for Instock Qty
            If CsgnYN = True Then
                ' Creates the area's ProdCsgn row for each kit part that lacks one, so the update
                ' after it has a row to join.
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & QuoteSql(CsgnList) & "' from TrnList where TrnList.id ='" & QuoteSql(trnID) & "' and TrnList.KitCost > -1"
                sqlUpdate = sqlUpdate & " and not exists (Select ProdCsgn.Part from ProdCsgn"
                sqlUpdate = sqlUpdate & " where ProdCsgn.Area = '" & QuoteSql(CsgnList) & " ' and ProdCsgn.Part = TrnList.Part )"
                If writeD(sqlUpdate) = False Then Throw New System.Exception("ProdCsgn Update:" & PBS.errorMessage)

                sqlFields = ""
                sqlFields = sqlFields & " ProdCsgn.InstkQty = ProdCsgn.InStkQty + TrnList.Supp "
                sqlFields = sqlFields & " ,ProdCsgn.CurrCost = TrnList.KitCost"
                sqlFields = sqlFields & " ,ProdCsgn.LastCost = TrnList.KitCost"
                ' Uses the same weighted blend as for Product, except that the fallback to KitCost
                ' also applies when the area held exactly one unit. For example, InStkQty 1,
                ' AveCost 5, Supp 1 and KitCost 8 give 8 rather than 6.5.
                sqlFields = sqlFields & " ,ProdCsgn.AveCost = CASE WHEN (AveCost<=0 or InStkQty <=1) THEN TrnList.KitCost ELSE (InStkQty*AveCost + TrnList.Supp*KitCost)/(InStkQty+TrnList.Supp)  END"

                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part"
                sqlUpdate = sqlUpdate & " where ProdCsgn.Area = '" & QuoteSql(CsgnList) & " ' and TrnList.id ='" & QuoteSql(trnID) & "' and TrnList.KitCost > -1 "
                If writeD(sqlUpdate) = False Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)
                ' Valued in a separate statement, as for Product, so the new quantity and average
                ' are used.
                sqlUpdate = "Update ProdCsgn set ProdCsgn.InStkVal = ProdCsgn.InStkQty*ProdCsgn.AveCost from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part"
                sqlUpdate = sqlUpdate & " where ProdCsgn.Area = '" & QuoteSql(CsgnList) & " ' and TrnList.id ='" & QuoteSql(trnID) & "' and TrnList.KitCost > -1 "
                If writeD(sqlUpdate) = False Then Throw New System.Exception("Kit Update:" & PBS.errorMessage)
            End If

            If PbsinfoDS.Tables(0).Rows(0)("SupressKitTrn") = False Then
                ' Movement rows for the kits themselves record a positive Supp at KitCost, with
                ' Product.InStkQty already including the added units.
                sqlUpdate = "Insert Into Stktrans (ID,Lne,Reference,OrderNo,InvNo,DueDate,TrnType,Part,Supp,Cost,InstkQty,BatchNo,EnteredFrom,FromArea,ToArea) "
                sqlUpdate = sqlUpdate & " Select 'KM" & QuoteSql(Trim(InvoiceNo)) & "'"
                sqlUpdate = sqlUpdate & ",TrnList.Lne"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(Trim(PBS.getO(pbsO, 1, "CustCode"))) & "'"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(Trim(InvoiceNo)) & "'"
                sqlUpdate = sqlUpdate & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlUpdate = sqlUpdate & ",'KM'"
                sqlUpdate = sqlUpdate & ",TrnList.Part"
                sqlUpdate = sqlUpdate & ",TrnList.Supp"
                sqlUpdate = sqlUpdate & ",TrnList.KitCost"
                sqlUpdate = sqlUpdate & ",Product.InStkQty"
                sqlUpdate = sqlUpdate & "," & recBatchNo
                sqlUpdate = sqlUpdate & ",'IE'"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(CsgnFrom) & "'"
                sqlUpdate = sqlUpdate & ",'" & QuoteSql(CsgnTo) & "'"
                sqlUpdate = sqlUpdate & " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & QuoteSql(trnID) & "'"
                sqlUpdate = sqlUpdate & " and TrnList.KitCost > -1"

                If writeD(sqlUpdate) = False Then Throw New System.Exception("Kit Trn Update:" & PBS.errorMessage)
            End If

            'This is to update the InStkQty in Stktrans after any order has been "IE"
            If PbsinfoDS.Tables(0).Rows(0)("SupressKitTrn") = False Then


                ' Overwrites InStkQty on every Stktrans row with this ID using the current Product
                ' quantity of that row's Part, so the rows inserted above show stock after all the
                ' updates.
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part"
                sqlUpdate = sqlUpdate & " where Stktrans.id ='KM" & QuoteSql(Trim(InvoiceNo)) & "'"

                If writeD(sqlUpdate) = False Then Throw New System.Exception("Stktrans.InStkQty:" & PBS.errorMessage)

                If CsgnYN = True Then
                    ' WHQty takes the part's quantity held in the consignment area.
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
                    sqlUpdate = sqlUpdate & " where Stktrans.id = 'KM" & QuoteSql(Trim(InvoiceNo)) & "' and ProdCsgn.Area = '" & QuoteSql(CsgnList) & "' "
                    If writeD(sqlUpdate) = False Then Throw New System.Exception("Stktrans.WHQty Update:" & PBS.errorMessage)
                End If


            End If
            ' Recosts kit lines at the kit product's new average cost. For example, AveCost 6.2
            ' and Supp 4 give a Cost of 24.8, and with PreTaxPrice 10 the Profit is 40 - 24.8 =
            ' 15.2.
            sqlUpdate = "Update TrnList set TrnList.Cost = Product.AveCost*TrnList.Supp, TrnList.Profit= (TrnList.PreTaxPrice*Supp) - (Product.AveCost*TrnList.Supp)"
            sqlUpdate = sqlUpdate & " from TrnList inner Join Product on Product.Part = TrnList.Part"
            sqlUpdate = sqlUpdate & " where  TrnList.id ='" & QuoteSql(trnID) & "' and TrnList.KitCost > -1 "
            If writeD(sqlUpdate) = False Then Throw New System.Exception("Kit ReCost:" & PBS.errorMessage)

            ' Reached only when every statement has reported success.
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
