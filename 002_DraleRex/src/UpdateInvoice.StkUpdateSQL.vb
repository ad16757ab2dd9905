' Posts the invoice lines held in the TrnList work table under trnID into the stock,
' sales-history, consignment, location and pack-slip tables. It does this by building T-SQL text
' in the shared fields sqlFields and sqlUpdate and passing each statement to writeD. StkUpdateSQL
' runs a fixed sequence of statements in which later steps read what earlier ones wrote: product
' totals feed the margin percentages, and the reduced Product.InStkQty is copied onto Stktrans
' rows. TrnUpdateSQL separately copies the same TrnList lines into Stktrans, adding header values
' read from pbsO. Both stop at the first failed statement and report it by returning False, with a
' step label and the writeD message in PBS.errorMessage.
Option Strict Off
Option Explicit On

Imports System.Data


Partial Public Class UpdateInvoice

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal, so O'Neil
    ''' becomes O''Neil; Nothing becomes an empty string rather than raising.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns True only when every statement succeeds; otherwise it returns False with the failing
    ''' step's label in PBS.errorMessage. Statements already written before the failure are not
    ''' undone by this method.
    ''' </summary>
    Private Function StkUpdateSQL() As Boolean

        Try

            ' In an UPDATE every right-hand side reads the row as it was before the statement, so
            ' LocalQty and InStkVal subtract TrnList.Supp again instead of reading the new
            ' InStkQty. Example: InStkQty 10, Supp 3, CustOrdQty 2, JCOrdQty 1 gives InStkQty 7,
            ' LocalQty 4 and InStkVal 7 * AveCost.
            sqlFields = ""
            sqlFields = sqlFields & "  Product.InStkQty = IsNull(Product.InStkQty,0) - TrnList.Supp"
            sqlFields = sqlFields & "  ,Product.SalQtyMtd = IsNull(Product.SalQtyMtd,0) + TrnList.Supp"
            sqlFields = sqlFields & "  ,Product.SalQtyYtd = IsNull(Product.SalQtyYtd,0) + TrnList.Supp"
            sqlFields = sqlFields & "  ,Product.SalValMtd = IsNull(Product.SalValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
            sqlFields = sqlFields & "  ,Product.SalValYtd = IsNull(Product.SalValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
            sqlFields = sqlFields & "  ,Product.PftValMtd = IsNull(Product.PftValMtd,0) + TrnList.Profit"
            sqlFields = sqlFields & "  ,Product.PftValYtd = IsNull(Product.PftValYtd,0) + TrnList.Profit"
            sqlFields = sqlFields & "  ,Product.LocalQty = IsNull(Product.InStkQty,0) - TrnList.Supp - IsNull(Product.CustOrdQty,0) - IsNull(Product.JCOrdQty,0)"
            sqlFields = sqlFields & "  ,Product.LocalVal = (IsNull(Product.InStkQty,0) - TrnList.Supp - IsNull(Product.CustOrdQty,0) - IsNull(Product.JCOrdQty,0))* Product.AveCost"
            sqlFields = sqlFields & "  ,Product.InStkVal = (IsNull(Product.InStkQty,0) - TrnList.Supp) * Product.AveCost"
            ' Dates are written as text with a day, an abbreviated month name and a four-digit
            ' year, and the server converts them; the month name comes from the current culture.
            sqlFields = sqlFields & "  ,Product.LSaleDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            sqlFields = sqlFields & "  ,Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"

            ' The flag is read from the first row of PbsinfoDS's first table; when it is set,
            ' every part sold here is also marked Active in the same statement.
            If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                sqlFields = sqlFields & ",Active = 1"
            End If

            ' The join limits the update to this transaction's lines whose Part sorts after '.',
            ' which excludes empty and null part codes. When one part appears on several lines,
            ' UPDATE ... FROM applies only one of those lines to the Product row.
            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Product on Product.Part = TrnList.Part  where TrnList.id ='" & trnID & "' and TrnList.Part > '.' "
            If Not writeD(sqlUpdate) Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If


            ' The first-sale date is set only while FSaleDate is not a valid date, so a part's
            ' existing first sale is kept.
            sqlUpdate = "Update Product set Product.FSaleDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "' from TrnList inner Join Product on Product.Part = TrnList.Part  where TrnList.id ='" & trnID & "' and TrnList.Part > '.' and isDate(Product.FSaleDate)= 0"
            If Not writeD(sqlUpdate) Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If

            ' Recomputes the month-to-date margin from the totals written above. Only rows with
            ' positive sales value are touched, which avoids dividing by zero and leaves the old
            ' percentage in place otherwise. Example: PftValMtd 30 and SalValMtd 120 give 25.
            sqlUpdate = "Update Product set Product.PftPcMtd = Product.PftValMtd*100 / Product.SalValMtd from TrnList inner Join Product on Product.Part = TrnList.Part  where TrnList.id ='" & trnID & "' and TrnList.Part > '.' and Product.SalValMtd>0"
            If Not writeD(sqlUpdate) Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If

            sqlUpdate = "Update Product set Product.PftPcYtd = Product.PftValYtd*100 / Product.SalValYtd from TrnList inner Join Product on Product.Part = TrnList.Part  where TrnList.id ='" & trnID & "' and TrnList.Part > '.' and Product.SalValYtd>0"
            If Not writeD(sqlUpdate) Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If

            ' This method never changes the last-year totals; the percentage is simply refreshed
            ' for the parts on this invoice.
            sqlUpdate = "Update Product set Product.PftPcLY = Product.PftValLY*100 / Product.SalValLY from TrnList inner Join Product on Product.Part = TrnList.Part  where TrnList.id ='" & trnID & "' and TrnList.Part > '.' and Product.SalValLY>0"
            If Not writeD(sqlUpdate) Then
                Throw New Exception("Product Update:" & PBS.errorMessage)
            End If

            ' Creates the part's ProdGrph row for the year and month of DueDateDT when none exists
            ' yet. The increment below only updates existing rows, so this step must run first.
            sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select TrnList.Part, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList where TrnList.id ='" & trnID & "'"
            sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and  not exists (Select ProdGrph.Part from ProdGrph where ProdGrph.Part = TrnList.Part and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"

            If Not writeD(sqlUpdate) Then
                Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            End If


            ' Adds quantity, pre-tax value (PreTaxPrice * Supp) and profit into the history row
            ' for the DueDateDT year and month.
            sqlFields = ""
            sqlFields = sqlFields & " ProdGrph.SalesQty = IsNull(ProdGrph.SalesQty,0) + TrnList.Supp"
            sqlFields = sqlFields & ", ProdGrph.SalesVal = IsNull(ProdGrph.SalesVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
            sqlFields = sqlFields & " ,ProdGrph.ProfitVal = IsNull(ProdGrph.ProfitVal,0) +  TrnList.Profit"

            sqlUpdate = "Update ProdGrph set  " & sqlFields & " from TrnList inner Join ProdGrph on ProdGrph.Part = TrnList.Part  where TrnList.id ='" & trnID & "' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)

            If Not writeD(sqlUpdate) Then
                Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
            End If

            ' The consignment steps run only when CsgnYN is set and CsgnList is non-empty.
            ' CsgnList is used as the Area key in each of those steps.
            If CsgnYN And CsgnList > "" Then

                ' The inner join with Product means an area row is created only for parts that
                ' already exist in Product.
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & SqlText(CsgnList) & "' from TrnList inner Join Product on Product.Part = TrnList.Part where TrnList.id ='" & trnID & "'"
                sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and not exists (Select ProdCsgn.Part from ProdCsgn"
                sqlUpdate = sqlUpdate & " where ProdCsgn.Part = TrnList.Part and ProdCsgn.Area ='" & SqlText(CsgnList) & "')"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If

                ' Mirrors the Product update for the area row, but computes first-sale date and
                ' margins inline from the old values plus this line. CASE without ELSE stores NULL
                ' when the new sales value is zero. Example: SalValMtd 100 plus PreTaxPrice 5 *
                ' Supp 4 gives 120; PftValMtd 20 plus Profit 10 gives 30; the margin is 30*100/120
                ' = 25.
                sqlFields = ""
                sqlFields = sqlFields & "  ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0) - TrnList.Supp"
                sqlFields = sqlFields & "  ,ProdCsgn.SalQtyMtd = IsNull(ProdCsgn.SalQtyMtd,0) + TrnList.Supp"
                sqlFields = sqlFields & "  ,ProdCsgn.SalQtyYtd = IsNull(ProdCsgn.SalQtyYtd,0) + TrnList.Supp"
                sqlFields = sqlFields & "  ,ProdCsgn.SalValMtd = IsNull(ProdCsgn.SalValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields = sqlFields & "  ,ProdCsgn.SalValYtd = IsNull(ProdCsgn.SalValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields = sqlFields & "  ,ProdCsgn.PftValMtd = IsNull(ProdCsgn.PftValMtd,0) + TrnList.Profit"
                sqlFields = sqlFields & "  ,ProdCsgn.PftValYtd = IsNull(ProdCsgn.PftValYtd,0) + TrnList.Profit"
                sqlFields = sqlFields & "  ,ProdCsgn.LocalQty = IsNull(ProdCsgn.InStkQty,0) - TrnList.Supp - IsNull(ProdCsgn.CustOrdQty,0) - IsNull(ProdCsgn.JCOrdQty,0)"
                sqlFields = sqlFields & "  ,ProdCsgn.LocalVal = (IsNull(ProdCsgn.InStkQty,0) - TrnList.Supp - IsNull(ProdCsgn.CustOrdQty,0) - IsNull(ProdCsgn.JCOrdQty,0))* Product.AveCost"
                ' Area stock is valued at the product's average cost taken from the joined Product
                ' row, since ProdCsgn carries no cost of its own here.
                sqlFields = sqlFields & "  ,ProdCsgn.InStkVal = (IsNull(ProdCsgn.InStkQty,0) - TrnList.Supp) * Product.AveCost"
                sqlFields = sqlFields & "  ,ProdCsgn.LSaleDate = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlFields = sqlFields & "  ,ProdCsgn.FSaleDate = CASE WHEN (isDate(ProdCsgn.FSaleDate)= 0) THEN  '" & DueDateDT.ToString("dd/MMM/yyyy") & "' ELSE ProdCsgn.FSaleDate END"
                sqlFields = sqlFields & "  ,ProdCsgn.PftPcMtd = CASE WHEN (IsNull(ProdCsgn.SalValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp<>0) THEN (IsNull(ProdCsgn.PftValMtd,0) + TrnList.Profit)*100 / (IsNull(ProdCsgn.SalValMtd,0) + TrnList.PreTaxPrice*TrnList.Supp) END"
                sqlFields = sqlFields & "  ,ProdCsgn.PftPcYtd = CASE WHEN (IsNull(ProdCsgn.SalValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp<>0) THEN (IsNull(ProdCsgn.PftValYtd,0) + TrnList.Profit)*100 / (IsNull(ProdCsgn.SalValYtd,0) + TrnList.PreTaxPrice*TrnList.Supp) END"
                sqlFields = sqlFields & "  ,ProdCsgn.PftPcLY = CASE WHEN (ProdCsgn.SalValLY<>0) THEN ProdCsgn.PftValLY*100 / ProdCsgn.SalValLY END"

                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part inner Join Product on Product.Part = ProdCsgn.Part"
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & trnID & "' and TrnList.Part >'.' and Area ='" & SqlText(CsgnList) & "'"

                If Not writeD(sqlUpdate) Then
                    Throw New Exception("TrnList Update:" & PBS.errorMessage)
                End If


                ' Same insert-then-increment pattern as ProdGrph, but each history row is keyed by
                ' part, area, year and month.
                sqlUpdate = "Insert Into CsgnGrph (Part, Area, Year, Month) Select TrnList.Part, '" & SqlText(CsgnList) & "'," & Year(DueDateDT) & ", " & Month(DueDateDT)
                sqlUpdate = sqlUpdate & " from TrnList"
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & trnID & "'"
                sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and  not exists (Select CsgnGrph.Part from CsgnGrph"
                sqlUpdate = sqlUpdate & " where CsgnGrph.Part = TrnList.Part and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & SqlText(CsgnList) & "')"
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("CsgnGrph Update:" & PBS.errorMessage)
                End If

                sqlFields = ""
                sqlFields = sqlFields & " CsgnGrph.SalesQty = IsNull(CsgnGrph.SalesQty,0) + TrnList.Supp"
                sqlFields = sqlFields & ", CsgnGrph.SalesVal = IsNull(CsgnGrph.SalesVal,0) + TrnList.PreTaxPrice*TrnList.Supp"
                sqlFields = sqlFields & " ,CsgnGrph.ProfitVal = IsNull(CsgnGrph.ProfitVal,0) +  TrnList.Profit"

                sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from TrnList inner Join CsgnGrph on CsgnGrph.Part = TrnList.Part  where"
                sqlUpdate = sqlUpdate & " TrnList.id ='" & trnID & "' and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and Area ='" & SqlText(CsgnList) & "'"

                If Not writeD(sqlUpdate) Then
                    Throw New Exception("ProdCsgn Update:" & PBS.errorMessage)
                End If

            End If


            ' Records the stock level left after the sale on this transaction's Stktrans rows for
            ' batch recBatchNo, so it must follow the Product update. Str puts a leading space
            ' before a non-negative number, which Trim removes.
            sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part  where Stktrans.id ='" & trnID & "' "
            sqlUpdate = sqlUpdate & " and BatchNo = " & Trim(Str(recBatchNo))
            If Not writeD(sqlUpdate) Then
                Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
            End If


            ' Unlike the block above, this step checks CsgnYN alone and matches the area row by
            ' CsgnList.
            If CsgnYN Then
                sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
                sqlUpdate = sqlUpdate & "  where StkTrans.id ='" & trnID & "' and ProdCsgn.Area = '" & SqlText(CsgnList) & "'"
                sqlUpdate = sqlUpdate & " and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
                If Not writeD(sqlUpdate) Then
                    Throw New Exception("Stktrans.WHQty Update:" & PBS.errorMessage)
                End If
            End If

            ' Location syncing is switched on by the first row of BusinfoDS. Without consignment,
            ' the location comes from Product.Location; with consignment, it comes from the
            ' ProdCsgn row for area CsgnList.
            If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then

                If Not CsgnYN Then
                    sqlUpdate = "Insert Into ProdLcn (Part, Location) Select Distinct TrnList.Part, Product.Location from TrnList inner join Product On Product.Part=TrnList.Part "
                    sqlUpdate = sqlUpdate & " where TrnList.ID ='" & trnID & "'"
                    sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and not exists (Select ProdLcn.Part from ProdLcn"
                    sqlUpdate = sqlUpdate & " where ProdLcn.Part = Product.Part and ProdLcn.Location = Product.Location )"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("Location Update:" & PBS.errorMessage)
                    End If

                    ' LastUpdated takes the machine's current date rather than DueDateDT.
                    sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) - TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                    sqlUpdate = sqlUpdate & " from Product inner Join TrnList on Product.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = Product.Part"
                    sqlUpdate = sqlUpdate & " where TrnList.id ='" & trnID & "' and ProdLcn.Location = Product.Location"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                    End If
                Else

                    ' The new ProdLcn row is tagged with CsgnFrom as its Area. The existence check
                    ' matches on part and location only.
                    sqlUpdate = "Insert Into ProdLcn (Part, Area, Location) Select Distinct TrnList.Part, '" & SqlText(CsgnFrom) & "', ProdCsgn.Location from TrnList inner join ProdCsgn On ProdCsgn.Part=TrnList.Part "
                    sqlUpdate = sqlUpdate & " where TrnList.ID ='" & trnID & "'"
                    sqlUpdate = sqlUpdate & " and TrnList.Part >'.' and ProdCsgn.Area = '" & SqlText(CsgnList) & "' and not exists (Select ProdLcn.Part from ProdLcn"
                    sqlUpdate = sqlUpdate & " where ProdLcn.Part = ProdCsgn.Part and ProdLcn.Location = ProdCsgn.Location )"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("Location Update:" & PBS.errorMessage)
                    End If

                    ' Deducts the quantity from the location recorded on the area's ProdCsgn row,
                    ' filtered by area CsgnList.
                    sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) - TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                    sqlUpdate = sqlUpdate & " from ProdCsgn inner Join TrnList on ProdCsgn.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = ProdCsgn.Part"
                    sqlUpdate = sqlUpdate & " where TrnList.id ='" & trnID & "' and ProdLcn.Location = ProdCsgn.Location and ProdCsgn.Area = '" & SqlText(CsgnList) & "'"
                    If Not writeD(sqlUpdate) Then
                        Throw New Exception("Stktrans.InStkQty:" & PBS.errorMessage)
                    End If

                End If

            End If


            '   update packslips

            If Trim(PBS.getO(pbsO, 1, "PackSlip")) > "" Then

                ' Runs only when header row 1 of pbsO carries a non-blank PackSlip. It stamps the
                ' matching customer-order lines with order number, invoice number, supply date,
                ' supplied quantity and price, and status 'IE'.
                sqlFields = ""
                sqlFields = sqlFields & " OrderNumber = '" & SqlText(Trim(PBS.getO(pbsO, 1, "OrderNumber"))) & "'"
                sqlFields = sqlFields & ",InvoiceNumber = '" & SqlText(Trim(InvoiceNo)) & "'"
                sqlFields = sqlFields & ",DateSupplied ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlFields = sqlFields & ",QtySupplied = TrnList.Supp"
                sqlFields = sqlFields & ",PriceSupplied = TrnList.Price"
                sqlFields = sqlFields & ",Status ='IE'"

                ' A COInv line is matched by pack slip, customer code and part. Every matching
                ' line for a part takes that TrnList line's Supp and Price.
                sqlUpdate = "Update COInv set " & sqlFields & " from TrnList inner Join COInv on COInv.PackSlip = '" & SqlText(Trim(PBS.getO(pbsO, 1, "PackSlip"))) & "'"
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & trnID & "' and COInv.Part = TrnList.Part and COInv.CustCode = '" & SqlText(Trim(PBS.getO(pbsO, 1, "CustCode"))) & "'"

                If Not writeD(sqlUpdate) Then
                    Throw New Exception("COInv Update:" & PBS.errorMessage)
                End If

            End If

            ' Assigning to the function name sets the return value; reaching this line means every
            ' statement above succeeded.
            StkUpdateSQL = True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Inserts one Stktrans row per TrnList line of trnID and returns True on success, or False
    ''' with the message in PBS.errorMessage. The ID joins TransType and the trimmed InvoiceNo, so
    ''' TransType "X" and invoice "1234 " give "X1234".
    ''' </summary>
    Private Function TrnUpdateSQL(ByVal TransType As String) As Boolean

        Try
            ' The column list and the SELECT list below must stay in the same order, 36 entries
            ' each. Desc is bracketed because DESC is a reserved word.
            sqlFields = "ID,TrnType,Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit"
            sqlFields = sqlFields & ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax"
            sqlFields = sqlFields & ",Reference,OrderNo,InvNo,PackSlip,DueDate,SalesMan,DeptCode,UserID,TaxStatus"
            sqlFields = sqlFields & ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"

            sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"
            sqlUpdate = sqlUpdate & " Select '" & SqlText(TransType & Trim(InvoiceNo)) & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlText(TransType) & "'"
            sqlUpdate = sqlUpdate & ",TrnList.Lne"
            sqlUpdate = sqlUpdate & ",TrnList.Part"
            sqlUpdate = sqlUpdate & ",TrnList.[Desc]"
            sqlUpdate = sqlUpdate & ",TrnList.Ord"
            sqlUpdate = sqlUpdate & ",TrnList.Supp"
            sqlUpdate = sqlUpdate & ",TrnList.BkOrd"
            sqlUpdate = sqlUpdate & ",TrnList.TaxCode"
            sqlUpdate = sqlUpdate & ",TrnList.RefPrice"
            sqlUpdate = sqlUpdate & ",TrnList.Disc"
            sqlUpdate = sqlUpdate & ",TrnList.Price"
            sqlUpdate = sqlUpdate & ",TrnList.Nett"
            sqlUpdate = sqlUpdate & ",TrnList.Cost"
            sqlUpdate = sqlUpdate & ",TrnList.Profit"
            sqlUpdate = sqlUpdate & ",TrnList.SerialNo"
            sqlUpdate = sqlUpdate & ",TrnList.RefNote"
            sqlUpdate = sqlUpdate & ",TrnList.PartsLabour"
            sqlUpdate = sqlUpdate & ",TrnList.PreTaxPrice"
            sqlUpdate = sqlUpdate & ",TrnList.TaxPrice"
            sqlUpdate = sqlUpdate & ",TrnList.Freight"
            sqlUpdate = sqlUpdate & ",TrnList.SalesTax"

            ' The Reference column receives the trimmed customer code from header row 1.
            sqlUpdate = sqlUpdate & ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "CustCode"))) & "'"
            ' Val returns 0 for zero, empty or non-numeric text, so in any of those cases OrderNo
            ' stores the marker 'No Stk Adj' instead of the order number.
            If Val(PBS.getO(pbsO, 1, "AdjustStock")) = 0 Then
                sqlUpdate = sqlUpdate & ",'No Stk Adj'"
            Else
                sqlUpdate = sqlUpdate & ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
            End If
            sqlUpdate = sqlUpdate & ",'" & SqlText(Trim(InvoiceNo)) & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "PackSlip"))) & "'"
            sqlUpdate = sqlUpdate & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "SalesMan"))) & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "DeptCode"))) & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlText(Trim(PBS.getO(pbsO, 1, "UserID"))) & "'"
            ' TaxStatus holds only the first character of TaxNumber, or an empty string when there
            ' is none.
            sqlUpdate = sqlUpdate & ",'" & SqlText(Left(PBS.getO(pbsO, 1, "TaxNumber"), 1)) & "'"
            ' Hour(Now) is the local hour, 0 to 23. The batch number is written unquoted as a
            ' number, matching the BatchNo filters in StkUpdateSQL.
            sqlUpdate = sqlUpdate & "," & Hour(Now)
            sqlUpdate = sqlUpdate & "," & recBatchNo
            sqlUpdate = sqlUpdate & ",'IE'"
            sqlUpdate = sqlUpdate & ",'" & SqlText(CsgnFrom) & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlText(CsgnTo) & "'"
            ' Every TrnList line of trnID is copied, including lines with no part code, unlike the
            ' Part > '.' filters used in StkUpdateSQL.
            sqlUpdate = sqlUpdate & " from TrnList where TrnList.id ='" & trnID & "'"

            If Not writeD(sqlUpdate) Then
                Throw New Exception("Stktrans Insert:" & PBS.errorMessage)
            End If

            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

End Class
