Option Strict Off
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading.Thread

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Splits each matching order export in the import folder into one file per order number, each
    ''' starting with the export's first row, then passes the source file to fileOrderAway. A row's
    ''' order number is its first column, and rows of one order must be adjacent to end up in one
    ''' file.
    ''' </summary>
    Sub SplitNetoOrderFile()
        Try
            Dim strFilename As String
            Dim fields() As String
            Dim f As Integer
            Dim iRow As DataRow

            Dim r As Integer
            Dim strValue As String
            Dim lines As List(Of String)
            Dim ordersDT As DataTable

            Dim strSourceFilename, userDefName As String
            Dim rows() As String
            Dim xFS As FileStream
            Dim xSR As StreamReader
            Dim rStr As String

            Dim orderno As String
            Dim xFS1 As FileStream, xFS2 As FileStream
            Dim xSW1 As StreamWriter, xSW2 As StreamWriter
            Dim activityFile As String

            userDefName = ""

            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Original"))

            ' GetFiles lists only the folder's own files, not subfolders. With none found, the
            ' method returns before writing any status text.
            Dim sFiles() As String = System.IO.Directory.GetFiles(Trim(txtOrderImportLocation.Text))
            If sFiles.Length = 0 Then Exit Sub
            txtOrderStatus.AppendText("########### Start Conversion Process - " & Now.ToLongTimeString & vbNewLine)
            lblFileCount.Text = "Checking files for conversion: " & sFiles.Length & " Files"
            txtOrderStatus.AppendText(">>> " & lblFileCount.Text & vbNewLine)
            txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine)
            Application.DoEvents()
            f = 0

            For Each strSourceFilename In sFiles
                strFilename = Path.GetFileName(strSourceFilename)
                ' The name test is case-insensitive, and ".csv" may appear anywhere in the name,
                ' so "ORD1.csv.bak" also qualifies.
                If ((LCase(Mid(strFilename, 1, 12)) = "peach_order_") Or (LCase(Mid(strFilename, 1, 3)) = "ord")) And InStr(LCase(strFilename), ".csv") > 0 Then
                    txtOrderStatus.AppendText("# Converting: " & strFilename & vbNewLine)
                    Application.DoEvents()
                    userDefName = ""
                    If LCase(cboOrderDef.Text) = "netoman" Then
                        userDefName = "00"
                    Else
                        ' The definition name is the third "_"-separated part of the file name:
                        ' "peach_order_ABC.csv" gives "ABC". A name such as "ord1.csv" has no
                        ' third part, so the index throws and the outer Catch ends processing of
                        ' all remaining files.
                        userDefName = xtrim(strFilename.Split("_")(2).Replace(".csv", ""))
                    End If
                    '############## begin import solution for CSV files.
                    xFS = New FileStream(strSourceFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    xSR = New StreamReader(xFS)
                    lines = New List(Of String)
                    rStr = ""

                    If LCase(cboOrderDef.Text) = "netoman" Then
                        rows = xSR.ReadToEnd.Split(vbCrLf)
                        For grow As Integer = 0 To rows.Length - 1
                            ' In this format, rows of five or fewer non-space characters are
                            ' dropped, which removes blank lines and trailing fragments. Any CR or
                            ' LF left on a row after the split is stripped on the next line.
                            If Trim(rows(grow)).Length > 5 Then
                                rStr = UCase(rows(grow))
                                rStr = rStr.Replace(vbLf, "").Replace(vbCr, "")
                                lines.Add(rStr)

                            End If
                        Next
                    Else
                        ' Other definitions keep every line as read, blank ones included. Blanks
                        ' are skipped later, when rows are built.
                        Do While xSR.Peek >= 0
                            rStr = UCase(xSR.ReadLine)
                            lines.Add(rStr)
                        Loop
                    End If


                    xSR.Close()

                    ordersDT = New DataTable
                    ordersDT = CreateMultiNetoOrdersDT()

                    strValue = ""
                    r = 0
                    ' Fields are quoted and separated by a quoted pipe, or by a quoted comma for
                    ' the netoman definition. A comma or pipe without quotes around it does not
                    ' split fields.
                    Dim nStr As String = """|"""
                    If LCase(cboOrderDef.Text) = "netoman" Then
                        nStr = ""","""
                    End If

                    For r = 0 To lines.Count - 1

                        ' Existing "^" characters become spaces so they cannot be taken for
                        ' separators. The quoted separators then become "^", stray pipes inside
                        ' values become "/", and "^" becomes the real "|" before quotes are
                        ' dropped. With netoman, "A|B","C" becomes A/B|C and splits into "A/B" and
                        ' "C".
                        strValue = UCase(lines.Item(r))
                        strValue = strValue.Replace("^", " ")
                        strValue = strValue.Replace(nStr, "^")
                        strValue = strValue.Replace("|", "/")
                        strValue = strValue.Replace("^", "|")

                        strValue = strValue.Replace("""", "")

                        ' Comparing with Nothing treats it as an empty string, so only lines with
                        ' text become rows.
                        If strValue > Nothing Then
                            fields = strValue.Split("|")
                            iRow = ordersDT.NewRow()
                            ' Fields fill columns by position. A line with more fields than
                            ' ordersDT has columns throws and stops the whole run.
                            For rr As Integer = 0 To fields.Length - 1
                                iRow(rr) = xtrim(fields(rr))
                            Next
                            ordersDT.Rows.Add(iRow)
                        End If


                    Next

                    DataGridView1.DataSource = ordersDT

                    orderno = ""
                    f = 1
                    orderno = ""
                    activityFile = ""

                    ' Row 0 is taken as the header and is written at the top of every output file.
                    ' For rows header, A, A, B: rows 1 and 2 gather under A. Row 3 differs, so A's
                    ' file is written and f is stepped back, making the loop revisit row 3, which
                    ' starts B's file. Being the last row, it also writes B's file.
                    For f = 1 To ordersDT.Rows.Count - 1
                        iRow = ordersDT.Rows.Item(f)
                        If xtrim(activityFile) = "" Then
                            activityFile = convDataRowToString(ordersDT.Rows.Item(0), "|") & vbNewLine
                        End If
                        If orderno = xtrim(iRow.Item(0)) Or orderno = "" Then
                            activityFile = activityFile & convDataRowToString(iRow, "|") & vbNewLine
                            orderno = xtrim(iRow.Item(0))

                        Else
                            ' orderno still holds the previous order here, so the file is named
                            ' after the order just completed. FileMode.Create overwrites an
                            ' existing file, so an order whose rows are not adjacent keeps only
                            ' its last group.
                            xFS1 = New FileStream(OrderSplitPath(xtrim(txtOrderImportLocation.Text), "neto_" & userDefName & "_" & orderno & ".csv"), FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                            xSW1 = New StreamWriter(xFS1)
                            xSW1.WriteLine(activityFile)
                            xSW1.Close()
                            txtOrderStatus.AppendText(">>> Created: neto_" & userDefName & "_" & orderno & ".csv" & vbNewLine)
                            Application.DoEvents()
                            activityFile = ""
                            ' Stepping back also keeps the last-row check below from firing,
                            ' because the revisited row has not been added yet.
                            f -= 1
                        End If

                        ' The last row's group is written here because no later row will reach the
                        ' change branch. An export holding only its first row writes no files but
                        ' is still passed on below.
                        If f = ordersDT.Rows.Count - 1 Then
                            xFS2 = New FileStream(OrderSplitPath(xtrim(txtOrderImportLocation.Text), "neto_" & userDefName & "_" & orderno & ".csv"), FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                            xSW2 = New StreamWriter(xFS2)
                            xSW2.WriteLine(activityFile)
                            xSW2.Close()
                            txtOrderStatus.AppendText(">>> Created: neto_" & userDefName & "_" & orderno & ".csv" & vbNewLine)
                            Application.DoEvents()
                        End If
                        ' After a change, this already holds the next order number, so the
                        ' revisited row matches and is appended.
                        orderno = xtrim(iRow.Item(0))

                    Next

                    fileOrderAway(strSourceFilename, "#E")


                    txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine)
                    Application.DoEvents()

                End If

            Next


        Catch ex As Exception
            ' Any failure stops the loop, leaving the files after the failing one unprocessed.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Joins a file name to the folder and returns the full path only if it stays inside that
    ''' folder. The order number comes from file data, so a name whose "..\" segments climb above
    ''' the folder throws instead. The trailing "\" on baseFull stops a sibling such as "C:\Inbox"
    ''' passing the prefix test for base "C:\In".
    ''' </summary>
    Private Function OrderSplitPath(ByVal baseFolder As String, ByVal fileName As String) As String
        Dim baseFull As String = Path.GetFullPath(baseFolder & "\")
        Dim fullName As String = Path.GetFullPath(baseFolder & "\" & fileName)
        If Not fullName.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Invalid order file name: " & fileName)
        End If
        Return fullName
    End Function

    ''' <summary>
    ''' Reads one pipe-separated order file, fills the header row PbstransDT.Rows(0), adds
    ''' StktransDT lines and then totals them. Problems are reported through PbstransDT.TableName,
    ''' set to text starting with "!".
    ''' </summary>
    Sub importNetoOrder(ByVal OrderFilename)
        Dim xSR As StreamReader = Nothing
        Try
            Dim justFields() As String
            Dim ordDate, fromDate, toDate As Date
            Dim shipAmt As Double
            Dim tempDR As DataRow
            Dim prodPrice As Double
            Dim ordNo, chID, FreightCarrier, pmtMeth, tmpAdd1, tmpAdd2, tmpAdd3, tmpCity, tmpState, tmpPcode As String
            Dim line As String
            Dim xFS As FileStream
            Dim newRow As DataRow
            Dim customerChecked As Boolean
            Dim gstExempt As String
            Dim altCountry As String

            xFS = New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            xSR = New StreamReader(xFS)

            line = ""
            chID = ""
            customerChecked = False
            gstExempt = "False"
            Do While xSR.Peek >= 0
                line = UCase(xSR.ReadLine)
                ' Skips empty lines and the header line, which is recognised by its column names.
                If line > Nothing And InStr(UCase(line), "ORDERID|TRANSACTIONID|ORDERCREATEDDATE|BUYERID") = 0 Then

                    justFields = line.Split("|")
                    ' Every data line must have exactly 28 fields. Otherwise reading stops, though
                    ' totals are still calculated below for the lines already read.
                    If justFields.Length <> 28 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit Do
                    End If

                    ' Formatting and re-parsing drops the time of day from the order date and both
                    ' picker dates, so whole days are compared. An unparseable date throws, and
                    ' the Catch sets "!Format Incorrect".
                    ordDate = CDate(Format(CDate(justFields(2)), "dd/MMM/yyyy"))
                    fromDate = CDate(Format(dateFrom.Value, "dd/MMM/yyyy"))
                    toDate = CDate(Format(dateTo.Value, "dd/MMM/yyyy"))
                    If IsDate(ordDate) Then
                        ' The range is inclusive at both ends. Dates after it get the same
                        ' "!Before Date Range" status.
                        If ordDate < fromDate Or ordDate > toDate Then
                            PbstransDT.TableName = "!Before Date Range"
                            Exit Do
                        End If
                    End If
                    tmpAdd1 = Trim(Strings.Mid(justFields(6), 1, 40) & "")
                    tmpAdd2 = Trim(Strings.Mid(justFields(7), 1, 40) & "")
                    tmpAdd3 = Trim(Strings.Mid(justFields(8), 1, 40) & "")
                    tmpCity = Trim(Strings.Mid(justFields(9), 1, 40) & "")
                    tmpPcode = Trim(Strings.Mid(justFields(10), 1, 40) & "")
                    tmpState = Trim(Strings.Mid(justFields(11), 1, 40) & "")
                    altCountry = tmpState
                    tmpState = AbvCity(tmpState)
                    ordNo = Trim(justFields(0) & "")
                    ' The existence check runs for every line, so a file naming an existing order
                    ' stops at its first line.
                    If CheckIfOrderExists(ordNo) Then
                        PbstransDT.TableName = "!Order Exists"
                        Exit Do
                    End If
                    ' The customer is looked up once, from the first data line. Any state that
                    ' AbvCity does not turn into "(AUS)" marks the customer GST-exempt, and the
                    ' same flag is passed to the totals.
                    If customerChecked = False Then
                        If UCase(tmpState) <> "(AUS)" Then
                            gstExempt = "True"
                        End If
                        chID = CheckCustomerExistsNetoMethod(justFields, gstExempt)
                        customerChecked = True
                        ' Exit Sub skips the totals, while Finally still closes the reader.
                        If Mid(chID, 1, 1) = "!" Then
                            MsgBox(chID)
                            PbstransDT.TableName = chID
                            Exit Sub
                        End If
                    End If
                    ' Every line rewrites the same header row, which must already exist, so the
                    ' header keeps the last line's values. A missing row throws into the Catch.
                    tempDR = PbstransDT.Rows(0)
                    tempDR("UID") = 0
                    tempDR("CustCode") = chID
                    tempDR("BillTo") = chID
                    tempDR("Name") = Trim(Strings.Mid(justFields(4), 1, 40) & "")

                    tempDR("Address1") = Trim(StrConv(tmpAdd1, VbStrConv.Uppercase) & "")
                    ' Address2 joins address lines two and three, and Address3 holds city,
                    ' postcode and state. If Address2 exceeds 40 characters while Address3 has
                    ' room, line three moves to the front of Address3. For example, a 30-character
                    ' line two and a 15-character line three give a 46-character Address2.
                    ' Address2 then keeps the 30 characters, and Address3 gets line three in
                    ' front. Either may still be cut to 40 below.
                    tempDR("Address2") = Trim(StrConv(tmpAdd2 & " " & tmpAdd3, VbStrConv.Uppercase) & "")
                    tempDR("Address3") = Trim(StrConv(AbvCity(tmpCity) & " " & tmpPcode & " " & tmpState, VbStrConv.Uppercase) & "")

                    If Len(tempDR("Address2")) > 40 And Len(tempDR("Address3")) < 40 Then
                        tempDR("Address2") = StrConv(tmpAdd2, VbStrConv.Uppercase)
                        tempDR("Address3") = StrConv(tmpAdd3 & " " & AbvCity(tmpCity) & " " & tmpPcode & " " & UCase(tmpState), VbStrConv.Uppercase)
                    End If

                    If Len(tempDR("Address2")) > 40 Then tempDR("Address2") = Mid(tempDR("Address2"), 1, 40)
                    If Len(tempDR("Address3")) > 40 Then tempDR("Address3") = Mid(tempDR("Address3"), 1, 40)

                    tempDR("DelName") = tempDR("Name")
                    tempDR("DelAd1") = tempDR("Address1")
                    tempDR("DelAd2") = tempDR("Address2")
                    tempDR("DelAd3") = tempDR("Address3")

                    tempDR("OrderNo") = Trim(Strings.Mid(justFields(0), 1, 40) & "")

                    tempDR("Date") = Format(Now.Date, "dd/MMM/yyyy")
                    tempDR("DueDate") = Format(datePeach.Value, "dd/MMM/yyyy")
                    tempDR("SalesMan") = UCase(cboOrderDef.SelectedItem)
                    tempDR("Message") = "BuyerID: " & xtrim(justFields(3)) & " | Created: " & xtrim(justFields(2)) & " | PmtMethod: " & xtrim(justFields(24))
                    tempDR("SubTotal") = 0
                    shipAmt = Val(justFields(20) & "")
                    tempDR("Freight") = shipAmt
                    tempDR("GST") = 0
                    tempDR("Total") = 0
                    tempDR("Status") = "F"
                    tempDR("UserID") = "qualenia"
                    tempDR("Paid") = 0
                    pmtMeth = UCase(xtrim(Strings.Mid(justFields(24), 1, 10)))

                    ' Payment text is mapped to a code only when the invoice type is chosen. Later
                    ' matches win, so text with both "VISA" and "CHEQUE" gives 8. Unmatched text
                    ' longer than one character, or empty text, becomes 3. The account box forces
                    ' 9, which makes importNetoInvoice leave InvPaid at 0. In all other cases the
                    ' raw text, up to 10 characters, is stored.
                    If pnlTransType.Visible = True And radInvoice.Checked = True Then
                        If InStr(pmtMeth, "PAYPAL") > 0 Then pmtMeth = 7
                        If InStr(pmtMeth, "MASTER") > 0 Then pmtMeth = 3
                        If InStr(pmtMeth, "VISA") > 0 Then pmtMeth = 3
                        If InStr(pmtMeth, "AMERICAN") > 0 Then pmtMeth = 6
                        If InStr(pmtMeth, "DIRECT") > 0 Then pmtMeth = 7
                        If InStr(pmtMeth, "MONEY") > 0 Then pmtMeth = 7
                        If InStr(pmtMeth, "CHEQUE") > 0 Then pmtMeth = 8
                        If Len(Trim(pmtMeth)) > 1 Or pmtMeth = "" Then pmtMeth = 3
                        If chkAccount.Checked = True Then pmtMeth = 9

                    End If
                    tempDR("PmtMethod") = pmtMeth
                    ' "Australia Post Parcel Post Parcel" becomes "AUST POST PARCEL", and the
                    ' result is cut to 20 characters.
                    FreightCarrier = LCase(xtrim(justFields(25)))
                    FreightCarrier = FreightCarrier.Replace("australia post parcel post parcel", "australia post parcel")
                    FreightCarrier = FreightCarrier.Replace("australia", "aust")
                    FreightCarrier = (StrConv(Strings.Mid(FreightCarrier, 1, 20), VbStrConv.Uppercase))
                    tempDR("Courier") = FreightCarrier
                    tempDR("EDIPartnerAdd") = LCase(xtrim(justFields(0)))
                    '################################# Add the first line item / product ##############################################################

                    If xtrim(justFields(18)) <> "" Then
                        ' Each data line with a part code adds one stock line. Lne is 1 on all of
                        ' them, and importNetoInvoice later numbers lines by row order instead.
                        newRow = StktransDT.NewRow()
                        newRow("UID") = 0
                        newRow("Lne") = 1
                        newRow("Part") = xtrim(justFields(18))
                        newRow("RefPart") = xtrim(justFields(18))
                        newRow("Description") = xtrim(Strings.Mid(justFields(19), 1, 200))
                        newRow("Status") = "F"
                        newRow("Ord") = Val(justFields(21) & "")
                        newRow("Supp") = Val(justFields(21) & "")
                        newRow("B/O") = 0
                        prodPrice = Val(justFields(22) & "")
                        ' When gstInc is False, the price is divided by 1.1, so 22 becomes about
                        ' 20. Nett is Supp times that price: 2 at 20 gives 40.
                        If gstInc = False Then prodPrice = Val(CStr(prodPrice / 1.1) & "")
                        newRow("RefPrice") = prodPrice
                        newRow("Disc") = "0"
                        newRow("Price") = prodPrice
                        newRow("Nett") = (Val(newRow("Supp") & "") * prodPrice)
                        newRow("StoreID") = Trim(Strings.Mid(justFields(1), 1, 10) & "")
                        newRow("Cost") = (Val(justFields(23) & ""))
                        StktransDT.Rows.Add(newRow)
                    End If

                End If

            Loop

            ' Totals are calculated after reading stops, whether the loop ended normally or
            ' through one of the Exit Do statuses above.
            xSR.Close()

            '########################### Complete transaction calculations ####################

            CalcPbstransTotals(PbstransDT, StktransDT, gstExempt)

        Catch ex As Exception
            ' Any exception replaces whatever status was already set with "!Format Incorrect". The
            ' totals are not calculated on this path.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            PbstransDT.TableName = "!Format Incorrect"
        Finally
            If xSR IsNot Nothing Then xSR.Close()
        End Try
    End Sub
End Class
