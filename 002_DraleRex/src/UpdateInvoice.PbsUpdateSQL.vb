' Saves a finished invoice, credit note, transfer or goods return into the Pbstrans table and,
' when a credit note names an invoice, offsets the two records against each other. PbsUpdateSQL
' reads the customer row and the TrnList profit and line count. It then buckets stock-line nett
' values by tax code and builds one large Update from header row 1 of pbsO, class-level totals and
' the customer row. The row is keyed by a type prefix plus the invoice number. It is inserted
' first unless Recall is "R", in which case the existing row is overwritten. Any exception, from a
' missing customer to a failed writeD, becomes a False result with its message left in
' PBS.errorMessage.
Partial Public Class UpdateInvoice

#Region " Properties "

#End Region

#Region " Procedures "

    ''' <summary>
    ''' Reads shared class state (pbsO header row 1, stkO stock lines, trnID, InvType, the totals
    ''' and Paymethod). It sets _TransactionID, InvProfit and Items as side effects, and Paymethod
    ''' may be changed to 9.
    ''' </summary>
    Private Function PbsUpdateSQL() As Boolean
        Try
            ' cDS holds the single customer row used throughout. TaxA to TaxH collect nett amounts
            ' per tax code before being written with the record's sign.
            Dim cDS As New DataSet, TaxA, TaxB, TaxC, TaxD, TaxE, TaxF, TaxG, TaxH As Double
            Dim sign As Integer
            ' The lookup uses the trimmed header CustCode with quotes doubled. Row 0 later
            ' supplies Phone, Fax, Terms, GLCode, ID, RptCode and ABN, so an empty result is
            ' turned into an exception straight away.
            cDS = PBS.getD("select CustCode,BillTo,Phone,Fax,GLCode,ID,RptCode,Terms,ABN from Customer where CustCode='" & Trim(PBS.getO(pbsO, 1, "CustCode")).Replace("'", "''") & "'")
1000:       If cDS.Tables(0).Rows.Count = 0 Then Throw New Exception("Customer " + Trim(PBS.getO(pbsO, 1, "CustCode")) + " not Found...")

            ' Add Profit from TrnList
            s = "Select sum(isnull(trnlist.profit,0)) from TrnList where ID = '" + Replace(trnID, "'", "''") + "'"
            ' Null line profits count as zero in the sum. The result is written later as Profit,
            ' multiplied by sign.
            InvProfit = Val(PBS.getD(s).Tables(0).Rows(0)(0))

            ' Number of item for counter
            s = "Select count(Lne) from TrnList where ID = '" + Replace(trnID, "'", "''") + "'"
            ' Counts every TrnList line for this transaction, parts and labour alike, and feeds
            ' the Items column.
            Items = Val(PBS.getD(s).Tables(0).Rows(0)(0))

            ' Update Tax Ledgers
            TaxA = 0 : TaxB = 0 : TaxC = 0 : TaxD = 0 : TaxE = 0 : TaxF = 0 : TaxG = 0 : TaxH = 0
            ' Credit notes are stored as negatives. Every money field below is multiplied by sign.
            ' Example: a 110 credit with 0 paid gives Total -110 and Unpaid -110.
            sign = 1 : If InvType = "C" Then sign = -1
            Dim i As Integer, stkTax As String, stkNett As Double
            ' Stock lines are read from index 1 upward, so stkO entry 0 is never included in the
            ' tax totals.
            For i = 1 To stkO.Length - 1
                stkTax = Trim(PBS.getO(stkO, i, "TaxCode"))
                stkNett = Trim(PBS.getO(stkO, i, "Nett"))
                ' Codes sorting below "A" or above "H", such as an empty code, "Z" or a lowercase
                ' letter, are booked under G. A multi-character code like "AB" passes the range
                ' test but equals no single letter, so its nett amount reaches no bucket.
                If stkTax < "A" Or stkTax > "H" Then stkTax = "G"
                If stkTax = "A" Then TaxA += stkNett ' Tax Tag for Local
                If stkTax = "B" Then TaxB += stkNett ' Tax Tag for Interstate
                If stkTax = "C" Then TaxC += stkNett
                If stkTax = "D" Then TaxD += stkNett
                If stkTax = "E" Then TaxE += stkNett
                If stkTax = "F" Then TaxF += stkNett
                If stkTax = "G" Then TaxG += stkNett
                If stkTax = "H" Then TaxH += stkNett
            Next

            ' An exact, case-sensitive "EXEMPT" tax number moves the whole unsigned Total into
            ' TaxF and zeroes the other buckets. For a 110 credit, TaxF becomes 110 here and is
            ' written as -110.
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then
                TaxF = Val(Total) : TaxA = 0 : TaxG = 0 : TaxB = 0 : TaxC = 0 : TaxD = 0 : TaxE = 0 : TaxH = 0
            End If

            ' Assign INV Number according to INVoice, Credit or Transfer = IE or TI or Space
            Dim tCde As String = ""
            ' The prefix chosen here is used both as the Pbstrans key and, through TrnType, as the
            ' record kind. Invoices and credits share IE and differ only by sign and Status.
            If InvType = "I" Or InvType = "C" Then tCde = "IE" + Trim(InvoiceNo)
            ' For any InvType other than I, C, T or X, tCde stays empty and the insert and update
            ' work on an empty ID.
            If InvType = "T" Then tCde = "TI" + Trim(InvoiceNo)
            If InvType = "X" Then tCde = "CG" + Trim(InvoiceNo) ' Goods Return

            ' Keeps the generated Pbstrans key available to the rest of the class after the save.
            _TransactionID = tCde

            ' **** Main Database *****************************************
            ' Insert Tran Record or if recall clear old record
            If Recall = "R" Then
            Else
                ' Only the ID is inserted. Every other column comes from the Update built below,
                ' which finds the row by this same key. A recall skips the insert because the row
                ' already exists.
                s = "Insert into Pbstrans (ID) Values ('" + tCde.Replace("'", "''") + "')" : If writeD(s) = False Then Throw New Exception("Pbstrans Update:" + PBS.errorMessage)
            End If
            ' Update Order Record 
            s = "Update Pbstrans Set"
            ' General Info Page 1 ******************************************************************************
            s += " CustCode =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "CustCode"))
            s += ",BillTo =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "BillTo"))
            s += ",Name =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "Name"))
            s += ",Address1 =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "Address1"))
            s += ",Address2 =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "Address2"))
            s += ",Address3 =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "Address3"))
            s += ",DelNme =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "DelNme"))
            s += ",DelAd1 =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "DelAd1"))
            s += ",DelAd2 =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "DelAd2"))
            s += ",DelAd3 =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "DelAd3"))
            s += ",PackSlip =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "PackSlip"))
            ' Only the first 10 characters of the tax number are stored. The EXEMPT tests use the
            ' full trimmed value.
            s += ",TaxNumber =" + PBS.sqlDlm(Mid(PBS.getO(pbsO, 1, "TaxNumber"), 1, 10))
            ' When an AuthCode is present, SalesMan is set from it near the end of the statement
            ' instead.
            If Trim(PBS.getO(pbsO, 1, "AuthCode")) = "" Then s += ",SalesMan =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "SalesMan"))
            ' All dates are written as dd/MMM/yyyy text, for example 05/Mar/2024 style, and the
            ' database converts them.
            s += ",DueDate =" + PBS.sqlDlm(DueDateDT.ToString("dd/MMM/yyyy"))
            s += ",Courier =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "Courier"))
            s += ",ConNote =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "ConNote"))
            s += ",Cartons =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "Cartons"))
            s += ",OrderNo =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "OrderNo"))
            s += ",Weight =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "Weight"))
            ' Reference is left out for cheques because the cheque block writes BankReference
            ' there. Otherwise the header SalesMan is used when the company enforces invoice
            ' salespeople, and the header Reference when it does not.
            If Paymethod = 8 Then
                ' Cheques record the bank reference below.
            ElseIf PbsinfoDS.Tables(0).Rows(0)("EnforceInvoiceSalesperson") = True Then
                s += ",Reference =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "SalesMan"))
            Else
                s += ",Reference =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "Reference"))
            End If
            ' Ship holds the customer's phone, cut to 20 characters. Appending "" turns a database
            ' null into an empty string.
            s += ",Ship =" + PBS.sqlDlm(Mid(cDS.Tables(0).Rows(0)("Phone") & "", 1, 20))
            s += ",Message =" + PBS.sqlDlm(Note)
            s += ",Note1 =" + PBS.sqlDlm(cDS.Tables(0).Rows(0)("Terms") & "")

            ' Invoice Numbers for Invoice & Returns *****************************************
            s += ",InvNo ='" + Trim(InvoiceNo).Replace("'", "''") + "'"
            If InvType = "I" Or InvType = "C" Then s += ",TrnType ='IE'"
            If InvType = "T" Then s += ",TrnType ='TI'"
            ' A transfer to a customer with a GL code is flagged as internal.
            If InvType = "T" And Trim(cDS.Tables(0).Rows(0)("GLCode") & "") > "" Then s += ",Internal = 1"
            If InvType = "X" Then s += ",TrnType ='CG'" ' Goods Return

            ' exempt from tax
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then SalesTax = 0

            ' Money columns carry the record's sign. SubTotal 100 on a credit is stored as -100.
            s += ",SubTotal=" & Val(SubTotal) * sign
            s += ",SalesTax=" & Val(SalesTax) * sign
            s += ",GST=" & Val(SalesTax) * sign
            s += ",Freight=" & Val(Freight) * sign
            s += ",Labour=" & (Val(Labour) + InvLabour) * sign
            ' Labour and Parts split the sale. With SubTotal 100, InvLabour 30 and Labour 0, Parts
            ' is 70 and Labour is 30, or -70 and -30 on a credit.
            s += ",Parts=" & (Val(SubTotal) - InvLabour) * sign
            s += ",GLCode='" + Trim(PBS.getO(pbsO, 1, "GLCode")).Replace("'", "''") + "'"
            s += ",DeptCode='" + Trim(PBS.getO(pbsO, 1, "CurrentDept")).Replace("'", "''") + "'"
            s += ",Total=" & Val(Total) * sign
            s += ",Paid=" & InvPaid * sign
            s += ",Received =" & InvPaid * sign
            ' Unpaid is the signed balance. An invoice of 110 with 50 paid stores Unpaid 60.
            s += ",Unpaid=" & Val(Total) * sign - InvPaid * sign
            s += ",Date='" + PBSDateDT.ToString("dd/MMM/yyyy") + "'"
            s += ",Profit=" & InvProfit * sign
            s += ",COGS=" & COGS * sign
            s += ",NSCOGS=" & NSCOGS * sign
            s += ",RetailTax=" & RetailTax * sign
            ' When no entry date is set, the posting date is used as EntryDate.
            If IsDate(EntryDateDT) Then s += ",EntryDate='" + EntryDateDT.ToString("dd/MMM/yyyy") + "'" Else s += ",EntryDate='" + PBSDateDT.ToString("dd/MMM/yyyy") + "'"
            s += ",COReference =" + PBS.sqlDlm(COReference)

            ' Invoice Ledger Totals
            s += ",TaxA = " & TaxA * sign
            s += ",TaxB = " & TaxB * sign
            s += ",TaxC = " & TaxC * sign
            s += ",TaxD = " & TaxD * sign
            s += ",TaxE = " & TaxE * sign
            s += ",TaxF = " & TaxF * sign
            s += ",TaxG = " & TaxG * sign
            s += ",TaxH = " & TaxH * sign

            ' Invoice Dated 
            s += ",Status = '" + Replace(InvType, "'", "''") + "'"

            ' Credit card info
            If Paymethod < 1 Or Paymethod > 9 Then Paymethod = 9 ' Cash is default disabled because customer might have cash and account
            ' The cheque fields come from the header. Paymethod has already been clamped to 1 to
            ' 9, with anything else treated as account (9).
            If Paymethod = 8 Then
                s += ",Drawer = " + PBS.sqlDlm(PBS.getO(pbsO, 1, "Drawer"))
                s += ",Bank = " + PBS.sqlDlm(PBS.getO(pbsO, 1, "Bank"))
                s += ",Branch = " + PBS.sqlDlm(PBS.getO(pbsO, 1, "Branch"))
                s += ",Reference =" + PBS.sqlDlm(PBS.getO(pbsO, 1, "BankReference"))
            End If

            ' Invoice Fully Paid
            If Paymethod <> 9 Then
                ' Any non-account payment is treated as settled, so LastPaid is the posting date.
                ' Disputed becomes 'I' when cash discount is allowed and 'N' whenever it is not.
                ' An account sale that allows discount leaves Disputed untouched.
                If AllowCashDisc <> 0 Then s += ",Disputed ='I'"
                s += ",LastPaid='" + PBSDateDT.ToString("dd/MMM/yyyy") + "'"
            End If

            ' Allow Cash Discount
            If AllowCashDisc = 0 Then s += ",Disputed ='N'"

            ' Customer
            s += ",Arrival ='" + Mid(Trim(cDS.Tables(0).Rows(0)("Fax") & ""), 1, 10).Replace("'", "''") + "'"
            ' Arrival takes the customer's Fax text, cut to 10 characters, and JobStatus takes the
            ' customer ID.
            s += ",JobStatus ='" + Trim(cDS.Tables(0).Rows(0)("ID") & "").Replace("'", "''") + "'"

            ' COD Cash on Delevery
            Dim isCOD As Boolean = InStr(Trim(cDS.Tables(0).Rows(0)("Terms") & ""), "COD") > 0 Or InStr(Trim(cDS.Tables(0).Rows(0)("Fax") & ""), "C.O.D.") > 0 Or InStr(Trim(cDS.Tables(0).Rows(0)("Fax") & ""), "COD") > 0 Or InStr(Trim(cDS.Tables(0).Rows(0)("Fax") & ""), "C.O.D.") > 0
            ' A customer whose Terms or Fax mentions COD always gets RefNote 'COD'. Otherwise the
            ' method maps to 1 Cash, 2 to 6 Card, 7 Direct, 8 Cheque and 9 Account, so every
            ' clamped value gets a label.
            If Not isCOD Then
                If Paymethod = 9 Then s += ",RefNote ='Account'"
                If Paymethod = 8 Then s += ",RefNote ='Cheque'"
                If Paymethod = 1 Then s += ",RefNote ='Cash'"
                If Paymethod = 7 Then s += ",RefNote ='Direct'"
                If Paymethod > 1 And Paymethod < 7 Then s += ",RefNote ='Card'"
            End If
            If isCOD Then s += ",RefNote ='COD'"

            s += ",PmtMethod =" & Paymethod
            ' Tedered
            s += ",Tendered =" & Tendered * sign
            ' Change and Rounding are signed like the other money fields. The discount and
            ' commission figures below are stored as entered.
            s += ",Change =" & Change * sign
            s += ",Rounding =" & RoundingAmount * sign
            ' CashDiscount
            s += ",CashDiscRate =" & PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))
            s += ",CashDiscAmount =" & PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount"))
            s += ",CommRate =" & PBS.fnVal(PBS.getO(pbsO, 1, "CommRate"))
            s += ",CommAmount =" & PBS.fnVal(PBS.getO(pbsO, 1, "CommAmount"))
            s += ",PayDays =" & PBS.fnVal(PBS.getO(pbsO, 1, "PayDays"))
            If IsDate(PayDate) Then
                ' PayDate is written only when it parses as a date later than 1 Jan 2000.
                ' Otherwise the column keeps its existing value.
                If PayDateDT > #1/1/2000# Then s += ",PayDate='" + PayDateDT.ToString("dd/MMM/yyyy") + "'"
            End If
            ' Accounting Year & Period
            s += ",[Period]=" & Val(InfoDS.Tables(0).Rows(0)("PeriodNo") & "")
            ' Period and Year come from the current accounting settings, not from the document
            ' date.
            s += ",[Year]=" & Val(InfoDS.Tables(0).Rows(0)("YearNo") & "")

            ' Item Assemble
            s += ",InvoicedBy = " + PBS.sqlDlm(PBS.getO(pbsO, 1, "InvoicedBy"))
            s += ",PackedBy = " + PBS.sqlDlm(PBS.getO(pbsO, 1, "PackedBy"))
            s += ",CheckedBy = " + PBS.sqlDlm(PBS.getO(pbsO, 1, "CheckedBy"))

            ' Number of item counter Count of all parts & labour in invoice/return
            s += ",Items =" & Items

            ' Server Date and Time used for conflict resolution
            s += ",PbsTime = GETDATE()"

            ' Add Cash Discount to message fields
            If PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate")) > 0 And PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")) > 0 Then
                ' Both notes are added only when the discount rate and amount are both positive.
                ' The amount is rounded with PBS.Rounding to RoundTo and shown with a leading $.
                ' Note3 repeats the same facts in short form as rate% disc-amount Due date.
                Dim strNote4 As String = "A " & Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) & "% discount of " & Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " "
                strNote4 += "applies if paid by " & PBS.getO(pbsO, 1, "PayDate") & "."
                s += ",Note4='" & strNote4.Replace("'", "''") & "'"
                s += ",Note3='" + (Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) & "% disc-" & Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " Due " & PBS.getO(pbsO, 1, "PayDate")).Replace("'", "''") & "'"
            End If

            ' Consignmen Dlls
            Dim sArea As String = Trim(CsgnList)
            ' A goods return takes its Area from the source location. Its ToArea is 'TRNST' when
            ' isTransitAreaSQL returns -1, and the consignment list otherwise.
            If InvType = "X" Then
                sArea = CsgnFrom & ""
                If isTransitAreaSQL(CsgnFrom, CsgnList) = -1 Then
                    s += ",TOArea='TRNST'"
                Else
                    s += ",ToArea='" + Trim(CsgnList).Replace("'", "''") + "'"
                End If
            End If
            If UCase(PbsinfoDS.Tables(0).Rows(0)("IndustryStyle") & "") = "PX" Then sArea = CsgnWH & ""

            ' Cut List Repport Code as Area
            If InfoDS.Tables(0).Rows(0)("CutYn") = True And Trim(cDS.Tables(0).Rows(0)("RptCode") & "") > "" Then sArea = Trim(cDS.Tables(0).Rows(0)("RptCode") & "")
            ' Later assignments win. A customer report code under cut-list mode overrides the PX
            ' warehouse, which overrides the consignment choice above.
            s += ",Area='" + sArea.Replace("'", "''") + "'"

            ' Terms
            s += ",Terms=" + PBS.sqlDlm(cDS.Tables(0).Rows(0)("Terms") & "")
            ' End Terms

            ' Person
            s += ",UserID=" + PBS.sqlDlm(PBSUser)
            s += ",OrderUserID=" + PBS.sqlDlm(PBS.getO(pbsO, 1, "COUserID"))
            ' Sales that post to the GL are marked 'PBS' so they can be picked up for posting.
            If PbsinfoDS.Tables(0).Rows(0)("GLSalesYN") = True Then s += ",GLStatus='PBS'"
            s += ",EnteredFrom='IE'"

            ' In case of default it is null or table missing
            s += ",BatchNo=" & recBatchNo
            s += ",ABN=" + PBS.sqlDlm(cDS.Tables(0).Rows(0)("ABN") & "")

            ' CashSales
            If Trim(PBS.getO(pbsO, 1, "AuthCode")) > "" Then
                ' An authorisation code is stored as the salesperson. This pairs with the earlier
                ' SalesMan column being skipped when AuthCode is set.
                s += ",SalesMan='" + Trim(PBS.getO(pbsO, 1, "AuthCode")).Replace("'", "''") + "'"
            End If

            ' Clear FileLock and save
            s += " where ID ='" + tCde.Replace("'", "''") + "'"
            ' All header columns go out in this one statement, matched by the same key as the
            ' insert.
            If writeD(s) = False Then Throw New Exception("Pbstrans Update:" + PBS.errorMessage)

            ' Apply crEDIT TO iNVOICE ****************************************************************************************
            If InvType = "C" And ApplyInvoiceNo > "" Then
                ' Get the Invoice to Apply Payment and Pay Details
                Dim ipDS As New DataSet
                ' A credit note can only be applied to an invoice under the IE prefix for the same
                ' customer. If none is found, the invoice side is skipped, but the credit note is
                ' still adjusted below.
                ipDS = PBS.getD("Select ID, DueDate, InvNo from Pbstrans where ID='IE" + Trim(ApplyInvoiceNo).Replace("'", "''") + "' and CustCode ='" & Trim(PBS.getO(pbsO, 1, "CustCode")).Replace("'", "''") & "'")
                If ipDS.Tables(0).Rows.Count > 0 Then
                    ' Update Invoice 
                    c = "Update Pbstrans Set"
                    ' The full unsigned Total is added to the invoice's Paid and taken off its
                    ' Unpaid. This is not scaled by sign, because the amount reduces the invoice's
                    ' balance.
                    c += " Paid = Paid + " & Val(Total)
                    ' Applying a 40 credit to an invoice with Total 110 and Unpaid 110 leaves Paid
                    ' 40 and Unpaid 70.
                    c += ",UnPaid = UnPaid - " & Val(Total)
                    c += ",TrnDate ='" + DueDateDT.ToString("dd/MMM/yyyy") + "'"
                    c += " where ID='IE" + Trim(ApplyInvoiceNo).Replace("'", "''") + "' and CustCode ='" & Trim(PBS.getO(pbsO, 1, "CustCode")).Replace("'", "''") & "'"
                    If writeD(c) = False Then Throw New Exception("Pbstrans Update:" + PBS.errorMessage)

                    ' Add Payment Recoed to Matched by CreditNo And InvoiceNo
                    c = "Insert Into InvPmt"               ' Append Paymenr
                    ' The payment row links the credit reference CR plus its number to the
                    ' invoice's InvNo. It is marked APPLY and dated with the invoice's DueDate as
                    ' ApplyDate.
                    c += " (TrnDate,ApplyDate,CustSupp,Reference,Amount,ChequeNo,InvNo,Batch) Values ("
                    c += "'" + DueDateDT.ToString("dd/MMM/yyyy") + "'"
                    c += ",'" + CDate(ipDS.Tables(0).Rows(0)("DueDate")).ToString("dd/MMM/yyyy") + "'"
                    c += ",'" + Trim(PBS.getO(pbsO, 1, "BillTo")).Replace("'", "''") + "'"
                    c += ",'" + "CR" + Trim(InvoiceNo) + "'"
                    c += "," & Val(Total)
                    c += ",'" + "APPLY'"
                    c += ",'" + Trim(ipDS.Tables(0).Rows(0)("InvNo") & "").Replace("'", "''") + "'"
                    c += "," & recBatchNo
                    c += ")"
                    If writeD(c) = False Then Throw New Exception("InvPmt Update:" + PBS.errorMessage)

                End If

                Dim cpDS As New DataSet
                ' The credit note is found under the IE prefix, because invoices and credits share
                ' it.
                cpDS = PBS.getD("Select ID, DueDate, InvNo from Pbstrans where ID='IE" + Trim(InvoiceNo).Replace("'", "''") + "' and CustCode ='" & Trim(PBS.getO(pbsO, 1, "CustCode")).Replace("'", "''") & "'")
                If cpDS.Tables(0).Rows.Count > 0 Then
                    ' Update Credit Note 
                    c = "Update Pbstrans Set"
                    ' A 40 credit stored as Total -40, Paid 0 and Unpaid -40 becomes Paid -40 and
                    ' Unpaid 0, so it shows as fully used.
                    c += " Paid = Paid - " & Val(Total)
                    c += ",UnPaid = UnPaid + " & Val(Total)
                    c += ",TrnDate ='" + DueDateDT.ToString("dd/MMM/yyyy") + "'"
                    c += " where ID='IE" + Trim(InvoiceNo).Replace("'", "''") + "' and CustCode ='" & Trim(PBS.getO(pbsO, 1, "CustCode")).Replace("'", "''") & "'"
                    If writeD(c) = False Then Throw New Exception("Pbstrans Update:" + PBS.errorMessage)

                    ' Add Payment Recoed to Matched by CreditNo And InvoiceNo
                    c = "Insert Into InvPmt"               ' Append Paymenr
                    c += " (TrnDate,ApplyDate,CustSupp,Reference,Amount,ChequeNo,InvNo,Batch) Values ("
                    c += "'" + DueDateDT.ToString("dd/MMM/yyyy") + "'"
                    c += ",'" + CDate(cpDS.Tables(0).Rows(0)("DueDate")).ToString("dd/MMM/yyyy") + "'"
                    c += ",'" + Trim(PBS.getO(pbsO, 1, "BillTo")).Replace("'", "''") + "'"
                    c += ",'" + "CR" + Trim(InvoiceNo) + "'"
                    ' The mirror InvPmt row carries the negative amount, so the two application
                    ' rows net to zero.
                    c += "," & -Val(Total)
                    c += ",'" + "APPLY'"
                    c += ",'" + Trim(cpDS.Tables(0).Rows(0)("InvNo") & "").Replace("'", "''") + "'"
                    c += "," & recBatchNo
                    c += ")"
                    If writeD(c) = False Then Throw New Exception("InvPmt Update:" + PBS.errorMessage)

                End If
            End If

            Return True
        Catch ex As Exception
            ' Callers read the reason for a False result from PBS.errorMessage.
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
