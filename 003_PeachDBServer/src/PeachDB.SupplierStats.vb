' Posts supplier payments and supplier purchase invoices into a DAO database and keeps the
' per-supplier totals in step. A payment is applied first to its matching invoice row in Pbstrans,
' then to the supplier's paid and aged balances in Supplier, then to the SuppGrph row for the
' payment's year and month. A purchase adds its subtotal to the Supplier and SuppGrph purchase
' totals and, when something is still unpaid, adds that to the supplier's balance. Both functions
' open their own recordsets and find or create rows by seeking the SuppCode index, with each write
' wrapped in EditRec or AddNewRec followed by UpdateRec. They return "Success" or a message
' prefixed with "!", and the payment path also returns a ":"-prefixed message when no invoice
' matches.
Partial Public Class PeachDB


    Private Function UpdateSupplierPayments(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        ' Info is only read for PbsDate, which serves as the ageing reference and the LastModified
        ' stamp.
        Dim Inf As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim qs As DAO.Recordset
        Dim sps As DAO.Recordset = pbsdb.OpenRecordset("Supplier")
        sps.Index = "SuppCode"
        Dim spsg As DAO.Recordset = pbsdb.OpenRecordset("SuppGrph")
        spsg.Index = "SuppCode"

        ' Supplier code and invoice number are passed as parameters rather than joined into the
        ' SQL text, and the ID filter keeps only IDs that start with GI. Appending "" turns a Null
        ' field into an empty string before it is assigned.
        Dim qd As DAO.QueryDef = pbsdb.CreateQueryDef("", "PARAMETERS pSupp Text ( 255 ), pInv Text ( 255 ); Select * from Pbstrans where ID Like 'GI*' and SuppCode=[pSupp] and InvNo=[pInv]")
        qd.Parameters("pSupp").Value = ps.Fields("CustSupp").Value & ""
        qd.Parameters("pInv").Value = ps.Fields("InvNo").Value & ""
        qs = qd.OpenRecordset()
        Try

            ' When nothing matches, nothing is written, and the message starts with ":" rather
            ' than the "!" used for failures.
            If qs.RecordCount = 0 Then
                Inf.Close()
                sps.Close()
                spsg.Close()
                qs.Close()
                qd.Close()
                Return (":No Matching Invoice: " & ps.Fields("InvNo").Value & " for Supplier Payment ")

            End If
            ' If several rows match, only the first one is updated.
            If EditRec(qs) = False Then
                Throw New Exception("Error-Edit " & qs.Name & "-" & errorMessage)
            End If
            ' Val treats an empty or Null field as 0. UnPaid is recomputed from Total rather than
            ' decremented. For example, Total 500, Paid 200 and a payment of 150 give Paid 350 and
            ' UnPaid 150.
            qs.Fields("Paid").Value = Val(qs.Fields("Paid").Value & "") + Val(ps.Fields("Amount").Value & "")
            qs.Fields("UnPaid").Value = Val(qs.Fields("Total").Value & "") - Val(qs.Fields("Paid").Value & "")
            qs.Fields("LastPaid").Value = ps.Fields("TrnDate").Value
            If UpdateRec(qs) = False Then
                Throw New Exception("Error-Update " & qs.Name & "-" & errorMessage)
            End If

            ' The trimmed code is used for both seeks and for new rows.
            Dim SuppCode As String = Trim(ps.Fields("CustSupp").Value & "")
            Dim MonthNum As Integer
            Dim YearNum As Integer

            sps.Seek("=", SuppCode)
            If Not sps.NoMatch Then
                If EditRec(sps) = False Then
                    Throw New Exception("Error-Edit " & sps.Name & "-" & errorMessage)
                End If
            Else
                ' A payment for an unknown supplier creates a Supplier row with StoreCode in area.
                If AddNewRec(sps) = False Then
                    Throw New Exception("Error-AddNew " & sps.Name & "-" & errorMessage)
                End If
                sps.Fields("SuppCode").Value = Trim(ps.Fields("custsupp").Value & "")
                sps.Fields("area").Value = StoreCode
                sps.Fields("rptcode").Value = "PX"
            End If
            sps.Fields("LastPdDate").Value = ps.Fields("TrnDate").Value
            ' The month-to-date and year-to-date paid totals only grow here; nothing in this code
            ' resets them.
            sps.Fields("PaidMtd").Value = Val(sps.Fields("PaidMtd").Value & "") + Val(ps.Fields("Amount").Value & "")
            sps.Fields("PaidYtd").Value = Val(sps.Fields("PaidYtd").Value & "") + Val(ps.Fields("Amount").Value & "")

            'should be age of invoice realny
            Select Case CInt(DateDiff(DateInterval.Month, ps.Fields("ApplyDate").Value, Inf.Fields("PbsDate").Value))
                ' DateDiff by month counts calendar-month boundaries between ApplyDate and
                ' PbsDate. An ApplyDate late in one month and a PbsDate early in the next
                ' therefore give 1, so the payment reduces ThirtyDays. An ApplyDate after PbsDate
                ' gives a negative value and lands in Current.
                Case Is <= 0
                    sps.Fields("Current").Value = Val(sps.Fields("Current").Value & "") - Val(ps.Fields("Amount").Value & "")
                Case 1
                    sps.Fields("ThirtyDays").Value = Val(sps.Fields("ThirtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
                Case 2
                    sps.Fields("SixtyDays").Value = Val(sps.Fields("SixtyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
                Case Is > 2
                    sps.Fields("NinetyDays").Value = Val(sps.Fields("NinetyDays").Value & "") - Val(ps.Fields("Amount").Value & "")
            End Select

            ' Total is rebuilt as the sum of the four buckets, so it stays equal to them. For
            ' example, 100 + 50 + 0 + 20 gives 170.
            sps.Fields("Total").Value = Val(sps.Fields("Current").Value & "") + _
                                         Val(sps.Fields("ThirtyDays").Value & "") + _
                                         Val(sps.Fields("SixtyDays").Value & "") + _
                                         Val(sps.Fields("NinetyDays").Value & "")
            sps.Fields("LastModified").Value = Inf.Fields("PbsDate").Value
            If UpdateRec(sps) = False Then
                Throw New Exception("Error-Update " & sps.Name & "-" & errorMessage)
            End If

            ' The SuppGrph row is keyed by supplier plus the calendar year and month of the
            ' payment date.
            YearNum = Year(ps.Fields("trndate").Value & "")
            MonthNum = Month(ps.Fields("trndate").Value)
            ' Seek with three values relies on the SuppCode index of SuppGrph covering supplier,
            ' year and month in that order.
            spsg.Seek("=", SuppCode, YearNum, MonthNum)
            If Not spsg.NoMatch Then
                If EditRec(spsg) = False Then
                    Throw New Exception("Error-Edit " & spsg.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(spsg) = False Then
                    Throw New Exception("Error-AddNew " & spsg.Name & "-" & errorMessage)
                End If
                spsg.Fields("SuppCode").Value = SuppCode
                spsg.Fields("Year").Value = YearNum
                spsg.Fields("Month").Value = MonthNum
            End If
            spsg.Fields("PaidVal").Value = Val(spsg.Fields("PaidVal").Value & "") + Val(ps.Fields("Amount").Value & "")
            If UpdateRec(spsg) = False Then
                Throw New Exception("Error-Update" & spsg.Name & "-" & errorMessage)
            End If
            ' Every object opened above is closed on both the success path and the error path.
            Inf.Close()
            sps.Close()
            qs.Close()
            qd.Close()
            spsg.Close()
            Return "Success"
        Catch exp As Exception
            ' No transaction is used, so writes that completed before the error, such as the
            ' invoice update, remain.
            Inf.Close()
            sps.Close()
            qs.Close()
            qd.Close()
            spsg.Close()
            Return "!" & exp.Message()
        End Try

    End Function

    ''' <summary>
    ''' Records one purchase invoice from the current row of ps. The supplier purchase totals are
    ''' updated, the SuppGrph month is chosen by due date, and any unpaid amount is added to the
    ''' balance.
    ''' </summary>
    Private Function UpdateSupplierStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim Inf As DAO.Recordset
        Dim spsg As DAO.Recordset
        Dim sps As DAO.Recordset
        Dim YearNum As Integer
        Dim MonthNum As Integer
        Dim SuppCode As String

        ' The recordsets are opened inside Try, so the Catch block checks each one for Nothing
        ' before closing it.
        Try
            Inf = pbsdb.OpenRecordset("Info")
            sps = pbsdb.OpenRecordset("Supplier")
            sps.Index = "SuppCode"
            spsg = pbsdb.OpenRecordset("SuppGrph")
            spsg.Index = "SuppCode"

            SuppCode = Trim(ps.Fields("Suppcode").Value & "")
            sps.Seek("=", SuppCode)
            If Not sps.NoMatch Then
                If EditRec(sps) = False Then
                    Throw New Exception("Error-Edit " & sps.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(sps) = False Then
                    Throw New Exception("Error-AddNew " & sps.Name & "-" & errorMessage)
                End If
                sps.Fields("SuppCode").Value = Trim(ps.Fields("Suppcode").Value & "")
                ' Name and address fields are copied only for a new supplier and only when not
                ' Null. Here StoreCode goes into status, whereas the payment path writes it to
                ' area.
                If Not IsDBNull(ps.Fields("Name").Value) Then
                    sps.Fields("name").Value = Trim(ps.Fields("name").Value & "")
                End If

                If Not IsDBNull(ps.Fields("address1").Value) Then
                    sps.Fields("address1").Value = Trim(ps.Fields("address1").Value & "")
                End If
                If Not IsDBNull(ps.Fields("address2").Value) Then
                    sps.Fields("address2").Value = Trim(ps.Fields("address2").Value & "")
                End If
                If Not IsDBNull(ps.Fields("address3").Value) Then
                    sps.Fields("address3").Value = Trim(ps.Fields("address3").Value & "")
                End If

                sps.Fields("status").Value = StoreCode
                sps.Fields("rptcode").Value = "PX"
            End If

            ' Subtotal is added to both the month-to-date and year-to-date purchase values.
            sps.Fields("PurValMtd").Value = Val(sps.Fields("PurValMtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            sps.Fields("PurValYtd").Value = Val(sps.Fields("PurValYtd").Value & "") + Val(ps.Fields("subtotal").Value & "")
            sps.Fields("LastModified").Value = Inf.Fields("PbsDate").Value
            If UpdateRec(sps) = False Then
                Throw New Exception("Error-Update " & sps.Name & "-" & errorMessage)
            End If

            ' Purchases are grouped by the month of duedate, not by the transaction date.
            YearNum = Year(ps.Fields("duedate").Value & "")
            MonthNum = Month(ps.Fields("duedate").Value)
            spsg.Seek("=", SuppCode, YearNum, MonthNum)
            If Not spsg.NoMatch Then
                If EditRec(spsg) = False Then
                    Throw New Exception("Error-Edit " & spsg.Name & "-" & errorMessage)
                End If
            Else
                If AddNewRec(spsg) = False Then
                    Throw New Exception("Error-AddNew " & spsg.Name & "-" & errorMessage)
                End If
                spsg.Fields("SuppCode").Value = SuppCode
                spsg.Fields("Year").Value = YearNum
                spsg.Fields("Month").Value = MonthNum
            End If
            spsg.Fields("PurchVal").Value = Val(spsg.Fields("PurchVal").Value & "") + Val(ps.Fields("subtotal").Value & "")
            If UpdateRec(spsg) = False Then
                Throw New Exception("Error-Edit " & spsg.Name & "-" & errorMessage)
            End If

            If Val(ps.Fields("UnPaid").Value & "") <> 0 Then
                ' The seek is repeated because, after an AddNew is updated, DAO leaves the current
                ' record where it was before. This makes the supplier row current again before the
                ' second edit.
                sps.Seek("=", SuppCode)
                If Not sps.NoMatch Then
                    If EditRec(sps) = False Then
                        Throw New Exception("Error-Edit " & sps.Name & "-" & errorMessage)
                    End If
                    ' The whole unpaid amount goes into Current, and Total is incremented rather
                    ' than recomputed. For example, Current 100, Total 300 and UnPaid 40 give 140
                    ' and 340. LastModified is then overwritten with Now instead of PbsDate.
                    sps.Fields("Current").Value = Val(sps.Fields("Current").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    sps.Fields("Total").Value = Val(sps.Fields("Total").Value & "") + Val(ps.Fields("UnPaid").Value & "")
                    sps.Fields("LastModified").Value = Now
                    If UpdateRec(sps) = False Then
                        Throw New Exception("Error-Edit " & sps.Name & "-" & errorMessage)
                    End If
                End If
            End If

            Inf.Close()
            sps.Close()
            spsg.Close()

            Return "Success"

        Catch exp As Exception
            ' Any recordset whose open failed is still Nothing and is skipped.
            If Inf IsNot Nothing Then Inf.Close()
            If sps IsNot Nothing Then sps.Close()
            If spsg IsNot Nothing Then spsg.Close()
            Return "!" & exp.Message()
        End Try

    End Function

End Class
