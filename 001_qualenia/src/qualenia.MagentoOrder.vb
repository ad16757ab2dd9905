' Reads a quoted CSV export of web-shop orders line by line and fills the existing header row
' PbstransDT.Rows(0) plus one StktransDT line per accepted data line, then works out GST, freight
' and rounding on that header. Each line is first turned into pipe-separated fields and must have
' exactly 28 of them. Problems are signalled by setting PbstransDT.TableName to a message
' beginning with "!". The customer is resolved only once, from the first accepted line, and every
' later line adds items to the same header row.
Imports DraleRex
Imports PeachDBServer
Imports pbsOrders
Imports System.IO
Imports System.Math


Imports System.Text                   'Used for Encoding Type
Imports System.Xml                    'Used for XML Encoding variable types
Imports System.Runtime.InteropServices.Marshal
Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

#Region "Import Magento Orders"


    ''' <summary>
    ''' OrderFilename is untyped, so it is an Object used as a path; FileShare.ReadWrite lets the
    ''' file be read while another process still has it open for writing.
    ''' </summary>
    Sub importMagnetoOrder(ByVal OrderFilename)

        Dim strmInput As FileStream = Nothing
        Dim strmRead As StreamReader = Nothing
        Try
            strmInput = New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            strmRead = New StreamReader(strmInput)
            Dim fileIn As String = ""
            Dim CustCode As String = ""
            Dim CodeChk As Boolean = False
            Dim quoteCommaQuote As String = Chr(34) & "," & Chr(34)
            Dim gstExempt As String = "False"
            Dim FirstRun As Boolean = False
            Dim checkedOrders As New List(Of String)


            ' If FIRSTRUN.TXT sits in the startup folder, the due date and payment method are
            ' handled differently further down.
            If IO.File.Exists(Application.StartupPath & "\FIRSTRUN.TXT") = True Then
                FirstRun = True
            End If


            While (strmRead.Peek() >= 0)
                fileIn = UCase(strmRead.ReadLine())
                ' An empty {} value becomes an empty quoted value, so it still produces a field
                ' once the delimiters are converted.
                fileIn = fileIn.Replace(",{},", ","""",")
                ' Pipes already in the data are removed first, so the only pipes left are the
                ' delimiters made on the next line.
                fileIn = fileIn.Replace("|", "")
                fileIn = fileIn.Replace(quoteCommaQuote, "|")
                fileIn = fileIn.Replace(Chr(34), "")

                Dim hdr = "ORDERID|ORDERCREATEDTIME"

                ' A String compared with Nothing is compared with the empty string, so this
                ' accepts any non-empty line except the normalised header line.
                If fileIn > Nothing And InStr(UCase(fileIn), hdr) = 0 Then

                    ' Commas left at this point were inside values, e.g. 1,250.00 becomes 1250.00,
                    ' so Val reads the whole amount.
                    fileIn = fileIn.Replace(",", "")
                    Dim fields() = fileIn.Split(CType("|", Char()))

                    ' If a line has fewer than 13 fields, this index throws, and the Catch block
                    ' reports "!Format Incorrect".
                    If InStr(LCase(fields(12)), "@webhost.example") > 0 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If

                    ' 28 fields means indexes 0 to 27; the code below reads up to index 26.
                    If fields.Length <> 28 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit While
                    End If

                    ' An order dated on or before the dateOnlyAfter control rejects the file; Exit
                    ' While still runs the totalling block after the loop.
                    If IsDate(Trim(fields(1) & "")) = True Then
                        Dim ordDate As String = Trim(fields(1) & "")

                        If IsDate(ordDate) Then
                            If CDate(ordDate) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit While
                            End If
                        End If
                    End If

                    Dim orderNo = Trim(fields(0) & "")

                    ' Lines of one order repeat its number, so checkedOrders makes sure
                    ' CheckIfOrderExists is called once per order number.
                    If checkedOrders.Contains(orderNo) = False Then
                        If CheckIfOrderExists(orderNo) = True Then
                            PbstransDT.TableName = "!Order Exists"
                            Exit While

                        Else
                            checkedOrders.Add(orderNo)
                        End If

                    End If

                    Dim gstoff = "false"

                    ' CodeChk limits the customer lookup to the first accepted line; CustCode is
                    ' reused for every later line.
                    If CodeChk = False Then

                        If LCase(gstoff) = "true" Or gstoff = "1" Then
                            gstExempt = "True"
                        End If

                        CustCode = CheckCustomerExistsMagnetoMethod(fields, gstExempt)
                        CodeChk = True

                        ' A code starting with "!" is an error text; Exit Sub skips the totals,
                        ' although Finally still closes the streams.
                        If Mid(CustCode, 1, 1) = "!" Then
                            MsgBox(CustCode)
                            PbstransDT.TableName = CustCode
                            Exit Sub
                        End If
                    End If

                    ' Billing uses fields 15 to 20 and delivery uses fields 21 to 26; in both
                    ' blocks the state comes one index before the city. Each value is cut to 40
                    ' characters.
                    Dim Add1 As String = Trim(Mid(fields(15), 1, 40) & "")
                    Dim Add2 As String = Trim(Mid(fields(16), 1, 40) & "")
                    Dim Add3 As String = Trim(Mid(fields(17), 1, 40) & "")
                    Dim City As String = UCase(Trim(Mid(fields(19), 1, 40) & ""))
                    Dim State As String = Trim(Mid(fields(18), 1, 40) & "")
                    Dim Code As String = Trim(Mid(fields(20), 1, 40) & "")

                    ' AbvCity is applied to the postcode as well as the city.
                    City = UCase(AbvCity(City))
                    Code = UCase(AbvCity(Code))


                    Dim DelAdd1 As String = Trim(Mid(fields(21), 1, 40) & "")
                    Dim DelAdd2 As String = Trim(Mid(fields(22), 1, 40) & "")
                    Dim DelAdd3 As String = Trim(Mid(fields(23), 1, 40) & "")
                    Dim DelCity As String = UCase(Trim(Mid(fields(25), 1, 40) & ""))
                    Dim DelState As String = Trim(Mid(fields(24), 1, 40) & "")
                    Dim DelCode As String = Trim(Mid(fields(26), 1, 40) & "")

                    DelCity = UCase(AbvCity(DelCity))
                    DelCode = UCase(AbvCity(DelCode))


                    ' Every accepted line writes over the header fields, so the last line's values
                    ' remain; only Total accumulates across lines.
                    With PbstransDT.Rows(0)
                        .Item("UID") = 0
                        .Item("CustCode") = CustCode
                        .Item("BillTo") = CustCode
                        .Item("Name") = Trim(Mid(fields(11), 1, 40) & "")
                        .Item("Address1") = StrConv(Add1, VbStrConv.ProperCase)
                        .Item("Address2") = StrConv(Add2 & " " & Add3, VbStrConv.ProperCase)
                        .Item("Address3") = City & " " & State & " " & Code


                        ' If the joined second line is too long and the third has room, Add3 moves
                        ' to the start of Address3; for example 30+1+15=46 characters, with "CITY
                        ' ST 1234" at 12, gives Address2=Add2 and Address3=Add3 plus " CITY ST
                        ' 1234". Both lines are then cut to 40.
                        If Len(.Item("Address2")) > 40 And Len(.Item("Address3")) < 40 Then
                            .Item("Address2") = StrConv(Add2, VbStrConv.ProperCase)
                            .Item("Address3") = StrConv(Add3, VbStrConv.ProperCase) & " " & City & " " & State & " " & Code
                        End If

                        If Len(.Item("Address2")) > 40 Then
                            .Item("Address2") = Mid(.Item("Address2"), 1, 40)
                        End If

                        If Len(.Item("Address3")) > 40 Then
                            .Item("Address3") = Mid(.Item("Address3"), 1, 40)
                        End If

                        .Item("DelName") = .Item("Name")
                        .Item("DelAd1") = StrConv(DelAdd1, VbStrConv.ProperCase)
                        .Item("DelAd2") = StrConv(DelAdd2 & " " & DelAdd3, VbStrConv.ProperCase)
                        .Item("DelAd3") = DelCity & " " & DelState & " " & DelCode

                        If Len(.Item("DelAd2")) > 40 And Len(.Item("DelAd3")) < 40 Then
                            .Item("DelAd2") = StrConv(DelAdd2, VbStrConv.ProperCase)
                            .Item("DelAd3") = StrConv(DelAdd3, VbStrConv.ProperCase) & " " & DelCity & " " & DelState & " " & DelCode
                        End If

                        If Len(.Item("DelAd2")) > 40 Then
                            .Item("DelAd2") = Mid(.Item("DelAd2"), 1, 40)
                        End If

                        If Len(.Item("DelAd3")) > 40 Then
                            .Item("DelAd3") = Mid(.Item("DelAd3"), 1, 40)
                        End If

                        ' DelName is a copy of Name, so this only fires when Name is blank; the
                        ' email then becomes Name, while DelName stays blank.
                        If Trim(.Item("Name") & "") = "" And Trim(.Item("DelName") & "") = "" Then
                            .Item("Name") = Trim(fields(12) & "")
                        End If


                        .Item("OrderNo") = Trim(Mid(fields(0), 1, 40) & "")

                        ' Both dates are set to today. On a first run the due date becomes day 01
                        ' of the order's own month and year.
                        .Item("Date") = Format(Now.Date, "dd/MM/yyyy")
                        .Item("DueDate") = Format(Now.Date, "dd/MM/yyyy")


                        If FirstRun = True Then

                            If IsDate(Trim(fields(1) & "")) = True Then
                                .Item("DueDate") = Format(CDate(Trim(fields(1))), "01/MM/yyyy")
                            End If

                        End If

                        .Item("Reference") = "qualenia"
                        .Item("SalesMan") = UCase(cboOrderDef.SelectedItem)

                        Dim trnsDt As String = Trim(fields(1) & "")

                        ' Only the first 10 characters are kept, which is the date part of a
                        ' timestamp.
                        If trnsDt.Length > 10 Then
                            trnsDt = Trim(Mid(fields(1), 1, 10) & "")
                        End If


                        .Item("Message") = "TransCreated: " & trnsDt & " | BuyerID: " & Trim(fields(10) & "") & " | Payment: " & Trim(Mid(fields(2), 1, 10) & "") & " | Email: " & Trim(fields(12) & "")

                        .Item("Freight") = 0
                        .Item("Status") = "F"
                        .Item("UserID") = "qualenia"
                        .Item("PmtMethod") = Trim(Mid(fields(2), 1, 10) & "")
                        .Item("Area") = ""
                        If csgnActive = True Then .Item("Area") = PrimaryArea


                        ' In invoice mode the payment text is mapped to a one-digit code. Once a
                        ' check matches, paytxt holds a digit that no later keyword contains, so
                        ' the first match in this order wins; for example "PAYPAL VISA" gives "6".
                        Dim paytxt = UCase(xtrim(fields(2)))

                        If pnlTransType.Visible = True And radInvoice.Checked = True Then

                            If InStr(paytxt, "PAYPAL") > 0 Then paytxt = 6
                            If InStr(paytxt, "WIRETRANSFER") > 0 Then paytxt = 7
                            If InStr(paytxt, "PAYONPICKUP") > 0 Then paytxt = 6
                            If InStr(paytxt, "VISA") > 0 Then paytxt = 5
                            If InStr(paytxt, "MASTERCARD") > 0 Then paytxt = 4
                            If InStr(paytxt, "PAYNOW") > 0 Then paytxt = 6
                            If InStr(paytxt, "UNKNOWN") > 0 Then paytxt = 6
                            If InStr(paytxt, "OTHER") > 0 Then paytxt = 6
                            If InStr(paytxt, "EFTPOS") > 0 Then paytxt = 2
                            If InStr(paytxt, "CASH") > 0 Then paytxt = 1


                            ' Text that is still unmatched (longer than one character, or empty)
                            ' becomes 7. chkAccount then forces 9, and a first run forces 7 over
                            ' everything. Outside invoice mode, PmtMethod keeps the first 10
                            ' characters of the raw text.
                            If Len(Trim(paytxt)) > 1 Or paytxt = "" Then paytxt = 7

                            If chkAccount.Checked = True Then paytxt = 9


                            If FirstRun = True Then
                                paytxt = 7
                            End If

                            .Item("PmtMethod") = paytxt
                        End If

                        ' A part code longer than 20 characters is replaced by the text of its
                        ' String.GetHashCode. The "-" is stripped so a negative hash becomes
                        ' digits only, at most 10 characters, which fits the 20-character Part
                        ' column.
                        Dim partCode = Trim(fields(3) & "")
                        If partCode <> "" Then
                            If Len(partCode) > 20 Then
                                partCode = partCode.GetHashCode()
                                partCode = partCode.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")
                                fields(3) = partCode
                            End If
                        End If


                        'get items
                        If Trim(fields(3) & "") <> "" Then
                            ' Each line adds one item row, with Lne always 1. Nett is Price times
                            ' Supp (field 9), e.g. 12.50 × 3 = 37.5, and that amount is added to
                            ' the header Total.
                            Dim stkR As DataRow = StktransDT.NewRow
                            With stkR
                                .Item("UID") = 0
                                .Item("Lne") = 1
                                .Item("Part") = Mid(Trim(fields(3) & ""), 1, 20)
                                .Item("RefPart") = Mid(Trim(fields(3) & ""), 1, 20)
                                .Item("Description") = Trim(Mid(fields(4), 1, 200) & "")
                                .Item("Status") = "F"
                                .Item("Ord") = Val(fields(8) & "")
                                .Item("Supp") = Val(fields(9) & "")
                                .Item("B/O") = 0
                                .Item("RefPrice") = Val(fields(6) & "")
                                .Item("Disc") = "0"
                                .Item("Price") = Val(fields(6) & "")
                                .Item("Nett") = Val(.Item("Price") * .Item("Supp") & "")
                                .Item("StoreID") = Trim(Mid(fields(0), 1, 10) & "")

                                PbstransDT.Rows(0)("Total") = Val(PbstransDT.Rows(0)("Total") & "") + Val(.Item("Nett") & "")


                                StktransDT.Rows.Add(stkR)
                            End With
                        End If

                    End With

                End If
            End While

            ' Finally closes both streams again, so this and any exit path all release the file.
            strmRead.Close()


            With PbstransDT.Rows(0)

                ' Total is treated as 10% GST inclusive: Total 110 gives Subtotal 100 and gst 10.
                ' When gstInc is False, Subtotal is not set here.
                If gstInc = True Then
                    .Item("Subtotal") = Val(.Item("Total") & "") / 1.1
                    .Item("gst") = Val(.Item("Total") & "") - Val(.Item("Subtotal") & "")
                End If

                ' gstExempt is a String, so it is converted to Boolean for this test; an exempt
                ' order takes the full Total as Subtotal, with zero GST.
                If gstExempt = True Then
                    .Item("Subtotal") = Val(.Item("Total") & "")
                    .Item("gst") = 0
                    .Item("Taxnumber") = "EXEMPT"
                End If


                ' When freight includes GST, its GST share is freight minus freight/1.1, e.g. 11
                ' gives 1. Freight is added to Total in both branches.
                If Val(PbstransDT.Rows(0)("freight") & "") > 0 Then
                    Dim freightgst As Double = 0

                    If gstExempt = False And FreightGstInc = True Then
                        freightgst = Val(.Item("freight") & "") - (Val(.Item("freight") & "") / 1.1)
                        .Item("gst") = Val(.Item("gst") & "") + freightgst
                        .Item("Total") = Val(.Item("Total") & "") + Val(.Item("freight") & "")
                    Else
                        .Item("Total") = Val(.Item("Total") & "") + Val(.Item("freight") & "")
                    End If
                End If

                ' This runs again after the freight step, so an exempt order never keeps any
                ' freight GST.
                If gstExempt = True Then
                    .Item("gst") = 0
                End If

                ' Math.Round to 2 places uses .NET's default midpoint rounding to even.
                .Item("Total") = Math.Round(Val(.Item("Total") & ""), 2)
                .Item("Subtotal") = Math.Round(Val(.Item("Subtotal") & ""), 2)
                .Item("GST") = Math.Round(Val(.Item("GST") & ""), 2)
                .Item("Freight") = Math.Round(Val(.Item("Freight") & ""), 2)


            End With

        Catch ex As Exception
            ' Any exception, including an index out of range from a short line, shows its message
            ' and marks the import as "!Format Incorrect".
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            If strmRead IsNot Nothing Then strmRead.Close()
            If strmInput IsNot Nothing Then strmInput.Close()
        End Try

    End Sub


#End Region

End Class
