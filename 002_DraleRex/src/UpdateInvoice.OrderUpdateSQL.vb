' Settles stock records for an invoice's lines with a fixed sequence of set-based SQL statements
' keyed on trnID. Each statement joins TrnList to the Stktrans row it points at, and from there to
' Product and, when CsgnYN is set, to ProdCsgn. The BOSystem setting picks the path: either the
' unfilled quantity stays on the original Stktrans line, or those lines are deleted and the
' remainder is reinserted as 'BO' rows with back-order totals kept on Product. The statements
' share sqlFields and sqlUpdate and must run in the written order, because earlier updates read
' Stktrans values that later statements overwrite or delete.
Imports DraleRex.PBS
Partial Public Class UpdateInvoice

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' SQL literal; for example, it's
    ''' becomes it''s.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Returns True only when every statement ran. The first writeD that returns False throws with
    ''' a label naming its step, and no later statement runs.
    ''' </summary>
    Private Function OrderUpdateSQL() As Boolean
        Try
            If InfoDS.Tables(0).Rows(0)("BOSystem") = False Then
                sqlFields = ""
                ' The customer-order total loses the quantity on the linked Stktrans line and
                ' regains what is still back-ordered. For example, CustOrdQty 10, Stktrans.Ord 4
                ' and TrnList.BkOrd 1 give 10 - 4 + 1 = 7. IsNull counts a missing total as 0.
                sqlFields += "  Product.CustOrdQty = IsNull(Product.CustOrdQty,0) - Stktrans.Ord + TrnList.BkOrd"
                sqlFields += "  ,Product.CustOrdVal = IsNull(Product.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price + TrnList.BkOrd*TrnList.Price"
                ' In an UPDATE, right-hand column references read the row as it was before the
                ' statement, so LocalQty and LocalVal repeat the CustOrdQty change.
                sqlFields += "  ,Product.LocalQty = IsNull(Product.InStkQty,0) - (IsNull(Product.CustOrdQty,0) - Stktrans.Ord + TrnList.BkOrd) - IsNull(Product.JCOrdQty,0)"
                ' Continuing the example, with InStkQty 20 and JCOrdQty 3, LocalQty becomes 20 - 7
                ' - 3 = 10, and LocalVal is 10 times AveCost.
                sqlFields += "  ,Product.LocalVal = (IsNull(Product.InStkQty,0) - (IsNull(Product.CustOrdQty,0) - Stktrans.Ord + TrnList.BkOrd) - IsNull(Product.JCOrdQty,0))* Product.AveCost"
                sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join Product on Product.Part = Stktrans.Part"
                ' StktransUID > 0 limits the change to invoice lines linked to an existing order
                ' line.
                sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0"
                If writeD(sqlUpdate) = False Then Throw New Exception("Order Update:" & errorMessage)

                ' The consignment row gets the same order adjustment, but only where Area equals
                ' CsgnList.
                If CsgnYN = True Then
                    sqlFields = ""
                    sqlFields += "  ProdCsgn.CustOrdQty = IsNull(ProdCsgn.CustOrdQty,0) - Stktrans.Ord + TrnList.BkOrd"
                    sqlFields += "  ,ProdCsgn.CustOrdVal = IsNull(ProdCsgn.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price + TrnList.BkOrd*TrnList.Price"
                    sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join ProdCsgn on ProdCsgn.Part = Stktrans.Part"
                    sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0 and Area ='" & SqlQuote(CsgnList) & "'"
                    If writeD(sqlUpdate) = False Then Throw New Exception("Order Csgn Update:" & errorMessage)
                End If

                ' This must come after the Product and ProdCsgn updates, because they read the old
                ' Stktrans.Ord that is replaced here by the back-ordered quantity.
                sqlUpdate = "Update Stktrans set Stktrans.Ord = TrnList.BkOrd, Stktrans.Supp=TrnList.BkOrd, Stktrans.BkOrd=0"
                sqlUpdate += " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
                sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0"
                If writeD(sqlUpdate) = False Then Throw New Exception("Order Stktrans Update:" & errorMessage)

                ' A fully supplied line now has Ord and Supp both 0 and is removed. Partly filled
                ' lines stay, holding their remainder.
                sqlUpdate = "DELETE Stktrans"
                sqlUpdate += " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
                sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0 and Stktrans.Ord=0 and Stktrans.Supp=0 "
                If writeD(sqlUpdate) = False Then Throw New Exception("Order Stktrans Delete:" & errorMessage)

            Else
                sqlFields = ""
                ' On this path the whole original order quantity leaves the customer-order totals,
                ' because the unfilled part is counted as a back order instead.
                sqlFields += "  Product.CustOrdQty = IsNull(Product.CustOrdQty,0) - Stktrans.Ord"
                sqlFields += "  ,Product.CustOrdVal = IsNull(Product.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price"
                sqlFields += "  ,Product.LocalQty = IsNull(Product.InStkQty,0) - (IsNull(Product.CustOrdQty,0) - Stktrans.Ord) - IsNull(Product.JCOrdQty,0)"
                sqlFields += "  ,Product.LocalVal = (IsNull(Product.InStkQty,0) - (IsNull(Product.CustOrdQty,0) - Stktrans.Ord) - IsNull(Product.JCOrdQty,0))* Product.AveCost"
                sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join Product on Product.Part = Stktrans.Part"
                sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0"
                If writeD(sqlUpdate) = False Then Throw New Exception("BackOrder Stktrans:" & errorMessage)

                sqlFields = ""
                sqlFields += " Product.BkOrdQty = IsNull(Product.BkOrdQty,0) + TrnList.BkOrd"
                sqlFields += "  ,Product.BkOrdVal = IsNull(Product.BkOrdVal,0) + TrnList.BkOrd*TrnList.Price"
                sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join Product on Product.Part = Stktrans.Part"
                ' The filter is TrnList.BkOrd > 0, so only lines that still owe something change
                ' BkOrdQty. The inner join to Stktrans is still required.
                sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.BkOrd >0"
                If writeD(sqlUpdate) = False Then Throw New Exception("Order Update:" & errorMessage)

                If CsgnYN = True Then
                    sqlFields = ""
                    sqlFields += "  ProdCsgn.CustOrdQty = IsNull(ProdCsgn.CustOrdQty,0) - Stktrans.Ord"
                    sqlFields += "  ,ProdCsgn.CustOrdVal = IsNull(ProdCsgn.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price"
                    sqlFields += "  ,ProdCsgn.BkOrdQty = IsNull(ProdCsgn.BkOrdQty,0) + TrnList.BkOrd"
                    sqlFields += "  ,ProdCsgn.BkOrdVal =IsNull( ProdCsgn.BkOrdVal,0) + TrnList.BkOrd*TrnList.Price"
                    sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join ProdCsgn on ProdCsgn.Part = Stktrans.Part"
                    sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0 and Area ='" & SqlQuote(CsgnList) & "'"
                    If writeD(sqlUpdate) = False Then Throw New Exception("Order Csgn Update:" & errorMessage)

                    sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0"

                    sqlFields = ""
                    sqlFields += "ProdCsgn.BkOrdQty = IsNull(ProdCsgn.BkOrdQty,0) + Stktrans.BkOrd"
                    sqlFields += " ,ProdCsgn.BkOrdVal = IsNull(ProdCsgn.BkOrdVal,0) + Stktrans.BkOrd*Stktrans.Price"
                    sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join ProdCsgn on ProdCsgn.Part = Stktrans.Part"
                    sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.BkOrd >0"
                End If

                ' Every linked order line is deleted whatever remains on it, and the remainder is
                ' recreated below as BO rows. This must follow the updates that read Stktrans.Ord
                ' and Price.
                sqlUpdate = "DELETE Stktrans"
                sqlUpdate += " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
                sqlUpdate += " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0 "
                If writeD(sqlUpdate) = False Then Throw New Exception("Order Stktrans Delete:" & errorMessage)

                ' The column list and the SELECT list below match by position, so adding or moving
                ' a column means changing both.
                sqlFields = "ID,TrnType,Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit"
                sqlFields += ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax"
                sqlFields += ",Reference,OrderNo,InvNo,PackSlip,DueDate,SalesMan,DeptCode,UserID,TaxStatus"
                sqlFields += ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"
                sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"
                ' All back-order rows for this invoice share the ID 'BO' plus the trimmed invoice
                ' number and differ by Lne. Ord and Supp are 0, and BkOrd holds the unfilled
                ' quantity.
                sqlUpdate += " Select 'BO" & SqlQuote(Trim(InvoiceNo)) & "'"
                sqlUpdate += ",'BO'"
                sqlUpdate += ",TrnList.Lne"
                sqlUpdate += ",TrnList.Part"
                sqlUpdate += ",TrnList.[Desc]"
                sqlUpdate += ",0"
                sqlUpdate += ",0"
                sqlUpdate += ",TrnList.BkOrd"
                sqlUpdate += ",TrnList.TaxCode"
                sqlUpdate += ",TrnList.RefPrice"
                sqlUpdate += ",TrnList.Disc"
                sqlUpdate += ",TrnList.Price"
                sqlUpdate += ",TrnList.Nett"
                sqlUpdate += ",TrnList.Cost"
                sqlUpdate += ",TrnList.Profit"
                sqlUpdate += ",TrnList.SerialNo"
                sqlUpdate += ",TrnList.RefNote"
                sqlUpdate += ",TrnList.PartsLabour"
                sqlUpdate += ",TrnList.PreTaxPrice"
                sqlUpdate += ",TrnList.TaxPrice"
                sqlUpdate += ",TrnList.Freight"
                sqlUpdate += ",TrnList.SalesTax"
                ' Row 1 of pbsO supplies header values as literals, so every inserted row gets the
                ' same customer code (in Reference), order number, pack slip, salesman, department
                ' and user.
                sqlUpdate += ",'" & SqlQuote(Trim(getO(pbsO, 1, "CustCode"))) & "'"
                sqlUpdate += ",'" & SqlQuote(Trim(getO(pbsO, 1, "OrderNo"))) & "'"
                sqlUpdate += ",'" & SqlQuote(Trim(InvoiceNo)) & "'"
                sqlUpdate += ",'" & SqlQuote(Trim(getO(pbsO, 1, "PackSlip"))) & "'"
                sqlUpdate += ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlUpdate += ",'" & SqlQuote(Trim(getO(pbsO, 1, "SalesMan"))) & "'"
                sqlUpdate += ",'" & SqlQuote(Trim(getO(pbsO, 1, "DeptCode"))) & "'"
                sqlUpdate += ",'" & SqlQuote(Trim(getO(pbsO, 1, "UserID"))) & "'"
                ' TaxStatus keeps only the first character of TaxNumber.
                sqlUpdate += ",'" & SqlQuote(Left(getO(pbsO, 1, "TaxNumber"), 1)) & "'"
                sqlUpdate += "," & Hour(Now)
                sqlUpdate += "," & recBatchNo
                sqlUpdate += ",'IE'"
                sqlUpdate += ",'" & SqlQuote(CsgnFrom) & "'"
                sqlUpdate += ",'" & SqlQuote(CsgnTo) & "'"
                ' The inner join to Product drops any line whose part has no Product row.
                sqlUpdate += " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlQuote(trnID) & "'"
                sqlUpdate += " and TrnList.BkOrd > 0"
                If writeD(sqlUpdate) = False Then Throw New Exception("BackOrder Update:" & errorMessage)

            End If

            ' On both paths this removes this customer's pbstrans rows with ids starting with CO
            ' that no longer match any Stktrans id.
            sqlUpdate = "Delete pbstrans from pbstrans left join stktrans on pbstrans.id=stktrans.id where pbstrans.custcode = '" & SqlQuote(Trim(getO(pbsO, 1, "CustCode"))) & "' and pbstrans.id like 'CO%' and stktrans.id is null"
            If writeD(sqlUpdate) = False Then Throw New Exception("Order Deletion:" & errorMessage)

            OrderUpdateSQL = True
        Catch ex As Exception
            ' ex.Message already joins the step label with whatever errorMessage held when writeD
            ' failed.
            errorMessage = ex.Message
            OrderUpdateSQL = False
        End Try

    End Function

End Class
