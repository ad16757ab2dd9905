' Posts one invoice or credit note to the customer ledger in two interchangeable ways:
' CustomerUpdateDAO edits records through the Custset and CGrphset recordsets, and
' CustomerUpdateSQL sends UPDATE and INSERT statements through writeD. Both read shared class
' state (InvType, SubTotal, InvProfit, Total, InvPaid, the due and invoice dates, recBatchNo) and
' the first row of pbsO, so that state must be filled before either is called. Each updates the
' selling customer's month-to-date and year-to-date sales, profit and transaction counts, its
' monthly history row and loyalty points, then adds the unpaid amount to the aging buckets of the
' bill-to account. Neither throws: both return False with errorMessage set.
Option Strict Off
Option Explicit On

Partial Public Class UpdateInvoice


    ''' <summary>
    ''' Record-by-record variant: the selling customer's totals and monthly history row are touched
    ''' only when its CustCode is found, but the bill-to aging step runs either way.
    ''' </summary>
    Public Function CustomerUpdateDAO() As Boolean
        Dim sign As Integer
        Dim DD, DueMth As String
        Dim custCode, BillTo As String
        Dim value, PftVal, PftPc, TCPMtd, TCPYtd, SaleVal, CurrBal As Double

        Try
            sign = 1
            ' Credit notes (type C) negate every amount added below, so a credit of 100 subtracts
            ' 100 from sales, profit, balance and points, while transaction counts still rise by
            ' one.
            If InvType = "C" Then sign = -1

            ' When prices include GST, the tax part is taken out of SubTotal so sales figures are
            ' net of tax; otherwise SubTotal is used whole.
            If GSTInvPrice = 0 Then
                SalesTaxInc = 0.0
            Else
                SalesTaxInc = PartSalesTax
            End If

            DD = Trim(getO(pbsO, 1, "DueDate"))
            ' Months become a running index, year*12+month, so March 2024 gives 24291; comparing
            ' the due and invoice indexes gives the month gap across year boundaries.
            DueMth = Year(DueDateDT) * 12 + Month(DueDateDT)

            Dim InvMth As String = Year(PBSDateDT) * 12 + Month(PBSDateDT)

            Custset.Index = "CustCode"
            custCode = Trim(getO(pbsO, 1, "CustCode"))
            BillTo = Trim(getO(pbsO, 1, "BillTo"))
            Custset.Seek("=", custCode)
            If Not Custset.NoMatch Then
                EditRec(Custset)
                ' Sales count only when due no later than the invoice month, so an invoice due in
                ' a later month leaves MTD and YTD unchanged; one due in an earlier month adds to
                ' YTD but not MTD.
                If DueMth <= InvMth Then
                    If DueMth = InvMth Then
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "") + (Val(SubTotal) - SalesTaxInc) * sign
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "") + InvProfit * sign
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "") + 1
                    Else
                        Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "")
                        Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "")
                        Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "")
                    End If
                    Custset.Fields("SalValYtd").Value = Val(Custset.Fields("SalValYtd").Value & "") + (Val(SubTotal) - SalesTaxInc) * sign
                    Custset.Fields("PftValYtd").Value = Val(Custset.Fields("PftValYtd").Value & "") + InvProfit * sign
                    Custset.Fields("TransYtd").Value = Val(Custset.Fields("TransYtd").Value & "") + 1

                    SaleVal = Val(Custset.Fields("SalValMtd").Value)
                    PftVal = Val(Custset.Fields("PftValMtd").Value)
                    PftPc = 0
                    ' Percentages are recomputed from the stored totals after the increment, e.g.
                    ' sales 200 and profit 50 give 25; zero sales gives 0 rather than a division
                    ' error.
                    If SaleVal <> 0 Then PftPc = (PftVal * 100) / SaleVal
                    Custset.Fields("PftPcMtd").Value = PftPc

                    SaleVal = Val(Custset.Fields("SalValYtd").Value)
                    PftVal = Val(Custset.Fields("PftValYtd").Value)
                    PftPc = 0
                    If SaleVal <> 0 Then PftPc = (PftVal * 100) / SaleVal
                    Custset.Fields("PftPcYtd").Value = PftPc
                End If

                Custset.Fields("LSale").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                If Custset.Fields("Rewards").Value = True Then
                    ' Points are earned on the tax-inclusive Total at the business-wide rate held
                    ' in Businfoset.
                    Dim rewardPointsAmount As Double = Val(Total) * Val(Businfoset.Fields("RewardPointsperDollar").Value & "") * sign
                    ' Int(x + 0.49) rounds the new balance to whole points with halves going down:
                    ' a sum of 12.5 becomes 12, 12.6 becomes 13.
                    Custset.Fields("LoyaltyPoints").Value = Int(Val(Custset.Fields("LoyaltyPoints").Value & "") + rewardPointsAmount + 0.49)
                End If

                ' FSale gets a value only while the stored field is not a readable date, so it
                ' keeps the first sale date.
                If Not IsDate(Custset.Fields("FSale").Value & "") Then
                    Custset.Fields("Fsale").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                End If
                Custset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo

                ' LastROInvoice is stored incremented by one when it is not empty.
                If LastROInvoice > "" Then Custset.Fields("LastROInvoice").Value = Val(LastROInvoice) + 1
                If IsDate(LastRODate) Then Custset.Fields("LastRODate").Value = CDate(LastRODate).ToString("dd/MMM/yyyy")

                UpdateRec(Custset)

                ' Yr and Mth are class-level fields, and the history row is keyed on the due
                ' date's month, not the invoice date's.
                Yr = Year(DueDateDT)
                Mth = Month(DueDateDT)
                CGrphset.Seek("=", custCode, Yr, Mth)
                If Not CGrphset.NoMatch Then
                    EditRec(CGrphset)
                Else
                    ' A missing month row is created with its key fields; the additions below then
                    ' start from empty values, which Val reads as zero.
                    AddNewRec(CGrphset)
                    CGrphset.Fields("CustCode").Value = custCode
                    CGrphset.Fields("Year").Value = Yr
                    CGrphset.Fields("Month").Value = Mth
                End If
                CGrphset.Fields("SalesVal").Value = Val(CGrphset.Fields("SalesVal").Value & "") + (Val(SubTotal) - SalesTaxInc) * sign
                CGrphset.Fields("ProfitVal").Value = Val(CGrphset.Fields("ProfitVal").Value & "") + InvProfit * sign
                CGrphset.Fields("Trans").Value = Val(CGrphset.Fields("Trans").Value & "") + 1
                UpdateRec(CGrphset)
            End If

            ' A blank bill-to, trimmed to an empty string that sorts below ten spaces, falls back
            ' to the customer itself so the balance lands on the selling account.
            If BillTo <= Space(10) Then BillTo = custCode
            Custset.Seek("=", BillTo)
            If Not Custset.NoMatch Then
                EditRec(Custset)
                ' The outstanding amount, Total less InvPaid and signed for credits, goes into
                ' Total and into exactly one aging bucket.
                CurrBal = (Val(Total) - InvPaid - value) * sign
                Custset.Fields("Total").Value = Val(Custset.Fields("Total").Value & "") + CurrBal
                ' Bucket from the month gap: with invoice month 24291, due 24291 goes to Current,
                ' 24290 to ThirtyDays, 24289 to SixtyDays, 24288 or earlier to NinetyDays, and
                ' anything later to Future.
                If DueMth = InvMth Then Custset.Fields("Current").Value = Val(Custset.Fields("Current").Value & "") + CurrBal
                If DueMth = InvMth - 1 Then Custset.Fields("ThirtyDays").Value = Val(Custset.Fields("ThirtyDays").Value & "") + CurrBal
                If DueMth = InvMth - 2 Then Custset.Fields("SixtyDays").Value = Val(Custset.Fields("SixtyDays").Value & "") + CurrBal
                If DueMth <= InvMth - 3 Then Custset.Fields("NinetyDays").Value = Val(Custset.Fields("NinetyDays").Value & "") + CurrBal
                If DueMth > InvMth Then Custset.Fields("Future").Value = Val(Custset.Fields("Future").Value & "") + CurrBal
                Custset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                Custset.Fields("BatchNo").Value = recBatchNo

                UpdateRec(Custset)
            End If

            Return True
        Catch ex As Exception
            ' Any failure ends the method with False and the exception's message in errorMessage.
            errorMessage = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Set-based variant: each step is one statement sent through writeD, and a False return raises
    ''' an exception carrying errorMessage so the catch reports it. Unlike the record version, the
    ''' CustGrph row is written even when no Customer row matches.
    ''' </summary>
    Public Function CustomerUpdateSQL() As Boolean
        Dim sign As Integer
        Dim DD, DueMth As String
        Dim custCode, BillTo As String
        Dim PftVal, PftPc, TCPMtd, TCPYtd, SaleVal, CurrBal As Double

        Try
            sign = 1
            If InvType = "C" Then sign = -1

            If GSTInvPrice = 0 Then
                SalesTaxInc = 0.0
            Else
                SalesTaxInc = PartSalesTax
            End If

            DD = Trim(getO(pbsO, 1, "DueDate"))
            DueMth = Year(DueDateDT) * 12 + Month(DueDateDT)

            Dim InvMth As String = Year(PBSDateDT) * 12 + Month(PBSDateDT)

            custCode = Trim(getO(pbsO, 1, "CustCode"))
            BillTo = Trim(getO(pbsO, 1, "BillTo"))
            If BillTo <= Space(10) Then BillTo = custCode

            ' The first statement adds this invoice's sales, profit and counts to the selling
            ' customer, and isNull lets empty columns start at zero.
            s = "Update Customer Set"
            s &= " BatchNo = " & recBatchNo

            If DueMth <= InvMth Then
                s &= " ,SalValYtd = isNull(SalValYtd,0) + " & (Val(SubTotal) - SalesTaxInc) * sign
                s &= ",PftValYtd = isNull(PftValYtd ,0) + " & InvProfit * sign
                s &= ",TransYtd = isNull(TransYtd,0) + 1"
                If DueMth = InvMth Then
                    s &= ",SalValMtd = isNull(SalValMtd,0) + " & (Val(SubTotal) - SalesTaxInc) * sign
                    s &= ",PftValMtd = isNull(PftValMtd,0) + " & InvProfit * sign
                    s &= ",TransMtd = isNull(TransMtd,0) + 1"
                End If
            End If

            s &= ",LSale = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            ' FSale is filled on the server only when it does not hold a valid date, keeping the
            ' first sale date.
            s &= ",FSale = CASE WHEN (IsDate(FSale)=0) THEN  '" & PBSDateDT.ToString("dd/MMM/yyyy") & "' ELSE FSale END"
            Dim reward As Double = Val(Total) * Val(BusinfoDS.Tables(0).Rows(0).Item("RewardPointsperDollar") & "") * sign
            ' Points are added only for customers with Rewards set, and unlike the record version
            ' they are not rounded to whole points.
            s &= ",LoyaltyPoints = CASE WHEN (Rewards<>0) THEN IsNull(LoyaltyPoints,0) + " & reward & " ELSE LoyaltyPoints END"
            s &= ",LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            ' Quotes in the code are doubled so the value stays a single SQL string literal.
            s &= " where CustCode ='" & Replace(custCode, "'", "''") & "'"
            If writeD(s) = False Then Throw New Exception("Customer Update:" & errorMessage)

            ' Percentages are recomputed in a second statement so they read the totals just
            ' updated; PftPcLY is refreshed too, though this method does not change last-year
            ' totals.
            s = "Update Customer Set"
            s &= " PftPcMtd =  CASE WHEN (SalValMtd<>0) THEN (PftValMtd*100/SalValMtd) ELSE 0 END"
            s &= ",PftPcYtd =  CASE WHEN (SalValYtd<>0) THEN (PftValYtd*100/SalValYtd) ELSE 0 END"
            s &= ",PftPcLY =  CASE WHEN (SalValLY<>0) THEN (PftValLY*100/SalValLY) ELSE 0 END"
            s &= " where CustCode ='" & Replace(custCode, "'", "''") & "'"
            If writeD(s) = False Then Throw New Exception("Customer Update:" & errorMessage)

            s = ""
            ' Inserting the row when it is missing, then running the UPDATE, guarantees the month
            ' row exists before its totals are incremented.
            s &= " If not exists (Select CustCode from CustGrph where CustCode ='" & Replace(custCode, "'", "''") & "' and CustGrph.Year = " & Year(DueDateDT) & " and CustGrph.Month = " & Month(DueDateDT) & ")"
            s &= " Insert Into CustGrph (CustCode, Year, Month) Values ('" & Replace(custCode, "'", "''") & "'," & Year(DueDateDT) & "," & Month(DueDateDT) & ")"
            If writeD(s) = False Then Throw New Exception("CustGrph Update:" & errorMessage)

            s = "Update CustGrph Set"
            s &= " SalesVal = IsNull(SalesVal,0) + " & (Val(SubTotal) - SalesTaxInc) * sign
            s &= ",ProfitVal = IsNull(ProfitVal,0) + " & InvProfit * sign
            s &= ",Trans = isNull(Trans,0) + 1"
            s &= " where CustCode = '" & Replace(custCode, "'", "''") & "' and Year = " & Year(DueDateDT) & " and Month =  " & Month(DueDateDT)
            If writeD(s) = False Then Throw New Exception("CustGrph Update:" & errorMessage)

            Dim value As Double
            s = "Update Customer Set"
            ' CurrBal is not assigned in this method, so the amount is Total less InvPaid, signed.
            value = (Val(Total) - InvPaid - CurrBal) * sign
            s &= " Total = isNull(Total,0) + " & value
            ' Current is bracketed because it is a reserved word in SQL Server.
            If DueMth = InvMth Then s &= ",[Current] = IsNull([Current],0) + " & (value)
            If DueMth = InvMth - 1 Then s &= ",ThirtyDays = IsNull(ThirtyDays,0) + " & (value)
            If DueMth = InvMth - 2 Then s &= ",SixtyDays = IsNull(SixtyDays,0) + " & (value)
            If DueMth <= InvMth - 3 Then s &= ",NinetyDays = IsNull(NinetyDays,0) + " & (value)
            If DueMth > InvMth Then s &= ",Future = IsNull(Future,0) + " & (value)
            s &= ",LastModified = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            s &= ",BatchNo = " & recBatchNo
            ' Aging goes to the bill-to account resolved above rather than to the selling
            ' customer.
            s &= " where CustCode ='" & Replace(BillTo, "'", "''") & "'"
            If writeD(s) = False Then Throw New Exception("BillTo Update:" & errorMessage)

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function
End Class
