' Writes one invoice-style header record into PbsSet. It takes the header values from row 1 of
' pbsO, the line rows of stkO, the matching customer record in Custset and the totals held in
' class fields. Amounts are stored negative for credit notes (InvType "C"), and line Nett values
' are summed into eight tax buckets by tax code. Businfoset's LastUID is updated from the new
' record before PbsSet is saved. When a credit note is applied to an invoice, the Paid and Unpaid
' values of both records in the trn999DB transaction table are adjusted, and an InvPmt row is
' added for each.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.IO

Partial Public Class UpdateInvoice

    ''' <summary>
    ''' Returns True when every write succeeds. Every failed EditRec, AddNewRec or UpdateRec call,
    ''' and any other exception, is caught below; PBS.errorMessage is set and False is returned.
    ''' </summary>
    Private Function PbsUpdateDAO() As Boolean

        Try


            ' One running total per tax code A to H, filled from the Nett of each stock line. They
            ' are stored later as TaxA to TaxH.
            Dim TaxableA As Double = 0 'A
            Dim TaxableB As Double = 0 'B
            Dim TaxableC As Double = 0 'C
            Dim TaxableD As Double = 0 'D
            Dim TaxableE As Double = 0 'E
            Dim TaxableF As Double = 0 'F
            Dim TaxableG As Double = 0 'G
            Dim TaxableH As Double = 0 'H

            Dim fldAmount As Double


            ' Multiplier applied to every stored money value. It is -1 only for credit notes, so a
            ' credit note with Total "110" stores Total -110.
            Dim Sign As Integer

            Sign = 1
            If InvType = "C" Then Sign = -1

            Dim TaxCode As String
            Dim temp2 As Integer

            ' Rows run from 1 to Length-1, so element 0 of stkO is never read. An array of length
            ' 0 or 1 adds nothing to any bucket.
            For temp2 = 1 To stkO.Length - 1
                TaxCode = Trim(PBS.getO(stkO, temp2, "TaxCode"))
                ' The trimmed text is converted to Double implicitly. An empty or non-numeric Nett
                ' raises an exception, which ends the method with False.
                fldAmount = Trim(PBS.getO(stkO, temp2, "Nett"))
                ' This is a string comparison. An empty code sorts below "A" and becomes "G". A
                ' longer code such as "B1" sorts between "A" and "H", so it is kept and then
                ' matches none of the single-letter tests below.
                If TaxCode < "A" Or TaxCode > "H" Then TaxCode = "G"


                If TaxCode = "A" Then TaxableA += +(fldAmount)

                If TaxCode = "B" Then TaxableB += +(fldAmount)

                If TaxCode = "C" Then TaxableC += +(fldAmount)

                If TaxCode = "D" Then TaxableD += +(fldAmount)

                If TaxCode = "E" Then TaxableE += +(fldAmount)

                If TaxCode = "F" Then TaxableF += +(fldAmount)

                If TaxCode = "G" Then TaxableG += +(fldAmount)

                If TaxCode = "H" Then TaxableH += +(fldAmount)
            Next


            ' A header tax number of exactly "EXEMPT" moves the whole invoice Total into bucket F
            ' and clears every other bucket. For example, Total "250" gives TaxF 250 and zero
            ' elsewhere, before the sign is applied.
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then
                TaxableF = Val(Total)


                TaxableA = 0 'A
                TaxableB = 0 'B
                TaxableC = 0 'C
                TaxableD = 0 'D
                TaxableE = 0 'E

                TaxableG = 0 'G
                TaxableH = 0 'H
            End If


            ' Recall "R" calls EditRec on PbsSet instead of AddNewRec, so a recalled invoice is
            ' rewritten rather than added as a new record.
            If Recall = "R" Then
                If PBS.EditRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            Else
                If PBS.AddNewRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            End If

            ' Custset stays on this customer for the rest of the method. Terms, Phone, Fax, ID,
            ' GLCode, RptCode and ABN are all read from it later.
            Custset.Seek("=", Trim(PBS.getO(pbsO, 1, "CustCode")))

            If Custset.NoMatch Then Throw New Exception("Customer " & Trim(PBS.getO(pbsO, 1, "CustCode")) & " not Found...")

            ' Left with the field's Size cuts each value to the column width before assignment.
            PbsSet.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), PbsSet.Fields("CustCode").Size)
            ' Optional header fields are written only when they are non-blank. On a recall, the
            ' stored value is kept when the new value is blank.
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "BillTo")), PbsSet.Fields("BillTo").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)

            If Trim(PBS.getO(pbsO, 1, "DelNme")) > "" Then PbsSet.Fields("DelNme").Value = Left(Trim(PBS.getO(pbsO, 1, "DelNme")), PbsSet.Fields("DelNme").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd1")) > "" Then PbsSet.Fields("DelAd1").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd1")), PbsSet.Fields("DelAd1").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd2")) > "" Then PbsSet.Fields("DelAd2").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd2")), PbsSet.Fields("DelAd2").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd3")) > "" Then PbsSet.Fields("DelAd3").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd3")), PbsSet.Fields("DelAd3").Size)

            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Left(Trim(PBS.getO(pbsO, 1, "OrderNo")), PbsSet.Fields("OrderNo").Size)

            If Trim(PBS.getO(pbsO, 1, "PackSlip")) > "" Then PbsSet.Fields("PackSlip").Value = Left(Trim(PBS.getO(pbsO, 1, "PackSlip")), PbsSet.Fields("PackSlip").Size)

            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) > "" Then PbsSet.Fields("TaxNumber").Value = Left(Trim(PBS.getO(pbsO, 1, "TaxNumber")), PbsSet.Fields("TaxNumber").Size)
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsSet.Fields("SalesMan").Size)

            ' Dates are written as text in dd/MMM/yyyy form.
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            If Trim(PBS.getO(pbsO, 1, "Courier")) > "" Then PbsSet.Fields("Courier").Value = Left(Trim(PBS.getO(pbsO, 1, "Courier")), PbsSet.Fields("Courier").Size)
            If Trim(PBS.getO(pbsO, 1, "ConNote")) > "" Then PbsSet.Fields("ConNote").Value = Left(Trim(PBS.getO(pbsO, 1, "ConNote")), PbsSet.Fields("ConNote").Size)
            If Trim(PBS.getO(pbsO, 1, "Cartons")) > "" Then PbsSet.Fields("Cartons").Value = Left(Trim(PBS.getO(pbsO, 1, "Cartons")), PbsSet.Fields("Cartons").Size)
            If Trim(PBS.getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "Weight")) > "" Then PbsSet.Fields("Weight").Value = Left(Trim(PBS.getO(pbsO, 1, "Weight")), PbsSet.Fields("Weight").Size)

            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)

            ' Reference is written several times, and the last write wins. A non-blank header
            ' Reference rewrites it further down. Otherwise a cheque's BankReference rewrites it.
            ' Otherwise, when this flag is set, it holds SalesMan.
            If Pbsinfoset.Fields("EnforceInvoiceSalesperson").value = True Then
                If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsSet.Fields("Reference").Size)
            End If

            ' The Id prefix depends on the type. For example, InvType "C" with InvoiceNo "1234"
            ' gives "IE1234", the same prefix as an invoice. Any other InvType leaves Id
            ' unchanged.
            If InvType = "I" Or InvType = "C" Then PbsSet.Fields("Id").Value = "IE" & Trim(InvoiceNo)
            If InvType = "T" Then PbsSet.Fields("Id").Value = "TI" & Trim(InvoiceNo)
            If InvType = "X" Then PbsSet.Fields("Id").Value = "CG" & Trim(InvoiceNo)
            ' PostingID and _TransactionID keep the Id after this method returns.
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value ' Used in adding a Customer Receivable Inv into BRS.

            If trnSource > "" Then PbsSet.Fields("Source").Value = trnSource

            If Trim(Note) > "" Then PbsSet.Fields("Message").Value = Left(Note & "", PbsSet.Fields("Message").Size)


            ' Customer values go into these columns: Terms into Note1, Phone into Ship, Fax into
            ' Arrival and ID into JobStatus. Appending "" turns a Null field into an empty string
            ' before Trim.
            If Trim(Custset.Fields("Terms").Value & "") > "" Then PbsSet.Fields("Note1").Value = Left(Custset.Fields("Terms").Value & "", PbsSet.Fields("Note1").Size)

            If Trim(Custset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PbsSet.Fields("Ship").Size)
            If Trim(Custset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("Arrival").Value = Left(Custset.Fields("Fax").Value & "", PbsSet.Fields("Arrival").Size)

            If Trim(Custset.Fields("ID").Value & "") > "" Then PbsSet.Fields("JobStatus").Value = Left(Custset.Fields("ID").Value & "", PbsSet.Fields("JobStatus").Size)


            PbsSet.Fields("Invno").Value = InvoiceNo

            ' TrnType follows the same prefixes as Id: "IE" for invoices and credit notes, "TI"
            ' for type T, "CG" for type X.
            If InvType = "I" Or InvType = "C" Then PbsSet.Fields("TrnType").Value = "IE"
            If InvType = "T" Then PbsSet.Fields("TrnType").Value = "TI"
            ' A type T invoice for a customer with a GL code is flagged Internal.
            If InvType = "T" And Trim(Custset.Fields("GLCode").Value & "") > "" Then PbsSet.Fields("Internal").Value = True


            If InvType = "X" Then PbsSet.Fields("TrnType").Value = "CG"
            ' SalesTax is a class field, so zeroing it here lasts beyond this method. Both
            ' SalesTax and GST below then store 0.
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then SalesTax = 0


            ' SalesTax is written to two columns, SalesTax and GST.
            PbsSet.Fields("Subtotal").Value = Val(SubTotal) * Sign
            PbsSet.Fields("SalesTax").Value = Val(SalesTax) * Sign
            PbsSet.Fields("GST").Value = Val(SalesTax) * Sign

            PbsSet.Fields("Freight").Value = Val(Freight) * Sign
            ' Labour adds InvLabour, and Parts is SubTotal minus InvLabour. For example, SubTotal
            ' 100, InvLabour 30 and Labour "0" give Parts 70 and Labour 30; a credit note stores
            ' -70 and -30.
            PbsSet.Fields("Labour").Value = (Val(Labour) + InvLabour) * Sign
            PbsSet.Fields("Parts").Value = (Val(SubTotal) - InvLabour) * Sign
            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Trim(PBS.getO(pbsO, 1, "GLCode"))
            If Trim(PBS.getO(pbsO, 1, "CurrentDept")) > "" Then PbsSet.Fields("DeptCode").Value = Trim(PBS.getO(pbsO, 1, "CurrentDept"))
            PbsSet.Fields("Total").Value = Val(Total) * Sign
            PbsSet.Fields("Paid").Value = InvPaid * Sign
            PbsSet.Fields("Received").Value = InvPaid * Sign
            ' Unpaid is the signed Total minus the signed paid amount. An invoice with Total 110
            ' and InvPaid 50 stores 60; a credit note stores -60.
            PbsSet.Fields("Unpaid").Value = (Val(Total) * Sign) - (InvPaid * Sign)

            PbsSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")


            PbsSet.Fields("Profit").Value = InvProfit * Sign

            PbsSet.Fields("COGS").Value = COGS * Sign
            PbsSet.Fields("NSCOGS").Value = NSCOGS * Sign
            PbsSet.Fields("RetailTax").Value = RetailTax * Sign
            ' EntryDate is kept when it parses as a date; otherwise the invoice date is used.
            If IsDate(EntryDate) Then PbsSet.Fields("EntryDate").Value = EntryDate Else PbsSet.Fields("EntryDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            If COReference > "" Then PbsSet.Fields("COReference").Value = COReference

            PbsSet.Fields("TaxA").Value = TaxableA * Sign
            PbsSet.Fields("TaxB").Value = TaxableB * Sign
            PbsSet.Fields("TaxC").Value = TaxableC * Sign
            PbsSet.Fields("TaxD").Value = TaxableD * Sign
            PbsSet.Fields("TaxE").Value = TaxableE * Sign
            PbsSet.Fields("TaxF").Value = TaxableF * Sign
            PbsSet.Fields("TaxG").Value = TaxableG * Sign
            PbsSet.Fields("TaxH").Value = TaxableH * Sign
            PbsSet.Fields("Status").Value = InvType
            ' Message is written a second time, trimmed after being cut to size. This runs when
            ' Note is non-empty, even if it holds only spaces.
            If Note > "" Then PbsSet.Fields("Message").Value = Trim(Left(Note & "", PbsSet.Fields("Message").Size))
            'make sure it is set for COD etc
            If Paymethod < 1 Or Paymethod > 9 Then Paymethod = 9

            ' Paymethod has just been forced into 1..9, with anything else treated as 9. For
            ' method 8, the cheque's drawer, bank, branch and bank reference are copied.
            If Paymethod = 8 Then

                If Trim(PBS.getO(pbsO, 1, "Drawer")) > "" Then PbsSet.Fields("Drawer").Value = Left(Trim(PBS.getO(pbsO, 1, "Drawer")), PbsSet.Fields("Drawer").Size)
                If Trim(PBS.getO(pbsO, 1, "Bank")) > "" Then PbsSet.Fields("Bank").Value = Left(Trim(PBS.getO(pbsO, 1, "Bank")), PbsSet.Fields("Bank").Size)
                If Trim(PBS.getO(pbsO, 1, "Branch")) > "" Then PbsSet.Fields("Branch").Value = Left(Trim(PBS.getO(pbsO, 1, "Branch")), PbsSet.Fields("Branch").Size)
                If Trim(PBS.getO(pbsO, 1, "BankReference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "BankReference")), PbsSet.Fields("Reference").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)


            ' Any method other than 9 marks Disputed "I" and stamps Lastpaid with the invoice
            ' date. When AllowCashDisc is 0, Disputed becomes "N" whatever the method.
            If Paymethod <> 9 Then
                PbsSet.Fields("Disputed").Value = "I"
                PbsSet.Fields("Lastpaid").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            End If
            If AllowCashDisc = 0 Then PbsSet.Fields("Disputed").Value = "N"
            PbsSet.Fields("Rounding").value = RoundingAmount
            ' RefNote labels are 9 Account, 8 Cheque, 1 Cash, 7 Direct and 2 to 6 Card. A customer
            ' whose Terms or RptCode contains "COD" or "C.O.D." gets "COD" instead. For example,
            ' method 4 with terms "COD 7 days" stores "COD".
            If Paymethod = 9 Then PbsSet.Fields("RefNote").Value = "Account"
            If Paymethod = 8 Then PbsSet.Fields("RefNote").Value = "Cheque"
            If Paymethod = 1 Then PbsSet.Fields("RefNote").Value = "Cash"
            If Paymethod = 7 Then PbsSet.Fields("RefNote").Value = "Direct"

            If (Paymethod > 1 And Paymethod < 7) Then PbsSet.Fields("RefNote").Value = "Card"
            If InStr(Custset.Fields("Terms").Value & "", "COD") > 0 Or InStr(Custset.Fields("Terms").Value & "", "C.O.D.") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "COD") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "C.O.D.") > 0 Then PbsSet.Fields("RefNote").Value = "COD"

            PbsSet.Fields("PmtMethod").Value = Paymethod
            PbsSet.Fields("Tendered").Value = Tendered * Sign
            PbsSet.Fields("Change").Value = Change * Sign

            ' fnVal turns each header text into a number before it is stored. These values are not
            ' multiplied by Sign.
            PbsSet.Fields("CashDiscRate").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))
            PbsSet.Fields("CashDiscAmount").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount"))
            PbsSet.Fields("CommRate").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CommRate"))
            PbsSet.Fields("CommAmount").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CommAmount"))
            PbsSet.Fields("PayDays").Value = PBS.fnVal(PBS.getO(pbsO, 1, "PayDays"))
            If IsDate(PayDateDT) Then PbsSet.Fields("Paydate").Value = PayDateDT.ToString("dd/MMM/yyyy")

            ' Period and year come from Infoset, not from the invoice date.
            PbsSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            PbsSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            If Trim(PBS.getO(pbsO, 1, "InvoicedBy")) > "" Then PbsSet.Fields("InvoicedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "InvoicedBy")), PbsSet.Fields("InvoicedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "CheckedBy")) > "" Then PbsSet.Fields("CheckedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "CheckedBy")), PbsSet.Fields("CheckedBy").Size)

            PbsSet.Fields("Items").Value = Items
            PbsSet.Fields("Pbstime").Value = Now()
            ' Discount notes are written only when both the rate and PayDays are positive. With
            ' rate 2.5 and a rounded amount of 12.35, Note4 reads "A 2.5% discount of $12.35
            ' applies if paid by " followed by PayDate, cut to Note4's size. Note3 is not cut.
            If (PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate")) > 0) And (PBS.fnVal(PBS.getO(pbsO, 1, "PayDays")) > 0) Then
                PbsSet.Fields("Note4").Value = "A " & Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) & "% discount of " & Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " "
                Dim strNote4 As String = PbsSet.Fields("Note4").Value & "applies if paid by " & PBS.getO(pbsO, 1, "PayDate") & "."
                PbsSet.Fields("Note4").Value = Left(strNote4, PbsSet.Fields("Note4").Size)
                PbsSet.Fields("Note3").Value = Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) & "% disc-" & Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " Due " & PBS.getO(pbsO, 1, "PayDate")
            End If

            ' Area is set in order, and the last write wins: first CsgnList, then CsgnFrom for
            ' type X, then CsgnWH for industry style "PX", then the customer's RptCode when CutYN
            ' is set.
            If Trim(CsgnList) > "" Then PbsSet.Fields("Area").Value = Trim(CsgnList)
            If InvType = "X" Then
                PbsSet.Fields("Area").Value = CsgnFrom
                PbsSet.Fields("ToArea").Value = Trim(CsgnList)
                ' When isTransitAreaDAO returns True and the destination's area record has
                ' UseTransitArea set, ToArea becomes "TRNST" instead of the destination.
                If isTransitAreaDAO(CsgnFrom, CsgnList) = True Then
                    CsgnAreaSet.Seek("=", CsgnList)
                    If CsgnAreaSet.NoMatch = False Then If CsgnAreaSet.Fields("UseTransitArea").Value = True Then PbsSet.Fields("ToArea").Value = "TRNST"
                End If

            End If

            If UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) = "PX" Then PbsSet.Fields("Area").Value = CsgnWH
            If Infoset.Fields("CutYN").Value = True And Trim(Custset.Fields("RptCode").Value & "") > "" Then PbsSet.Fields("Area").Value = Custset.Fields("RptCode").Value & ""

            If Trim(Custset.Fields("Terms").Value & "") > "" Then PbsSet.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", PbsSet.Fields("Terms").Size)
            ' The user ID is cut to the UserId column size.
            If (PBSUser > "") Then
                PbsSet.Fields("UserID").Value = Left(PBSUser & "", PbsSet.Fields("UserId").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "COUserID")) > "" Then PbsSet.Fields("OrderUserID").Value = Left(Trim(PBS.getO(pbsO, 1, "COUserID")) & "", PbsSet.Fields("OrderUserID").Size)
            ' When GL sales posting is enabled, GLStatus is marked "PBS".
            If Pbsinfoset.Fields("GLSalesYN").Value = True Then PbsSet.Fields("GLStatus").Value = "PBS"
            PbsSet.Fields("EnteredFrom").Value = "IE"
            PbsSet.Fields("BatchNo").Value = recBatchNo
            If Trim(Custset.Fields("ABN").Value & "") > "" Then PbsSet.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", PbsSet.Fields("ABN").Size))
            ' A non-blank AuthCode replaces the SalesMan written earlier.
            If Trim(PBS.getO(pbsO, 1, "AuthCode")) > "" Then PbsSet.Fields("SalesMan").Value = Trim(PBS.getO(pbsO, 1, "AuthCode"))
            If Trim(PBS.getO(pbsO, 1, "InterCompanyStatus")) > "" Then PbsSet.Fields("FileStatus").Value = Trim(PBS.getO(pbsO, 1, "InterCompanyStatus"))

            ' LastUID is read from the pending PbsSet record and saved before PbsSet itself. If
            ' the PbsSet update then fails, the Businfoset change stays saved.
            If PBS.EditRec(Businfoset) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)


            ' Appending "" then Val gives 0 when UID is Null.
            Businfoset.Fields("LastUID").Value = Val(PbsSet.Fields("UID").Value & "")
            If PBS.UpdateRec(Businfoset) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)

            '************************Generate UID as primary key for syncing***************************

            If PBS.UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)

            'UPDATE THE PAYMENT FILE IN CASE CREDIT IS APPLIED
            'IF CRNOTE HAS BEEN APPLIED TO PAY THE INVOICE
            If InvType = "C" And ApplyInvoiceNo > "" Then
                ' Both queries match on the "IE" prefix and the customer code in the external
                ' trn999DB transaction table. Single quotes are doubled so they cannot end the
                ' string literal.
                Dim strSQL As String
                'set the paid and unpaid for the invoice number Onaccount value paid back

                strSQL = "Select * from Pbstrans in " & trn999DB & " where ID='IE" & Replace(Trim(ApplyInvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "'" 'Changed on 8.4.12
                Dim Set1 As DAO.Recordset = Pbsdb.OpenRecordset(strSQL)

                ' The invoice being paid off gets Paid raised and Unpaid lowered by the unsigned
                ' credit Total, and is marked Disputed "C". For example, Unpaid 300 with a credit
                ' of "100" becomes 200.
                If Set1.RecordCount > 0 Then
                    If PBS.EditRec(Set1) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                    Set1.Fields("Paid").Value = Val(Set1.Fields("Paid").Value & "") + Val(Total)
                    Set1.Fields("Unpaid").Value = Val(Set1.Fields("Unpaid").Value & "") - Val(Total)
                    Set1.Fields("Disputed").Value = "C"

                    'add a new invpmt record
                    If PBS.AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & PBS.errorMessage)
                    InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    InvPmtSet.Fields("ApplyDate").Value = Set1.Fields("DueDate").Value & ""
                    InvPmtSet.Fields("CustSupp").Value = Trim(PBS.getO(pbsO, 1, "BillTo"))
                    InvPmtSet.Fields("Reference").Value = "CR" & Trim(InvoiceNo)
                    InvPmtSet.Fields("Amount").Value = Val(Total)
                    InvPmtSet.Fields("ChequeNo").Value = "APPLY"
                    InvPmtSet.Fields("Invno").Value = Trim(Set1.Fields("Invno").Value & "")
                    InvPmtSet.Fields("Batch").Value = recBatchNo
                    If PBS.UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & PBS.errorMessage)

                    ' The payment row is saved before the invoice record. A failure at this point
                    ' leaves the InvPmt row in place.
                    If PBS.UpdateRec(Set1) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & PBS.errorMessage)
                End If

                ' The recordset is closed before the variable is reused for the credit note's own
                ' record.
                Set1.Close()

                ' This finds the credit note's own record, which uses the same "IE" prefix. Its
                ' adjustment runs in the opposite direction. A credit stored with Total -100 and
                ' Unpaid -100 ends with Paid -100 and Unpaid 0.
                strSQL = "Select * from Pbstrans in " & trn999DB & " where ID='IE" & Replace(Trim(InvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "'"  'Changed on 8.4.12
                Set1 = Pbsdb.OpenRecordset(strSQL)

                If Set1.RecordCount > 0 Then
                    If PBS.EditRec(Set1) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                    Set1.Fields("Paid").Value = Val(Set1.Fields("Paid").Value & "") - Val(Total)
                    Set1.Fields("Unpaid").Value = Val(Set1.Fields("Unpaid").Value & "") + Val(Total)
                    Set1.Fields("Disputed").Value = "C"
                    'add a new invpmt record
                    If PBS.AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & PBS.errorMessage)
                    InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    InvPmtSet.Fields("ApplyDate").Value = Set1.Fields("DueDate").Value & ""
                    InvPmtSet.Fields("CustSupp").Value = Trim(PBS.getO(pbsO, 1, "BillTo"))
                    InvPmtSet.Fields("Reference").Value = "CR" & Trim(InvoiceNo)
                    ' The matching InvPmt row carries the negative amount, so the two rows cancel.
                    InvPmtSet.Fields("Amount").Value = Val(Total) * -1
                    InvPmtSet.Fields("ChequeNo").Value = "APPLY"
                    InvPmtSet.Fields("Invno").Value = Trim(Set1.Fields("Invno").Value & "")
                    InvPmtSet.Fields("Batch").Value = recBatchNo
                    If PBS.UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & PBS.errorMessage)

                    If PBS.UpdateRec(Set1) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & PBS.errorMessage)
                End If
                Set1.Close()


            End If

            Return (True)

        Catch ex As Exception
            ' Only the message is recorded. Any record already saved earlier in this method stays
            ' saved.
            PBS.errorMessage = ex.Message

            Return (False)
        End Try

    End Function


End Class
