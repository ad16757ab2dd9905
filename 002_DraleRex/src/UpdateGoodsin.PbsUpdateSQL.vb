' Records a goods-in transaction as a PbsTrans header and, unless it is a delivery docket, adds a
' matching unapplied-expense row to InvPmt. PbsupdateSQL builds each SQL statement as a string and
' sends it through writeD. It reads header fields from pbsO through PBS.getO and relies on class
' state set beforehand: Recall, BackOrders, recBatchNo, SupplierCode, the date fields, KitMfg,
' DelDocket, NSCogs, the supplier and info datasets, and the consignment settings. Any exception
' is caught, copied to PBS.errorMessage, and turned into a False result.
Partial Public Class UpdateGoodsin

    '******** End of declarations *******

    Private Function PbsupdateSQL() As Boolean

        Try
            ' Delete pbstrans if exists
            If Recall = "E" And BackOrders = 0 Then

                ' With Recall "E" and no back orders, any PbsTrans row whose ID is 'SO' plus the
                ' order number is deleted first; a blank order number skips the delete.
                If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
                    s = "Delete Pbstrans where ID ='SO" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                    writeD(s)
                End If

            End If
            ' UID used to add to existing item on an invoice
            If Recall = "R" And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then
                ' In recall mode with a positive UID, the existing row must be found; if none is
                ' found the throw jumps to the catch before any update is sent.
                Dim ds01 As New DataSet
                ds01 = PBS.getD("Select UID, ID, DueDate from PbsTrans where UID = " & Val(PBS.getO(pbsO, 1, "UID")))
                If ds01.Tables(0).Rows.Count = 0 Then
                    Throw New System.Exception("Del Dkt not found with UID " & Val(PBS.getO(pbsO, 1, "UID")))
                End If
            Else
                ' Otherwise a bare row keyed 'GI' plus the batch number is inserted, so the update
                ' below has a row to match; batch 1234 gives 'GI1234'.
                writeD("Insert Into PbsTrans (ID) Values ('GI" & recBatchNo & "')")
            End If

            s = "Update Pbstrans Set"
            s = s & " ID = 'GI" & Trim(Str(recBatchNo)) & "'"
            s = s & ",TrnType = 'GI'"
            s = s & ",SuppCode ='" & QuoteText(Trim(SupplierCode)) & "'"
            s = s & ",BillTo ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "BillTo"))) & "'"
            s = s & ",Name ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "Name"))) & "'"
            s = s & ",Address1 ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "Address1"))) & "'"
            s = s & ",Address2 ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "Address2"))) & "'"
            s = s & ",Address3 ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "Address3"))) & "'"

            s = s & ",DelNme ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "DelNme1"))) & "'"
            s = s & ",DelAd1 ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "DelAd1"))) & "'"
            s = s & ",DelAd2 ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "DelAd2"))) & "'"
            s = s & ",DelAd3 ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "DelAd3"))) & "'"

            s = s & ",InvNo ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "InvNo"))) & "'"
            s = s & ",OrderNo ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
            s = s & ",Ship ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "Ship"))) & "'"
            ' ShipDate and DueDate both come from DueDateDT, while Date and LastModified come from
            ' PBSDateDT, all in dd/MMM/yyyy text.
            s = s & ",ShipDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",DueDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",Date ='" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",EnterBy ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "EnterBy"))) & "'"
            s = s & ",UserID ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "UserID"))) & "'"
            s = s & ",LastModified ='" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            s = s & ",GLCode ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "GLCode"))) & "'"

            ' A non-empty SOReference takes priority over Reference.
            If PBS.getO(pbsO, 1, "SOReference") > "" Then
                s = s & ",Reference ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "SOReference"))) & "'"
            Else
                s = s & ",Reference ='" & QuoteText(Trim(PBS.getO(pbsO, 1, "Reference"))) & "'"
            End If

            ' Kit manufacturing or a delivery docket zeroes every money column; in other cases GST
            ' is given the SalesTax value.
            If KitMfg = 1 Or DelDocket = 1 Then
                s = s & ",SubTotal =0"
                s = s & ",NSCogs =0"
                s = s & ",Freight =0"
                s = s & ",SalesTax =0"
                s = s & ",GST =0"
                s = s & ",Total =0"
            Else
                s = s & ",SubTotal =" & Val(PBS.getO(pbsO, 1, "SubTotal"))
                s = s & ",NSCogs =" & NSCogs
                s = s & ",Freight =" & Val(PBS.getO(pbsO, 1, "Freight"))
                s = s & ",SalesTax =" & Val(PBS.getO(pbsO, 1, "SalesTax"))
                s = s & ",GST =" & Val(PBS.getO(pbsO, 1, "SalesTax"))
                s = s & ",Total =" & Val(PBS.getO(pbsO, 1, "Total"))
            End If


            ' A supplier with NoGL false, when DontUpdateSupplier is not set, gets the total as
            ' unpaid. Otherwise the total is recorded as paid and flagged Internal and NOGL. In
            ' both branches the amount is zero for kit or docket entries.
            If SupplierDS.Tables(0).Rows(0).Item("NoGL") = False And Not DontUpdateSupplier Then
                s = s & ",UnPaid =" & IIf(KitMfg = 1 Or DelDocket = 1, 0, Val(PBS.getO(pbsO, 1, "Total")))
                s = s & ",Paid = 0"
                s = s & ",Internal = 0"
                s = s & ",NOGL =0"

            Else
                s = s & ",UnPaid =0"
                s = s & ",Paid =" & IIf(KitMfg = 1 Or DelDocket = 1, 0, Val(PBS.getO(pbsO, 1, "Total")))
                s = s & ",Internal = 1"
                s = s & ",NOGL =1"

            End If


            s = s & ",FileStatus ='Y'"
            s = s & ",BatchNo = " & recBatchNo
            ' Posting is held back when the supplier row is NoGL or KitMfg, or when the invoice
            ' number is exactly "DEL DKT".
            If SupplierDS.Tables(0).Rows(0).Item("NoGL") = True Or SupplierDS.Tables(0).Rows(0).Item("KitMfg") = True Or PBS.getO(pbsO, 1, "InvNo") = "DEL DKT" Then
                s = s & ",DontPost = 1"
                s = s & ",Suspended = 1"
            Else
                s = s & ",DontPost = 0"
                s = s & ",Suspended = 0"
            End If


            ' GLStatus is written only when this condition holds; otherwise the column keeps
            ' whatever value the row already had.
            If InfoDS.Tables(0).Rows(0).Item("GLYN") = True And SupplierDS.Tables(0).Rows(0).Item("NoGL") = False And PBS.getO(pbsO, 1, "InvNo") <> "DEL DKT" Then
                s = s & ",GLStatus = 'PBS'"
            End If
            s = s & ",EnteredFrom = 'GI'"

            ' The Area column holds CsgnList when consignment is on and CsgnWH when it is off.
            If CsgnYN = True Then
                s = s & ",Area = '" & QuoteText(CsgnList) & "'"
            Else
                s = s & ",Area = '" & QuoteText(CsgnWH) & "'"
            End If
            s = s & ",GLUpdateStock = 1"

            ' The filter mirrors the earlier branch, targeting the UID row on recall or else the
            ' 'GI' row just inserted.
            If Recall = "R" And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then
                s = s & " where UID =" & Val(PBS.getO(pbsO, 1, "UID"))
            Else
                s = s & " where ID ='GI" & Trim(Str(recBatchNo)) & "'"
            End If

            writeD(s)
            'Insert into invenpmt unapplied expense

            If DelDocket = 0 Then
                ' Reference joins 'GI', the supplier code, '-' and the invoice number, so supplier
                ' ABC with invoice 55 gives 'GIABC-55'. Amount is always the raw Total, even where
                ' the header was zeroed.
                s = "Insert into InvPmt (TrnDate, ApplyDate, CustSupp,Reference,Amount,GST,Batch,GLCode) Values ("
                s = s & "'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                s = s & ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                s = s & ",'" & QuoteText(PBS.getO(pbsO, 1, "BillTo")) & "'"
                s = s & ",'GI" & QuoteText(SupplierCode) & "-" & QuoteText(Trim(PBS.getO(pbsO, 1, "InvNo"))) & "'"
                s = s & "," & Val(PBS.getO(pbsO, 1, "Total"))
                s = s & "," & Val(PBS.getO(pbsO, 1, "SalesTax"))
                s = s & "," & recBatchNo
                s = s & ",'" & QuoteText(PBS.getO(pbsO, 1, "GLCode")) & "'"
                s = s & ")"
                writeD(s)
            End If

            ' True is returned only after every statement has been sent.
            PbsupdateSQL = True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            PbsupdateSQL = False
        End Try
    End Function

    ''' <summary>
    ''' Doubles single quotes so text can sit inside a SQL literal, turning O'Brien into O''Brien;
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function QuoteText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function

End Class
