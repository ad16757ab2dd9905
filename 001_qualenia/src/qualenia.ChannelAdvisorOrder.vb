' Imports an order export file into the form's shared tables: PbstransDT.Rows(0) is filled as the
' order header and StktransDT gets one stock row per data line. Each pipe-delimited line after the
' heading is checked for field count, order date and an existing order number. The customer is
' resolved once, from the first data line. Line and freight prices are made tax-exclusive by
' dividing by 1.1. After reading, the header's Subtotal, gst, Total and Freight are worked out and
' rounded, and any failure is reported by setting PbstransDT.TableName to text that begins with
' "!".
Imports System.IO

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    Sub importChannelAdvisorOrder(OrderFilename)
        Dim fsc As FileStream = Nothing
        Dim streadin As StreamReader = Nothing
        Try
            ' FileShare.ReadWrite lets the file open while another process still holds it open for
            ' writing.
            fsc = New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            streadin = New StreamReader(fsc)
            Dim line, FilterWrite, custN, GstEx As String
            line = ""
            custN = ""
            Dim customerChecked As Boolean = False
            FilterWrite = "|"
            GstEx = "False"
            Dim cantread As Boolean = False
            Dim checkedOrders As New List(Of String)
            Do While streadin.Peek >= 0
                line = UCase(streadin.ReadLine())
                ' ",{}," first becomes a pair of empty quotes between commas, and the next line
                ' strips all quotes, so a braces-only field ends up as an empty value.
                line = line.Replace(",{},", ",""" & "" & """,")
                line = line.Replace("""", "")
                Dim ColHead As String = "CHANNELADVISOR ORDER ID"
                ' Comparing with Nothing treats Nothing as an empty string, so blank lines are
                ' skipped here, along with the column heading line.
                If line > Nothing And InStr(UCase(line), ColHead) = 0 Then
                    ' Commas are removed before splitting on "|", so a value such as "$1,250.00"
                    ' later reads as 1250 through Val.
                    line = line.Replace(",", "")
                    Dim itm As String() = line.Split("|")
                    ' A line without exactly 33 fields stops reading. Rows already added stay, and
                    ' the totals after the loop still run.
                    If itm.Length <> 33 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit Do
                    End If
                    If IsDate(Trim(itm(1) & "")) Then
                        Dim ordDate As String = Trim(itm(1) & "")
                        If IsDate(ordDate) Then
                            ' The cutoff is exclusive of its own day: an order dated exactly on
                            ' dateOnlyAfter is rejected as well.
                            If CDate(ordDate) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit Do
                            End If
                        End If
                    End If
                    Dim orderNo As String = Trim(itm(0) & "")
                    ' checkedOrders holds order numbers already checked in this file, so
                    ' CheckIfOrderExists runs once per order and later lines of the same order are
                    ' not rejected as duplicates.
                    If Not checkedOrders.Contains(orderNo) Then
                        If CheckIfOrderExists(orderNo) Then
                            PbstransDT.TableName = "!Order Exists"
                            Exit Do
                        Else
                            checkedOrders.Add(orderNo)
                        End If
                    End If

                    Dim CEX As String = "false"
                    If customerChecked = False Then
                        If LCase(CEX) = "true" Or CEX = "1" Then
                            GstEx = "True"
                        End If
                        ' The first data line alone decides the customer, and later lines reuse
                        ' custN. A result starting with "!" is an error message, not a customer
                        ' code.
                        custN = CheckCustomerExistsChannelAdvisorMethod(itm, GstEx)
                        customerChecked = True
                        If Mid(custN, 1, 1) = "!" Then
                            MsgBox(custN)
                            PbstransDT.TableName = custN
                            ' Exit Sub skips the totals below, while Finally still closes both
                            ' streams.
                            Exit Sub
                        End If
                    End If
                    ' Each address part is capped at 40 characters before being joined.
                    Dim B1 As String = Trim(Mid(itm(8), 1, 40) & "")
                    Dim B2 As String = Trim(Mid(itm(9), 1, 40) & "")
                    Dim B3 As String = Trim(Mid(itm(10), 1, 40) & "")

                    Dim BaState As String = UCase(Trim(Mid(itm(11), 1, 40) & ""))
                    Dim B4 As String = Trim(Mid(itm(12), 1, 40) & "")
                    Dim B5 As String = Trim(Mid(itm(13), 1, 40) & "")
                    BaState = UCase(AbvCity(BaState))
                    B5 = UCase(AbvCity(B5))

                    Dim D1 As String = Trim(Mid(itm(19), 1, 40) & "")
                    Dim D2 As String = Trim(Mid(itm(20), 1, 40) & "")
                    Dim D3 As String = Trim(Mid(itm(21), 1, 40) & "")

                    Dim DaState As String = UCase(Trim(Mid(itm(22), 1, 40) & ""))
                    Dim D4 As String = Trim(Mid(itm(23), 1, 40) & "")
                    Dim D5 As String = ""
                    DaState = UCase(AbvCity(DaState))
                    D5 = UCase(AbvCity(D5))

                    ' Every data line writes the same header row, so its fields hold the last
                    ' line's values while Total accumulates over all lines. Row 0 must already
                    ' exist.
                    With PbstransDT.Rows(0)
                        .Item("UID") = 0
                        .Item("CustCode") = custN
                        .Item("BillTo") = custN
                        .Item("Name") = Trim(Mid(itm(17), 1, 40) & " " & Mid(itm(18), 1, 40) & "")
                        .Item("Address1") = StrConv(B1, VbStrConv.ProperCase)
                        .Item("Address2") = StrConv(B2 & " " & B3, VbStrConv.ProperCase)
                        .Item("Address3") = BaState & " " & B4 & " " & B5
                        ' Example: B2 of 30 and B3 of 15 characters give an Address2 of 46. If
                        ' Address3 is short, B3 moves to the front of Address3, and both are then
                        ' capped at 40 below.
                        If Len(.Item("Address2")) > 40 And Len(.Item("Address3")) < 40 Then
                            .Item("Address2") = StrConv(B2, VbStrConv.ProperCase)
                            .Item("Address3") = StrConv(B3, VbStrConv.ProperCase) & " " & BaState & " " & B4 & " " & B5
                        End If
                        If Len(.Item("Address2")) > 40 Then .Item("Address2") = Mid(.Item("Address2"), 1, 40)
                        If Len(.Item("Address3")) > 40 Then .Item("Address3") = Mid(.Item("Address3"), 1, 40)
                        .Item("DelName") = .Item("Name")
                        .Item("DelAd1") = StrConv(D1, VbStrConv.ProperCase)
                        .Item("DelAd2") = StrConv(D2 & " " & D3, VbStrConv.ProperCase)
                        .Item("DelAd3") = DaState & " " & D4 & " " & D5
                        ' The delivery address uses the same split rule as the billing address.
                        If Len(.Item("DelAd2")) > 40 And Len(.Item("DelAd3")) < 40 Then
                            .Item("DelAd2") = StrConv(D2, VbStrConv.ProperCase)
                            .Item("DelAd3") = StrConv(D3, VbStrConv.ProperCase) & " " & DaState & " " & D4 & " " & D5
                        End If
                        If Len(.Item("DelAd2")) > 40 Then .Item("DelAd2") = Mid(.Item("DelAd2"), 1, 40)
                        If Len(.Item("DelAd3")) > 40 Then .Item("DelAd3") = Mid(.Item("DelAd3"), 1, 40)
                        .Item("OrderNo") = Trim(Mid(itm(0), 1, 20) & "")
                        .Item("Date") = Format(Now.Date, "dd/MM/yyyy")
                        .Item("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                        .Item("Reference") = "qualenia"
                        .Item("SalesMan") = "CHLWEB"
                        Dim transCreated As String = Trim(itm(1) & "")
                        ' A date followed by a time keeps only its first ten characters.
                        If transCreated.Length > 10 Then transCreated = Trim(Mid(itm(1), 1, 10) & "")
                        .Item("Message") = "TransCreated: " & transCreated & " | BuyerID: " & Trim(itm(16) & "") & " | TransID: " & Trim(Mid(itm(5), 1, 30) & "")
                        Dim freight As Double = Val(itm(26).Replace("$", "") & "")
                        ' Freight is read as tax-inclusive, so $11.00 is stored as 10.
                        If freight > 0 Then freight = freight / 1.1
                        .Item("Freight") = freight
                        .Item("Status") = "F"
                        .Item("UserID") = "qualenia"
                        .Item("PmtMethod") = ""
                        .Item("Area") = ""
                        If csgnActive = True Then .Item("Area") = PrimaryArea

                        Dim partCode As String = Trim(itm(29) & "")
                        If partCode <> "" Then
                            If Len(partCode) > 20 Then
                                ' A part code longer than 20 characters is replaced by the text of
                                ' its hash code, with the minus sign of a negative hash removed,
                                ' so the result fits in 20. itm(29) is updated so that the row
                                ' below uses it.
                                partCode = partCode.GetHashCode
                                partCode = partCode.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")
                                itm(29) = partCode
                            End If
                        End If
                        If Trim(itm(29) & "") <> "" Then
                            Dim drw As DataRow = StktransDT.NewRow
                            Dim ItmPrice As Double = Val(itm(30).Replace("$", "") & "")
                            If ItmPrice > 0 Then ItmPrice = ItmPrice / 1.1
                            drw.Item("UID") = 0
                            ' Lne is 1 for every row this import adds.
                            drw.Item("Lne") = 1
                            drw.Item("Part") = Mid(Trim(itm(29) & ""), 1, 20)
                            drw.Item("RefPart") = Mid(Trim(itm(29) & ""), 1, 20)
                            drw.Item("Description") = Trim(Mid(itm(28), 1, 200) & "")
                            drw.Item("Status") = "F"
                            drw.Item("Ord") = Val(itm(31) & "")
                            drw.Item("Supp") = Val(itm(31) & "")
                            drw.Item("B/O") = 0
                            drw.Item("RefPrice") = ItmPrice
                            drw.Item("Disc") = "0"
                            drw.Item("Price") = ItmPrice
                            ' Example: a $22.00 price with quantity 2 gives a Price of 20 and a
                            ' Nett of 40.
                            drw.Item("Nett") = Val(drw.Item("Price") * drw.Item("Supp") & "")
                            drw.Item("StoreID") = Trim(Mid(itm(0), 1, 10) & "")
                            ' Appending "" before Val turns an empty or DBNull Total into 0 on the
                            ' first line.
                            .Item("Total") = Val(.Item("Total") & "") + Val(drw.Item("Nett") & "")
                            StktransDT.Rows.Add(drw)
                        End If
                    End With
                End If
            Loop
            streadin.Close()
            With PbstransDT.Rows(0)
                If gstInc = True Then
                    ' Total is summed from prices without tax, so 100 gives a Subtotal of 100, gst
                    ' of 10 and a Total of 110.
                    .Item("Subtotal") = Val(.Item("Total") & "")
                    .Item("gst") = Val(.Item("Subtotal") & "") * 1.1 - Val(.Item("Subtotal") & "")
                    .Item("Total") = Val(.Item("Subtotal") & "") + Val(.Item("gst") & "")
                End If
                ' An exempt order takes its Subtotal straight from Total and records no gst.
                If GstEx = True Then
                    .Item("Subtotal") = Val(.Item("Total") & "")
                    .Item("gst") = 0
                    .Item("Taxnumber") = "EXEMPT"
                End If
                ' Trace: with a stored Freight of 10, not exempt and FreightGstInc set, gst rises
                ' by 10 - 10/1.1 ≈ 0.91 and Total by 10. Otherwise only Total rises by 10.
                If Val(.Item("freight") & "") > 0 Then
                    Dim GSTfrtotal As Double = 0
                    If GstEx = False And FreightGstInc = True Then
                        GSTfrtotal = Val(.Item("freight") & "") - (Val(.Item("freight") & "") / 1.1)
                        .Item("gst") = Val(.Item("gst") & "") + GSTfrtotal
                        .Item("Total") = Val(.Item("Total") & "") + Val(.Item("freight") & "")
                    Else
                        .Item("Total") = Val(.Item("Total") & "") + Val(.Item("freight") & "")
                    End If
                End If
                ' This clears gst again so the freight step cannot leave tax on an exempt order.
                If GstEx = True Then .Item("gst") = 0
                ' All money fields are rounded to cents only after every addition, so rounding
                ' errors do not build up.
                .Item("Total") = Math.Round(Val(.Item("Total") & ""), 2)
                .Item("Subtotal") = Math.Round(Val(.Item("Subtotal") & ""), 2)
                .Item("GST") = Math.Round(Val(.Item("GST") & ""), 2)
                .Item("Freight") = Math.Round(Val(.Item("Freight") & ""), 2)
            End With

        Catch ex As Exception
            ' Any exception, such as a file that cannot be opened, is shown to the user and marks
            ' the import with "!Format Incorrect".
            MsgBox(ex.Message, vbCritical)
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            ' Closing here covers every exit path. Calling Close on the reader that was already
            ' closed after the loop has no further effect.
            If streadin IsNot Nothing Then streadin.Close()
            If fsc IsNot Nothing Then fsc.Close()
        End Try
    End Sub

End Class
