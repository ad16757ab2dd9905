' Imports a pipe-delimited order file into the single header row PbstransDT.Rows(0) and adds one
' StktransDT line for each record that carries a part code. Every data line is uppercased,
' stripped of commas and split into exactly 29 fields. The first data line also resolves the
' customer and reseller status, and every later line overwrites the shared header fields while
' adding its line value to Total. Once reading ends, GST, subtotal and freight are worked out on
' the header row. Failures are reported by setting PbstransDT.TableName to a text beginning with
' "!".
Imports System.IO
Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    Public Sub importISWOrder(OrderFilename)

        Dim worder() As String
        Dim OrderID As String
        Dim existingcust As Boolean
        Dim freightgst As Double
        Dim resellerSW As String

        Dim filetoOpen As FileStream
        Dim strmReader As StreamReader
        Dim instring As String
        Dim fieldHead As String
        Dim buyerSW As String
        Dim add1 As String
        Dim add2 As String
        Dim add3 As String
        Dim buyerID As String
        Dim state As String
        Dim postcode As String
        Dim city As String
        Dim sadd1 As String
        Dim sadd2 As String
        Dim sadd3 As String
        Dim sstate As String
        Dim spostcode As String
        Dim scity As String
        Dim Orderdate As String
        Dim StktransRW As DataRow
        Dim Pmt As String
        Dim transCreated As String
        Dim area As String
        Try
            filetoOpen = New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            strmReader = New StreamReader(filetoOpen)
            instring = ""
            buyerSW = ""
            existingcust = False
            resellerSW = "False"
            ' Exit While on a bad format, an early date or an existing order leaves the loop
            ' without returning, so the closing and totals block below still runs on the rows
            ' built so far; the "!" TableName is what marks the import as failed.
            While strmReader.Peek() >= 0                                   'Read the file line by line
                instring = UCase(strmReader.ReadLine())
                fieldHead = "ORDERID|ADDRESS1|ADDRESS2"
                ' An empty line compares equal to Nothing in VB, so blank lines are skipped along
                ' with any line containing the field-title text.
                If instring <> Nothing And InStr(UCase(instring), fieldHead) = 0 Then 'ignore first line with field titles or empty lines(end of file)
                    ' Every comma in the line is removed before splitting, so an amount such as
                    ' "1,250.00" reaches Val as "1250.00" and reads as 1250 instead of stopping at
                    ' the comma and giving 1.
                    instring = instring.Replace(",", "")
                    worder = instring.Split("|")
                    If worder.Length <> 29 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If
                    ' Field 9 is read by position as YYYY?MM?DD: characters 9-10 become the day,
                    ' 6-7 the month and 1-4 the year, giving a dd/MM/yyyy string. An order dated
                    ' on or before dateOnlyAfter ends the import.
                    If IsDate(Trim("" & worder(9))) Then
                        Orderdate = ""
                        Orderdate = Mid(worder(9), 9, 2) & "/" & Mid(worder(9), 6, 2) & "/" & Mid(worder(9), 1, 4)
                        If IsDate(Orderdate) Then
                            If CDate(Orderdate) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If
                    OrderID = Trim("" & worder(0))
                    If CheckIfOrderExists(OrderID) Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit While
                    End If
                    buyerSW = "true"
                    buyerSW = Trim("" & worder(27))
                    ' Customer lookup and the reseller flag come only from the first data record.
                    ' Field 27 "TRUE" (the line is uppercased) or "1" marks a reseller, and later
                    ' records cannot change this.
                    If existingcust = False Then                                 'This is the first record which has customer details
                        If LCase(buyerSW) = "true" Or buyerSW = "1" Then
                            resellerSW = "True"
                        End If
                        buyerID = CheckCustomerExists(worder, resellerSW)
                        existingcust = True
                        ' A result starting with "!" is an error text. It is shown, stored as the
                        ' TableName, and the method returns at once, skipping the totals block.
                        If Mid(buyerID, 1, 1) = "!" Then
                            MsgBox(buyerID)
                            PbstransDT.TableName = buyerID
                            strmReader.Close()
                            Exit Sub
                        End If
                    End If


                    ' Each address part is cut to 40 characters. Because the whole line was
                    ' uppercased, StrConv to proper case below is what restores mixed case, while
                    ' Name stays uppercase.
                    add1 = Trim(Mid(worder(1), 1, 40) & "")

                    add2 = Trim(Mid(worder(2), 1, 40) & "")

                    add3 = Trim(Mid(worder(3), 1, 40) & "")
                    state = UCase(Trim(Mid(worder(4), 1, 40) & ""))
                    postcode = Trim(Mid(worder(5), 1, 40) & "")

                    city = Trim(Mid(worder(6), 1, 40) & "")
                    city = UCase(AbvCity(city))
                    sadd1 = Trim(Mid(worder(20), 1, 40) & "")
                    sadd2 = Trim(Mid(worder(21), 1, 40) & "")
                    sadd3 = Trim(Mid(worder(22), 1, 40) & "")
                    sstate = UCase(Trim(Mid(worder(23), 1, 40) & ""))
                    spostcode = Trim(Mid(worder(24), 1, 40) & "")
                    scity = Trim(Mid(worder(25), 1, 40) & "")
                    scity = UCase(AbvCity(scity))
                    ' All records write the same header row, so the address, order number, payment
                    ' and freight end up with the last record's values, while Total keeps growing.
                    With PbstransDT.Rows(0)                      'If we got this far, we are processing a detail file line
                        .Item("UID") = 0
                        .Item("CustCode") = buyerID
                        .Item("BillTo") = buyerID
                        .Item("Name") = Trim(Mid(worder(8), 1, 40) & "")
                        .Item("Address1") = StrConv(add1, vbProperCase)
                        .Item("Address2") = StrConv(add2 & " " & add3, vbProperCase)
                        .Item("Address3") = state & " " & postcode & " " & city
                        If Len(.Item("Address2")) > 40 And Len(.Item("Address3")) < 40 Then
                            .Item("Address2") = StrConv(add2, vbProperCase)
                            .Item("Address3") = StrConv(add3, vbProperCase) & " " & state & " " & postcode & " " & city
                        End If
                        If Len(.Item("Address2")) > 40 Then
                            .Item("Address2") = Mid(.Item("Address2"), 1, 40)
                        End If
                        If Len(.Item("Address3")) > 40 Then
                            .Item("Address3") = Mid(.Item("Address3"), 1, 40)
                        End If
                        .Item("DelName") = .Item("Name")
                        .Item("DelAd1") = StrConv(sadd1, vbProperCase)
                        .Item("DelAd2") = StrConv(sadd2 & " " & sadd3, vbProperCase)
                        .Item("DelAd3") = sstate & " " & spostcode & " " & scity
                        ' Same folding and 40-character limit as the billing address, applied to
                        ' the delivery fields 20-25.
                        If Len(.Item("DelAd2")) > 40 And Len(.Item("DelAd3")) < 40 Then
                            .Item("DelAd2") = StrConv(sadd2, vbProperCase)
                            .Item("DelAd3") = StrConv(sadd3, vbProperCase) & " " & sstate & " " & spostcode & " " & scity
                        End If
                        If Len(.Item("DelAd2")) > 40 Then
                            .Item("DelAd2") = Mid(.Item("DelAd2"), 1, 40)
                        End If
                        If Len(.Item("DelAd3")) > 40 Then
                            .Item("DelAd3") = Mid(.Item("DelAd3"), 1, 40)
                        End If
                        .Item("OrderNo") = Trim(Mid(worder(0), 1, 40) & "")
                        ' Date and DueDate are today's date, not the order date read from field 9.
                        .Item("Date") = Format(Now.Date, "dd/MM/yyyy")
                        .Item("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                        .Item("Reference") = "qualenia"
                        .Item("SalesMan") = UCase(cboOrderDef.SelectedItem)
                        transCreated = Trim("" & worder(18))
                        If transCreated.Length > 10 Then
                            transCreated = Trim(Mid(worder(18), 1, 10) & "")
                        End If
                        .Item("Message") = "TransCreated: " & transCreated & " | BuyerID: " & Trim("" & worder(7)) & " | Payment: " & Trim(Mid(worder(19), 1, 10) & "")
                        .Item("Freight") = Val("" & worder(26))
                        .Item("Status") = "F"
                        .Item("UserID") = "qualenia"
                        .Item("PmtMethod") = Trim(Mid(worder(19), 1, 10) & "")
                        .Item("Area") = ""
                        ' Area is filled only when csgnActive is set, using field 28 and falling
                        ' back to PrimaryArea when that field is blank; otherwise it stays empty.
                        If csgnActive Then
                            area = (Trim(Mid(worder(28), 1, 10) & ""))
                            If area = "" Then .Item("Area") = PrimaryArea Else .Item("Area") = area
                        End If
                        Pmt = UCase(xtrim(worder(19)))
                        ' The checks run in order and a later match overwrites an earlier one, so
                        ' "VISA/CASH" ends as 1. After any match Pmt is a one-character code. Text
                        ' that matched nothing is longer than one character and, like an empty
                        ' value, becomes 9. chkAccount forces 9 in every case.
                        If pnlTransType.Visible And radInvoice.Checked Then
                            If InStr(Pmt, "PAYPAL") > 0 Then Pmt = 6
                            If InStr(Pmt, "WIRETRANSFER") > 0 Then Pmt = 7
                            If InStr(Pmt, "PAYONPICKUP") > 0 Then Pmt = 6
                            If InStr(Pmt, "VISA") > 0 Then Pmt = 5
                            If InStr(Pmt, "MASTERCARD") > 0 Then Pmt = 4
                            If InStr(Pmt, "PAYNOW") > 0 Then Pmt = 6
                            If InStr(Pmt, "UNKNOWN") > 0 Then Pmt = 6
                            If InStr(Pmt, "OTHER") > 0 Then Pmt = 6
                            If InStr(Pmt, "EFTPOS") > 0 Then Pmt = 2
                            If InStr(Pmt, "CASH") > 0 Then Pmt = 1
                            If Len(Trim(Pmt)) > 1 Or Pmt = "" Then Pmt = 9
                            If chkAccount.Checked Then Pmt = 9
                            .Item("PmtMethod") = Pmt
                        End If

                        .Item("EDIPartnerAdd") = Trim("" & worder(7))
                        ' A line row is added only when field 11 holds a part. Its Nett is price
                        ' (field 15) times quantity (field 13), e.g. 12.50 × 4 = 50, and that
                        ' amount is added to the header Total.
                        If Trim("" & worder(11)) <> "" Then
                            StktransRW = StktransDT.NewRow()
                            StktransRW.Item("UID") = 0
                            StktransRW.Item("Lne") = 1
                            StktransRW.Item("Part") = Trim("" & worder(11))
                            StktransRW.Item("RefPart") = Trim("" & worder(11))
                            StktransRW.Item("Description") = Trim(Mid(worder(12), 1, 200) & "")
                            StktransRW.Item("Status") = "F"
                            StktransRW.Item("Ord") = Val("" & worder(13))
                            StktransRW.Item("Supp") = Val("" & worder(13))
                            StktransRW.Item("B/O") = 0
                            StktransRW.Item("RefPrice") = Val("" & worder(15))
                            StktransRW.Item("Disc") = "0"
                            StktransRW.Item("Price") = Val("" & worder(15))
                            StktransRW.Item("Nett") = Val("" & worder(15)) * Val("" & worder(13))
                            StktransRW.Item("StoreID") = Trim(Mid(worder(10), 1, 10) & "")
                            .Item("Total") = Val(.Item("Total") & "") + Val(StktransRW.Item("Nett") & "")
                            StktransDT.Rows.Add(StktransRW)
                        End If
                    End With
                End If
            End While
            strmReader.Close()
            ' The totals are worked out once, on the accumulated Total. If neither gstInc nor the
            ' reseller flag applies, Subtotal and gst keep whatever values the row already held.
            With PbstransDT.Rows(0)
                ' Prices include GST at 10%, so Total 110 gives Subtotal 100 and gst 10.
                If gstInc Then          'The goods price was inclusive of GST
                    .Item("Subtotal") = Val(.Item("Total") & "") / 1.1
                    .Item("gst") = Val(.Item("Total") & "") - Val(.Item("Subtotal") & "")
                End If
                ' resellerSW is the string "True" or "False" and converts to Boolean here. For a
                ' reseller, Subtotal equals Total and the order is tax-exempt.
                If resellerSW Then             'The amounts are already with out GST
                    .Item("Subtotal") = Val(.Item("Total") & "")
                    .Item("gst") = 0
                    .Item("Taxnumber") = "EXEMPT"
                End If
                ' Freight is always added to Total but never to Subtotal. With GST-inclusive
                ' freight for a non-reseller, freight 11 adds 11 − 11/1.1 = 1 to gst.
                If Val(.Item("freight") & "") > 0 Then
                    freightgst = 0
                    If CBool(resellerSW) = False And FreightGstInc Then
                        freightgst = Val(.Item("freight") & "") - (Val(.Item("freight") & "") / 1.1)
                        .Item("gst") = Val(.Item("gst") & "") + freightgst
                        .Item("Total") = Val(.Item("Total") & "") + Val(.Item("freight") & "")
                    Else
                        .Item("Total") = Val(.Item("Total") & "") + Val(.Item("freight") & "")
                    End If
                End If
                ' gst is cleared again for resellers before all four amounts are rounded to 2
                ' decimals.
                If resellerSW Then .Item("gst") = 0
                .Item("Total") = Math.Round(Val(.Item("Total") & ""), 2)
                .Item("Subtotal") = Math.Round(Val(.Item("Subtotal") & ""), 2)
                .Item("GST") = Math.Round(Val(.Item("GST") & ""), 2)
                .Item("Freight") = Math.Round(Val(.Item("Freight") & ""), 2)
            End With
        Catch ex As Exception
            If filetoOpen IsNot Nothing Then filetoOpen.Close()
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"
        End Try
    End Sub
End Class
