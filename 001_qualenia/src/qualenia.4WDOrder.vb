' Imports one order file of quoted, comma-separated lines into the form's in-memory tables: the
' header row PbstransDT.Rows(0), one StktransDT row per stock line, and one consignee row in each
' of postalDT_AP and postalDT_FW. import4WDOrder turns each line into pipe-delimited fields and
' skips the column-heading line. It then checks the paid date, duplicate order and customer before
' filling rows. A problem is signalled by setting PbstransDT.TableName to text starting with "!"
' and stopping the read. After the loop, freight, GST and rounding are applied to the header row's
' totals.
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.Math
Imports System.IO
Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' OrderFilename is untyped and passed through CStr. PbstransDT must already hold at least one
    ''' row, because row 0 is written for every data line and again after the loop, even when no
    ''' data line was read.
    ''' </summary>
    Sub import4WDOrder(ByVal OrderFilename)
        Dim postalAdded As Boolean = False
        Dim FsOwner As String
        Dim AddStk, fields() As String
        Dim ColHead, ColHead2, gstExempt As String
        Dim DatesOK, customerOK As Boolean

        Dim quoteCommaQuote As String

        Dim line, CustCode, OrderID, PaidDate As String
        Dim DelName, address1, address2, address3, Suburb, State, Pcode, cntry As String
        Dim Sname, PromoCode, sTotal, pkDet, delDet As String
        Dim buyerAddress, payment, action, Pmt As String
        Dim StkRows As DataRow : Dim Pbstrn As DataRow
        Dim nett, frght As String
        Dim SReader As System.IO.StreamReader = Nothing

        Try
            ' FileShare.ReadWrite lets the file be opened even while another process has it open
            ' for writing.
            Dim FStream As New FileStream(CStr(OrderFilename), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            SReader = New System.IO.StreamReader(FStream)
            line = ""
            CustCode = ""
            customerOK = False
            quoteCommaQuote = ""","""
            gstExempt = "False"

            ' Peek returns -1 at end of stream, so the loop ends after the last line.
            While SReader.Peek() >= 0
                line = UCase(SReader.ReadLine())
                ' Literal pipes become spaces so they can't be confused with the delimiter made
                ' next. Then ',{},' becomes an empty quoted field, each quote-comma-quote boundary
                ' becomes a pipe, and any other quotes are dropped. For example, "A1","12 X ST",""
                ' becomes A1|12 X ST| and splits into three fields, the last one empty.
                line = line.Replace("|", " ")
                line = line.Replace(",{},", ","""",")
                line = line.Replace(quoteCommaQuote, "|")
                line = line.Replace("""", "")
                ColHead = "ORDERID,ADDRESS1,ADDRESS2"
                ColHead2 = "ORDERID|ADDRESS1|ADDRESS2"
                ' Blank lines and the heading line are skipped. The heading is matched in both
                ' comma and pipe form, since an unquoted heading keeps its commas and a quoted one
                ' is converted to pipes.
                If line > vbNullString And (InStr(UCase(line), ColHead) = 0 And InStr(UCase(line), ColHead2) = 0) Then
                    'fld(0)= order no,1=add1,2 = add2, 3 =suburb, 4=state, 6 = postcode, 8=name, 11 = stock, 12 = desc, 13 = ord, 16 = price 17 = freight 
                    line = line.Replace(",", "")
                    fields = line.Split("|"c)
                    ' Indexes up to 24 are read below, so a shorter line can't be processed.
                    If fields.Length < 25 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If
                    ' Characters 1-4, 6-7 and 9-10 of field 9 are read as year, month and day and
                    ' rebuilt as day/month/year. A paid date on or before dateOnlyAfter stops the
                    ' whole import.
                    If IsDate(Trim(fields(9) & "")) Then
                        PaidDate = ""
                        PaidDate = Mid(fields(9), 9, 2) & "/"
                        PaidDate = PaidDate & Mid(fields(9), 6, 2) & "/"
                        PaidDate = PaidDate & Mid(fields(9), 1, 4)
                        If IsDate(PaidDate) Then
                            If CDate(PaidDate) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If
                    OrderID = Trim(fields(0) & "")
                    If CheckIfOrderExists(OrderID) Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit While
                    End If
                    address1 = Trim(Mid(fields(1), 1, 80) & "")
                    address2 = Trim(Mid(fields(2), 1, 80) & "")
                    address3 = Trim(Mid(fields(3), 1, 80) & "")
                    State = Trim(Mid(fields(4), 1, 80) & "")
                    PromoCode = Trim(Mid(fields(5), 1, 80) & "")
                    Pcode = Trim(Mid(fields(6), 1, 80) & "")
                    ' cntry keeps the raw field 6 for countryCode before AbvCity replaces Pcode.
                    cntry = Pcode
                    Pcode = AbvCity(Pcode)

                    ' This runs only for the first data line. The customer code and gstExempt then
                    ' hold for the rest of the file.
                    If customerOK = False Then
                        Dim Aus As String = UCase(Pcode).Replace("(", "").Replace(")", "") 'gstExempt handling
                        ' After parentheses are removed, any value other than AUS or AU marks the
                        ' order GST-exempt, so (AU) still counts as Australian.
                        If Aus <> "AUS" And Aus <> "AU" Then gstExempt = "True"
                        CustCode = CheckCustomerExists(fields, gstExempt)
                        customerOK = True
                        If Mid(CustCode, 1, 1) = "!" Then
                            MsgBox("Error checking CustCode: " & CustCode)
                            PbstransDT.TableName = CustCode
                            ' Exit Sub still runs the Finally block, so the reader is closed.
                            Exit Sub
                        End If
                    End If

                    ' The consignee is added once per file. The same values go into two tables
                    ' with different column layouts. When chkCustCode is ticked, the order number
                    ' is used in place of the customer code.
                    If postalAdded = False Then
                        Dim cnsgneeCode As String
                        Dim postDR As DataRow
                        postDR = postalDT_AP.NewRow
                        cnsgneeCode = CustCode
                        If chkCustCode.Checked Then cnsgneeCode = OrderID
                        postDR("merchantCnsgneeCode") = cnsgneeCode
                        postDR("cnsgneeName") = UCase(Trim(fields(8) & ""))
                        postDR("cnsgneeBusName") = ""
                        postDR("cnsgneeAddrLine1") = UCase(address1)
                        postDR("cnsgneeAddrLine2") = UCase(address2)
                        postDR("cnsgneeAddrLine3") = ""
                        postDR("cnsgneeAddrLine4") = ""
                        postDR("cnsgneeSuburb") = UCase(address3)
                        postDR("cnsgneeStateCode") = AbvCity(State)
                        postDR("cnsgneePcode") = UCase(PromoCode)
                        postDR("cnsgneeCntryCode") = UCase(countryCode(cntry))
                        postDR("cnsgneeFaxNbr") = ""
                        postDR("cnsgneePhoneNbr") = Trim(fields(23) & "")
                        postDR("cnsgneeMobile") = ""
                        postDR("cnsgneeEmail") = LCase(Trim(fields(14) & ""))
                        postDR("cnsgneeDelivyInstrn") = Trim(fields(22) & "") 'buyer
                        postDR("cnsgneeCmnts") = ""
                        postalDT_AP.Rows.Add(postDR)
                        postDR = postalDT_FW.NewRow
                        postDR("Account_Number") = cnsgneeCode
                        postDR("Company_Name") = ""
                        postDR("Contact_Name") = UCase(Trim(fields(8) & ""))
                        postDR("Address_1") = UCase(address1)
                        postDR("Address_2") = UCase(address2)
                        postDR("Suburb") = UCase(address3)
                        postDR("City N/A") = AbvCity(State)
                        postDR("Phone") = ""
                        postDR("Mobile") = Trim(fields(23) & "")
                        postDR("Email_Address") = UCase(PromoCode)
                        postDR("Special_Instructions_1") = UCase(countryCode(cntry))
                        postDR("Special_Instructions_2") = ""
                        postDR("Special_Instructions_3") = ""
                        postalDT_FW.Rows.Add(postDR)
                        postalAdded = True
                    End If
                    ' Each data line overwrites these header fields, so in a multi-line order the
                    ' last line's values remain. Only Total accumulates.
                    Pbstrn = PbstransDT.Rows(0)
                    Pbstrn("UID") = 0
                    Pbstrn("CustCode") = CustCode
                    Pbstrn("BillTo") = CustCode
                    Pbstrn("Name") = Trim(Mid(fields(8), 1, 40) & "")
                    Pbstrn("Address1") = Trim(StrConv(address1, VbStrConv.ProperCase) & "")
                    Pbstrn("Address2") = Trim(StrConv(address2 & " " & address3, VbStrConv.ProperCase) & "")
                    Pbstrn("Address3") = Trim(AbvCity(State) & " " & PromoCode & " " & Pcode) & ""
                    ' If the combined Address2 is too long and Address3 has room, address3 moves
                    ' to the start of Address3. Either field is then cut to 80 characters.
                    If Len(Pbstrn("Address2")) > 80 And Len(Pbstrn("Address3")) < 80 Then
                        Pbstrn("Address2") = StrConv(address2, VbStrConv.ProperCase)
                        Pbstrn("Address3") = StrConv(address3, VbStrConv.ProperCase) & " " & AbvCity(State) & " " & PromoCode & " " & Pcode
                    End If
                    If Len(Pbstrn("Address2")) > 80 Then Pbstrn("Address2") = Mid(CStr(Pbstrn("Address2")), 1, 80)
                    If Len(Pbstrn("Address3")) > 80 Then Pbstrn("Address3") = Mid(CStr(Pbstrn("Address3")), 1, 80)

                    Pbstrn("DelName") = Pbstrn("Name")
                    Pbstrn("DelAd1") = Pbstrn("Address1")
                    Pbstrn("DelAd2") = Pbstrn("Address2")
                    Pbstrn("DelAd3") = Pbstrn("Address3")
                    Pbstrn("OrderNo") = Trim(Mid(fields(0), 1, 40) & "")
                    ' Date and DueDate are both set to today's date as dd/MM/yyyy text, not to the
                    ' paid date.
                    Pbstrn("Date") = Format(Now.Date, "dd/MM/yyyy")
                    Pbstrn("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                    Pbstrn("Reference") = "qualenia"
                    Pbstrn("SalesMan") = "EBAY"
                    Dim tradate As String = Trim(fields(19) & "")
                    ' Only the first 10 characters are kept, enough for a date without a time
                    ' part.
                    If tradate.Length > 10 Then tradate = Trim(Mid(fields(19), 1, 10) & "")
                    Dim delinst As String = Trim(fields(24) & "")
                    Dim buyermsg As String = ""
                    ' The line was uppercased, so a literal \n in the buyer message arrives as \N.
                    ' Both forms are turned into line breaks.
                    If Trim(fields(22) & "") > "" Then buyermsg = vbCrLf & "  |  MSG from Buyer: " & Trim(fields(22).Replace("\n", vbCrLf).Replace("\N", vbCrLf) & "")
                    Pbstrn("Message") = "Est Delivery: " & delinst & " | Trans Created: " & tradate & " | Buyer ID: " & Trim(fields(7) & "") & " | Payment: " & Trim(Mid(fields(20), 1, 10) & "") & buyermsg
                    Pbstrn("Freight") = Val(fields(17) & "")
                    Pbstrn("Status") = "F"
                    Pbstrn("UserID") = "qualenia"
                    Pbstrn("PmtMethod") = Trim(Mid(fields(20), 1, 10) & "")
                    Pbstrn("Courier") = Trim(Mid(fields(21), 1, 20) & "")
                    Pbstrn("EDIPartnerAdd") = Trim(fields(7) & "")
                    ' In invoice mode the text is mapped to a one-character code. Once a match
                    ' sets a digit, later InStr tests can't match it, so the first listed match
                    ' wins. For example, VISA gives 5. Text with no match, such as AMEX, is still
                    ' longer than one character and becomes 9, and chkAccount forces 9 in every
                    ' case.
                    Dim PmtMth As String = (UCase(xtrim(fields(20))))
                    If pnlTransType.Visible And radInvoice.Checked Then
                        If InStr(PmtMth, "PAYPAL") > 0 Then PmtMth = 6
                        If InStr(PmtMth, "WIRETRANSFER") > 0 Then PmtMth = 7
                        If InStr(PmtMth, "PAYONPICKUP") > 0 Then PmtMth = 6
                        If InStr(PmtMth, "VISA") > 0 Then PmtMth = 5
                        If InStr(PmtMth, "MASTERCARD") > 0 Then PmtMth = 4
                        If InStr(PmtMth, "PAYNOW") > 0 Then PmtMth = 6
                        If InStr(PmtMth, "UNKNOWN") > 0 Then PmtMth = 6
                        If InStr(PmtMth, "OTHER") > 0 Then PmtMth = 6
                        If InStr(PmtMth, "EFTPOS") > 0 Then PmtMth = 2
                        If InStr(PmtMth, "CASH") > 0 Then PmtMth = 1
                        If InStr(PmtMth, "MONEYXFER") > 0 Then PmtMth = 7
                        If Len(Trim(PmtMth)) > 1 Or PmtMth = "" Then PmtMth = 9
                        If chkAccount.Checked Then PmtMth = 9
                        Pbstrn("PmtMethod") = PmtMth
                    End If
                    ' A stock row is added only when field 11 holds a part code. Each added row
                    ' has Lne 1.
                    If Trim(fields(11) & "") <> "" Then
                        StkRows = StktransDT.NewRow
                        StkRows("UID") = 0
                        StkRows("Lne") = 1
                        StkRows("Part") = Trim(fields(11) & "")
                        StkRows("RefPart") = Trim(fields(11) & "")
                        StkRows("Description") = Trim(Mid(fields(12), 1, 200) & "")
                        StkRows("Status") = "F"
                        StkRows("Ord") = Val(fields(13) & "")
                        StkRows("Supp") = Val(fields(13) & "")
                        StkRows("B/O") = 0
                        StkRows("RefPrice") = Val(fields(16) & "")
                        StkRows("Disc") = "0"
                        StkRows("Price") = Val(fields(16) & "")
                        ' Nett is price times quantity, e.g. 12.50 x 2 = 25. A blank or non-numeric
                        ' value counts as 0, as it does for the price and quantity above.
                        StkRows("Nett") = Val(fields(16) & "") * Val(fields(13) & "")
                        StkRows("StoreID") = Trim(Mid(fields(10), 1, 10) & "")
                        ' Nett is added to the header's existing Total. A blank Total counts as 0
                        ' through Val.
                        Pbstrn("Total") = Val(Pbstrn("Total") & "") + Val(StkRows("Nett") & "")
                        StktransDT.Rows.Add(StkRows)
                    End If
                End If
            End While
            SReader.Close()
            Pbstrn = PbstransDT.Rows(0)
            If gstInc Then
                ' With gstInc, Total is taken to include 10% GST, so a Total of 110 gives a
                ' Subtotal of 100 and gst of 10.
                Pbstrn("Subtotal") = Val(Pbstrn("Total") & "") / 1.1
                Pbstrn("gst") = Val(Pbstrn("Total") & "") - Val(Pbstrn("Subtotal") & "")
            End If

            ' gstExempt holds "True" or "False" and converts to Boolean here. For exempt orders
            ' this replaces the GST split above.
            If gstExempt Then
                Pbstrn("Subtotal") = Val(Pbstrn("Total") & "")
                Pbstrn("gst") = 0
                Pbstrn("Taxnumber") = "EXEMPT"
            End If
            Dim newGST As Double

            ' Freight is added to Total but never to Subtotal. With FreightGstInc on a non-exempt
            ' order, its GST share is also added to gst, so a freight of 11 adds 1.
            If Val(Pbstrn("freight") & "") > 0 Then
                newGST = 0
                If Not CBool(gstExempt) And FreightGstInc Then
                    newGST = Val(Pbstrn("freight") & "") - Val(Pbstrn("freight") & "") / 1.1
                    Pbstrn("gst") = Val(Pbstrn("gst") & "") + newGST
                    Pbstrn("Total") = Val(Pbstrn("Total") & "") + Val(Pbstrn("freight") & "")
                Else
                    Pbstrn("Total") = Val(Pbstrn("Total") & "") + Val(Pbstrn("freight") & "")
                End If
            End If
            ' This zeroes gst again for exempt orders, in case a value was carried over on the
            ' header row.
            If gstExempt Then Pbstrn("gst") = 0
            ' Math.Round with two digits uses the default banker's rounding, so a value exactly
            ' halfway rounds to the even cent.
            Pbstrn("Total") = System.Math.Round(Val(Pbstrn("Total") & ""), 2)
            Pbstrn("Subtotal") = System.Math.Round(Val(Pbstrn("Subtotal") & ""), 2)
            Pbstrn("GST") = System.Math.Round(Val(Pbstrn("GST") & ""), 2)
            Pbstrn("Freight") = System.Math.Round(Val(Pbstrn("Freight") & ""), 2)
        Catch Ex As Exception
            MsgBox(Ex.Message, MsgBoxStyle.Critical)
            ' Any exception while reading is reported as a format error.
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            ' Reached on normal end, Exit While, Exit Sub or an exception. SReader is Nothing only
            ' if opening the file failed. Closing the reader also closes the underlying
            ' FileStream.
            If SReader IsNot Nothing Then SReader.Close()
        End Try
    End Sub

End Class
