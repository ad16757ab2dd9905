' Writes one header row of the PBStrans table for a customer order or quote. It first sums each
' stock line's Nett value into eight tax buckets, A to H. It then makes sure a row exists for this
' save: when Recall is set it checks that the existing order is there, and otherwise it inserts a
' new ID. Finally it builds one Update statement from the header fields in pbsO, the customer
' details in CustomerDS and the class-level totals, and runs it with writeD. Any exception is
' caught, its message is stored in PBS.errorMessage, and False is returned.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math

Partial Public Class UpdateCustomerOrder
    Private Function PbsupdateSQL() As Boolean
        'This routine creates a string from the POS header array and the stock line array and
        'writes the header record to the database.
        Try
            'Need to determine tax status and amounts on first pass as these are needed in header rec.
            Dim TaxA, TaxB, TaxC, TaxD, TaxE, TaxF, TaxG, TaxH As Double
            ' Every bucket starts at zero, so a tax code that has no lines is written as 0.
            TaxA = 0.0 : TaxB = 0.0 : TaxC = 0.0 : TaxD = 0.0 : TaxE = 0.0 : TaxF = 0.0 : TaxG = 0.0 : TaxH = 0.0
            Dim LineTax As Double
            Dim TaxStatus As String
            ' The loop starts at index 1, so element 0 of stkO is never counted.
            For i As Integer = 1 To stkO.Length - 1
                TaxStatus = Trim(PBS.getO(stkO, i, "TaxCode"))
                ' CDbl throws on a blank or non-numeric Nett, which sends the whole routine to the
                ' Catch and makes it return False.
                LineTax = CDbl(Trim(PBS.getO(stkO, i, "Nett")))
                ' String comparison puts blank or out-of-range codes such as "X" into G. A longer
                ' code such as "AB" passes the range test but equals no letter, so its value is
                ' added to no bucket.
                If TaxStatus < "A" Or TaxStatus > "H" Then TaxStatus = "G"
                If TaxStatus = "A" Then TaxA += LineTax
                If TaxStatus = "B" Then TaxB += LineTax
                If TaxStatus = "C" Then TaxC += LineTax
                If TaxStatus = "D" Then TaxD += LineTax
                If TaxStatus = "E" Then TaxE += LineTax
                If TaxStatus = "F" Then TaxF += LineTax
                If TaxStatus = "G" Then TaxG += LineTax
                If TaxStatus = "H" Then TaxH += LineTax
            Next

            'POS header table first
            If Recall > "" And Trim(PBS.getO(pbsO, 1, "ID")) > "" Then
                Dim pddsPOS As New DataSet
                pddsPOS = PBS.getD("Select UID, ID, DueDate from PBStrans where ID = '" & Replace(Trim(PBS.getO(pbsO, 1, "ID")), "'", "''") & "'")
                If pddsPOS.Tables(0).Rows.Count = 0 Then Throw New Exception("Order not found with ID " & Trim(PBS.getO(pbsO, 1, "ID")))
            Else
                ' A new order gets a bare row holding only ID, so the single Update can fill every
                ' other column.
                writeD("Insert Into PBStrans (ID) Values ('" & Replace(trnID, "'", "''") & "')")
            End If
            s = "Update Pbstrans Set"
            s &= " CustCode = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "CustCode"))
            s &= ",BillTo = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "BillTo"))
            s &= ",Name = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "Name"))
            s &= ",Address1 = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "Address1"))
            s &= ",Address2 = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "Address2"))
            s &= ",Address3 = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "Address3"))
            s &= ",DelNme = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "DelNme1"))
            s &= ",DelAd1 = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "DelAd1"))
            s &= ",DelAd2 = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "DelAd2"))
            s &= ",DelAd3 = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "DelAd3"))
            s &= ",Courier = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "Courier"))
            s &= ",OrderNo = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "OrderNo"))
            s &= ",RefNote = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "RefNote"))
            s &= ",OrderStatus = " & PBS.sqlDlm(OrderStatus)
            s &= ",ConNote = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "ConNote"))
            s &= ",Cartons = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "Cartons"))
            s &= ",PackedBy =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "PackedBy"))
            ' Dates use dd/MMM/yyyy with the invariant culture, so month names are English
            ' abbreviations whatever the server culture is.
            s &= ",DueDate ='" & DueDateDT.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            s &= ",UserID = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "UserID"))
            s &= ",LastModified ='" & PBSDateDT.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            s &= ",Message = " & PBS.sqlDlm(Note)
            s &= ",PackSlip ='" & Replace(PackSlipNo, "'", "''") & "'"
            If Val(PBS.getO(pbsO, 1, "Cut")) = 1 Then
                s &= ",Cut = 1"
            Else
                s &= ",Cut = 0"
            End If
            ' QOType "O" gives the CO prefix and type; any other value, blank included, makes a
            ' quote. The ID is rebuilt from the pack slip, so pack slip 123 becomes CO123 or
            ' QT123.
            If QOType = "O" Then
                s &= ",ID = 'CO" & Replace(Trim(PackSlipNo), "'", "''") & "'"
                s &= ",TrnType = 'CO'"
            Else
                s &= ",ID = 'QT" & Replace(Trim(PackSlipNo), "'", "''") & "'"
                s &= ",TrnType = 'QT'"
            End If
            s &= ",Reference = '" & Replace(COReference, "'", "''") & "'"

            'Calculate GST elements
            If GSTIncPrice = False Then
                LabourSalesTax = (Val(Labour) * (PrimaryGSTRate / 100))
                FreightSalesTax = (Val(Freight) * (PrimaryGSTRate / 100))
            Else
                LabourSalesTax = (Val(Labour) / ((100 + PrimaryGSTRate) / 100)) * (PrimaryGSTRate / 100)
                FreightSalesTax = (Val(Freight) / ((100 + PrimaryGSTRate) / 100)) * (PrimaryGSTRate / 100)
            End If
            ' Parts tax is whatever SalesTax is left after freight and labour. It is computed
            ' before the exemption check.
            PartSalesTax = SalesTax - FreightSalesTax - LabourSalesTax
            ' Row 0 is read here, so CustomerDS must hold a customer row. An exempt customer has
            ' all four tax figures zeroed before anything is written.
            If CustomerDS.Tables(0).Rows(0).Item("GSTExempt") = True Then
                SalesTax = 0
                FreightSalesTax = 0
                LabourSalesTax = 0
                PartSalesTax = 0
            End If

            If GSTIncPrice = True Then
                ' Inclusive amounts are stored ex-tax. With Total 220, Freight 110, freight tax
                ' 10, no labour and SalesTax 20, Subtotal = 220 − 100 − 0 − 20 = 100.
                s &= ",Subtotal = " & Total - (Freight - FreightSalesTax) - (Labour - LabourSalesTax) - SalesTax
                s &= ",SalesTax = " & Val(SalesTax)
                s &= ",GST = " & Val(SalesTax)
                s &= ",Freight = " & Val(Freight) - FreightSalesTax
                s &= ",Labour = " & (Val(Labour) + Invlabour) - LabourSalesTax
                s &= ",Parts = " & Val(SubTotal) - Invlabour - RetailTax
            Else
                s &= ",Subtotal = " & Val(SubTotal)
                s &= ",SalesTax = " & Val(SalesTax)
                s &= ",GST = " & Val(SalesTax)
                s &= ",Freight = " & Val(Freight)
                s &= ",Labour = " & Val(Labour) + Invlabour
                ' Here Parts is whatever remains of Total after freight, labour and tax are taken
                ' off.
                s &= ",Parts = " & Total - Val(Freight) - Val(Labour) - SalesTax
            End If

            s &= ",Total = " & Total
            ' UnPaid starts out equal to the full Total.
            s &= ",UnPaid = " & Total
            s &= ",Date = '" & PBSDateDT.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            ' The entry stamps are set only when the header UID is 0. For any other UID those
            ' columns keep their stored values.
            If Trim(PBS.getO(pbsO, 1, "UID")) = 0 Then
                s &= ",EntryDate = '" & PBSDateDT.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
                s &= ",EntryTime = '" & PBSDateDT.ToString("dd/MMM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            s &= ",Profit = " & InvProfit
            s &= ",RetailTax = " & RetailTax
            s &= ",TaxA = " & TaxA
            s &= ",TaxB = " & TaxB
            s &= ",TaxC = " & TaxC
            s &= ",TaxD = " & TaxD
            s &= ",TaxE = " & TaxE
            s &= ",TaxF = " & TaxF
            s &= ",TaxG = " & TaxG
            s &= ",TaxH = " & TaxH
            s &= ",Items =" & Items
            ' The & "" turns a DBNull into an empty string before Mid trims Phone to 20 characters
            ' and Fax to 10.
            s &= ",Ship ='" & Replace(Mid(CustomerDS.Tables(0).Rows(0).Item("Phone") & "", 1, 20), "'", "''") & "'"
            s &= ",Arrival ='" & Replace(Mid(CustomerDS.Tables(0).Rows(0).Item("Fax") & "", 1, 10), "'", "''") & "'"
            s &= ",ABN ='" & Replace(CustomerDS.Tables(0).Rows(0).Item("ABN") & "", "'", "''") & "'"
            s &= ",Terms ='" & Replace(CustomerDS.Tables(0).Rows(0).Item("Terms") & "", "'", "''") & "'"
            s &= ",JobStatus ='" & Replace(CustomerDS.Tables(0).Rows(0).Item("ID") & "", "'", "''") & "'"
            ' PbsTime takes the database server's clock, not PBSDateDT.
            s &= ",PbsTime = GETDATE()"
            ' With a consignment source, Area holds the source and ToArea holds the list.
            ' Otherwise Area holds the list and ToArea is left unchanged.
            If CsgnFrom > "" Then
                s &= ",Area ='" & Replace(CsgnFrom, "'", "''") & "'"
                s &= ",ToArea ='" & Replace(CsgnList, "'", "''") & "'"
            Else
                s &= ",Area ='" & Replace(CsgnList, "'", "''") & "'"
            End If
            s &= ",Packed = 0"
            s &= ",Reason ='" & Replace(Trim(PBS.getO(pbsO, 1, "HoldReason")), "'", "''") & "'"
            If Val(PBS.getO(pbsO, 1, "Hold")) = 1 Then
                s &= ",Hold = 1"
            Else
                s &= ",Hold = 0"
            End If
            ' Each save with POSCopies above zero adds exactly one to PrintedCopies, whatever the
            ' number of copies.
            If Val(PBS.getO(pbsO, 1, "POSCopies")) > 0 Then s &= ",PrintedCopies = PrintedCopies + 1"
            ' A non-blank AuthCode replaces the salesman from the header.
            If AuthCode > "" Then
                s &= ",SalesMan = '" & Replace(AuthCode, "'", "''") & "'"
            Else
                s &= ",SalesMan ='" & Replace(Trim(PBS.getO(pbsO, 1, "SalesMan")), "'", "''") & "'"
            End If
            s &= ",EnteredFrom ='" & Replace(Trim(PBS.getO(pbsO, 1, "EnteredFrom")), "'", "''") & "'"
            ' The row is found by trnID, even though ID was reassigned above, so trnID must match
            ' the row that was inserted or recalled.
            s &= " where ID = '" & Replace(trnID, "'", "''") & "'"
            writeD(s)

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
