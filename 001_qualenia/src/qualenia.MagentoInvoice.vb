Imports System.IO

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Posts the loaded invoice through IE. Returns IE.TransactionID on success. On failure it
    ''' returns either IE.Status or the message of any exception raised on the way, both starting
    ''' with "!".
    ''' </summary>
    Function importMagnetoInvoice() As String
        Try
            'Build the Header data for the Magento Invoice
            Dim stktransMagDT As DataTable = New DataTable()
            stktransMagDT = Me.StktransDT.Copy()    'Copy to another DT as we don't want to delete fields in the global one


            'Loop through all columns in datatable and delete all of them except the Part and UID columns
            Dim strCol As String = ""
            ' This walks the global table's columns, so removing columns from the copy does not
            ' change the collection being enumerated.
            For Each col As DataColumn In Me.StktransDT.Columns
                strCol = LCase(stktransMagDT.Columns(col.ColumnName).ToString)
                If strCol <> "part" And strCol <> "uid" Then
                    stktransMagDT.Columns.Remove(col.ColumnName)
                End If
            Next

            'Get the Part Record to get the AveCost
            Dim AItemsDS As New DataSet
            stktransMagDT.TableName = "Product"
            stktransMagDT.Columns.Add("Avecost")
            AItemsDS.Tables.Add(stktransMagDT.Copy)   ''Send PRODUCT Datatable to webservice

            ' The reply is read for UID, Part and Avecost on each row.
            AItemsDS = pdb.GetXDS(AItemsDS, pbsDB, "Product", "Part", "")   'Call the web service to get the current AveCost
            'Create a blank Product DataTable will create it later if we need to add any products to the database
            Dim ProdDT As New DataTable
            ProdDT.Columns.Add("UID")
            ProdDT.Columns.Add("Part")
            ProdDT.Columns.Add("Descr")
            ProdDT.Columns.Add("Price1")
            ProdDT.Columns.Add("CurrCost")
            ProdDT.Columns.Add("LastCost")
            ProdDT.Columns.Add("AveCost")
            ProdDT.Columns.Add("Taxcode")
            ProdDT.Columns.Add("GrpCode")
            ProdDT.Columns.Add("Codefield")
            ProdDT.Columns.Add("CreateDate")

            Dim newPartsAdded As New List(Of String)    'Create a list to hold the just added part names as we add them so we don't have to keep hitting the DB

            Dim i As Integer = 0
            For i = 0 To AItemsDS.Tables(0).Rows.Count - 1  'Loop through the whole AItemsDS Dataset
                ' The & "" turns a DBNull into "", so Val yields 0. A null UID is therefore
                ' treated the same as 0.
                If Val(AItemsDS.Tables(0).Rows(i).Item("UID") & "") = 0 Then    'If the UID is blank or 0, then this is a new product to be added to the database
                    ' Reply rows are paired with detail rows by position, so the service must
                    ' return one row per sent row, in the same order. Only the reply part is
                    ' trimmed, so the detail part must carry no padding to match.
                    If Trim(AItemsDS.Tables(0).Rows(i).Item("Part") & "") = StktransDT.Rows(i).Item("Part") Then   'Find the matching record in the Invoice Detail Record and use the values for the new item
                        ' A part that appears on several invoice lines is created only once.
                        If Not newPartsAdded.Contains(StktransDT.Rows(i).Item("Part")) Then             'Check if we have already added a record for this missing part number
                            Dim Prow As DataRow = ProdDT.NewRow()
                            Prow("UID") = 0
                            Prow("Part") = StktransDT.Rows(i).Item("Part")
                            Prow("Descr") = StktransDT.Rows(i).Item("Description")
                            Prow("Price1") = 0
                            Prow("CurrCost") = 0
                            Prow("LastCost") = 0
                            Prow("AveCost") = 0
                            Prow("Taxcode") = "G"
                            Prow("GrpCode") = "NEW"
                            Prow("Codefield") = "ADDWEB"
                            ' The "/" in the format is the culture's date separator and MMM is the
                            ' culture's month abbreviation, so the text depends on the machine's
                            ' regional settings.
                            Prow("CreateDate") = Format(Now(), "dd/MMM/yyyy")
                            ProdDT.Rows.Add(Prow)
                            ' addNewParts starts as Nothing, which compares as "", so the first
                            ' part gets no leading comma. This function only appends to it and
                            ' never clears it.
                            If addNewParts > "" Then addNewParts = addNewParts & ", "
                            addNewParts = addNewParts & StktransDT.Rows(i).Item("Part")
                            newPartsAdded.Add(StktransDT.Rows(i).Item("Part"))
                        End If
                    End If
                Else
                    If Trim(AItemsDS.Tables(0).Rows(i).Item("Part") & "") = StktransDT.Rows(i).Item("Part") Then
                        ' Only existing parts get the current average cost. Lines for new parts
                        ' keep the cost already in the detail row, and the new product itself
                        ' starts with AveCost 0.
                        StktransDT.Rows(i).Item("Cost") = Val(AItemsDS.Tables(0).Rows(i).Item("Avecost") & "")       'Set the COST to the current AveCost
                    End If

                End If
            Next

            If ProdDT.Rows.Count > 0 Then
                'Save any New Parts to be created
                Dim newPartsDS As New DataSet
                ProdDT.TableName = "Product"
                newPartsDS.Tables.Add(ProdDT.Copy)   ''Send PRODUCT Datatable to webservice
                Dim retVal As String = pdb.UpdatePBSData(newPartsDS, pbsDB)    'Call webservice to update the pbs data
                ' The Catch turns this into the return value, which still starts with "!", the
                ' same form as a failing IE.Status. The invoice is not posted.
                If Mid(retVal, 1, 1) = "!" Then Throw New ArgumentException("!Adding New Parts: " & retVal)
            End If


            Dim StktransArr(15) As String
            Dim itemArr As New List(Of String)
            'Create the Detail Rows first
            StktransArr(0) = "UID"
            StktransArr(1) = "ApplyUID"
            StktransArr(2) = "Lne"
            StktransArr(3) = "Part"
            StktransArr(4) = "Desc"
            StktransArr(5) = "TaxCode"
            StktransArr(6) = "Ord"
            StktransArr(7) = "Supp"
            StktransArr(8) = "BOrd"
            StktransArr(9) = "RefPrice"
            StktransArr(10) = "Disc"
            StktransArr(11) = "Price"
            StktransArr(12) = "Nett"
            StktransArr(13) = "UnitCost"
            StktransArr(14) = "SerialNo"
            StktransArr(15) = "CustomerPart"
            ' Fields are joined with "~_" and rows with "~|". The first row holds the field names,
            ' so each value must stay at the same one of the 16 positions as its name.
            itemArr.Add(Join(StktransArr, "~_"))

            For i = 0 To StktransDT.Rows.Count - 1
                Dim DRow As DataRow = StktransDT.Rows(i)
                ReDim StktransArr(15)
                StktransArr(0) = Val(DRow("UID") & "")
                StktransArr(1) = ""
                ' Line numbers start at 1.
                StktransArr(2) = i + 1
                StktransArr(3) = Trim(DRow("part") & "")
                StktransArr(4) = Trim(DRow("description") & "")
                StktransArr(5) = "G"
                StktransArr(6) = Val(DRow("Ord") & "")
                StktransArr(7) = Val(DRow("Supp") & "")
                StktransArr(8) = Val(DRow("B/O") & "")
                StktransArr(9) = Val(DRow("refprice") & "")
                StktransArr(10) = ""
                StktransArr(11) = Val(DRow("price") & "")
                StktransArr(12) = Val(DRow("nett") & "")
                StktransArr(13) = Val(DRow("cost") & "")
                StktransArr(14) = ""
                StktransArr(15) = ""
                itemArr.Add(Join(StktransArr, "~_"))
            Next

            Dim ItemStr As String = ""
            For i = 0 To itemArr.Count - 1
                If Trim(ItemStr & "") = "" Then
                    ItemStr = itemArr(i)
                Else
                    ItemStr = ItemStr & "~|" & itemArr(i)
                End If
            Next

            ' There are 64 header fields, and each index here must match the value set at the same
            ' index below.
            Dim allCols(63) As String
            Dim hdrData As New List(Of String)
            allCols(0) = "UID"
            allCols(1) = "IE"
            allCols(2) = "ID"
            allCols(3) = "CustCode"
            allCols(4) = "Billto"
            allCols(5) = "Name"
            allCols(6) = "Address1"
            allCols(7) = "Address2"
            allCols(8) = "Address3"
            allCols(9) = "DelNme"
            allCols(10) = "DelAd1"
            allCols(11) = "DelAd2"
            allCols(12) = "DelAd3"
            allCols(13) = "Orderno"
            allCols(14) = "PackSlip"
            allCols(15) = "TaxNumber"
            allCols(16) = "Salesman"
            allCols(17) = "DueDate"
            allCols(18) = "Courier"
            allCols(19) = "ConNote"
            allCols(20) = "Cartons"
            allCols(21) = "PackedBy"
            allCols(22) = "Weight"
            allCols(23) = "Labels"
            allCols(24) = "SubTotal"
            allCols(25) = "Freight"
            allCols(26) = "Labour"
            allCols(27) = "SalesTax"
            allCols(28) = "Total"
            allCols(29) = "Note"
            allCols(30) = "Recall"
            allCols(31) = "EntryDate"
            allCols(32) = "Account"
            allCols(33) = "Backorders"
            allCols(34) = "Scan"
            allCols(35) = "UserID"
            allCols(36) = "CsgnFrom"
            allCols(37) = "CsgnList"
            allCols(38) = "CsgnIE"
            allCols(39) = "COReference"
            allCols(40) = "PBSUser"
            allCols(41) = "CashDiscRate"
            allCols(42) = "CashDiscAmount"
            allCols(43) = "CommRate"
            allCols(44) = "CommAmount"
            allCols(45) = "PayDays"
            allCols(46) = "PayDate"
            allCols(47) = "PayMethod"
            allCols(48) = "AllowCashDisc"
            allCols(49) = "KitUpdating"
            allCols(50) = "Tendered"
            allCols(51) = "Change"
            allCols(52) = "InvType"
            allCols(53) = "CurrentDept"
            allCols(54) = "AdjustStock"
            allCols(55) = "GLCode"
            allCols(56) = "Drawer"
            allCols(57) = "Bank"
            allCols(58) = "Branch"
            allCols(59) = "BankReference"
            allCols(60) = "InvoicedBy"
            allCols(61) = "CheckedBy"
            allCols(62) = "COUserID"
            allCols(63) = "InvPaid"
            hdrData.Add(Join(allCols, "~_"))


            ' Loop through the datatable and assign column values turning any null or blank values into 0
            Dim titem As DataRow
            For i = 0 To PbstransDT.Rows.Count - 1
                titem = PbstransDT.Rows(i)
                ReDim allCols(63)
                allCols(0) = 0
                allCols(1) = "IE"
                allCols(2) = ""
                allCols(3) = xtrim(titem("CustCode"))
                allCols(4) = xtrim(titem("BillTo"))
                allCols(5) = xtrim(titem("Name"))
                allCols(6) = xtrim(titem("Address1"))
                allCols(7) = xtrim(titem("Address2"))
                allCols(8) = xtrim(titem("Address3"))
                allCols(9) = xtrim(titem("DelName"))
                allCols(10) = xtrim(titem("DelAd1"))
                allCols(11) = xtrim(titem("DelAd2"))
                allCols(12) = xtrim(titem("DelAd3"))
                allCols(13) = xtrim(titem("Orderno"))
                allCols(14) = xtrim(titem("PackSlip"))
                allCols(15) = xtrim(titem("TaxNumber"))
                allCols(16) = xtrim(titem("Salesman"))
                allCols(17) = xtrim(titem("DueDate"))
                allCols(18) = xtrim(titem("Courier"))
                allCols(19) = xtrim(titem("ConNote"))
                allCols(20) = xtrim(titem("Cartons"))
                allCols(21) = xtrim(titem("PackedBy"))
                allCols(22) = xtrim(titem("Weight"))
                allCols(23) = ""
                allCols(24) = Val(titem("SubTotal") & "")
                allCols(25) = Val(titem("Freight") & "")
                allCols(26) = ""
                allCols(27) = Val(titem("GST") & "")
                allCols(28) = Val(titem("Total") & "")
                allCols(29) = xtrim(titem("Message"))
                allCols(30) = ""
                ' EntryDate takes the DueDate value.
                allCols(31) = xtrim(titem("DueDate"))
                allCols(32) = "0"
                allCols(33) = "0"
                allCols(34) = "0"
                allCols(35) = xtrim(titem("UserID"))
                allCols(36) = ""
                allCols(37) = xtrim(titem("Area"))
                allCols(38) = ""
                allCols(39) = ""
                allCols(40) = "MAGWEB"
                allCols(41) = ""
                allCols(42) = ""
                allCols(43) = ""
                allCols(44) = ""
                allCols(45) = ""
                allCols(46) = ""
                allCols(47) = xtrim(titem("PmtMethod"))
                allCols(48) = ""
                allCols(49) = "1"
                allCols(50) = "0"
                ' Only PmtMethod "1" sends the total as Tendered; every other method sends 0.
                If xtrim(titem("PmtMethod")) = "1" Then allCols(50) = Val(titem("Total") & "")     'Magneto doesn't provide this field so set it to the Total Order amount
                allCols(51) = "0"
                allCols(52) = "I"
                allCols(53) = ""
                allCols(54) = "1"
                allCols(55) = GLSalesCtrl 'GL Sales Control A/c
                allCols(56) = ""
                allCols(57) = ""
                allCols(58) = ""
                allCols(59) = ""
                allCols(60) = ""
                allCols(61) = ""
                allCols(62) = ""
                allCols(63) = 0
                ' InvPaid is the total for every method except "9", which sends 0.
                If xtrim(titem("PmtMethod")) <> "9" Then allCols(63) = Val(titem("Total") & "")     'If nothing IS PAID SET TOTAL INVPAID INSTEAD OF 0
                hdrData.Add(Join(allCols, "~_"))
            Next

            Dim smallDataStr As String = hdrData(0) & "~|" & hdrData(1)             'Combine the Header fields list and the data values into 1 array item
            Dim dsText As String = smallDataStr & "~~" & ItemStr ' Create an Array Pastable String for the Server to convert to a DataSet

            'Correct any tags placed in by users
            dsText = dsText.Replace("<", "(")
            dsText = dsText.Replace(">", ")")
            ' Without this, "&" in user text would split the command's ds= value into a separate
            ' parameter. These replacements also alter names, addresses and notes as sent.
            dsText = dsText.Replace("&", "^")

            IE.dbLocation = pbsvbLcn
            IE.TransactionID = "IE"


            IE.dxTransaction = "f=updatetransactiondx&ds=" & dsText
            IE.ProcessTransaction()
            If Mid(IE.Status, 1, 1) = "!" Then      'Error creating the record
                Return IE.Status
            Else    'Successfully created the transaction
                Return IE.TransactionID
            End If
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Splits each channeladvisor CSV in the import folder into chlad_&lt;order&gt;.csv files, one
    ''' per order, then files the source away. The output names do not start with "channeladvisor",
    ''' so split files are never split again on a later run.
    ''' </summary>
    Sub SplitChanneladVisorOrderFile()
        Try
            Dim nextCustOrder As String = ""
            Dim i As Integer
            Dim rowIdx As Integer
            Dim fname, files() As String
            Dim cvtDT As DataTable
            Dim nxtrowData As DataRow

            checkExportDirectories(Trim(Me.txtOrderImportLocation.Text & "\Original"))      'Check if required extra directories exist
            files = Directory.GetFiles(Trim(Me.txtOrderImportLocation.Text))   'Get the list of files in the import directory
            If files.Length = 0 Then Exit Sub 'If no files, exit the sub

            txtOrderStatus.AppendText("########### Start Conversion Process - " & Now().ToLongTimeString & vbCrLf)
            lblFileCount.Text = "Checking files for conversion: " & files.Length & " Files"
            txtOrderStatus.AppendText(">>> " & Me.lblFileCount.Text & vbCrLf)
            txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbCrLf)
            ' DoEvents lets the status box repaint during a long conversion.
            Application.DoEvents()

            i = 0
            For Each fname In files
                Dim fname1 As String = Path.GetFileName(fname)
                'If the file exists, then convert it to a DataTable
                If LCase(Mid(fname1, 1, 14)) = "channeladvisor" And InStr(LCase(fname1), ".csv") > 0 Then
                    txtOrderStatus.AppendText("# Converting: " & fname1 & vbCrLf)
                    Application.DoEvents()
                    Dim oldOrdID As String = ""
                    Dim sr As StreamReader
                    Dim fs As FileStream

                    fs = New FileStream(fname, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)    'Opens file allowing other programs to read it at the same time
                    sr = New StreamReader(fs)   'Open the text file for reading

                    'Read each line from the file and add to the list for storage
                    Dim LineArr As New List(Of String)
                    Dim aline As String = ""

                    'Loop through each line in the file and store in an Array
                    While sr.Peek() >= 0
                        ' Every line is upper-cased, so order IDs in the split file names and all
                        ' field text come out in capitals.
                        aline = UCase(sr.ReadLine())
                        LineArr.Add(aline)
                    End While
                    ' Closing the reader also closes fs.
                    sr.Close()

                    cvtDT = New DataTable()
                    cvtDT = Me.CreateMultiChannelAdvisorOrdersDT()

                    Dim LineData As String = ""
                    Dim dblTabComma As String = ","","
                    Dim dblCommaTab As String = ""","""
                    Dim dblCommaDblTab As String = ""","
                    Dim dblTabDblComma As String = ","""
                    Dim spaceCommaSpace As String = ", "
                    Dim spaceCommaSpace2 As String = " ,"
                    Dim xcomma As String = ","

                    ' Convert each Array line into the correct field column
                    For i1 As Integer = 0 To LineArr.Count - 1                      'Loop through the whole LineArr Record
                        LineData = UCase(LineArr(i1))
                        LineData = LineData.Replace("~", " ")                       'Replace any tilde chars with a space as they are the temp delimiter
                        ' Order matters. The quote-and-comma forms become "|" first. Commas with a
                        ' space beside them are then parked as "~" so they stay inside a field,
                        ' and any comma left becomes a delimiter. Example: 1001,"SMITH, JOHN",5
                        ' gives 1001|SMITH, JOHN|5. A comma with no space beside it still splits
                        ' the field, even inside quotes.
                        LineData = LineData.Replace(dblTabComma, "|")
                        LineData = LineData.Replace(dblCommaTab, "|")
                        LineData = LineData.Replace(dblCommaDblTab, "|")
                        LineData = LineData.Replace(dblTabDblComma, "|")

                        LineData = LineData.Replace(spaceCommaSpace, "~")           'Store any multiple fields with a comma " , " so commas are not a delimiter
                        LineData = LineData.Replace(spaceCommaSpace2, "~")           'Store any multiple fields with a comma " , " so commas are not a delimiter
                        LineData = LineData.Replace(xcomma, "|")                    'Set the | to delimiter to any lines with a single comma with no space before
                        LineData = LineData.Replace("~", ", ")                   'then convert the ~ back to commas
                        LineData = LineData.Replace(Chr(34), "")                     'Remove all quotes

                        'Create a new DataRow in the DataTable for every line in the array
                        If LineData > Nothing Then
                            Dim arrLine() As String = LineData.Split("|"c)           'Create an array from each line
                            nxtrowData = cvtDT.NewRow()
                            For j As Integer = 0 To arrLine.Length - 1
                                ' A line with more fields than the table has columns throws here,
                                ' and the outer Catch ends the run for all remaining files.
                                nxtrowData(j) = xtrim(arrLine(j))
                            Next
                            cvtDT.Rows.Add(nxtrowData)
                        End If
                    Next

                    ' The grid shows the parsed table, with the header line as row 0.
                    DataGridView1.DataSource = cvtDT            'Show what the file will send in the datagrid

                    Dim OrdID As String = ""                'Get next Customer

                    rowIdx = 1
                    OrdID = ""
                    Dim SplitStr As String = ""
                    ' Row 0 is the CSV header and is copied to the top of every split file. With
                    ' no data rows the loop does not run and no file is written.
                    For rowIdx = 1 To cvtDT.Rows.Count - 1

                        Dim crow As DataRow = cvtDT.Rows(rowIdx)

                        If xtrim(SplitStr) = "" Then SplitStr = convDataRowToString(cvtDT.Rows(0), "|") & vbCrLf     'Always add the header row

                        ' Rows are grouped only while consecutive lines share the order ID in
                        ' column 0, so each order's lines must sit together in the source. If an
                        ' ID appears again later, FileMode.Create rewrites that file and only the
                        ' later lines are kept.
                        If OrdID = xtrim(crow(0)) Or OrdID = "" Then            'Keep adding the records to the string
                            SplitStr = SplitStr & convDataRowToString(crow, "|") & vbCrLf
                            OrdID = xtrim(crow(0))
                        Else                                'Create a new file for the previous OrdID as we have a new one
                            Dim fs1 As New FileStream(orderSplitFilePath(xtrim(Me.txtOrderImportLocation.Text), OrdID), FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                            Dim sw1 As New StreamWriter(fs1)
                            sw1.WriteLine(SplitStr)
                            sw1.Close()
                            txtOrderStatus.AppendText(">>> Created: chlad_" & OrdID & ".csv" & vbCrLf)
                            Application.DoEvents()
                            SplitStr = ""
                            ' Stepping back one makes the Next revisit this row. That pass then
                            ' opens a new file body with the header row and this order's first
                            ' line, so the line that started the new order is not lost.
                            rowIdx = rowIdx - 1                                                   ' Set the row index back one to make sure we capture the next row on the next pass
                        End If
                        ' After a step back on the last row, rowIdx is one short here. The last
                        ' file is then written on the following pass, once that row has been
                        ' added.
                        If rowIdx = cvtDT.Rows.Count - 1 Then        ' We are on the last row so create the file and write the record
                            Dim fs2 As New FileStream(orderSplitFilePath(xtrim(Me.txtOrderImportLocation.Text), OrdID), FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                            Dim sw2 As New StreamWriter(fs2)
                            sw2.WriteLine(SplitStr)
                            sw2.Close()
                            txtOrderStatus.AppendText(">>> Created: chlad_" & OrdID & ".csv" & vbCrLf)
                            Application.DoEvents()
                        End If

                        OrdID = xtrim(crow(0))  'Store the current CustID
                    Next

                    ' This is reached only after every split file for this source is written. An
                    ' exception before this point skips it and stops the run.
                    fileOrderAway(fname, "#E")
                    txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbCrLf)
                    Application.DoEvents()
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    'Build the path of a split order file and make sure it stays inside the import folder
    Private Function orderSplitFilePath(ByVal baseDir As String, ByVal ordID As String) As String
        Dim basePrefix As String = Path.GetFullPath(baseDir & "\")
        ' GetFullPath resolves ".." in the order ID, so an ID that points outside the import
        ' folder fails the prefix test and throws. The trailing "\" on the base stops a sibling
        ' folder whose name starts the same way from passing.
        Dim fullPath As String = Path.GetFullPath(baseDir & "\chlad_" & ordID & ".csv")
        ' Ordinal ignore-case matches how Windows compares paths.
        If Not fullPath.StartsWith(basePrefix, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid order ID for file name: " & ordID)
        End If
        Return fullPath
    End Function

End Class
