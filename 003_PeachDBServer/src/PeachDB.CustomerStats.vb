' Posts sales and receipts into customer statistics held in a DAO database. UpdateCustomerStats
' takes one sale row from the caller's recordset. It creates or updates the customer's month- and
' year-to-date totals and profit percentages, then adds to that customer's monthly CustGrph row.
' When the sale is unpaid, it also adds the amount to the billing customer's balance.
' UpdateCustomerReceipts finds the invoice a receipt pays, raises its Paid amount, takes the
' receipt off the customer's ageing bucket and adds it to CustGrph receipts. Both open their own
' recordsets, rely on EditRec, AddNewRec, UpdateRec and the errorMessage they leave, and report
' "Success" or a message beginning with "!".
Imports VB = Microsoft.VisualBasic

Partial Public Class PeachDB

#Region "CustomerStatement"
    ''' <summary>
    ''' Applies one sale from ps, using its Custcode, Billto, subtotal, profit, UnPaid and duedate
    ''' fields, to the customer and CustGrph tables. Each step's update is committed before the
    ''' next, so a later failure leaves earlier steps written.
    ''' </summary>
    Private Function UpdateCustomerStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        ' Info is read only for PbsDate, taken from whatever record is current when the recordset
        ' opens.
        Dim pbsrs As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim custrs As DAO.Recordset = pbsdb.OpenRecordset("customer")
        ' Seek works only after Index is set on a table-type recordset, so both indexes are chosen
        ' before any lookup.
        custrs.Index = "CustCode"
        Dim custgrs As DAO.Recordset = pbsdb.OpenRecordset("CustGrph")
        custgrs.Index = "CustCode"
        Dim i As Integer
        Dim j As Integer
        Dim custcode As String
        Dim billcode As String
        Dim t As String
        Dim PftVal As Double
        Dim SalVal As Double
        Try
            ' The trimmed code is kept in t because the CustGrph lookup needs it after custrs has
            ' been updated.
            t = Trim(ps.Fields("Custcode").Value & "")
            custrs.Seek("=", t)
            If Not custrs.NoMatch Then
                If EditRec(custrs) = False Then Throw New Exception("Error-Edit " & custrs.Name & "-" & errorMessage)
            Else
                ' An unknown customer is created from the sale's own name and address details.
                If AddNewRec(custrs) = False Then Throw New Exception("Error-AddNew" & custrs.Name & "-" & errorMessage)
                custrs.Fields("CustCode").Value = Trim(ps.Fields("custcode").Value & "")
                ' BillTo is written only when it differs from the customer's own code, so
                ' self-billed customers leave it unset.
                If Trim(ps.Fields("Billto").Value & "") <> Trim(custrs.Fields("custcode").Value & "") Then
                    custrs.Fields("BillTo").Value = Trim(ps.Fields("Billto").Value & "")
                End If
                ' Null fields are skipped so the new record keeps its column defaults.
                If Not IsDBNull(ps.Fields("Name").Value) Then
                    custrs.Fields("name").Value = Trim(ps.Fields("name").Value & "")
                End If
                If Not IsDBNull(ps.Fields("address1").Value) Then
                    custrs.Fields("address1").Value = Trim(ps.Fields("address1").Value & "")
                End If
                If Not IsDBNull(ps.Fields("address2").Value) Then
                    custrs.Fields("address2").Value = Trim(ps.Fields("address2").Value & "")
                End If
                If Not IsDBNull(ps.Fields("address3").Value) Then
                    custrs.Fields("address3").Value = Trim(ps.Fields("address3").Value & "")
                End If
                custrs.Fields("area").Value = StoreCode
                custrs.Fields("rptcode").Value = "PX"
            End If

            ' Appending "" turns a Null into "", and Val("") is 0, so an empty total starts from
            ' zero. For example, SalValMtd 200 plus subtotal 50 gives 250.
            custrs.Fields("SalValMtd").Value = Val(custrs.Fields("SalValMtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            custrs.Fields("SalValYtd").Value = Val(custrs.Fields("SalValYtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            custrs.Fields("PftValMtd").Value = Val(custrs.Fields("PftValMtd").Value & "") + Val(ps.Fields("profit").Value & "")
            custrs.Fields("PftValYtd").Value = Val(custrs.Fields("PftValYtd").Value & "") + Val(ps.Fields("profit").Value & "")
            custrs.Fields("TransMtd").Value = Val(custrs.Fields("TransMtd").Value & "") + 1.0
            custrs.Fields("TransYtd").Value = Val(custrs.Fields("TransYtd").Value & "") + 1.0
            SalVal = Val(custrs.Fields("SalValMtd").Value & "")
            PftVal = Val(custrs.Fields("PftValMtd").Value & "")
            ' Percentages are recomputed from the running totals, not from this sale. For example,
            ' PftValMtd 50 over SalValMtd 250 gives 20. Zero sales leaves the percentage at 0
            ' instead of dividing by zero.
            Dim PftPc As Double = 0.0
            If SalVal <> 0.0 Then
                PftPc = PftVal * 100.0 / SalVal
            End If
            custrs.Fields("PftPcMtd").Value = PftPc
            SalVal = Val(custrs.Fields("SalValYtd").Value & "")
            PftVal = Val(custrs.Fields("PftValYtd").Value & "")
            PftPc = 0.0
            If SalVal <> 0.0 Then
                PftPc = PftVal * 100.0 / SalVal
            End If
            custrs.Fields("PftPcYtd").Value = PftPc
            ' LSale always takes this sale's due date, while FSale is filled only while it is
            ' still blank.
            custrs.Fields("LSale").Value = ps.Fields("duedate").Value
            If Trim(custrs.Fields("FSale").Value & "") = "" Then custrs.Fields("Fsale").Value = ps.Fields("duedate").Value
            ' The stamp is the date held in Info, unlike the unpaid-balance update below, which
            ' uses Now.
            custrs.Fields("LastModified").Value = pbsrs.Fields("PbsDate").Value
            If UpdateRec(custrs) = False Then Throw New Exception("Error-Update " & custrs.Name & "-" & errorMessage)

            'Update Customer Graph
            Dim y As Integer
            Dim m As Integer
            ' CustGrph rows are keyed by customer, year and month of the due date, passed to Seek
            ' in that order.
            y = Year(ps.Fields("duedate").Value & "")
            m = Month(ps.Fields("duedate").Value)
            custgrs.Seek("=", t, y, m)
            If Not custgrs.NoMatch Then
                If EditRec(custgrs) = False Then Throw New Exception("Error-Edit " & custgrs.Name & "-" & errorMessage)
            Else
                If AddNewRec(custgrs) = False Then Throw New Exception("Error-Edit" & custgrs.Name & "-" & errorMessage)
                custgrs.Fields("CustCode").Value = t
                custgrs.Fields("Year").Value = y
                custgrs.Fields("Month").Value = m
            End If
            custgrs.Fields("SalesVal").Value = Val(custgrs.Fields("SalesVal").Value & "") + Val(ps.Fields("subtotal").Value & "")
            custgrs.Fields("ProfitVal").Value = Val(custgrs.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")
            ' Balance grows by the full subtotal, whether or not any of it is unpaid.
            custgrs.Fields("Balance").Value = Val(custgrs.Fields("Balance").Value & "") + Val(ps.Fields("subtotal").Value & "")
            custgrs.Fields("Trans").Value = Val(custgrs.Fields("Trans").Value & "") + 1.0
            If UpdateRec(custgrs) = False Then Throw New Exception("Error-Edit" & custgrs.Name & "-" & errorMessage)
            ' The balance belongs to the customer unless the sale names a different BillTo, which
            ' then takes the debt.
            billcode = Trim(ps.Fields("Custcode").Value & "")

            If Trim(ps.Fields("billto").Value & "") <> Trim(ps.Fields("custcode").Value & "") Then
                billcode = Trim(ps.Fields("BillTo").Value & "")
            End If
            ' A zero unpaid amount skips this step. A billing customer who is not found is passed
            ' over without error.
            If Val(ps.Fields("UnPaid").Value & "") <> 0.0 Then
                ' custrs is reused. Seek repositions it, which is safe because the earlier edit
                ' was already committed by UpdateRec.
                custrs.Seek("=", billcode)
                If Not custrs.NoMatch Then
                    If EditRec(custrs) = False Then Throw New Exception("Error-Edit " & custrs.Name & "-" & errorMessage)
                    ' New debt goes into the Current bucket, and Total rises by the same amount.
                    custrs.Fields("Current").Value = Val(custrs.Fields("Current").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    custrs.Fields("Total").Value = Val(custrs.Fields("Total").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    custrs.Fields("LastModified").Value = Now
                    If UpdateRec(custrs) = False Then Throw New Exception("Error-Update " & custrs.Name & "-" & errorMessage)
                End If
            End If
            pbsrs.Close()
            custrs.Close()
            custgrs.Close()
            Return "Success"
        Catch ex As Exception
            pbsrs.Close()
            custrs.Close()
            custgrs.Close()
            Return ("!" & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Applies one receipt from ps (InvNo, CustSupp, Amount, TrnDate and ApplyDate) to its invoice
    ''' in Pbstrans, the customer's ageing buckets and CustGrph.
    ''' </summary>
    Private Function UpdateCustomerReceipts(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim pbsrs As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim custrs As DAO.Recordset = pbsdb.OpenRecordset("customer")
        Dim pbst As DAO.Recordset = pbsdb.OpenRecordset("Pbstrans")
        custrs.Index = "CustCode"
        Dim custgrs As DAO.Recordset = pbsdb.OpenRecordset("CustGrph")
        custgrs.Index = "CustCode"
        Dim sqlcommand As String
        ' Single quotes are doubled so the values stay inside the SQL literals. For example, InvNo
        ' 123 searches id 'IE123' for that Billto.
        sqlcommand = "Select * from Pbstrans where id= 'IE" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
        pbst.Close()
        pbst = pbsdb.OpenRecordset(sqlcommand)
        ' If no "IE" invoice matches, the same number is tried with a "JN" prefix.
        If pbst.RecordCount = 0 Then
            sqlcommand = "Select * from Pbstrans where id= 'JN" & Replace(ps.Fields("InvNo").Value & "", "'", "''") & "' and Billto='" & Replace(ps.Fields("CustSupp").Value & "", "'", "''") & "'"
            pbst.Close()
            pbst = pbsdb.OpenRecordset(sqlcommand)
        End If
        Try
            ' With neither prefix matching, nothing is written and the message begins with ":"
            ' rather than "!".
            If pbst.RecordCount = 0 Then
                Dim s As String = ps.Fields("InvNo").Value & ""
                pbsrs.Close()
                custrs.Close()
                pbst.Close()
                custgrs.Close()
                Return ":No Matching Invoice:" & s & " for Receipt"
            End If
            ' Only the first matching invoice row is edited.
            If EditRec(pbst) = False Then Throw New Exception("Error-Edit " & pbst.Name & "-" & errorMessage)
            pbst.Fields("Paid").Value = Val(pbst.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' UnPaid is recomputed from Total rather than reduced. For example, Total 100 with
            ' Paid 40 plus Amount 25 gives Paid 65 and UnPaid 35.
            pbst.Fields("UnPaid").Value = Val(pbst.Fields("Total").Value & "") - Val(pbst.Fields("Paid").Value & "")
            pbst.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(pbst) = False Then Throw New Exception("Error-Update " & pbst.Name & "-" & errorMessage)

            Dim t As String = Trim(ps.Fields("CustSupp").Value & "")
            custrs.Seek("=", t)
            If Not custrs.NoMatch Then
                If EditRec(custrs) = False Then Throw New Exception("Error-Edit " & custrs.Name & "-" & errorMessage)

            Else
                ' A receipt for an unknown customer creates a record holding only the code, area
                ' and rptcode.
                If AddNewRec(custrs) = False Then Throw New Exception("Error-AddNew " & custrs.Name & "-" & errorMessage)
                custrs.Fields("CustCode").Value = Trim(ps.Fields("custsupp").Value & "")
                custrs.Fields("area").Value = StoreCode
                custrs.Fields("rptcode").Value = "PX"
            End If
            custrs.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            custrs.Fields("RecMtd").Value = Val(custrs.Fields("RecMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            custrs.Fields("RecYtd").Value = Val(custrs.Fields("RecYtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            ' The bucket is chosen by calendar months between ApplyDate and PbsDate. For example,
            ' an ApplyDate two months before PbsDate gives 2, so SixtyDays is reduced. A negative
            ' or zero difference goes to Current, and three or more goes to NinetyDays.
            Dim i As Integer = DateDiff(DateInterval.Month, ps.Fields("ApplyDate").Value, pbsrs.Fields("PbsDate").Value)
            If i <= 0 Then
                custrs.Fields("Current").Value = Val(custrs.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf i = 1 Then
                custrs.Fields("ThirtyDays").Value = Val(custrs.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf i = 2 Then
                custrs.Fields("SixtyDays").Value = Val(custrs.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            ElseIf i >= 3 Then
                custrs.Fields("NinetyDays").Value = Val(custrs.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End If
            ' Total is rebuilt as the sum of the four buckets, whereas UpdateCustomerStats adds to
            ' it directly.
            custrs.Fields("Total").Value = Val(custrs.Fields("Current").Value & "") + Val(custrs.Fields("ThirtyDays").Value & "") + Val(custrs.Fields("SixtyDays").Value & "") + Val(custrs.Fields("NinetyDays").Value & "")
            custrs.Fields("LastModified").Value = pbsrs.Fields("PbsDate").Value

            If UpdateRec(custrs) = False Then Throw New Exception("Error-Update " & custrs.Name & "-" & errorMessage)

            Dim y As Integer
            Dim m As Integer
            ' The graph month follows the receipt date, not ApplyDate.
            y = Year(ps.Fields("TrnDate").Value & "")
            m = Month(ps.Fields("TrnDate").Value)
            custgrs.Seek("=", t, y, m)
            If Not custgrs.NoMatch Then
                If EditRec(custgrs) = False Then Throw New Exception("Error-Edit " & custgrs.Name & "-" & errorMessage)
            Else
                If AddNewRec(custgrs) = False Then Throw New Exception("Error-Edit " & custgrs.Name & "-" & errorMessage)
                custgrs.Fields("CustCode").Value = t
                custgrs.Fields("Year").Value = y
                custgrs.Fields("Month").Value = m
            End If

            ' Only RcptVal changes here, so the graph's Balance is left as the sales side set it.
            custgrs.Fields("RcptVal").Value = Val(custgrs.Fields("RcptVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(custgrs) = False Then Throw New Exception("Error-Edit " & custgrs.Name & "-" & errorMessage)
            pbst.Close()
            pbsrs.Close()
            custrs.Close()
            custgrs.Close()
            Return "Success"
        Catch ex As Exception
            pbst.Close()
            pbsrs.Close()
            custrs.Close()
            custgrs.Close()
            Return ("!" & ex.Message)
        End Try

    End Function
#End Region

End Class
