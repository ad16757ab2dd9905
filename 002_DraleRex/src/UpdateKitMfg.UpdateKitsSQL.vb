' Posts a kit-manufacture transaction by sending a fixed sequence of SQL statements through writeD
' for every TrnList line of trnID. The sequence prices each kit from its components, takes the
' components out of Product stock and adds their usage to the monthly totals. It repeats those
' steps for the consignment area when CsgnYN is set, and writes 'KM' Stktrans history rows. It
' then adds the made kits to stock at a blended average cost and recosts the lines. The statements
' share trnID, CsgnList, DueDateDT, pbsO and recBatchNo, which the two NextBatchNo functions set.
' Later statements read columns written by earlier ones, so their order matters.
Imports DraleRex.PBS
Imports System.Data.SqlClient
Imports System.Web.UI
Partial Public Class UpdateKitMfg

    ''' <summary>
    ''' Returns True when every statement succeeds. The first failing statement throws, so nothing
    ''' after it runs, and the error text is left in errorMessage. The method itself does not undo
    ''' statements that already ran.
    ''' </summary>
    Private Function UpdateKitsSQL() As Boolean
        'UpData
        Try
            'KitCost
            sqlUpdate = ""
            ' Prices one kit per TrnList line by summing KitQty*AveCost over its component rows.
            ' For example, 2 of a part at AveCost 3 plus 1 at AveCost 4 gives KitCost 10. That
            ' figure is per kit and is not multiplied by Supp. isnull turns a null sum into 0.
            ' Lines whose part has no Kit rows are not in the CTE, so their KitCost keeps its
            ' stored value.
            sqlUpdate &= "WITH TrnSupp as "
            sqlUpdate &= " (SELECT Lne,TrnList.Part, isnull(SUM(KitQty*AveCost) ,0) as KitTotal FROM TrnList"
            sqlUpdate &= " INNER JOIN Kit ON TrnList.Part = Kit.KitCode "
            sqlUpdate &= " INNER JOIN Product ON Product.Part=Kit.KitPart"
            ' The grouping includes Lne, so two lines for the same kit code each get their own
            ' total. The join back to TrnList then matches them by Lne.
            sqlUpdate &= " WHERE TrnList.id ='" & SqlQuote(trnID) & "' GROUP BY TrnList.Lne,TrnList.Part)"
            sqlUpdate &= " Update TrnList SET TrnList.KitCost= TrnSupp.KitTotal"
            sqlUpdate &= " From TrnList inner Join TrnSupp on TrnList.Lne = TrnSupp.Lne"
            sqlUpdate &= " where TrnList.id ='" & SqlQuote(trnID) & "'"
            If writeD(sqlUpdate) = False Then Throw New Exception("KitCost Update:" & errorMessage)

            'Kit
            sqlFields = ""
            ' Each component is reduced by kits made times quantity per kit. For example, Supp 3
            ' and KitQty 2 take 6 from InStkQty and add 6 to both usage counters.
            sqlFields &= " Product.InstkQty = Product.InStkQty - TrnList.Supp * Kit.KitQty "
            sqlFields &= ",Product.UseQtyMtd = Product.UseQtyMtd + TrnList.Supp * Kit.KitQty "
            sqlFields &= ",Product.UseQtyYtd = Product.UseQtyYtd + TrnList.Supp * Kit.KitQty "

            ' When the SalesIncludeUsage setting is on, component consumption is also counted as
            ' sales.
            If BusinfoDS.Tables(0).Rows(0).Item("SalesIncludeUsage") = True Then
                sqlFields &= ",Product.SalQtyMtd = Product.SalQtyMtd + TrnList.Supp * Kit.KitQty "
                sqlFields &= ",Product.SalQtyYtd = Product.SalQtyYtd + TrnList.Supp * Kit.KitQty "
            End If

            ' In SQL Server, SET expressions read the row as it was before the update. InStkQty
            ' here is therefore still the old value, so the deduction is repeated before valuing
            ' the stock at AveCost.
            sqlFields &= ", Product.InStkVal = (Product.InStkQty - TrnList.Supp * Kit.KitQty)*Product.AveCost"
            sqlFields &= ", Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"

            ' When ActivePartsOnly is set, every component touched by the posting is marked
            ' active.
            If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                sqlFields &= ",Active = 1"
            End If

            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join Product on Product.Part = Kit.KitPart where TrnList.id ='" & SqlQuote(trnID) & "'"
            If writeD(sqlUpdate) = False Then Throw New Exception("Kit Update:" & errorMessage)
            'Production Totals
            sqlUpdate = "Insert Into ProdGrph (Part, Year, Month) Select distinct Kit.KitPart, " & Year(DueDateDT) & ", " & Month(DueDateDT) & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.Part >'.'"
            sqlUpdate &= " and not exists (Select ProdGrph.Part from ProdGrph where ProdGrph.Part = Kit.KitPart and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT) & ")"
            If writeD(sqlUpdate) = False Then Throw New Exception("ProdCsgn Update:" & errorMessage)

            sqlFields = ""
            sqlFields &= " ProdGrph.UsageQty = ProdGrph.UsageQty + TrnList.Supp * Kit.KitQty"
            If BusinfoDS.Tables(0).Rows(0).Item("SalesIncludeUsage") = True Then
                sqlFields &= ", ProdGrph.SalesQty = ProdGrph.SalesQty + TrnList.Supp * Kit.KitQty"
            End If
            ' Adds this posting's usage only to the row for DueDateDT's year and month, so other
            ' months stay unchanged.
            sqlUpdate = "Update ProdGrph set  " & sqlFields & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join ProdGrph on ProdGrph.Part = Kit.KitPart where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.Part >'.' and ProdGrph.Year = " & Year(DueDateDT) & " and ProdGrph.Month = " & Month(DueDateDT)
            If writeD(sqlUpdate) = False Then Throw New Exception("ProdGrph Update:" & errorMessage)

            ' In the consignment case the same component deduction and monthly totals are applied
            ' to the CsgnList area, in the ProdCsgn and CsgnGrph tables.
            If CsgnYN = True Then
                'Kit
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select distinct Kit.KitPart, '" & SqlQuote(CsgnList) & "' from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlQuote(trnID) & "'"
                sqlUpdate &= " and not exists (Select ProdCsgn.Part from ProdCsgn where ProdCsgn.Part = Kit.KitPart and ProdCsgn.Area = '" & SqlQuote(CsgnList) & "')"
                If writeD(sqlUpdate) = False Then Throw New Exception("ProdCsgn Update:" & errorMessage)

                sqlFields = ""
                sqlFields &= " ProdCsgn.InstkQty = ProdCsgn.InStkQty -TrnList.Supp * Kit.KitQty "
                sqlFields &= ",ProdCsgn.UseQtyMtd = ProdCsgn.UseQtyMtd + TrnList.Supp * Kit.KitQty "
                sqlFields &= ",ProdCsgn.UseQtyYtd = ProdCsgn.UseQtyYtd + TrnList.Supp * Kit.KitQty "

                If BusinfoDS.Tables(0).Rows(0).Item("SalesIncludeUsage") = True Then
                    sqlFields &= ",ProdCsgn.SalQtyMtd = ProdCsgn.SalQtyMtd + TrnList.Supp * Kit.KitQty "
                    sqlFields &= ",ProdCsgn.SalQtyYtd = ProdCsgn.SalQtyYtd + TrnList.Supp * Kit.KitQty "
                End If

                ' The area stock value uses the component's AveCost from Product, not a cost held
                ' on ProdCsgn.
                sqlFields &= ", ProdCsgn.InStkVal = (ProdCsgn.InStkQty - TrnList.Supp * Kit.KitQty)*Product.AveCost"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join ProdCsgn on ProdCsgn.Part = Kit.KitPart inner join Product on Product.Part = Kit.KitPart where ProdCsgn.Area = '" & SqlQuote(CsgnList) & "' and TrnList.id ='" & SqlQuote(trnID) & "'"
                If writeD(sqlUpdate) = False Then Throw New Exception("Kit Update:" & errorMessage)

                'Production Totals
                sqlUpdate = "Insert Into CsgnGrph (Part, Year, Month, Area) Select distinct Kit.KitPart, " & Year(DueDateDT) & ", " & Month(DueDateDT) & ", '" & SqlQuote(CsgnList) & "' from TrnList inner Join Kit on TrnList.Part = Kit.KitCode where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.Part >'.'"
                sqlUpdate &= " and not exists (Select CsgnGrph.Part from CsgnGrph where CsgnGrph.Part = Kit.KitPart and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & SqlQuote(CsgnList) & "')"
                If writeD(sqlUpdate) = False Then Throw New Exception("ProdCsgn Update:" & errorMessage)

                sqlFields = ""
                sqlFields &= " CsgnGrph.UsageQty = CsgnGrph.UsageQty  + TrnList.Supp * Kit.KitQty"
                If BusinfoDS.Tables(0).Rows(0).Item("SalesIncludeUsage") = True Then
                    sqlFields &= ", CsgnGrph.SalesQty = CsgnGrph.SalesQty  + TrnList.Supp * Kit.KitQty"
                End If
                sqlUpdate = "Update CsgnGrph set  " & sqlFields & " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join CsgnGrph on CsgnGrph.Part = Kit.KitPart  where TrnList.id ='" & SqlQuote(trnID) & "' and CsgnGrph.Year = " & Year(DueDateDT) & " and CsgnGrph.Month = " & Month(DueDateDT) & " and CsgnGrph.Area ='" & SqlQuote(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then Throw New Exception("CsgnGrph Update:" & errorMessage)
            End If

            'Kit
            If PbsinfoDS.Tables(0).Rows(0).Item("SupressKitTrn") = False Then
                ' Writes one issue row per component line. Its ID is 'KM' plus the invoice number
                ' and its Supp is negative, e.g. Supp 3 with KitQty 2 records -6. Cost holds the
                ' component cost per kit. InstkQty is read after the deduction above has run and
                ' is overwritten later in this method.
                sqlUpdate = "Insert Into Stktrans (ID,Lne,Reference,OrderNo,InvNo,DueDate,TrnType,Part,Supp,Cost,InstkQty,BatchNo,EnteredFrom,FromArea) "
                sqlUpdate &= " Select 'KM" & SqlQuote(Trim(getO(pbsO, 1, "InvNo"))) & "'"
                sqlUpdate &= ",TrnList.Lne"
                sqlUpdate &= ",'" & SqlQuote(Trim(getO(pbsO, 1, "SuppCode"))) & "'"
                sqlUpdate &= ",'" & SqlQuote(Trim(getO(pbsO, 1, "OrderNumber"))) & "'"
                sqlUpdate &= ",'" & SqlQuote(getO(pbsO, 1, "InvNo")) & "'"
                sqlUpdate &= ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlUpdate &= ",'KM'"
                sqlUpdate &= ",TrnList.Part"
                sqlUpdate &= ",TrnList.Supp*Kit.KitQty*-1"
                sqlUpdate &= ",Product.AveCost*Kit.KitQty"
                sqlUpdate &= ",Product.InStkQty"
                sqlUpdate &= "," & recBatchNo
                sqlUpdate &= ",'IE'"
                sqlUpdate &= ",'" & SqlQuote(CsgnList) & "'"
                sqlUpdate &= " from TrnList inner Join Kit on TrnList.Part = Kit.KitCode inner join Product on Product.Part = Kit.KitPart where TrnList.id ='" & SqlQuote(trnID) & "'"
                If writeD(sqlUpdate) = False Then Throw New Exception("Kit Trn Update:" & errorMessage)
            End If

            'Mfg
            sqlFields = ""
            ' Adds the made kits to the kit part's own stock. Only lines with KitCost above -1 are
            ' included, which is the filter every later step in this method also uses.
            sqlFields &= " Product.InstkQty = Product.InStkQty + TrnList.Supp "
            sqlFields &= " ,Product.CurrCost = TrnList.KitCost"
            sqlFields &= " ,Product.LastCost = TrnList.KitCost"
            ' The new average cost blends the stock on hand with the kits just made. With InStkQty
            ' 6 before the posting, Supp 4, AveCost 5 and KitCost 8 the expression gives (6*5 + 4*8)/10 = 6.2. When
            ' AveCost is zero or less, or InStkQty before the posting is below one, the kit cost is taken
            ' as it stands.
            sqlFields &= " ,Product.AveCost = CASE WHEN (AveCost<=0 or InStkQty <1) THEN TrnList.KitCost ELSE (InStkQty*AveCost + TrnList.Supp*KitCost)/(InStkQty + TrnList.Supp)  END"
            ' With the numbers in the comment above, the value is 6*5 + 4*8 = 62, which equals the
            ' new quantity 10 times the new average 6.2. In the fallback case the whole new
            ' quantity is valued at KitCost, e.g. (6+4)*8 = 80.
            sqlFields &= ", Product.InStkVal = CASE WHEN (AveCost<=0 or InStkQty <1) THEN (InStkQty + TrnList.Supp)*TrnList.KitCost ELSE InStkQty*AveCost + TrnList.Supp*TrnList.KitCost END"
            sqlFields &= ", Product.LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"

            If PbsinfoDS.Tables(0).Rows(0).Item("ActivePartsOnly") = True Then
                sqlFields &= ",Active = 1"
            End If

            ' This join is on the kit part of the line itself, not on its components, so only the
            ' produced part is changed.
            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlQuote(trnID) & "'"
            sqlUpdate &= " and TrnList.KitCost > -1"
            If writeD(sqlUpdate) = False Then Throw New Exception("Kit Update:" & errorMessage)
            'Csgn Kit
            If CsgnYN = True Then
                'Product
                sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & SqlQuote(CsgnList) & "' from TrnList where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.KitCost > -1"
                sqlUpdate &= " and not exists (Select ProdCsgn.Part from ProdCsgn"
                sqlUpdate &= " where ProdCsgn.Area = '" & SqlQuote(CsgnList) & " ' and ProdCsgn.Part = TrnList.Part )"
                If writeD(sqlUpdate) = False Then Throw New Exception("ProdCsgn Update:" & errorMessage)

                sqlFields = ""
                sqlFields &= " ProdCsgn.InstkQty = ProdCsgn.InStkQty + TrnList.Supp "
                sqlFields &= " ,ProdCsgn.CurrCost = TrnList.KitCost"
                sqlFields &= " ,ProdCsgn.LastCost = TrnList.KitCost"
                ' The area average falls back to KitCost when the area AveCost is zero or less or
                ' the area stock is one or less. Otherwise it blends the area's own stock and cost
                ' with the new kits.
                sqlFields &= " ,ProdCsgn.AveCost = CASE WHEN (ProdCsgn.AveCost<=0 or ProdCsgn.InStkQty <=1) THEN TrnList.KitCost ELSE (ProdCsgn.InStkQty*ProdCsgn.AveCost + TrnList.Supp*TrnList.KitCost)/(ProdCsgn.InStkQty + TrnList.Supp)  END"
                sqlFields &= ", ProdCsgn.InStkVal = CASE WHEN (ProdCsgn.AveCost<=0 or ProdCsgn.InStkQty <=1) THEN (ProdCsgn.InStkQty + TrnList.Supp)*TrnList.KitCost ELSE ProdCsgn.InStkQty*ProdCsgn.AveCost + TrnList.Supp*TrnList.KitCost END"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part"
                sqlUpdate &= " where ProdCsgn.Area = '" & SqlQuote(CsgnList) & " ' and TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.KitCost > -1 "
                If writeD(sqlUpdate) = False Then Throw New Exception("Kit Update:" & errorMessage)
            End If


            If PbsinfoDS.Tables(0).Rows(0).Item("SupressKitTrn") = False Then
                ' Writes the receipt row for the made kits. Supp is positive and Cost is the
                ' per-kit KitCost, under the same 'KM' ID and batch as the component rows.
                sqlUpdate = "Insert Into Stktrans (ID,Lne,Reference,OrderNo,InvNo,DueDate,TrnType,Part,Supp,Cost,InstkQty,BatchNo,EnteredFrom,FromArea) "
                sqlUpdate &= " Select 'KM" & SqlQuote(getO(pbsO, 1, "InvNo")) & "'"
                sqlUpdate &= ",TrnList.Lne"
                sqlUpdate &= ",'" & SqlQuote(Trim(getO(pbsO, 1, "SuppCode"))) & "'"
                sqlUpdate &= ",'" & SqlQuote(Trim(getO(pbsO, 1, "OrderNumber"))) & "'"
                sqlUpdate &= ",'" & SqlQuote(getO(pbsO, 1, "InvNo")) & "'"
                sqlUpdate &= ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                sqlUpdate &= ",'KM'"
                sqlUpdate &= ",TrnList.Part"
                sqlUpdate &= ",TrnList.Supp"
                sqlUpdate &= ",TrnList.KitCost"
                sqlUpdate &= ",Product.InStkQty"
                sqlUpdate &= "," & recBatchNo
                sqlUpdate &= ",'IE'"
                sqlUpdate &= ",'" & SqlQuote(CsgnList) & "'"
                sqlUpdate &= " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlQuote(trnID) & "'"
                sqlUpdate &= " and TrnList.KitCost > -1"
                If writeD(sqlUpdate) = False Then Throw New Exception("Kit Trn Update:" & errorMessage)
            End If

            If PbsinfoDS.Tables(0).Rows(0).Item("SupressKitTrn") = False Then
                'Update Stktrans.InstkQty
                sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part"
                sqlUpdate &= " where Stktrans.id ='KM" & SqlQuote(getO(pbsO, 1, "InvNo")) & "' and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
                If writeD(sqlUpdate) = False Then Throw New Exception("Stktrans.InStkQty:" & errorMessage)

                If CsgnYN = True Then
                    ' In the consignment case, each row also records the part's stock in the
                    ' CsgnList area as WHQty.
                    sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
                    sqlUpdate &= " where Stktrans.id = 'KM" & SqlQuote(getO(pbsO, 1, "InvNo")) & "' and ProdCsgn.Area = '" & SqlQuote(CsgnList) & "' and Stktrans.BatchNo = " & Trim(Str(recBatchNo))
                    If writeD(sqlUpdate) = False Then Throw New Exception("Stktrans.WHQty Update:" & errorMessage)
                End If
            End If

            'Product
            sqlUpdate = "Update TrnList set TrnList.Cost = Product.AveCost*TrnList.Supp, TrnList.Profit= (TrnList.PreTaxPrice*Supp) - (Product.AveCost*TrnList.Supp)"
            sqlUpdate &= " from TrnList inner Join Product on Product.Part = TrnList.Part"
            sqlUpdate &= " where  TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.KitCost > -1 "
            If writeD(sqlUpdate) = False Then Throw New Exception("Kit ReCost:" & errorMessage)

            Return True
        Catch ex As Exception
            ' Failures from writeD reach here with their step prefix, such as "Kit Update:",
            ' followed by the message writeD left in errorMessage.
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works out the next batch number from recordsets and leaves it in recBatchNo. When CsgnGI is
    ''' non-empty and CsgnInvoiceNumbers is set, the number is the area's Batchno plus one, or 0
    ''' when the area is not found. Otherwise it is Info's Recbatchno plus one. Only when
    ''' UpdateCounter is -1 is the new number written back; any other value just returns what the
    ''' next number would be.
    ''' </summary>
    Public Function NextBatchNoDAO(ByVal UpdateCounter As Integer) As Long
        If CsgnGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnGI)
            If Not csgnareaset.NoMatch Then
                ' Appending "" lets Val read a null field as 0, so the first batch number returned
                ' is 1.
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    EditRec(csgnareaset)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)
                End If
            Else
                recBatchNo = 0
            End If
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                UpdateRec(Infoset)
            End If
        End If
        Return CLng(recBatchNo)
    End Function

    ''' <summary>
    ''' Does the same job as NextBatchNoDAO through SQL, with the same 0 for an unknown area and the
    ''' same meaning of UpdateCounter -1.
    ''' </summary>
    Public Function NextBatchNoSQL(ByVal UpdateCounter As Integer) As Long
        If CsgnGI > "" And BusinfoDS.Tables(0).Rows(0).Item("CsgnInvoiceNumbers") = True Then
            If getD("Select * from CsgnArea where Area = '" & SqlQuote(CsgnGI) & "'").Tables(0).Rows.Count > 0 Then
                If UpdateCounter = -1 Then
                    ' The UPDATE with OUTPUT inserted.BatchNo increments the counter and returns
                    ' the new value in one statement, not through a separate read.
                    recBatchNo = Val(getD("Update CsgnArea set BatchNo=BatchNo + 1 output inserted.BatchNo where Area = '" & SqlQuote(CsgnGI) & "'").Tables(0).Rows(0).Item("BatchNo"))
                Else
                    ' Without -1 this only reads the stored number and adds one, so repeated calls
                    ' return the same value until a counting call is made.
                    recBatchNo = Val(getD("Select BatchNo from CsgnArea where Area = '" & SqlQuote(CsgnGI) & "'").Tables(0).Rows(0).Item("BatchNo")) + 1
                End If
            Else
                recBatchNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                ' Only this Info branch also advances LastPostingUID, and writeD's result for it
                ' is not checked.
                recBatchNo = Val(getD("Update Info set RecBatchNo=RecBatchNo + 1 output inserted.RecBatchNo").Tables(0).Rows(0).Item("RecBatchNo"))
                writeD("Update Info set LastPostingUID=LastPostingUID + 1")
            Else
                recBatchNo = Val(getD("Select RecBatchNo from Info").Tables(0).Rows(0).Item("RecBatchNo")) + 1
            End If
        End If
        Return CLng(recBatchNo)
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' literal. For example, it's
    ''' becomes it''s.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
End Class
