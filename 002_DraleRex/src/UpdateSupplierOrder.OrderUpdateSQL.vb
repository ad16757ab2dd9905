' Turns the edited lines of a supplier order into database changes. CreateTrnList builds a staging
' table from the in-memory line array stkO, clears the TrnList rows for trnID, and passes the
' table to the GenTrnList stored procedure. OrderUpdateSQL then reads TrnList to adjust product
' and consignment on-order figures, insert or update the Stktrans lines, and keep SOInv in step.
' StkDeleteRowsSQL reverses and removes lines listed as deleted. OpenRecordsets and
' CloseRecordsets open and close a separate set of recordsets over two Access databases. The
' methods share class state (trnID, pbsO, stkO, CsgnYN, CsgnList, CsgnFrom, s, sqlFields,
' sqlUpdate), and OrderUpdateSQL depends on TrnList having been filled for the current trnID.
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Partial Public Class UpdateSupplierOrder

    Function CreateTrnList() As Boolean
        Try
            Dim trnTable As New DataTable

            ' The table's columns come from the result of this query, so it has exactly the
            ' STKTRANS fields that GenTrnList is sent, in this order.
            s = "SELECT "
            s = s & "ID, Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,"
            s = s & "RefPrice,Disc,Price,Nett, Cost, Profit, SerialNo, RefNote, PartsLabour,FOB,PreTaxPrice,TaxPrice,Freight,SalesTax"
            s = s & " from STKTRANS where ID ='Z1'"
            trnTable = PBS.getD(s).Tables(0)
            ' These extra columns exist only in the staging table; OrderUpdateSQL later reads
            ' RefPart and StktransUID from TrnList.
            trnTable.Columns.Add("RefPart", System.Type.GetType("System.String"))
            trnTable.Columns.Add("DutyRate", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("Markup", System.Type.GetType("System.String"))
            trnTable.Columns.Add("Price1", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("Price2", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("Price3", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("Price4", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("Price5", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("Price6", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("StktransUID", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("ProductUID", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("ProdGrphUID", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("ProdAltUID", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("ProdCsgnUID", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("ProdLcnUID", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("CsgnGrphUID", System.Type.GetType("System.Double"))
            trnTable.Columns.Add("KitCost", System.Type.GetType("System.Double"))

            Dim PriceFactor As Single
            Dim Price As Double
            Dim Cost As Double
            Dim Profit As Double
            Dim Nett As Double
            Dim TaxAmt As Double
            Dim TaxRate As Double
            Dim NettTaxFree As Double
            Dim PriceTaxFree As Double
            Dim PriceNormalTax As Double
            Dim r As DataRow
            Dim ra As Integer
            ' A credit ("C") flips the sign of the quantity factor and of Nett; where the
            ' multiplier is applied twice, the two flips cancel.
            Dim TaxMultiplier As Integer = 1
            If InvType = "C" Then TaxMultiplier = -1

            Dim TaxFreeYN As Boolean = False

            ' Starts at 1, so element 0 of stkO never becomes a row; each later element becomes
            ' one TrnList row.
            For rowNo = 1 To stkO.Length - 1
                PriceFactor = Val(PBS.getO(stkO, rowNo, "Supp")) * TaxMultiplier
                Cost = Val(PBS.getO(stkO, rowNo, "UnitCost"))
                Price = Val(PBS.getO(stkO, rowNo, "Price"))
                Nett = Val(PBS.getO(stkO, rowNo, "Nett")) * TaxMultiplier
                TaxRate = TaxPCSQL(PBS.getO(stkO, rowNo, "TaxCode"))
                ' Example with Supp 2, UnitCost 5, Price 8, Nett 16 and a 15% tax rate gives
                ' TaxAmt 2.4, Profit 2*(8-5)=6, TaxPrice 8*115/100=9.2 and Nett stored as 16. For
                ' a credit, Nett becomes -16, but TaxAmt (-16*0.15*-1) and Profit (-6*-1) both
                ' stay positive.
                If TaxFreeYN = False Then
                    TaxAmt = Nett * TaxRate / 100 * TaxMultiplier
                    Profit = ((PriceFactor * (Price - Cost)) * TaxMultiplier)
                    PriceTaxFree = Price
                    PriceNormalTax = Price * (100 + TaxRate) / 100
                    NettTaxFree = Nett
                Else
                    TaxAmt = Nett / ((100 + TaxRate) / 100) * TaxRate / 100 * TaxMultiplier
                    Profit = ((PriceFactor * (Price - Cost)) - TaxAmt) * TaxMultiplier
                    PriceTaxFree = Price / ((100 + TaxRate) / 100)
                    PriceNormalTax = Price
                    NettTaxFree = Nett - TaxAmt
                End If
                r = trnTable.NewRow
                r("ID") = trnID
                ' Appending "" turns a Nothing field into an empty string before Val or Trim, so a
                ' missing value becomes 0 or "" instead of failing.
                r("Lne") = Val(PBS.getO(stkO, rowNo, "Lne") & "")
                r("Part") = Trim(PBS.getO(stkO, rowNo, "Part") & "")
                r("Desc") = Trim(PBS.getO(stkO, rowNo, "Desc") & "")
                r("Ord") = Val(PBS.getO(stkO, rowNo, "Ord") & "")
                ' Supp is stored unsigned, even for credits; only the locals used for money are
                ' sign-adjusted.
                r("Supp") = Val(PBS.getO(stkO, rowNo, "Supp") & "")
                r("BkOrd") = Val(PBS.getO(stkO, rowNo, "BOrd") & "")
                r("TaxCode") = Trim(PBS.getO(stkO, rowNo, "TaxCode") & "")
                r("RefPrice") = Val(PBS.getO(stkO, rowNo, "RefPrice") & "")
                r("Disc") = Trim(PBS.getO(stkO, rowNo, "Disc") & "")
                r("Price") = Price
                r("Nett") = NettTaxFree
                r("Cost") = Cost
                r("Profit") = Profit
                r("SerialNo") = Trim(PBS.getO(stkO, rowNo, "SerialNo") & "")
                ' RefNote and RefPart are both filled from CustomerPart; RefPart later becomes
                ' SOInv.SupplierPart.
                r("RefNote") = Trim(PBS.getO(stkO, rowNo, "CustomerPart") & "")
                r("RefPart") = (Trim(PBS.getO(stkO, rowNo, "CustomerPart") & ""))
                r("PartsLabour") = Trim(PBS.getO(stkO, rowNo, "PartsLabour") & "")
                r("FOB") = Val(PBS.getO(stkO, rowNo, "FOB") & "")
                r("PreTaxPrice") = PriceTaxFree
                r("TaxPrice") = PriceNormalTax
                r("Freight") = Val(PBS.getO(stkO, rowNo, "Freight") & "")
                r("SalesTax") = TaxAmt
                ' The existing Stktrans UID drives OrderUpdateSQL: 0 marks a new line to insert,
                ' and a value above 0 marks an existing line to update and to reverse first.
                r("StktransUID") = Val(PBS.getO(stkO, rowNo, "UID") & "")
                ' The product and consignment UIDs are left at 0 and KitCost at -1 in every row.
                r("ProductUID") = 0
                r("ProdGrphUID") = 0
                r("ProdAltUID") = 0
                r("ProdCsgnUID") = 0
                r("ProdLcnUID") = 0
                r("CsgnGrphUID") = 0
                r("KitCost") = -1

                trnTable.Rows.Add(r)
            Next

            ' Removes any earlier staging rows for this trnID so that the stored procedure's rows
            ' are the only TrnList lines for this ID. A return of -1 from UpdateD is treated as
            ' failure.
            s = "Delete TrnList where ID = '" & SqlQuote(trnID) & "'"
            UpdatedRecords = PBS.UpdateD(s)
            If UpdatedRecords = -1 Then Throw New Exception("Error Deleting TRNList ")
            ' A DataTable passed with AddWithValue goes to SQL Server as a structured parameter,
            ' so GenTrnList receives the whole table in one call. The Using blocks close the
            ' connection even when an error is raised.
            Using bulkCopy As New SqlClient.SqlConnection(PBS.SQLConnectionString)
                Using updatecmd As New SqlClient.SqlCommand("GenTrnList", bulkCopy)
                    bulkCopy.Open()
                    updatecmd.CommandType = CommandType.StoredProcedure
                    Dim paramStu As SqlParameter = updatecmd.Parameters.AddWithValue("@trn", trnTable)
                    ra = updatecmd.ExecuteNonQuery()
                End Using
            End Using


            Return True
        Catch ex As Exception
            ' Any failure is logged and reported only as False; the caller must check the result
            ' before calling OrderUpdateSQL.
            PBS.logError("CreateTrnList", ex.Message)
            Return False
        End Try
    End Function
    Private Function OrderUpdateSQL() As Boolean
        Try

            'UPDATE THE PRODUCT FIGURES INCLUDING CSGN FIGURES
            'first reduce the current figures in product and csgn for the parts that are currently on order
            'before we start adding them back in
            sqlFields = ""
            ' Step 1 takes the quantities still stored on the existing Stktrans lines back off
            ' Product. This has to run before the Stktrans update below, which overwrites
            ' Stktrans.Ord with the new quantity and would make this subtraction use the wrong
            ' figure.
            sqlFields = sqlFields & "Product.SuppOrdQty = IsNull(Product.SuppOrdQty,0) - Stktrans.Ord"
            sqlFields = sqlFields & ", Product.SOTrnMtd = IsNull(Product.SOTrnMtd,0) - Stktrans.Ord"
            sqlFields = sqlFields & ", Product.SOTrnYtd = IsNull(Product.SOTrnYtd,0) - Stktrans.Ord"
            ' In a SQL Server UPDATE, expressions on the right side see the row's values from
            ' before the update. The value is therefore rebuilt from the old quantity: for
            ' example, quantity 10, old Ord 4 and LastCost 2.5 give SuppOrdQty 6 and SuppOrdVal
            ' 15.
            sqlFields = sqlFields & ", Product.SuppOrdVal = (IsNull(Product.SuppOrdQty,0) - Stktrans.Ord)*IsNull(Product.LastCost,0)"
            ' The derived table sums Ord per part because UPDATE ... FROM changes each Product row
            ' only once, even when several lines share a part; without the sum, only one line's
            ' quantity would be taken off.
            sqlUpdate = "Update Product set " & sqlFields & " from (Select TrnList.Part, Sum(Stktrans.Ord) as Ord from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
            sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0 and Stktrans.TrnType='SO' group by TrnList.Part) as Stktrans inner join Product on Product.Part = Stktrans.Part"
            If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("Order Update:" & PBS.errorMessage)
            ' Consignment figures are changed only for the ProdCsgn rows whose Area equals
            ' CsgnList, still priced with Product.LastCost.
            If CsgnYN = True Then
                sqlFields = ""
                sqlFields = sqlFields & "ProdCsgn.SuppOrdQty = IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord"
                sqlFields = sqlFields & ",ProdCsgn.SuppOrdVal = (IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord) * IsNull(Product.LastCost,0)"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from (Select Stktrans.Part, Sum(Stktrans.Ord) as Ord from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0 and Stktrans.TrnType='SO' group by Stktrans.Part) as Stktrans inner join Product on Product.Part = Stktrans.Part inner join ProdCsgn on ProdCsgn.Part = Product.Part"
                sqlUpdate = sqlUpdate & " where Area ='" & SqlQuote(CsgnList) & "'"
                If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("Order Csgn Update:" & PBS.errorMessage)
            End If

            'Then update figures again on the latest lot of per-existing and aded part lines
            sqlFields = ""
            ' Step 2 adds the new TrnList quantities, for both new and existing lines, back onto
            ' Product. Together with step 1, the net change per part is new total minus old total.
            sqlFields = sqlFields & "  Product.SuppOrdQty = IsNull(Product.SuppOrdQty,0) + TrnList.Ord "
            sqlFields = sqlFields & ", Product.SOTrnMtd = IsNull(Product.SOTrnMtd,0) + TrnList.Ord"
            sqlFields = sqlFields & ", Product.SOTrnYtd = IsNull(Product.SOTrnYtd,0) + TrnList.Ord"
            sqlFields = sqlFields & ", Product.SuppOrdVal = (IsNull(Product.SuppOrdQty,0) + TrnList.Ord)*IsNull(Product.LastCost,0)"
            ' The grouping is by ID and Part, so several lines for one part are summed before the
            ' join, for the same reason as in the reversal above.
            sqlUpdate = "Update Product set " & sqlFields & " from (Select ID, Part, Sum(Ord) as Ord from TrnList group by ID, Part) as TrnList inner join Product on Product.Part = TrnList.Part"
            sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "'"
            If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("Order Update:" & PBS.errorMessage)
            If CsgnYN = True Then
                sqlFields = ""
                sqlFields = sqlFields & "  ProdCsgn.SuppOrdQty = IsNull(ProdCsgn.SuppOrdQty,0) + TrnList.Ord "
                sqlFields = sqlFields & ", ProdCsgn.SuppOrdVal = (IsNull(ProdCsgn.SuppOrdQty,0) + TrnList.Ord)*IsNull(Product.LastCost,0)"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from (Select ID, Part, Sum(Ord) as Ord from TrnList group by ID, Part) as TrnList inner join Product on Product.Part = trnList.Part inner join ProdCsgn on ProdCsgn.Part = Product.Part"
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and Area ='" & SqlQuote(CsgnList) & "'"
                If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("Order Update:" & PBS.errorMessage)
            End If

            'UPDATE PBO FILE 
            'FIRST THE STKTRANS RECORDS WHICH HOLD THE PICK LIST DETAILS
            sqlFields = "ID,TrnType,Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit"
            sqlFields = sqlFields & ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax"
            sqlFields = sqlFields & ",Reference,OrderNo, DueDate,SalesMan,DeptCode,UserID,TaxStatus"
            sqlFields = sqlFields & ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"
            ' Inserts only the lines with StktransUID 0 as TrnType 'SO'. The inner join to Product
            ' means a line whose part has no Product row is not inserted.
            sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"
            sqlUpdate = sqlUpdate & " Select '" & SqlQuote(trnID) & "'"
            sqlUpdate = sqlUpdate & ",'SO'"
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
            ' The header values come from row 1 of pbsO and are the same for every inserted line:
            ' the supplier code goes into Reference and SupplierOrdNo into OrderNo.
            sqlUpdate = sqlUpdate & ",'" & SqlQuote(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlQuote(Trim(SupplierOrdNo)) & "'"
            ' The date is written as a day/month-name/year string literal, leaving the conversion
            ' to the database.
            sqlUpdate = sqlUpdate & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlQuote(Trim(PBS.getO(pbsO, 1, "SalesMan"))) & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlQuote(Trim(PBS.getO(pbsO, 1, "DeptCode"))) & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlQuote(Trim(PBS.getO(pbsO, 1, "UserID"))) & "'"
            ' TaxStatus keeps only the first character of the header's TaxNumber.
            sqlUpdate = sqlUpdate & ",'" & SqlQuote(Left(PBS.getO(pbsO, 1, "TaxNumber"), 1)) & "'"
            ' Hour(Now) and recBatchNo are concatenated as bare numbers, without quotes.
            sqlUpdate = sqlUpdate & "," & Hour(Now)
            sqlUpdate = sqlUpdate & "," & recBatchNo
            sqlUpdate = sqlUpdate & ",'SO'"
            sqlUpdate = sqlUpdate & ",'" & SqlQuote(CsgnFrom) & "'"
            sqlUpdate = sqlUpdate & ",'" & SqlQuote(CsgnList) & "'"
            sqlUpdate = sqlUpdate & " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlQuote(trnID) & "'"
            sqlUpdate = sqlUpdate & " and TrnList.StktransUID=0"
            If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("SO Update:" & PBS.errorMessage)

            ' Existing lines are matched by UID, and their line, part, quantity and price fields
            ' are overwritten from TrnList. Header fields such as OrderNo and DueDate are not
            ' changed here.
            sqlUpdate = "Update Stktrans set "
            sqlUpdate = sqlUpdate & " Stktrans.Lne=TrnList.Lne"
            sqlUpdate = sqlUpdate & ",Stktrans.PartsLabour=TrnList.PartsLabour"
            sqlUpdate = sqlUpdate & ",Stktrans.Part=TrnList.Part"
            sqlUpdate = sqlUpdate & ",Stktrans.[Desc]=TrnList.[Desc]"
            sqlUpdate = sqlUpdate & ",Stktrans.Ord=TrnList.Ord"
            sqlUpdate = sqlUpdate & ",Stktrans.Supp=TrnList.Supp"
            sqlUpdate = sqlUpdate & ",Stktrans.BkOrd=TrnList.BkOrd"
            sqlUpdate = sqlUpdate & ",Stktrans.TaxCode=TrnList.TaxCode"
            sqlUpdate = sqlUpdate & ",Stktrans.RefPrice=TrnList.RefPrice"
            sqlUpdate = sqlUpdate & ",Stktrans.Disc=TrnList.Disc"
            sqlUpdate = sqlUpdate & ",Stktrans.Price=TrnList.Price"
            sqlUpdate = sqlUpdate & ",Stktrans.Nett=TrnList.Nett"
            sqlUpdate = sqlUpdate & ",Stktrans.Cost=TrnList.Cost"
            sqlUpdate = sqlUpdate & ",Stktrans.Profit=TrnList.Profit"
            sqlUpdate = sqlUpdate & ",Stktrans.SerialNo=TrnList.SerialNo"
            sqlUpdate = sqlUpdate & ",Stktrans.RefNote=TrnList.RefNote"
            sqlUpdate = sqlUpdate & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
            sqlUpdate = sqlUpdate & " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.StktransUID >0"
            If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("Order Stktrans Update:" & PBS.errorMessage)

            'Update the SOInv Delivery note reference 
            'add part no where they do not already exist
            sqlUpdate = "Insert into SOInv (SuppCode, OrderNumber, Part)"
            ' Adds one SOInv row per TrnList part that has no row yet for this supplier and order
            ' number, so that the following UPDATE has a row to fill for every part.
            sqlUpdate = sqlUpdate & " Select '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "','" & SqlQuote(Trim(SupplierOrdNo)) & "', TrnList.Part"
            sqlUpdate = sqlUpdate & " from TrnList where TrnList.id ='" & SqlQuote(trnID) & "'"
            sqlUpdate = sqlUpdate & " and not exists (Select SuppCode from SOInv where SOinv.Part = TrnList.Part"
            sqlUpdate = sqlUpdate & " and SOInv.SuppCode= '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "' and SOInv.OrderNumber =  '" & SqlQuote(Trim(SupplierOrdNo)) & "' )"
            If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("SOInv Update:" & PBS.errorMessage)

            sqlFields = ""
            ' Rows are matched on supplier code and SupplierOrdNo, but OrderNumber is then set
            ' from the header's OrderNo field. QtyOrdered takes the supplied quantity (Supp), not
            ' Ord.
            sqlFields = sqlFields & "SOInv.OrderNumber = '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
            sqlFields = sqlFields & ",SOInv.DateOrdered = '" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            sqlFields = sqlFields & ",SOInv.QtyOrdered = TrnList.Supp"
            sqlFields = sqlFields & ",SOInv.PriceOrdered = TrnList.Price"
            sqlFields = sqlFields & ",SOInv.Lne = TrnList.Lne"
            sqlFields = sqlFields & ",SOInv.Description = TrnList.[Desc]"
            sqlFields = sqlFields & ",SOInv.SupplierPart = TrnList.RefPart"
            sqlFields = sqlFields & ",SOInv.Status = 'SO'"
            sqlUpdate = "Update SOInv Set " & sqlFields & " from TrnList inner Join SOInv on SOinv.Part = TrnList.Part"
            sqlUpdate = sqlUpdate & " where trnList.ID = '" & SqlQuote(trnID) & "' and SOInv.SuppCode= '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "' and SOInv.OrderNumber =  '" & SqlQuote(Trim(SupplierOrdNo)) & "'"
            If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("Order Update:" & PBS.errorMessage)

            Return True
        Catch ex As Exception
            ' Unlike CreateTrnList, failures are returned through PBS.errorMessage and not logged
            ' here.
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function
    Private Function StkDeleteRowsSQL() As Boolean
        Dim strlist() As String
        Dim shipCsgn As String
        If CsgnFrom = "" Then
            shipCsgn = CsgnList
        Else
            shipCsgn = CsgnList
        End If
        Try
            ' DeletedRows is a comma-separated list of Stktrans UIDs taken from row 1 of pbsO;
            ' when it is blank, nothing is done and True is returned.
            If Trim(PBS.getO(pbsO, 1, "DeletedRows")) > "" Then
                strlist = Trim(PBS.getO(pbsO, 1, "DeletedRows")).Split(","c)
                If strlist.Length > 0 Then
                    Dim rowNo As Double
                    For ix = 0 To strlist.Length - 1
                        ' Val turns empty or non-numeric entries into 0, so they are skipped along
                        ' with any UID that is not positive.
                        If Val(strlist(ix)) > 0 Then
                            rowNo = Val(strlist(ix))
                            'First deduct the qty from the Product Supp Order Qty
                            sqlUpdate = ""
                            sqlFields = ""
                            ' Takes the deleted line's Ord off the product's on-order quantity and
                            ' reprices it from the pre-update quantity, as in OrderUpdateSQL.
                            sqlFields = sqlFields & "Product.SuppOrdQty = IsNull(Product.SuppOrdQty,0) - Stktrans.Ord"
                            sqlFields = sqlFields & ",Product.SuppOrdVal = (IsNull(Product.SuppOrdQty,0) - Stktrans.Ord) * IsNull(Product.LastCost,0)"
                            sqlUpdate = "Update Product set " & sqlFields & " from Product inner Join Stktrans on Stktrans.Part = Product.Part"
                            sqlUpdate = sqlUpdate & " where Stktrans.UID =" & rowNo
                            If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("Order Line Delete:" & PBS.errorMessage)
                            'deduct the qty from the prodCsgn order qty if qty
                            If CsgnYN = True Then
                                sqlFields = ""
                                sqlFields = sqlFields & "ProdCsgn.SuppOrdQty = IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord"
                                sqlFields = sqlFields & ",ProdCsgn.SuppOrdVal = (IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord) * IsNull(Product.LastCost,0)"
                                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from Product inner Join Stktrans on Stktrans.Part = Product.Part inner join ProdCsgn on ProdCsgn.Part = Product.Part"
                                sqlUpdate = sqlUpdate & " where Stktrans.UID =" & rowNo & " and Area ='" & SqlQuote(CsgnList) & "'"
                                If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("Order Line Delete:" & PBS.errorMessage)
                            End If
                            'next mark the soInv lines delete
                            sqlUpdate = ""
                            ' The SOInv row is found through the Stktrans line's OrderNo,
                            ' Reference (supplier code) and Part, and is marked 'DEL', not
                            ' removed.
                            sqlUpdate = sqlUpdate & " Update SOInv set SOInv.Status='DEL' from SOInv inner Join Stktrans on SOInv.OrderNumber = Stktrans.OrderNo"
                            sqlUpdate = sqlUpdate & " where Stktrans.UID =" & rowNo & " and SOInv.SuppCode=Stktrans.Reference and SOInv.Part=Stktrans.Part"
                            If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("SOInv Delete:" & PBS.errorMessage)
                            'now delete the stktranaction line
                            sqlUpdate = ""
                            ' The Stktrans row is deleted last because every statement above reads
                            ' its Part, Ord, OrderNo and Reference through the UID join.
                            sqlUpdate = sqlUpdate & " Delete Stktrans where Stktrans.UID = " & rowNo
                            If PBS.UpdateD(sqlUpdate) = -1 Then Throw New Exception("Order Line Delete:" & PBS.errorMessage)

                        End If
                    Next

                End If

            End If

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function
    Private Sub OpenRecordsets()

        ' Opens both Access databases through DAO, using the same folder and password for each.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        ProdCsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")

        ' Setting Index is needed before Seek can be used on these table recordsets; each names an
        ' index that must exist in the database file.
        csgnareaset.Index = "Area"
        StkOrderSet.Index = "UID"
        PboSet.Index = "ID"
        SOInvSet.Index = "SOPart"
        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        ProdCsgnSet.Index = "Part"
        Altset.Index = "ProdSupp"

        ' MoveFirst positions on the first record; on an empty table DAO raises an error, and
        ' because this Sub has no handler, the error goes to the caller.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub
    Private Function CloseRecordsets() As Boolean
        Try
            ' The recordsets are closed before their databases. The first Close that fails stops
            ' the rest, leaving later objects open, and the method returns False with the message.
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Suppset.Close()
            Prodset.Close()
            Altset.Close()
            ProdCsgnSet.Close()
            SOInvSet.Close()
            PboSet.Close()
            StkOrderSet.Close()
            csgnareaset.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Shared Function SqlQuote(value As String) As String
        ' Doubling each single quote lets any value sit inside a '...' SQL literal, so "it's"
        ' becomes "it''s". Nothing becomes an empty string.
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
End Class
