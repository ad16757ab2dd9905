' Copies the transaction lines held in TrnList under the current trnID into Stktrans as "GI" stock
' transactions. Each line's own columns are merged with header values read from row 1 of pbsO,
' plus the customer code, due date, batch number and source area. When Recall is "R", lines
' already linked to a Stktrans row through StktransUID are refreshed in place by a second
' statement instead of being inserted again. Both statements run through writeD, insert first; a
' failure skips the rest, leaves the reason in PBS.errorMessage and returns False.
Partial Public Class UpdateKitMfg

    Private Function TrnUpdateSQL() As Boolean
        Try
            ' The insert pairs these columns with the select list below by position, not by name,
            ' so a field must be added at the same place in both.
            sqlFields = "ID,TrnType,Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,RefPrice,Disc,Price,Nett,Cost,Profit,PackSize"
            sqlFields = sqlFields & ",SerialNo,RefNote,PartsLabour,PreTaxPrice,TaxPrice,Freight,SalesTax,GST"
            sqlFields = sqlFields & ",Reference,OrderNo,InvNo,PackSlip,DueDate,SalesMan,DeptCode,UserID,TaxStatus"
            sqlFields = sqlFields & ",Hour,BatchNo,EnteredFrom,FromArea,ToArea"

            sqlUpdate = "Insert into Stktrans (" & sqlFields & ")"
            ' Str puts a leading space before a positive number, so Trim is needed: recBatchNo 57
            ' gives " 57", then "GI57" as the ID shared by every line inserted for the batch.
            sqlUpdate = sqlUpdate & " Select '" & "GI" & Trim(Str(recBatchNo)) & "'"
            sqlUpdate = sqlUpdate & ",'" & "GI" & "'"
            sqlUpdate = sqlUpdate & ",TrnList.Lne"              'Lne          
            sqlUpdate = sqlUpdate & ",TrnList.Part"             'Part
            sqlUpdate = sqlUpdate & ",TrnList.[Desc]"           'Desc
            sqlUpdate = sqlUpdate & ",TrnList.Ord"              'Ord
            sqlUpdate = sqlUpdate & ",TrnList.Supp"             'Supp
            sqlUpdate = sqlUpdate & ",TrnList.BkOrd"            'BkOrd
            sqlUpdate = sqlUpdate & ",TrnList.TaxCode"          'TaxCode
            sqlUpdate = sqlUpdate & ",TrnList.RefPrice"         'RefPrice
            sqlUpdate = sqlUpdate & ",TrnList.Disc"             'Disc
            sqlUpdate = sqlUpdate & ",TrnList.Price"            'Price
            sqlUpdate = sqlUpdate & ",TrnList.Nett"             'Nett
            sqlUpdate = sqlUpdate & ",TrnList.Cost"             'Cost
            sqlUpdate = sqlUpdate & ",TrnList.Profit"           'Profit
            ' TrnList calls this column PkSize while Stktrans calls it PackSize; only its position
            ' matches them.
            sqlUpdate = sqlUpdate & ",TrnList.PkSize"           'PackSize
            sqlUpdate = sqlUpdate & ",TrnList.SerialNo"         'SerialNo
            sqlUpdate = sqlUpdate & ",TrnList.RefNote"          'RefNote
            sqlUpdate = sqlUpdate & ",TrnList.PartsLabour"      'PartsLabour
            sqlUpdate = sqlUpdate & ",TrnList.PreTaxPrice"      'PreTaxPrice
            sqlUpdate = sqlUpdate & ",TrnList.TaxPrice"         'TaxPrice
            sqlUpdate = sqlUpdate & ",TrnList.Freight"          'Freight
            sqlUpdate = sqlUpdate & ",TrnList.SalesTax"         'SalesTax
            ' The same TrnList.SalesTax value fills both the SalesTax and GST columns.
            sqlUpdate = sqlUpdate & ",TrnList.SalesTax"         'GST
            ' Each text value is trimmed and its single quotes doubled so it stays inside its SQL
            ' literal; these header values are identical on every inserted row.
            sqlUpdate = sqlUpdate & ",'" & Replace(Trim(CustomerCode), "'", "''") & "'"             'Reference
            sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "OrderNo")), "'", "''") & "'"       'OrderNo
            sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "InvNo")), "'", "''") & "'"        'InvNo
            sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "PackSlip")), "'", "''") & "'"      'PackSlip
            ' Written as day, abbreviated month name and four-digit year; the month name follows
            ' the current culture.
            sqlUpdate = sqlUpdate & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"    'DueDate
            sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "SalesMan")), "'", "''") & "'"      'SalesMan
            sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "DeptCode")), "'", "''") & "'"      'DeptCode
            sqlUpdate = sqlUpdate & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "UserID")), "'", "''") & "'"          'UserID
            ' Only the first character of TaxNumber is kept, so an empty TaxNumber gives an empty
            ' TaxStatus.
            sqlUpdate = sqlUpdate & ",'" & Replace(Left(PBS.getO(pbsO, 1, "TaxNumber"), 1), "'", "''") & "'"    'TaxStatus
            ' Hour(Now) is the local hour, 0 to 23, at the moment the statement is built.
            sqlUpdate = sqlUpdate & "," & Hour(Now)             'Hour
            sqlUpdate = sqlUpdate & "," & recBatchNo            'BatchNo
            sqlUpdate = sqlUpdate & ",'" & "GI" & "'"           'EnteredFrom
            sqlUpdate = sqlUpdate & ",'" & Replace(CsgnFrom, "'", "''") & "'"         'FromArea
            sqlUpdate = sqlUpdate & ",'" & "'"                  'ToArea


            ' In recall mode only lines not yet linked to Stktrans (StktransUID 0) are inserted;
            ' linked lines are handled by the update below, so they are not written twice.
            If Recall = "R" Then
                sqlUpdate = sqlUpdate & " from TrnList where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID = 0"
            Else
                ' Outside recall mode every line of trnID is inserted whatever its StktransUID.
                sqlUpdate = sqlUpdate & " from TrnList where TrnList.id ='" & Replace(trnID, "'", "''") & "'"
            End If


            ' A failed insert throws before the update runs, so in recall mode the linked rows are
            ' left unchanged.
            If Not writeD(sqlUpdate) Then Throw New Exception("Stktrans Insert:" & PBS.errorMessage)
            'update
            If Recall = "R" Then
                'update
                sqlUpdate = "Update Stktrans set "
                ' Only line content and pricing columns are refreshed; header columns such as
                ' Reference, OrderNo, DueDate and BatchNo keep the values they got when the
                ' Stktrans row was first written.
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
                sqlUpdate = sqlUpdate & ",Stktrans.PreTaxPrice=TrnList.PreTaxPrice"
                sqlUpdate = sqlUpdate & ",Stktrans.Nett=TrnList.Nett"
                sqlUpdate = sqlUpdate & ",Stktrans.Cost=TrnList.Cost"
                sqlUpdate = sqlUpdate & ",Stktrans.Profit=TrnList.Profit"
                sqlUpdate = sqlUpdate & ",Stktrans.SerialNo=TrnList.SerialNo"
                sqlUpdate = sqlUpdate & ",Stktrans.RefNote=TrnList.RefNote"
                sqlUpdate = sqlUpdate & " from TrnList inner Join Stktrans on Stktrans.UID = TrnList.StktransUID"
                ' Rows inserted just above are not touched here, since nothing in this method sets
                ' their StktransUID; in recall mode a line with a negative StktransUID is neither
                ' inserted nor updated.
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & Replace(trnID, "'", "''") & "' and TrnList.StktransUID > 0"

                If Not writeD(sqlUpdate) Then Throw New Exception("Order Stktrans Update:" & PBS.errorMessage)
            End If
            Return True
        Catch ex As Exception
            ' The caller reads the reason from PBS.errorMessage after a False return; the prefix
            ' added by each throw shows which statement failed.
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
