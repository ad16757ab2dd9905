' Reads web-shop order export files into the form's order header table PbstransDT and line table
' StktransDT. Each method opens the file without locking it and turns each quoted, comma-separated
' line into pipe-separated fields. It skips header and blank lines and checks the field count,
' order date and whether the order already exists. The customer is resolved once through
' CheckCustomerExists, and every accepted line then overwrites row 0 of PbstransDT and may append
' one StktransDT row. A read that stops early is recorded as a "!"-prefixed PbstransDT.TableName,
' and CalcPbstransTotals fills in the totals at the end.
Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles the 29-field export, which has separate billing (fields 1-6) and delivery (fields
    ''' 20-25) addresses. Part and reference part can be split out of an "item" variant. A customer
    ''' error ends the reading, but the totals are still calculated afterwards.
    ''' </summary>
    Public Sub importFSWebOrder(ByVal OrderFilename)
        Dim sr As System.IO.StreamReader = Nothing
        Try
            ' FileShare.ReadWrite lets the file be opened even while another process has it open
            ' for writing. Closing sr later also closes this stream.
            Dim stream As New System.IO.FileStream(OrderFilename,
                                        IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            sr = New System.IO.StreamReader(stream)
            Dim ALine As String = ""
            Dim CustCode As String = ""
            Dim Customer() As String
            Dim CustExists As Boolean = False
            Dim quoteCommaQuote As String = ""","""
            ' Peek returns -1 at end of file, so each pass reads exactly one line until the file
            ' is used up.
            While sr.Peek() >= 0
                Dim PbsTransRow As DataRow
                Dim StktransRow As DataRow
                Dim Orderdate As String
                ALine = UCase(sr.ReadLine())
                ' Worked example: `"123","1 Main St",{},"Sydney"` is uppercased, `{}` becomes an
                ' empty quoted field, each `","` becomes "|", and the remaining quotes are
                ' dropped, giving `123|1 MAIN ST||SYDNEY`. Fields must be quoted for their
                ' separators to become "|".
                ALine = ALine.Replace(",{},", ","""",")
                ALine = ALine.Replace(quoteCommaQuote, "|")
                ALine = ALine.Replace("""", "")

                ' A line holding either header spelling is skipped. So is a blank line, because an
                ' empty string equals Nothing in a VB string comparison.
                Dim ColHead As String = "ORDERID,ADDRESS1,ADDRESS2"
                Dim ColHead2 As String = "ORDERID|ADDRESS1|ADDRESS2"
                'skip over header line
                If Not ALine = Nothing And Not (InStr(UCase(ALine), ColHead) > 0) And Not (InStr(UCase(ALine), ColHead2) > 0) Then
                    ' Any comma still present sat inside a field, such as "1, Main St", and
                    ' removing it keeps the field whole as "1 Main St".
                    ALine = ALine.Replace(",", "")
                    Customer = ALine.Split("|"c)
                    ' The first line with the wrong field count stops the read. Rows added by
                    ' earlier lines stay in the tables.
                    If Not Customer.Length = 29 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If
                    ' Field 9 is expected as yyyy/MM/dd. For "2013/12/30", the Mid calls build
                    ' "30/12/2013".
                    If IsDate(Trim(Customer(9) & "")) Then
                        Orderdate = "" ' "2013/12/30"
                        Orderdate = Mid(Customer(9), 9, 2) & "/"
                        Orderdate = Orderdate & Mid(Customer(9), 6, 2) & "/"
                        Orderdate = Orderdate & Mid(Customer(9), 1, 4)
                        If IsDate(Orderdate) Then
                            ' An order dated on or before the picker's date stops the whole read,
                            ' not just this line.
                            If CDate(Orderdate) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If
                    Dim OrderNo As String = Trim(Customer(0) & "")
                    ' The check uses the untruncated order number, while the row stores at most
                    ' its first 40 characters.
                    If CheckIfOrderExists(OrderNo) Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit While
                    End If
                    ' Only the first order line picks the customer, and later lines reuse its
                    ' CustCode. A "!" result is shown and ends the import with it as TableName.
                    If CustExists = False Then
                        CustCode = CheckCustomerExists(Customer, False)
                        CustExists = True
                        If Mid(CustCode, 1, 1) = "!" Then
                            MsgBox(CustCode)
                            PbstransDT.TableName = CustCode
                            Exit While
                        End If
                    End If
                    ' Each address part is cut to 40 characters before trimming, so surrounding
                    ' spaces can make it shorter than 40.
                    Dim Bill1 As String = Trim(Mid(Customer(1), 1, 40) & "")
                    Dim Bill2 As String = Trim(Mid(Customer(2), 1, 40) & "")
                    Dim Bill3 As String = Trim(Mid(Customer(3), 1, 40) & "")
                    Dim BillCity As String = Trim(Mid(Customer(4), 1, 40) & "")
                    Dim BillState As String = Trim(Mid(Customer(5), 1, 40) & "")
                    Dim BillPCode As String = Trim(Mid(Customer(6), 1, 40) & "")

                    Dim Del1 As String = Trim(Mid(Customer(20), 1, 40) & "")
                    Dim Del2 As String = Trim(Mid(Customer(21), 1, 40) & "")
                    Dim Del3 As String = Trim(Mid(Customer(22), 1, 40) & "")
                    Dim DelCity As String = Trim(Mid(Customer(23), 1, 40) & "")
                    Dim DelState As String = Trim(Mid(Customer(24), 1, 40) & "")
                    Dim DelPCode As String = Trim(Mid(Customer(25), 1, 40) & "")

                    ' The same existing row 0 is rewritten for every line, so PbstransDT must
                    ' already hold a row, and the header values from the last accepted line are
                    ' the ones kept.
                    PbsTransRow = PbstransDT.Rows(0)
                    PbsTransRow("UID") = 0
                    PbsTransRow("CustCode") = CustCode
                    PbsTransRow("BillTo") = CustCode

                    PbsTransRow("Name") = Trim(Mid(Customer(8), 1, 40) & "")
                    PbsTransRow("Address1") = StrConv(Bill1, VbStrConv.ProperCase)
                    PbsTransRow("Address2") = StrConv(Bill2 & " " & Bill3, VbStrConv.ProperCase)
                    PbsTransRow("Address3") = AbvCity(BillCity) & " " & BillState & " " & AbvCity(BillPCode)
                    ' Address2 joins Bill2 and Bill3. If a 30-character Bill2 and a 15-character
                    ' Bill3 give 46 characters, and Address3 is under 40, Bill3 moves to the front
                    ' of Address3. Anything still over 40 is cut by the checks below.
                    If Len(PbsTransRow("Address2")) > 40 And Len(PbsTransRow("Address3")) < 40 Then
                        PbsTransRow("Address2") = StrConv(Bill2, VbStrConv.ProperCase)
                        PbsTransRow("Address3") = StrConv(Bill3, VbStrConv.ProperCase) & " " & AbvCity(BillCity) & " " & BillState & " " & AbvCity(BillPCode)
                    End If
                    If Len(PbsTransRow("Address2")) > 40 Then
                        PbsTransRow("Address2") = Mid(PbsTransRow("Address2"), 1, 40)
                    End If
                    If Len(PbsTransRow("Address3")) > 40 Then
                        PbsTransRow("Address3") = Mid(PbsTransRow("Address3"), 1, 40)
                    End If

                    PbsTransRow("DelName") = PbsTransRow("Name")
                    PbsTransRow("DelAd1") = StrConv(Del1, VbStrConv.ProperCase)
                    PbsTransRow("DelAd2") = StrConv(Del2 & " " & Del3, VbStrConv.ProperCase)
                    PbsTransRow("DelAd3") = AbvCity(DelCity) & " " & DelState & " " & AbvCity(DelPCode)
                    ' Same layout rule as the billing lines, applied to the delivery fields.
                    If Len(PbsTransRow("DelAd2")) > 40 And Len(PbsTransRow("DelAd3")) < 40 Then
                        PbsTransRow("DelAd2") = StrConv(Del2, VbStrConv.ProperCase)
                        PbsTransRow("DelAd3") = StrConv(Del3, VbStrConv.ProperCase) & " " & AbvCity(DelCity) & " " & DelState & " " & AbvCity(DelPCode)
                    End If
                    If Len(PbsTransRow("DelAd2")) > 40 Then
                        PbsTransRow("DelAd2") = Mid(PbsTransRow("DelAd2"), 1, 40)
                    End If
                    If Len(PbsTransRow("DelAd3")) > 40 Then
                        PbsTransRow("DelAd3") = Mid(PbsTransRow("DelAd3"), 1, 40)
                    End If

                    PbsTransRow("OrderNo") = Trim(Mid(Customer(0), 1, 40) & "")
                    ' Both dates are the import day, not the order date read from field 9.
                    PbsTransRow("Date") = Format(Now.Date, "dd/MM/yyyy")
                    PbsTransRow("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                    PbsTransRow("Reference") = "qualenia"
                    PbsTransRow("SalesMan") = cboOrderDef.SelectedItem

                    Dim RcptPhone As String = ""
                    ' When the biller and recipient phones (fields 26 and 27) match, only one is
                    ' written. Otherwise both are labelled.
                    If Trim(Customer(26) & "") = Trim(Customer(27) & "") Then
                        RcptPhone = "Phone: " & Trim(Customer(26) & "")
                    Else
                        RcptPhone = "BillerPhone: " & Trim(Customer(26) & "") & " | RcptPhone: " & Trim(Customer(27) & "")
                    End If
                    ' Field 17, buyer ID field 7 and the first 10 characters of payment field 19
                    ' go into the message, and the phone text is appended after them.
                    PbsTransRow("Message") = "InvSent: " & Trim(Customer(17) & "") & " | BuyerID: " & Trim(Customer(7) & "") & " | Payment: " & Trim(Mid(Customer(19), 1, 10) & "")
                    PbsTransRow("Message") = Trim(PbsTransRow("Message") & "") & " | " & RcptPhone

                    ' The money fields start at zero, and CalcPbstransTotals fills them from the
                    ' stock lines after the loop.
                    PbsTransRow("SubTotal") = 0
                    PbsTransRow("Freight") = 0
                    PbsTransRow("GST") = 0
                    PbsTransRow("Total") = 0
                    PbsTransRow("Status") = "F"
                    PbsTransRow("UserID") = "qualenia"
                    PbsTransRow("Paid") = 0
                    PbsTransRow("PmtMethod") = Trim(Mid(Customer(19), 1, 10) & "")
                    PbsTransRow("EDIPartnerAdd") = Trim(Customer(7) & "")

                    '=============================================
                    'Add Stkline Record
                    'Does this order contain a stkline?
                    '=============================================
                    If Not Trim(Customer(11) & "") = "" Then
                        StktransRow = StktransDT.NewRow
                        Dim Part As String
                        Dim RefPart As String

                        ' If the lowercased text contains "item", the first two space-separated
                        ' words become Part and RefPart: "abc item" gives Part "ABC" and RefPart
                        ' "ITEM". If there is no space, indexing word 1 throws, and the Catch
                        ' marks the file "!Format Incorrect".
                        Dim [variant] As String = LCase(Trim(Customer(11) & ""))
                        If InStr([variant], "item") > 0 Then
                            Part = UCase([variant].Split(" "c)(0))
                            RefPart = UCase([variant].Split(" "c)(1))
                        Else
                            Part = UCase(Trim(Customer(11) & ""))
                            RefPart = UCase(Trim(Customer(11) & ""))
                        End If

                        StktransRow("UID") = 0
                        ' Every added stock row gets line number 1, whatever its position in the
                        ' file.
                        StktransRow("Lne") = 1
                        StktransRow("Part") = Part
                        StktransRow("RefPart") = RefPart
                        StktransRow("Description") = Trim(Mid(Customer(12), 1, 200) & "")
                        StktransRow("Status") = "F"
                        ' Quantity comes from field 14 in this format.
                        StktransRow("Ord") = Val(Customer(14) & "")
                        StktransRow("Supp") = Val(Customer(14) & "")
                        StktransRow("B/O") = 0
                        StktransRow("RefPrice") = Val(Customer(15) & "")
                        StktransRow("Disc") = "0"
                        StktransRow("Price") = Val(Customer(15) & "")
                        ' Price 12.50 and quantity 2 give Nett 25. Blank or non-numeric text
                        ' counts as 0, as it does for the price and quantity above.
                        StktransRow("Nett") = Val(Customer(15) & "") * Val(Customer(14) & "")
                        ' Store ID is the first 10 characters of field 10.
                        StktransRow("StoreID") = Trim(Mid(Customer(10), 1, 10) & "")

                        StktransDT.Rows.Add(StktransRow)
                    End If

                End If
            End While
            sr.Close()
            ' This also runs after any Exit While above, so totals are calculated for whatever
            ' rows were built before the stop. Here the GST argument is the Boolean False.
            CalcPbstransTotals(PbstransDT, StktransDT, False)

        Catch ex As Exception
            ' Any exception, such as a file that cannot be opened, sets the same "!Format
            ' Incorrect" marker as a bad field count.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            ' The reader may already be closed by the normal path. It is Nothing if opening the
            ' file failed.
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the 20-field export. Unlike the other format, delivery copies billing and a customer
    ''' error aborts.
    ''' </summary>
    Public Sub importFoxWebOrder(ByVal OrderFilename)
        Dim sr As System.IO.StreamReader = Nothing
        Try
            Dim stream As New System.IO.FileStream(OrderFilename,
                                    IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            sr = New System.IO.StreamReader(stream)
            Dim ALine As String = ""
            Dim CustCode As String = ""
            Dim Customer() As String
            Dim CustExists As Boolean = False
            Dim quoteCommaQuote As String = ""","""
            Dim transCreate As String
            Dim gstExempt As String
            ' Kept as the text "False" or "True" and passed to both CheckCustomerExists and
            ' CalcPbstransTotals.
            gstExempt = "False"
            While sr.Peek() >= 0
                Dim PbsTransRow As DataRow
                Dim StktransRow As DataRow
                Dim Orderdate As String
                ALine = UCase(sr.ReadLine())
                ALine = ALine.Replace(",{},", ","""",")
                ALine = ALine.Replace(quoteCommaQuote, "|")
                ALine = ALine.Replace("""", "")

                Dim ColHead As String = "ORDERID,ADDRESS1,ADDRESS2"
                Dim ColHead2 As String = "ORDERID|ADDRESS1|ADDRESS2"
                'skip over header line
                If Not ALine = Nothing And Not (InStr(UCase(ALine), ColHead) > 0) And Not (InStr(UCase(ALine), ColHead2) > 0) Then
                    ALine = ALine.Replace(",", "")
                    Customer = ALine.Split("|"c)
                    ' This format must split into exactly 20 fields.
                    If Not Customer.Length = 20 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If
                    If IsDate(Trim(Customer(9) & "")) Then
                        Orderdate = "" ' "2013/12/30"
                        Orderdate = Mid(Customer(9), 9, 2) & "/"
                        Orderdate = Orderdate & Mid(Customer(9), 6, 2) & "/"
                        Orderdate = Orderdate & Mid(Customer(9), 1, 4)
                        If IsDate(Orderdate) Then
                            If CDate(Orderdate) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If

                    Dim Address1 As String = Trim(Mid(Customer(1), 1, 40) & "")
                    Dim Address2 As String = Trim(Mid(Customer(2), 1, 40) & "")
                    Dim Address3 As String = Trim(Mid(Customer(3), 1, 40) & "")
                    Dim City As String = Trim(Mid(Customer(4), 1, 40) & "")
                    Dim State As String = Trim(Mid(Customer(5), 1, 40) & "")
                    Dim Pcode As String = Trim(Mid(Customer(6), 1, 40) & "")
                    ' The postcode is converted once here, so the address line and the GST test
                    ' both use the AbvCity result.
                    Pcode = AbvCity(Pcode)
                    Dim OrderNo As String = Trim(Customer(0) & "")
                    ' A line without an order number ends the read without setting a "!" marker.
                    ' Rows from earlier lines remain.
                    If OrderNo = "" Then Exit While
                    If CheckIfOrderExists(OrderNo) Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit While
                    End If
                    If CustExists = False Then
                        ' This is decided from the first order line only: gstExempt becomes "True"
                        ' when the postcode, after AbvCity, is anything but "(AUS)". The value
                        ' goes to both CheckCustomerExists and CalcPbstransTotals.
                        If Not UCase(Pcode) = "(AUS)" Then gstExempt = "True"
                        CustCode = CheckCustomerExists(Customer, gstExempt)
                        CustExists = True

                        If Mid(CustCode, 1, 1) = "!" Then
                            MsgBox(CustCode)
                            PbstransDT.TableName = CustCode
                            ' Exit Sub skips CalcPbstransTotals, unlike the other import. The
                            ' Finally block still closes the reader.
                            Exit Sub
                        End If
                    End If

                    PbsTransRow = PbstransDT.Rows(0)
                    PbsTransRow("UID") = 0
                    PbsTransRow("CustCode") = CustCode
                    PbsTransRow("BillTo") = CustCode

                    PbsTransRow("Name") = Trim(Mid(Customer(8), 1, 40) & "")
                    PbsTransRow("Address1") = Trim(StrConv(Address1, VbStrConv.ProperCase) & "")
                    ' The extra Trim removes the trailing space left when Address3 is empty.
                    PbsTransRow("Address2") = Trim(StrConv(Address2 & " " & Address3, VbStrConv.ProperCase) & "")
                    PbsTransRow("Address3") = Trim(AbvCity(City) & " " & State & " " & Pcode & "")
                    If Len(PbsTransRow("Address2")) > 40 And Len(PbsTransRow("Address3")) < 40 Then
                        PbsTransRow("Address2") = StrConv(Address2, VbStrConv.ProperCase)
                        PbsTransRow("Address3") = StrConv(Address3, VbStrConv.ProperCase) & " " & AbvCity(City) & " " & State & " " & Pcode
                    End If
                    If Len(PbsTransRow("Address2")) > 40 Then
                        PbsTransRow("Address2") = Mid(PbsTransRow("Address2"), 1, 40)
                    End If
                    If Len(PbsTransRow("Address3")) > 40 Then
                        PbsTransRow("Address3") = Mid(PbsTransRow("Address3"), 1, 40)
                    End If

                    ' Delivery fields copy the billing fields after their 40-character truncation.
                    PbsTransRow("DelName") = PbsTransRow("Name")
                    PbsTransRow("DelAd1") = PbsTransRow("Address1")
                    PbsTransRow("DelAd2") = PbsTransRow("Address2")
                    PbsTransRow("DelAd3") = PbsTransRow("Address3")

                    PbsTransRow("OrderNo") = Trim(Mid(Customer(0), 1, 40) & "")
                    PbsTransRow("Date") = Format(Now.Date, "dd/MM/yyyy")
                    PbsTransRow("DueDate") = Format(Now.Date, "dd/MM/yyyy")
                    PbsTransRow("Reference") = "qualenia"
                    ' The salesman is the fixed value "WEB" rather than the combo box selection.
                    PbsTransRow("SalesMan") = "WEB"

                    transCreate = Trim(Customer(18) & "")
                    ' Field 18 is trimmed first and only cut to 10 characters when longer, so the
                    ' message holds at most 10 characters.
                    If transCreate.Length > 10 Then
                        transCreate = Trim(Mid(Customer(18), 1, 10) & "")
                    End If

                    PbsTransRow("Message") = "TransCreated: " & transCreate & " | BuyerID: " & Trim(Customer(7) & "") & " | Payment: " & Trim(Mid(Customer(19), 1, 10) & "")
                    PbsTransRow("SubTotal") = 0
                    PbsTransRow("Freight") = 0.0
                    PbsTransRow("GST") = 0
                    PbsTransRow("Total") = 0
                    PbsTransRow("Status") = "F"
                    PbsTransRow("UserID") = "qualenia"
                    PbsTransRow("Paid") = 0
                    PbsTransRow("PmtMethod") = Trim(Mid(Customer(19), 1, 10) & "")
                    PbsTransRow("Courier") = ""
                    PbsTransRow("EDIPartnerAdd") = Trim(Customer(7) & "")

                    '=============================================
                    'Add Stkline Record
                    'Does this order contain a stkline?
                    '=============================================
                    If Not Trim(Customer(11) & "") = "" Then
                        StktransRow = StktransDT.NewRow
                        StktransRow("UID") = 0
                        StktransRow("Lne") = 1
                        ' Part and RefPart are both the whole field 11, already uppercased with
                        ' the line, and no "item" splitting is done.
                        StktransRow("Part") = Trim(Customer(11) & "")
                        StktransRow("RefPart") = Trim(Customer(11) & "")
                        StktransRow("Description") = Trim(Mid(Customer(12), 1, 200) & "")
                        StktransRow("Status") = "F"
                        ' Quantity comes from field 13 here, not field 14 as in the other format.
                        StktransRow("Ord") = Val(Customer(13) & "")
                        StktransRow("Supp") = Val(Customer(13) & "")
                        StktransRow("B/O") = 0
                        StktransRow("RefPrice") = Val(Customer(15) & "")
                        StktransRow("Disc") = "0"
                        StktransRow("Price") = Val(Customer(15) & "")
                        StktransRow("Nett") = Val(Customer(15) & "") * Val(Customer(13) & "")
                        ' Store ID is "p2w" followed by the first 10 characters of buyer ID field
                        ' 7.
                        StktransRow("StoreID") = "p2w" & Trim(Mid(Customer(7), 1, 10) & "")

                        StktransDT.Rows.Add(StktransRow)
                    End If

                End If
            End While
            sr.Close()
            ' Passes the GST flag decided from the first order line's postcode.
            CalcPbstransTotals(PbstransDT, StktransDT, gstExempt)

        Catch ex As Exception
            ' Same catch-all marker as the other import, so an index or conversion error and a bad
            ' file look alike to the caller.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Sub

End Class
