' Imports a pipe-delimited order export into the form's order tables. Each non-blank, non-header
' line is upper-cased, split into 26 columns and mapped onto the single header row of PbstransDT
' and an optional stock line in StktransDT; consignee rows go into postalDT_AP and postalDT_FW
' once per file. The customer account is resolved from the first data line only, and that line's
' country decides the GST-exempt flag passed to CalcPbstransTotals after the loop. Problems are
' signalled by setting PbstransDT.TableName to text starting with "!". The file stream is closed
' in Finally on every path, including the early Return.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Data.SqlTypes

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' OrderFilename is untyped, so it is passed as Object and converted when the FileStream is
    ''' opened. PbstransDT must already hold a row at index 0, because the header fields are written
    ''' into that row rather than a new one.
    ''' </summary>
    Sub importNetoOrderAlternateMethod(OrderFilename)

        ' Ensures postal consignee rows are written only for the first data line, so a multi-line
        ' file yields one consignee per import.
        Dim postalAdded As Boolean = False
        Dim AccountCode2 As String
        Dim colarray() As String
        Dim customerChecked As Boolean
        Dim gstExempt As String
        Dim VelvatixImportInput As String
        Dim OrderLabel As String
        Dim headSuburb As String
        Dim headState As String
        Dim headPcode As String
        Dim headCompany As String
        Dim headAddress1 As String
        Dim headAddress2 As String
        Dim headCountry As String
        Dim paymentType As String
        Dim footFreight As Double
        Dim delINstruction As String
        Dim courierCode As String
        Dim postDR As DataRow
        Dim rawCountry As String
        Dim textLine1 As String
        Dim amount As Double
        Dim stockDR As DataRow
        Dim filestreamPbsimport As FileStream = Nothing


        Try
            ' FileShare.ReadWrite lets the file open even while another process still has it open
            ' for writing.
            filestreamPbsimport = New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim StreamPbsimport As StreamReader = New StreamReader(filestreamPbsimport)
            Dim line = ""
            AccountCode2 = ""
            customerChecked = False
            gstExempt = "False"

            ' Peek returns -1 at end of stream, so the loop reads every line, including a final
            ' line with no trailing newline.
            Do While StreamPbsimport.Peek() >= 0

                ' Upper-casing the whole line makes the header match below case-insensitive, but
                ' it also upper-cases every field, including email and order ID, before any later
                ' LCase calls.
                line = UCase(StreamPbsimport.ReadLine)


                VelvatixImportInput = "ORDER ID|SHIP FIRST NAME|SHIP LAST NAME"

                ' Comparing a String with Nothing treats Nothing as an empty string, so this skips
                ' blank lines as well as the column-title line.
                If line > Nothing And (InStr(UCase(line), VelvatixImportInput) = 0) Then
                    colarray = line.Split("|")

                    ' Any line without exactly 26 fields stops the import. The loop exits rather
                    ' than returning, so CalcPbstransTotals still runs on whatever rows are
                    ' already in the tables.
                    If colarray.Length <> 26 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit Do
                    End If


                    ' Mid(...,1,40) caps each address part at 40 characters before trimming.
                    headAddress1 = Trim(Mid(colarray(4), 1, 40) + "")

                    headAddress2 = Trim(Mid(colarray(5), 1, 40) + "")
                    headSuburb = Trim(Mid(colarray(6), 1, 40) + "")

                    headState = Trim(Mid(colarray(7), 1, 40) + "")
                    headPcode = Trim(Mid(colarray(8), 1, 40) + "")
                    headCountry = Trim(Mid(colarray(9), 1, 40) + "")
                    rawCountry = headCountry
                    ' The AbvCity result is compared later with "(AUS)" to decide GST exemption
                    ' and to drop the country from the printed address; rawCountry keeps the
                    ' original text for the consignee country code.
                    headCountry = AbvCity(headCountry)
                    ' The name defaults to ship first and last name, but column 3 replaces it
                    ' whenever it is non-blank.
                    headCompany = Trim(Mid(colarray(1) + " " + colarray(2), 1, 40) + "")
                    If Trim(colarray(3)) > "" Then headCompany = Trim(Mid(colarray(3), 1, 40) + "")
                    OrderLabel = Trim(colarray(0) + "")

                    ' A duplicate order ID aborts the whole file at the first line where it is
                    ' found.
                    If CheckIfOrderExists(OrderLabel) = True Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit Do
                    End If

                    '''''''check debtor exists''''''''''''

                    If customerChecked = False Then
                        ' Any country other than "(AUS)" sets gstExempt to "True". The same flag
                        ' is later passed to CalcPbstransTotals.
                        If UCase(headCountry) <> "(AUS)" Then
                            gstExempt = "True"
                        End If

                        ' Returns either an account code or an error text beginning with "!".
                        ' gstExempt is set before this call so the lookup receives the same flag
                        ' that is later used for totals.
                        AccountCode2 = CheckCustomerExistsNetoMethod(colarray, gstExempt)

                        customerChecked = True
                        ' On failure the method returns straight away: no totals are calculated,
                        ' and Finally still closes the file.
                        If Mid(AccountCode2, 1, 1) = "!" Then
                            MsgBox(AccountCode2)
                            PbstransDT.TableName = AccountCode2
                            Return
                        End If

                    End If


                    If postalAdded = False Then




                        postDR = postalDT_AP.NewRow


                        ' The consignee code is the customer account unless chkCustCode is ticked,
                        ' in which case the order ID is used instead.
                        textLine1 = AccountCode2

                        If chkCustCode.Checked Then
                            textLine1 = OrderLabel
                        End If

                        postDR("merchantCnsgneeCode") = textLine1
                        ' Commas are stripped from consignee fields, which keeps them from
                        ' splitting columns in comma-separated output.
                        postDR("cnsgneeName") = UCase(Trim(headCompany + "")).Replace(",", "")
                        postDR("cnsgneeBusName") = ""
                        postDR("cnsgneeAddrLine1") = UCase(headAddress1).Replace(",", "")
                        postDR("cnsgneeAddrLine2") = UCase(headAddress2).Replace(",", "")
                        postDR("cnsgneeAddrLine3") = ""
                        postDR("cnsgneeAddrLine4") = ""
                        postDR("cnsgneeSuburb") = UCase(headSuburb)
                        postDR("cnsgneeStateCode") = AbvCity(headState)
                        postDR("cnsgneePcode") = UCase(headPcode)

                        ' Uses the unconverted country text (rawCountry), not the AbvCity result.
                        postDR("cnsgneeCntryCode") = UCase(countryCode(rawCountry))


                        postDR("cnsgneeFaxNbr") = ""
                        postDR("cnsgneePhoneNbr") = LCase(Trim(colarray(24) + "")).Replace(",", "")
                        postDR("cnsgneeMobile") = ""
                        postDR("cnsgneeEmail") = LCase(Trim(colarray(23) + "")).Replace(",", "")
                        postDR("cnsgneeDelivyInstrn") = ""
                        postDR("cnsgneeCmnts") = ""


                        postalDT_AP.Rows.Add(postDR)


                        ' The second consignee table receives the same address under different
                        ' column names, plus a fixed signature-on-delivery instruction.
                        postDR = postalDT_FW.NewRow


                        postDR("Account_Number") = textLine1
                        postDR("Company_Name") = UCase(Trim(headCompany + "")).Replace(",", "")
                        postDR("Contact_Name") = ""

                        postDR("Address_1") = UCase(headAddress1).Replace(",", "")
                        postDR("Address_2") = UCase(headAddress2).Replace(",", "")

                        postDR("Suburb") = UCase(headSuburb)

                        postDR("City N/A") = UCase(AbvCity(headState))
                        postDR("Postcode") = UCase(headPcode)

                        postDR("Phone") = colarray(24)
                        postDR("Mobile") = ""
                        postDR("Email_Address") = LCase(colarray(23))

                        postDR("Special_Instructions_1") = "SIGNATURE ON DELIVERY REQUIRED"
                        postDR("Special_Instructions_2") = ""
                        postDR("Special_Instructions_3") = ""

                        postalDT_FW.Rows.Add(postDR)

                        postalAdded = True
                    End If

                    ' An Australian country is blanked here, after the postal rows, so Address3
                    ' below omits it.
                    If UCase(headCountry) = "(AUS)" Then headCountry = ""

                    'HEADER RECORD

                    postDR = PbstransDT.Rows(0)
                    ' The same header row is overwritten by every data line, so for a multi-line
                    ' file the last line's address, order number and freight remain.
                    postDR("UID") = 0
                    postDR("CustCode") = AccountCode2
                    postDR("BillTo") = AccountCode2
                    postDR("Name") = headCompany
                    postDR("Address1") = Trim(StrConv(headAddress1, VbStrConv.Uppercase) + "")
                    postDR("Address2") = Trim(StrConv(headAddress2 + " " + headSuburb, VbStrConv.Uppercase) + "")
                    postDR("Address3") = Trim(StrConv(AbvCity(headState) + " " + headPcode + " " + headCountry, VbStrConv.Uppercase) + "")

                    If Len(postDR("Address2")) > 40 And Len(postDR("Address3")) < 40 Then
                        postDR("Address2") = StrConv(headAddress2, VbStrConv.Uppercase)
                        postDR("Address3") = StrConv(headSuburb + " " + AbvCity(headState) + " " + headPcode + " " + UCase(headCountry), VbStrConv.Uppercase)
                    End If


                    ' Both lines are hard-cut to 40 characters whether or not the suburb was
                    ' moved.
                    If Len(postDR("Address2")) > 40 Then postDR("Address2") = Mid(postDR("Address2"), 1, 40)
                    If Len(postDR("Address3")) > 40 Then postDR("Address3") = Mid(postDR("Address3"), 1, 40)


                    postDR("DelName") = postDR("Name")
                    postDR("DelAd1") = postDR("Address1")
                    postDR("DelAd2") = postDR("Address2")
                    postDR("DelAd3") = postDR("Address3")

                    postDR("OrderNo") = Trim(Mid(colarray(0), 1, 40) + "")

                    postDR("Date") = Format(Now.Date, "dd/MMM/yyyy")
                    ' The due date comes from the dteNetoMan picker, while the order date is
                    ' always today.
                    postDR("DueDate") = Format(dteNetoMan.Value, "dd/MMM/yyyy")

                    postDR("SalesMan") = UCase(colarray(18))
                    textLine1 = "BuyerID: " + xtrim(colarray(22)) + " | Created: " + xtrim(colarray(20)) + " | PmtMethod: " + xtrim(colarray(16))
                    textLine1 = textLine1 + " | TransID: " + xtrim(colarray(21))

                    postDR("Message") = textLine1


                    postDR("SubTotal") = 0
                    ' Val returns 0 for blank or non-numeric text, so missing freight becomes 0
                    ' rather than raising an error.
                    footFreight = Val(colarray(15) + "")
                    postDR("Freight") = footFreight
                    postDR("GST") = 0
                    postDR("Total") = 0
                    postDR("Status") = "F"
                    postDR("UserID") = "qualenia"
                    postDR("Paid") = 0


                    ' Only the first 10 characters of the payment method are kept; outside invoice
                    ' mode this raw text is stored as-is.
                    paymentType = UCase(xtrim(Mid(colarray(16), 1, 10)))

                    ' Matches are checked in order, and assigning a number turns paymentType into
                    ' a one-character digit string, so later checks no longer match. Any unmatched
                    ' text longer than one character, or an empty value, falls back to 3. Example:
                    ' "PAYPAL" becomes "7", and "BANK" becomes "3". The chkAccount box overrides
                    ' all of these with 9.
                    If pnlTransType.Visible = True And radInvoice.Checked = True Then
                        If InStr(paymentType, "PAYPAL") > 0 Then paymentType = 7
                        If InStr(paymentType, "MASTER") > 0 Then paymentType = 3
                        If InStr(paymentType, "VISA") > 0 Then paymentType = 3
                        If InStr(paymentType, "AMERICAN") > 0 Then paymentType = 6
                        If InStr(paymentType, "DIRECT") > 0 Then paymentType = 7
                        If InStr(paymentType, "MONEY") > 0 Then paymentType = 7
                        If InStr(paymentType, "CHEQUE") > 0 Then paymentType = 8
                        If Len(Trim(paymentType)) > 1 Or paymentType = "" Then paymentType = 3
                        If chkAccount.Checked = True Then paymentType = 9
                    End If
                    postDR("PmtMethod") = paymentType

                    courierCode = LCase(xtrim(colarray(10)))

                    postDR("Courier") = UCase(courierCode)

                    postDR("EDIPartnerAdd") = LCase(xtrim(colarray(0)))

                    ' A stock line is added only when column 11 holds a part code; otherwise the
                    ' order gets a header with no lines.
                    If xtrim(colarray(11)) <> "" Then

                        stockDR = StktransDT.NewRow

                        ' VELVATIX COMMENTS
                        delINstruction = xtrim(Mid$(colarray(19), 1, 200))
                        ' The comment text is limited to 200 characters, then commas are removed
                        ' and CR/LF are turned into spaces so it stays on one line.
                        delINstruction = delINstruction.Replace(",", "")
                        delINstruction = delINstruction.Replace(vbLf, " ")
                        delINstruction = delINstruction.Replace(vbCr, " ")


                        stockDR("UID") = 0
                        ' Every imported part line is numbered 1, since each file line produces at
                        ' most one part row.
                        stockDR("Lne") = 1
                        stockDR("Part") = xtrim(colarray(11))
                        stockDR("RefPart") = xtrim(colarray(11))
                        stockDR("Description") = delINstruction
                        stockDR("Status") = "F"
                        stockDR("Ord") = Val(colarray(12) + "")
                        stockDR("Supp") = Val(colarray(12) + "")
                        stockDR("B/O") = 0

                        amount = Val(colarray(14) + "")
                        stockDR("RefPrice") = amount
                        stockDR("Disc") = "0"
                        stockDR("Price") = amount
                        ' Nett is supplied quantity times unit price. Example: quantity 2 at 15.5
                        ' gives 31. Disc is fixed at "0", so no discount is applied.
                        stockDR("Nett") = Val(stockDR("Supp") & "") * amount
                        ''VELVATIX CODE
                        stockDR("StoreID") = Trim(Mid(colarray(0), 1, 10) + "")
                        stockDR("Cost") = 0
                        ''VELVATIX CODE
                        StktransDT.Rows.Add(stockDR)

                        ' When comments exist, they are also added as a separate row that carries
                        ' only a Description.
                        If xtrim(delINstruction) <> "" Then

                            stockDR = StktransDT.NewRow
                            stockDR("Description") = xtrim(Mid$(delINstruction, 1, 200))
                            StktransDT.Rows.Add(stockDR)

                        End If

                    End If

                End If

            Loop


            StreamPbsimport.Close()
            ' Totals are calculated from all header and stock rows using the GST flag chosen on
            ' the first data line.
            Call CalcPbstransTotals(PbstransDT, StktransDT, gstExempt)

        Catch ex As Exception

            ' Any exception, such as a missing file or a column that does not exist in a table, is
            ' shown to the user and reported as a format error.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"

        Finally
            ' Closes the underlying stream even on the early Return or after an exception, which
            ' the StreamReader Close above does not cover.
            If filestreamPbsimport IsNot Nothing Then filestreamPbsimport.Close()
        End Try


    End Sub

End Class
