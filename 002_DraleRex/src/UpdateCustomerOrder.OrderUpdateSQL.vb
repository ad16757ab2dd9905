' Runs the SQL that keeps product and consignment order totals, stock transaction rows and COInv
' rows in step with the TrnList rows of one transaction, identified by trnID. OrderUpdateSQL first
' backs out the quantities held in already-linked Stktrans rows, then adds the current TrnList
' quantities, inserts or refreshes the Stktrans rows, and then inserts and fills COInv rows.
' CreateBOSQL adds back-order totals and inserts 'BO' Stktrans rows. NextNumberSeriesDAO builds
' the prefixed pack slip or quote number and can also advance that counter and the batch number
' that both insert statements write. The methods share the class fields sqlFields, sqlUpdate,
' errorMessage, recBatchNo and trnID and the consignment settings, and the SQL methods report
' failure by returning False with errorMessage set.
Imports System.Data.SqlClient

Partial Public Class UpdateCustomerOrder

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, so O'Neil
    ''' becomes O''Neil. Every string spliced into the statements below passes through it except the
    ''' formatted date.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Each statement goes through writeD in a fixed order, and the first one that fails throws.
    ''' The Catch then returns False, so none of the later statements run.
    ''' </summary>
    Private Function OrderUpdateSQL() As Boolean
        Try
            sqlFields = ""
            ' The first two statements reverse what earlier stock transactions added. Lines
            ' already linked to a Stktrans row give back that row's old BkOrd or Ord quantity and
            ' value, depending on TrnType.
            sqlFields += "  Product.BkOrdQty = IsNull(Product.BkOrdQty,0) - Stktrans.BkOrd "
            sqlFields += "  ,Product.BkOrdVal = IsNull(Product.BkOrdVal,0) - Stktrans.BkOrd*Stktrans.Price"


            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join Product on Product.Part = TrnList.Part"
            ' StktransUID > 0 limits this to lines that were saved before. New lines, which have a
            ' value of 0, have nothing to reverse.
            sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0 and Stktrans.TrnType='BO'"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Order Update:" & errorMessage)
            End If

            sqlFields = ""
            sqlFields += "  Product.CustOrdQty = IsNull(Product.CustOrdQty,0) - Stktrans.Ord "
            sqlFields += "  ,Product.CustOrdVal = IsNull(Product.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price"

            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join Product on Product.Part = TrnList.Part"
            sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0 and Stktrans.TrnType='CO'"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Order Update:" & errorMessage)
            End If

            ' Consignment totals are kept per area, so each ProdCsgn statement is also filtered by
            ' Area = CsgnList.
            If CsgnYN = True Then

                sqlFields = ""
                sqlFields += "  ProdCsgn.BkOrdQty = IsNull(ProdCsgn.BkOrdQty,0) - Stktrans.BkOrd "
                sqlFields += " ,ProdCsgn.BkOrdVal = IsNull(ProdCsgn.BkOrdVal,0) - Stktrans.BkOrd*Stktrans.Price"


                ' This join goes through Stktrans.Part, the part as first recorded, rather than
                ' TrnList.Part. If a line's part was changed, the old part's consignment totals
                ' are the ones reduced.
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join ProdCsgn on ProdCsgn.Part = Stktrans.Part"
                sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0 and Stktrans.TrnType='BO' and Area ='" & SqlText(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Order Csgn Update:" & errorMessage)
                End If

                sqlFields = ""
                sqlFields += "  ProdCsgn.CustOrdQty = IsNull(ProdCsgn.CustOrdQty,0) - Stktrans.Ord "
                sqlFields += "  ,ProdCsgn.CustOrdVal = IsNull(ProdCsgn.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price "

                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID inner join ProdCsgn on ProdCsgn.Part = Stktrans.Part"
                sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0 and Stktrans.TrnType='CO' and Area ='" & SqlText(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Order Csgn Update:" & errorMessage)
                End If

            End If

            ' The current quantities are now added for every line of the list, old or new. For
            ' example, if a line was saved with Ord 5 at price 2 and is now Ord 7 at price 2, the
            ' reversal takes off 5 and 10 and this step adds 7 and 14, for a net change of +2 and
            ' +4.
            sqlFields = ""
            sqlFields += "  Product.CustOrdQty = IsNull(Product.CustOrdQty,0) + TrnList.Ord "
            sqlFields += "  ,Product.CustOrdVal = IsNull(Product.CustOrdVal,0) + TrnList.Ord*TrnList.Price"

            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner join Product on Product.Part = TrnList.Part"
            sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "'"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Order Update:" & errorMessage)
            End If
            If CsgnYN = True Then
                sqlFields = ""
                sqlFields += "  ProdCsgn.CustOrdQty = IsNull(ProdCsgn.CustOrdQty,0) + TrnList.Ord "
                sqlFields += "  ,ProdCsgn.CustOrdVal = IsNull(ProdCsgn.CustOrdVal,0) + TrnList.Ord*TrnList.Price"

                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner join ProdCsgn on ProdCsgn.Part = TrnList.Part"
                sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "' and Area ='" & SqlText(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Order Update:" & errorMessage)
                End If
            End If

            ' The column list has to match the order of the Select values below, one for one. A
            ' value added or moved in one place must be moved in the other.
            sqlFields = "ID,TrnType,Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit"
            sqlFields &= ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax"

            sqlFields &= ",Reference,OrderNo,PackSlip,DueDate,SalesMan,DeptCode,UserID,TaxStatus"
            sqlFields &= ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"

            sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"
            ' Every row of this pack slip gets the same ID: "CO" followed by the trimmed
            ' PackSlipNo.
            sqlUpdate &= " Select '" & "CO" & SqlText(Trim(PackSlipNo)) & "'"
            sqlUpdate &= ",'" & "CO" & "'"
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
            sqlUpdate &= ",TrnList.SerialNo"
            sqlUpdate &= ",TrnList.RefNote"
            sqlUpdate &= ",TrnList.PartsLabour"
            sqlUpdate &= ",TrnList.PreTaxPrice"
            sqlUpdate &= ",TrnList.TaxPrice"
            sqlUpdate &= ",TrnList.Freight"
            sqlUpdate &= ",TrnList.SalesTax"

            ' The Reference column receives the customer code from the first row of pbsO.
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "CustCode"))) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "OrderNo"))) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "PackSlip"))) & "'"
            ' The month abbreviation and separator follow the invariant culture, and SQL Server
            ' has to be able to parse the result.
            sqlUpdate &= ",'" & DueDateDT.ToString("dd/MMM/yyyy", Globalization.CultureInfo.InvariantCulture) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "SalesMan"))) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "DeptCode"))) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "UserID"))) & "'"
            sqlUpdate &= ",'" & SqlText(Left(getO(pbsO, 1, "TaxNumber"), 1)) & "'"
            ' Hour(Now) gives the current hour, from 0 to 23. recBatchNo is whatever was last
            ' assigned, and NextNumberSeriesDAO sets it only when called with UpdateCounter = -1.
            sqlUpdate &= "," & Hour(Now)
            sqlUpdate &= "," & recBatchNo
            sqlUpdate &= ",'" & "CO" & "'"

            sqlUpdate &= ",'" & SqlText(CsgnFrom) & "'"
            sqlUpdate &= ",'" & SqlText(CsgnTo) & "'"

            ' The inner join with Product leaves out any line whose part has no Product row.
            ' StktransUID = 0 limits the insert to lines that are not yet linked.
            sqlUpdate &= " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlText(trnID) & "'"
            sqlUpdate &= " and TrnList.StktransUID=0"

            If writeD(sqlUpdate) = False Then
                Throw New Exception("BackOrder Update:" & errorMessage)
            End If

            ' This overwrite has to run after the reversal statements, because they read the old
            ' Stktrans Ord, BkOrd and Price. If it ran first, those statements would subtract the
            ' new values instead.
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
            sqlUpdate &= ",Stktrans.Nett=TrnList.Nett"
            sqlUpdate &= ",Stktrans.Cost=TrnList.Cost"
            sqlUpdate &= ",Stktrans.Profit=TrnList.Profit"
            sqlUpdate &= ",Stktrans.SerialNo=TrnList.SerialNo"
            sqlUpdate &= ",Stktrans.RefNote=TrnList.RefNote"
            sqlUpdate &= " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
            sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "' and TrnList.StktransUID >0"

            If writeD(sqlUpdate) = False Then
                Throw New Exception("Order Stktrans Update:" & errorMessage)
            End If

            ' The NOT EXISTS is tied to the row being inserted, so only parts on this list that
            ' have no COInv row for this customer and pack slip are inserted.
            sqlUpdate = "Insert into COInv (CustCode, PackSlip, Part)"
            sqlUpdate &= " Select '" & SqlText(Trim(getO(pbsO, 1, "CustCode"))) & "','" & SqlText(Trim(PackSlipNo)) & "', TrnList.Part"
            sqlUpdate &= " from TrnList where TrnList.id ='" & SqlText(trnID) & "'"
            sqlUpdate &= " and not exists (Select CustCode from COInv"
            sqlUpdate &= " where COInv.Part = TrnList.Part and COInv.CustCode= '" & SqlText(Trim(getO(pbsO, 1, "CustCode"))) & "' and COInv.PackSlip =  '" & SqlText(Trim(PackSlipNo)) & "' )"

            If writeD(sqlUpdate) = False Then
                Throw New Exception("BackOrder Update:" & errorMessage)
            End If

            ' This runs after the insert, so rows created just now are filled as well as rows that
            ' already existed. The join is on Part only, and the customer and pack slip filters
            ' narrow it to this order.
            sqlFields = ""
            sqlFields &= "COInv.OrderNumber = '" & SqlText(Trim(getO(pbsO, 1, "OrderNo"))) & "'"
            sqlFields &= ",COInv.DateOrdered = '" & DueDateDT.ToString("dd/MMM/yyyy", Globalization.CultureInfo.InvariantCulture) & "'"
            sqlFields &= ",COInv.QtyOrdered = TrnList.Supp"
            sqlFields &= ",COInv.PriceOrdered = TrnList.Price"
            sqlFields &= ",COInv.Lne = TrnList.Lne"
            sqlFields &= ",COInv.Description = TrnList.[Desc]"
            sqlFields &= ",COInv.CustomerPart = TrnList.RefPart"
            sqlFields &= ",COInv.Status = 'CO'"

            sqlUpdate = "Update COInv Set " & sqlFields & " from TrnList inner Join COInv on COinv.Part = TrnList.Part"
            sqlUpdate &= " where trnList.ID = '" & SqlText(trnID) & "' and COInv.CustCode= '" & SqlText(Trim(getO(pbsO, 1, "CustCode"))) & "' and COInv.PackSlip =  '" & SqlText(Trim(PackSlipNo)) & "'"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Order Update:" & errorMessage)
            End If

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds back-order records for the list. Unlike OrderUpdateSQL, it reverses nothing, so
    ''' running it twice for the same trnID adds BkOrd to the totals twice. It stops at the first
    ''' failing statement and returns False with errorMessage set.
    ''' </summary>
    Private Function CreateBOSQL() As Boolean
        Try

            sqlFields = ""
            ' Adds each line's BkOrd and BkOrd*Price to the product's back-order totals. A null
            ' total counts as 0, so Null plus 3 gives 3.
            sqlFields += "  Product.BkOrdQty = IsNull(Product.BkOrdQty,0) + TrnList.BkOrd "
            sqlFields += "  ,Product.BkOrdVal = IsNull(Product.BkOrdVal,0) + TrnList.BkOrd*TrnList.Price"

            sqlUpdate = "Update Product set " & sqlFields & " from TrnList inner join Product on Product.Part = TrnList.Part"
            sqlUpdate &= " where TrnList.id = '" & SqlText(trnID) & "'"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Order Update:" & errorMessage)
            End If

            ' The consignment totals are raised only for the area in CsgnList, and only when
            ' CsgnYN is set.
            If CsgnYN = True Then
                sqlFields = ""
                sqlFields += "  ProdCsgn.BkOrdQty = IsNull(ProdCsgn.BkOrdQty,0) + TrnList.BkOrd "
                sqlFields += "  ,ProdCsgn.BkOrdVal = IsNull(ProdCsgn.BkOrdVal,0) + TrnList.BkOrd*TrnList.Price"

                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner join ProdCsgn on ProdCsgn.Part = TrnList.Part"
                sqlUpdate &= " where TrnList.id ='" & SqlText(trnID) & "' and Area ='" & SqlText(CsgnList) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Order Update:" & errorMessage)
                End If
            End If

            sqlFields = "ID,TrnType,Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit"
            sqlFields &= ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax"

            sqlFields &= ",Reference,OrderNo,PackSlip,DueDate,SalesMan,DeptCode,UserID,TaxStatus"
            sqlFields &= ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"

            sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"
            ' The ID is "BO" followed by the pack slip number, so back-order rows are kept apart
            ' from the "CO" rows that share the same pack slip.
            sqlUpdate &= " Select '" & "BO" & SqlText(Trim(PackSlipNo)) & "'"
            sqlUpdate &= ",'" & "BO" & "'"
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
            sqlUpdate &= ",TrnList.SerialNo"
            sqlUpdate &= ",TrnList.RefNote"
            sqlUpdate &= ",TrnList.PartsLabour"
            sqlUpdate &= ",TrnList.PreTaxPrice"
            sqlUpdate &= ",TrnList.TaxPrice"
            sqlUpdate &= ",TrnList.Freight"
            sqlUpdate &= ",TrnList.SalesTax"

            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "CustCode"))) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "OrderNo"))) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "PackSlip"))) & "'"
            sqlUpdate &= ",'" & DueDateDT.ToString("dd/MMM/yyyy", Globalization.CultureInfo.InvariantCulture) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "SalesMan"))) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "DeptCode"))) & "'"
            sqlUpdate &= ",'" & SqlText(Trim(getO(pbsO, 1, "UserID"))) & "'"
            sqlUpdate &= ",'" & SqlText(Left(getO(pbsO, 1, "TaxNumber"), 1)) & "'"
            sqlUpdate &= "," & Hour(Now)
            sqlUpdate &= "," & recBatchNo
            ' EnteredFrom is still 'CO' here, even though TrnType is 'BO'.
            sqlUpdate &= ",'" & "CO" & "'"

            sqlUpdate &= ",'" & SqlText(CsgnFrom) & "'"
            sqlUpdate &= ",'" & SqlText(CsgnTo) & "'"

            ' Only lines not yet linked (StktransUID = 0) whose part exists in Product get a
            ' back-order row.
            sqlUpdate &= " from TrnList inner join Product on Product.Part = TrnList.Part where TrnList.id ='" & SqlText(trnID) & "'"
            sqlUpdate &= " and TrnList.StktransUID=0"

            If writeD(sqlUpdate) = False Then
                Throw New Exception("BackOrder Update:" & errorMessage)
            End If

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns Prefix followed by the next pack slip number (QOI "O") or quote number (QOI "Q").
    ''' Any other QOI leaves the number at 0. With UpdateCounter = -1 the counter and batch number
    ''' are advanced and saved. Any other value only previews the next number and leaves recBatchNo
    ''' unchanged.
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String

        Dim NextNumber As Double

        ' The consignment area's own counters are used only when a consignment list is set and the
        ' business flag CsgnInvoiceNumbers is True. Otherwise the shared counters in Infoset are
        ' used.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then

            If CsgnFrom > "" Then
                ' CsgnFrom takes priority over CsgnList as the area key when it is non-empty.
                CsgnAreaSet.Seek("=", CsgnFrom)    'If there is no record... doesn't find anything.
            Else
                CsgnAreaSet.Seek("=", CsgnList)    'If there is no record... doesn't find anything.
            End If

            If CsgnAreaSet.NoMatch = False Then

                ' The stored field is incremented and saved between EditRec and UpdateRec, and the
                ' new value is then read back. This way the returned number is the one that was
                ' saved.
                If UpdateCounter = -1 Then

                    PBS.EditRec(CsgnAreaSet)

                    If QOI = "O" Then
                        ' Appending "" makes a null field become an empty string, which Val turns
                        ' into 0. A null counter therefore yields 1.
                        CsgnAreaSet.Fields("PackSlipNo").Value = Val(CsgnAreaSet.Fields("PackSlipNo").Value & "") + 1
                        NextNumber = Val(CsgnAreaSet.Fields("PackSlipNo").Value & "")
                    End If
                    If QOI = "Q" Then
                        CsgnAreaSet.Fields("QuoteNo").Value = Val(CsgnAreaSet.Fields("QuoteNo").Value & "") + 1
                        NextNumber = Val(CsgnAreaSet.Fields("QuoteNo").Value & "")
                    End If

                    ' The consignment path increments the area's Batchno field. The default path
                    ' increments Infoset's Recbatchno. Either way, recBatchNo takes the new value
                    ' for the Stktrans inserts.
                    recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo

                    PBS.UpdateRec(CsgnAreaSet)

                Else

                    If QOI = "O" Then
                        ' This is a preview only: it returns stored + 1 and writes nothing. Two
                        ' previews in a row give the same number.
                        NextNumber = Val(CsgnAreaSet.Fields("PackSlipNo").Value & "") + 1
                    End If
                    If QOI = "Q" Then
                        NextNumber = Val(CsgnAreaSet.Fields("QuoteNo").Value & "") + 1
                    End If

                End If

            Else
                ' When no area record matches, the number is 0 and recBatchNo is not touched, so
                ' the result is the prefix followed by "0".
                NextNumber = 0

            End If
        Else
            If UpdateCounter = -1 Then

                PBS.EditRec(Infoset)

                If QOI = "O" Then
                    Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    NextNumber = Val(Infoset.Fields("PackSlipNo").Value & "")
                End If
                If QOI = "Q" Then
                    Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                    NextNumber = Val(Infoset.Fields("QuoteNo").Value & "")
                End If

                ' Same as the consignment path, but with the company-wide Infoset record and its
                ' Recbatchno field.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo

                PBS.UpdateRec(Infoset)

            Else

                If QOI = "O" Then
                    NextNumber = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                End If
                If QOI = "Q" Then
                    NextNumber = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                End If

            End If
        End If

        ' Str puts a leading space before a positive number, and Trim removes it. For example,
        ' Prefix "PS" with a stored PackSlipNo of 41 and UpdateCounter -1 saves 42 and returns
        ' "PS42". The prefix always comes from Businfoset, even on the consignment path.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(NextNumber))

    End Function

End Class
