' Stock movement updates for goods-in processing: finishing a consignment transfer out of the
' in-transit area, reducing supplier order quantities, and averaging vehicle costs.
' CsgnTfrUpdateSQL walks the stock lines in stkO against the header in pbsO, moving each part's
' quantity from the 'TRNST' ProdCsgn row to the CsgnList row and re-costing it. SOReduceDAO (one
' order line through the shared DAO recordsets) and SOReduceSQL (all TrnList lines for trnID in
' set-based SQL) both lower outstanding supplier-order quantities. AveVehiclesCostDAO shares
' Prodset with SOReduceDAO, so each repositions it. Every function catches any exception, stores
' its message in errorMessage and returns False.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Math
Imports GemBox.Spreadsheet
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class UpdateGoodsin
    Private Function CsgnTfrUpdateSQL() As Boolean
        Try
            Dim cs As String
            Dim tDS As New DataSet
            cs = "Select * from pbstrans in " & trn999DB & " where CustCode = '" & SqlText(Trim(CsgnList)) & _
                "' and (ID LIKE 'CG*' and Area='" & SqlText(CsgnFrom) & "' and ToArea='TRNST' and InvNo='" & SqlText(Trim(getO(pbsO, 1, "InvNo"))) & "') order by Duedate desc"
            ' Looks for the transfer header whose ID is 'CG' plus the invoice number, for this
            ' consignment customer; the 'LIKE CG*' patterns and the "in" database clause are
            ' Jet/Access SQL syntax.
            tDS = getD("Select * from Pbstrans in " & trn999DB & " where ID='CG" & SqlText(Trim(getO(pbsO, 1, "InvNo"))) & "' and CustCode = '" & SqlText(Trim(CsgnList)) & "'")
            ' Only when that header exists are the matching in-transit header rows readdressed
            ' from 'TRNST' to the destination CsgnList.
            If tDS.Tables(0).Rows.Count > 0 Then
                writeD("Update Pbstrans in " & trn999DB & " set ToArea ='" & SqlText(CsgnList) & "' where CustCode = '" & SqlText(Trim(CsgnList)) & _
                    "' and (ID LIKE 'CG*' and Area='" & SqlText(CsgnFrom) & "' and ToArea='TRNST' and InvNo='" & SqlText(Trim(getO(pbsO, 1, "InvNo"))) & "')")
            End If
            Dim cnt As Integer
            Dim trnCost, trnVal, trnFrtVal As Double
            Dim supOrdQty, supOrdVal, trnOrd, trnSup, trnSupR As Single
            trnVal = 0 : cnt = 1
            ' Starts at index 1, so element 0 of stkO is never processed.
            For p = 1 To stkO.Length - 1
                Dim trnOK As Boolean = False
                ' String comparison skips lines whose Part is empty or made only of spaces.
                If getO(stkO, p, "Part") > Space(20) Then
                    Dim xDS As New DataSet
                    Dim partText As String = SqlText(Trim(getO(stkO, p, "Part")))
                    xDS = getD("Select Part,InStkQty,AveCost from Product where Part ='" & partText & "'")
                    If xDS.Tables(0).Rows.Count > 0 Then
                        trnSup = Val(getO(stkO, p, "Supp"))
                        trnCost = Val(getO(stkO, p, "PreTax"))
                        ' Freight is spread only when the business flag is on and freight,
                        ' subtotal and supplied quantity are all positive, which also rules out
                        ' division by zero below.
                        If BusinfoDS.Tables(0).Rows(0).Item("BranchTransferFreight") = True And Val(getO(pbsO, 1, "Freight")) > 0 And Val(getO(pbsO, 1, "SubTotal")) > 0 And Val(getO(stkO, p, "Supp")) > 0 Then
                            ' Per-unit freight share: the line's share of freight divided by its
                            ' quantity, e.g. Freight 50, Nett 200, SubTotal 1000, Supp 4 gives
                            ' 50*200/1000/4 = 2.5 per unit.
                            trnFrtVal = Val(getO(pbsO, 1, "Freight")) * Val(getO(stkO, p, "Nett")) / Val(getO(pbsO, 1, "SubTotal")) / Val(getO(stkO, p, "Supp"))
                        Else
                            trnFrtVal = 0
                        End If
                        Dim zDS As New DataSet
                        zDS = getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost from ProdCsgn where Part ='" & partText & "' and Area ='TRNST'")
                        ' A missing in-transit row is created and reread, so zDS always has a row
                        ' 0 for the reads below.
                        If zDS.Tables(0).Rows.Count = 0 Then
                            writeD("Insert Into ProdCsgn (Part, Area) Values ('" & partText & "','TRNST')")
                            zDS = getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost from ProdCsgn where Part ='" & partText & "' and Area ='TRNST'")
                        End If
                        ' Takes the supplied quantity out of the in-transit area and revalues it
                        ' at its existing average cost.
                        c = "Update ProdCsgn Set"
                        c = c & " InStkQty = InStkQty -" & Val(getO(stkO, p, "Supp"))
                        c = c & ",InStkVal = InStkQty * AveCost"
                        c = c & " where Part ='" & partText & "' and Area ='TRNST'"
                        writeD(c)
                        supOrdQty = Val(zDS.Tables(0).Rows(0).Item("InStkQty") & "") - Val(getO(stkO, p, "Supp"))
                        trnOrd = Val(zDS.Tables(0).Rows(0).Item("InStkQty") & "") - Val(getO(stkO, p, "Supp"))
                        Dim tloc As String = SqlText(CsgnList)
                        Dim ws As New DataSet
                        ws = getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost from ProdCsgn where Part ='" & partText & "' and Area ='" & tloc & "'")
                        If ws.Tables(0).Rows.Count = 0 Then
                            writeD("Insert Into ProdCsgn (Part, Area) Values ('" & partText & "','" & tloc & "')")
                            ws = getD("Select Part,InStkQty,InStkVal,CustOrdQty,CustOrdVal,JCOrdQty,JCOrdVal,BkOrdQty,BkOrdVal,LastCost,AveCost,CurrCost from ProdCsgn where Part ='" & partText & "' and Area ='" & tloc & "'")
                        End If
                        Dim oldQty2, newQty2 As Double
                        Dim WOtrnCost As Double
                        oldQty2 = Val(ws.Tables(0).Rows(0).Item("InStkQty") & "")
                        WOtrnCost = Val(ws.Tables(0).Rows(0).Item("AveCost") & "")
                        ' zDS was read before the decrement above, so trnOrd is the in-transit
                        ' quantity before this line plus Supp; it is the WHQty written to the CT
                        ' transfer lines at the end.
                        supOrdQty = Val(zDS.Tables(0).Rows(0).Item("InStkQty") & "") + Val(getO(stkO, p, "Supp"))
                        trnOrd = Val(zDS.Tables(0).Rows(0).Item("InStkQty") & "") + Val(getO(stkO, p, "Supp"))
                        c = "Update ProdCsgn Set"
                        c = c & " InStkQty = InStkQty +" & Val(getO(stkO, p, "Supp"))
                        ' Costs are only touched for a positive supplied quantity; otherwise just
                        ' the quantity moves.
                        If trnSup > 0 Then
                            c = c & ",LastCost =" & (trnCost + trnFrtVal)
                            newQty2 = Val(ws.Tables(0).Rows(0).Item("InStkQty") & "") + Val(getO(stkO, p, "Supp"))
                            ' A zero old average or an old or new quantity below 1 would make the
                            ' weighted average meaningless, so the landed unit cost is taken as
                            ' is.
                            If WOtrnCost = 0 Or oldQty2 < 1 Or newQty2 < 1 Then
                                c = c & ",AveCost =" & (trnCost + trnFrtVal)
                            Else
                                ' Weighted average of old stock and the arriving units, e.g. 10 on
                                ' hand at 5.00 plus 4 at 7.50 gives (50 + 30) / 14 = 5.714.
                                c = c & ",AveCost =" & ((oldQty2 * WOtrnCost + trnSup * (trnCost + trnFrtVal)) / newQty2)
                            End If
                        End If
                        c = c & ",InStkVal = InStkQty * AveCost"
                        c = c & " where Part ='" & partText & "' and Area ='" & tloc & "'"
                        writeD(c)

                        If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                            If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                                ' Rows whose Location sorts below '0' are set to 'TBA', both in
                                ' the destination area and on the product.
                                writeD("Update ProdCsgn Set Location = 'TBA' where Part ='" & partText & "' and Area ='" & tloc & "' and Location<'0'")
                                writeD("Update Product Set Location = 'TBA' where Part ='" & partText & "' and Location<'0'")
                            End If
                        End If
                        s = "Update Product Set"
                        ' The total stock quantity is an SQL expression built by
                        ' PBS.getInStkQtySQL across all areas, not a value computed here.
                        s = s & " InStkQty =" & PBS.getInStkQtySQL(partText, "ALL", CsgnYN)
                        Dim theOldQty, theNewQty As Single
                        Dim theAveCost As Double
                        theOldQty = Val(xDS.Tables(0).Rows(0).Item("InStkQty") & "")
                        ' The product-wide average changes only when freight was added; a transfer
                        ' at plain cost leaves it alone, since stock merely moves between areas.
                        If trnFrtVal > 0 Then
                            theNewQty = Val(xDS.Tables(0).Rows(0).Item("InStkQty") & "") + trnSup
                            theAveCost = Val(xDS.Tables(0).Rows(0).Item("AveCost") & "")
                            If theAveCost = 0 Or theOldQty < 1 Or theNewQty < 1 Then
                                s = s & ",AveCost =" & (trnCost + trnFrtVal)
                            Else
                                ' Uses the Product snapshot read before this line, with the same
                                ' weighting and fallback rules as the destination area above.
                                s = s & ",AveCost =" & ((theOldQty * theAveCost + trnSup * (trnCost + trnFrtVal)) / theNewQty)
                            End If
                        End If
                        s = s & " where Part ='" & partText & "'"
                        writeD(s)

                        ' The Stktrans updates below take this line's part, as CsgnTfrUpdateDAO does.
                        s = "Update Stktrans in " & trn999DB & " Set"
                        s = s & " TOArea ='" & SqlText(CsgnList) & "'"
                        s = s & " where Reference = '" & SqlText(Trim(CsgnList)) & "' and (ID LIKE 'CG*' and FromArea='" & SqlText(CsgnFrom) & "' and ToArea='TRNST' and InvNo='" & SqlText(Trim(getO(pbsO, 1, "InvNo"))) & "') and Part ='" & partText & "'"
                        writeD(s)
                        s = "Update Stktrans in " & trn999DB & " Set"
                        s = s & " TOArea ='" & SqlText(CsgnList) & "'"
                        ' Only the CT lines get the WHQty value; both updates are limited to this
                        ' line's part.
                        s = s & ", WHQty =" & trnOrd
                        s = s & " where Reference = '" & SqlText(Trim(CsgnList)) & "' and (ID LIKE 'CT*' and FromArea='" & SqlText(CsgnFrom) & "' and ToArea='TRNST' and InvNo='" & SqlText(Trim(getO(pbsO, 1, "InvNo"))) & "') and Part ='" & partText & "'"
                        writeD(s)
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            ' Writes already issued before the failure are not undone here.
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reduces one supplier order line by ReduceQty and backs the same amount out of the product's
    ''' and, for consignment, the destination area's on-order totals. Prodset is edited at its
    ''' current record without a seek, so the caller must have positioned it on the order line's
    ''' part. An unknown UID changes nothing and still returns True.
    ''' </summary>
    Private Function SOReduceDAO(UID As Double, ReduceQty As Single) As Boolean
        Try
            Dim tloc As String = CsgnList
            ' Seek needs StkOrderSet's current index to key on UID.
            StkOrderSet.Seek("=", UID)
            If StkOrderSet.NoMatch = False Then
                If EditRec(StkOrderSet) = False Then
                    Throw New Exception("Error SOReduce " & errorMessage)
                End If
                ' Caps the reduction at what is still ordered, e.g. Ord 10 and ReduceQty 15
                ' reduces by 10, leaving Ord, Nett and Supp at 0.
                If ReduceQty > Val(StkOrderSet.Fields("Ord").Value & "") Then
                    ReduceQty = Val(StkOrderSet.Fields("Ord").Value & "")
                End If
                StkOrderSet.Fields("Ord").Value = Val(StkOrderSet.Fields("Ord").Value & "") - ReduceQty
                ' Nett and Supp are rebuilt from the reduced order quantity, so the line's value
                ' stays Ord times Price.
                StkOrderSet.Fields("Nett").Value = Val(StkOrderSet.Fields("Ord").Value & "") * Val(StkOrderSet.Fields("Price").Value & "")
                StkOrderSet.Fields("Supp").Value = Val(StkOrderSet.Fields("Ord").Value & "")
                If UpdateRec(StkOrderSet) = False Then
                    Throw New Exception("Error SOReduce " & errorMessage)
                End If
                If EditRec(Prodset) = False Then
                    Throw New Exception("Error SOReduce " & errorMessage)
                End If
                ' Uses the possibly capped ReduceQty, so product totals drop by exactly what the
                ' order line lost.
                Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - ReduceQty
                Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                If UpdateRec(Prodset) = False Then
                    Throw New Exception("Error SOReduce " & errorMessage)
                End If
                If CsgnYN = True Then
                    CsgnSet.Seek("=", Trim(StkOrderSet.Fields("Part").Value & ""), tloc)
                    If CsgnSet.NoMatch = False Then
                        If EditRec(CsgnSet) = False Then
                            Throw New Exception("Error SOReduce " & errorMessage)
                        End If
                        CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - ReduceQty
                        ' Consignment on-order value is priced at the product's LastCost from
                        ' Prodset, not a cost held on the area row.
                        CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                        If UpdateRec(CsgnSet) = False Then
                            Throw New Exception("Error SOReduce " & errorMessage)
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Set-based version of the order reduction for every TrnList row of trnID that points to a
    ''' Stktrans line: each line's ordered quantity is replaced by its back-order quantity. The
    ''' product and area totals must be updated before Stktrans, because they read the old
    ''' Stktrans.Ord and Price that the third statement overwrites.
    ''' </summary>
    Private Function SOReduceSQL() As Boolean
        Try
            sqlFields = ""
            ' Net effect swaps the old order for the back order, e.g. Ord 10 and BkOrd 3 lowers
            ' SuppOrdQty by 7.
            sqlFields += "  Product.SuppOrdQty = IsNull(Product.SuppOrdQty,0) - Stktrans.Ord + TrnList.BkOrd"
            ' The old order is valued at the Stktrans price and the back order at the TrnList
            ' price, e.g. 10 at 2.00 out and 3 at 2.00 in lowers the value by 14.
            sqlFields += "  ,Product.SuppOrdVal = IsNull(Product.SuppOrdVal,0) - Stktrans.Ord*Stktrans.Price + TrnList.BkOrd*TrnList.Price"
            sqlUpdate = "Update Product set " & sqlFields _
                    & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join Product on Product.Part = Stktrans.Part"
            sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Order Update:" & errorMessage)
            End If
            ' Only the destination area's consignment row is adjusted, matched by Area = CsgnList.
            If CsgnYN = True Then
                sqlFields = ""
                sqlFields += "  ProdCsgn.SuppOrdQty = IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord + TrnList.BkOrd"
                sqlFields += "  ,ProdCsgn.SuppOrdVal = IsNull(ProdCsgn.SuppOrdVal,0) - Stktrans.Ord*Stktrans.Price + TrnList.BkOrd*TrnList.Price"
                sqlUpdate = "Update ProdCsgn set " & sqlFields _
                        & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join ProdCsgn on ProdCsgn.Part = Stktrans.Part"
                sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0 and Area ='" & SqlText(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Order Csgn Update:" & errorMessage)
                End If
            End If
            ' The back order becomes the new outstanding quantity and BkOrd is cleared, so
            ' rerunning for the same trnID would subtract the back order again.
            sqlUpdate = "Update Stktrans set Stktrans.Ord = TrnList.BkOrd, Stktrans.Supp=TrnList.BkOrd, Stktrans.BkOrd=0"
            sqlUpdate += " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
            sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Order Stktrans Update:" & errorMessage)
            End If
            ' Lines left with nothing ordered or supplied are removed, which happens when BkOrd
            ' was 0.
            sqlUpdate = "DELETE Stktrans"
            sqlUpdate += " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
            sqlUpdate += " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0 and Stktrans.Ord=0 and Stktrans.Supp=0 "
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Order Stktrans Delete:" & errorMessage)
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Gives every in-stock vehicle of the same make and model as Part an equal share of their
    ''' summed average cost. A vehicle counts only when its product record has InStkQty of exactly
    ''' 1. Prodset is left positioned on the last vehicle sought, so callers relying on its position
    ''' must seek again.
    ''' </summary>
    Private Function AveVehiclesCostDAO(Part As String) As Boolean
        Try
            Dim s As String
            Dim VehicleSet As DAO.Recordset
            s = "Select * from Vehicle where StockID ='" & SqlText(Part) & "'"
            VehicleSet = Pbsdb.OpenRecordset(s)
            ' A stock ID with no vehicle record, or a blank make or model, leaves all costs
            ' unchanged.
            If VehicleSet.RecordCount > 0 Then
                Dim pMake As String = Trim(VehicleSet.Fields("Make").Value & "")
                Dim pModel As String = Trim(VehicleSet.Fields("Model").Value & "")
                Dim TotCost As Double
                Dim TotInStockAndRego As Integer
                TotCost = 0 : TotInStockAndRego = 0
                If pMake > "" And pModel > "" Then
                    ' StockID > '0' keeps only vehicles whose stock ID sorts at or above the digit
                    ' '0', which excludes blank ones.
                    s = "Select * from Vehicle where Make='" & SqlText(pMake) & "' and Model='" & SqlText(pModel) & "' and StockID >'0' Order By Rego"
                    VehicleSet = Pbsdb.OpenRecordset(s)
                    If VehicleSet.RecordCount > 0 Then
                        VehicleSet.MoveFirst()
                        Do While VehicleSet.EOF = False
                            ' Seek needs Prodset's current index to key on the product part, which
                            ' the vehicle StockID holds.
                            Prodset.Seek("=", VehicleSet.Fields("StockID").Value & "")
                            If Prodset.NoMatch = False Then
                                If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                                    TotCost += Val(Prodset.Fields("AveCost").Value & "") * Val(Prodset.Fields("InStkQty").Value & "")
                                    TotInStockAndRego += 1
                                End If
                            End If
                            VehicleSet.MoveNext()
                        Loop
                        ' At least two vehicles with a positive total are needed; with one there
                        ' is nothing to share.
                        If TotCost > 0 And TotInStockAndRego > 1 Then
                            VehicleSet.MoveFirst()
                            Do While VehicleSet.EOF = False
                                Prodset.Seek("=", VehicleSet.Fields("StockID").Value & "")
                                If Prodset.NoMatch = False Then
                                    If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                                        If EditRec(Prodset) = False Then
                                            Throw New Exception("Error AveVehicleCosts " & errorMessage)
                                        End If
                                        ' Each qualifying vehicle gets the mean, e.g. costs 10000,
                                        ' 12000 and 14000 all become 12000.
                                        Prodset.Fields("AveCost").Value = TotCost / TotInStockAndRego
                                        If UpdateRec(Prodset) = False Then
                                            Throw New Exception("Error AveVehicleCosts " & errorMessage)
                                        End If
                                    End If
                                End If
                                VehicleSet.MoveNext()
                            Loop
                        End If
                    End If
                End If
            End If
            ' Only the make-and-model recordset is closed when the second query ran.
            VehicleSet.Close()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
