Partial Public Class qualenia
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Turns the loaded order into one transaction string and submits it through CO. It first fills
    ''' in line costs and descriptions from product data, adds any unknown parts, and totals the
    ''' weight. It returns CO.TransactionID on success. Any failure comes back as a string starting
    ''' with "!", because every exception is caught at the end, so callers must test the first
    ''' character rather than expect a throw.
    ''' </summary>
    Public Function importCustomerOrderDX() As String

        Dim fields() As String
        Dim hdrs As String

        Try

            Dim validatePartsDT, DefaultStktrans As DataTable
            Dim dr As DataRow
            Dim i As Integer
            Dim weight As Double
            Dim newPartStr As String

            ' The copy lets columns be removed without touching StktransDT; the empty New
            ' DataTable is replaced straight away by Copy.
            DefaultStktrans = New DataTable
            DefaultStktrans = StktransDT.Copy

            Dim column As DataColumn
            Dim fieldname As String = ""


            ' The loop walks StktransDT's columns, not the copy's, so removing columns from the
            ' copy does not disturb the collection being enumerated. Every column except Part and
            ' UID is dropped, whatever its letter case.
            For Each column In StktransDT.Columns
                fieldname = LCase(DefaultStktrans.Columns(column.ColumnName).ToString)
                If fieldname <> "part" And fieldname <> "uid" Then
                    DefaultStktrans.Columns.Remove(column.ColumnName)
                End If
            Next

            Dim stDS As New DataSet

            ' The table is renamed Product and given Weight, AveCost and Descr columns before
            ' pdb.GetXDS is called with Product and Part. The loops below read those columns, plus
            ' UID, from the first table of the returned DataSet.
            DefaultStktrans.Columns.Add("Weight")
            DefaultStktrans.Columns.Add("AveCost")
            DefaultStktrans.Columns.Add("Descr")

            DefaultStktrans.TableName = "Product"

            stDS.Tables.Add(DefaultStktrans.Copy)

            stDS = pdb.GetXDS(stDS, pbsDB, "Product", "Part", "")

            i = 0
            ' Product rows are paired with order lines by position, and a pair is used only when
            ' the trimmed Part values agree. Cost is overwritten only by a positive AveCost:
            ' "12.5" sets Cost to 12.5, while 0 or blank keeps the order's own cost.
            For i = 0 To stDS.Tables(0).Rows.Count - 1
                If Trim(stDS.Tables(0).Rows(i).Item("Part") & "") = Trim(StktransDT.Rows(i).Item("Part") & "") Then
                    If Val(stDS.Tables(0).Rows(i).Item("AveCost") & "") > 0 Then
                        StktransDT.Rows(i).Item("Cost") = Val(stDS.Tables(0).Rows(i).Item("AveCost") & "")
                    End If
                    '4WD Web orders now includes a description. This information comes in differently to the original 
                    'orderdef used. Description provided is often incomplete costs extra time and effort to rectify on their side. 
                    '.Cast also just adds more confusion need to use pbs maintained part info (under part info maint system)
                    '26/4/2021 - client.
                    If cboOrderDef.Text <> "4WDWeb" And Trim(stDS.Tables(0).Rows(i).Item("Descr") & "") > "." Then
                        ' The product description replaces the line's own text for every order
                        ' definition except the one excluded above. The > "." test is a string
                        ' comparison, so a blank or "." product description is never copied.
                        StktransDT.Rows(i).Item("Description") = Trim(stDS.Tables(0).Rows(i).Item("Descr") & "")
                    End If
                End If
                ' Whether or not the part matched, a blank description becomes "." so every line
                ' carries non-empty text into Desc and into any new part's Descr.
                If Trim(StktransDT.Rows(i).Item("Description") & "") = "" Then
                    StktransDT.Rows(i).Item("Description") = "."
                End If
            Next


            ' Collects parts that have no product record so they can be inserted before the order
            ' is sent; all columns are untyped strings.
            validatePartsDT = New DataTable
            validatePartsDT.Columns.Add("UID")
            validatePartsDT.Columns.Add("Part")
            validatePartsDT.Columns.Add("Descr")
            validatePartsDT.Columns.Add("Price1")
            validatePartsDT.Columns.Add("CurrCost")
            validatePartsDT.Columns.Add("LastCost")
            validatePartsDT.Columns.Add("AveCost")
            validatePartsDT.Columns.Add("Taxcode")
            validatePartsDT.Columns.Add("GrpCode")
            validatePartsDT.Columns.Add("Codefield")
            validatePartsDT.Columns.Add("CreateDate")
            weight = 0
            i = 0

            ' A UID of zero marks a part with no product record (Val of a blank also gives 0).
            ' Such a line, with a non-empty matching part, becomes a new product seeded from the
            ' line: Price1 from Price, all three costs from Cost, tax G, group NEW, Codefield
            ' WEBADD. Known parts instead add product weight times ordered quantity, so weight 2.5
            ' with Ord 4 adds 10.
            For i = 0 To stDS.Tables(0).Rows.Count - 1
                If Val(stDS.Tables(0).Rows(i).Item("UID") & "") = 0 Then
                    If Trim(stDS.Tables(0).Rows(i).Item("Part") & "") > "" Then
                        If Trim(stDS.Tables(0).Rows(i).Item("Part") & "") = Trim(StktransDT.Rows(i).Item("Part") & "") Then
                            dr = validatePartsDT.NewRow
                            dr("UID") = 0
                            dr("Part") = Trim(StktransDT.Rows(i).Item("Part") & "")
                            dr("Descr") = Trim(StktransDT.Rows(i).Item("Description") & "")
                            dr("Price1") = Val(StktransDT.Rows(i).Item("Price") & "")
                            dr("CurrCost") = Val(StktransDT.Rows(i).Item("Cost") & "")
                            dr("LastCost") = Val(StktransDT.Rows(i).Item("Cost") & "")
                            dr("AveCost") = Val(StktransDT.Rows(i).Item("Cost") & "")
                            dr("Taxcode") = "G"
                            dr("GrpCode") = "NEW"
                            dr("Codefield") = "WEBADD"
                            dr("CreateDate") = Now.ToShortDateString
                            validatePartsDT.Rows.Add(dr)
                        End If
                    End If
                Else
                    If Trim(stDS.Tables(0).Rows(i).Item("Part") & "") = StktransDT.Rows(i).Item("Part") Then
                        weight = weight + (Val(stDS.Tables(0).Rows(i).Item("Weight") & "") * Val(StktransDT.Rows(i).Item("Ord") & ""))
                    End If
                End If
            Next

            ' The total goes only to the first header row, so PbstransDT must have one; it reaches
            ' the header string through the Weight field (fields(22)) below.
            PbstransDT.Rows(0).Item("weight") = weight


            ' New parts are saved before the order. A reply starting with "!" is thrown, and the
            ' Catch returns it as "!" plus the message, so the order is then not submitted.
            If validatePartsDT.Rows.Count > 0 Then
                Dim newparts As New DataSet
                Dim updatestr As String
                validatePartsDT.TableName = "Product"
                newparts.Tables.Add(validatePartsDT.Copy)
                updatestr = pdb.UpdatePBSData(newparts, pbsDB)
                If Mid(updatestr, 1, 1) = "!" Then Throw New ArgumentException("!Adding New Parts: " & updatestr)
            End If


            ' The line section starts with an entry of the 16 field names (indexes 0 to 15),
            ' followed by one entry per StktransDT row, each with its fields joined by "~_".
            ReDim fields(15)
            Dim salestrans As DataRow
            Dim newStktrans As List(Of String)

            newStktrans = New List(Of String)

            fields(0) = "UID"
            fields(1) = "ID"
            fields(2) = "Lne"
            fields(3) = "Part"
            fields(4) = "Desc"
            fields(5) = "TaxCode"
            fields(6) = "Ord"
            fields(7) = "Supp"
            fields(8) = "BOrd"
            fields(9) = "RefPrice"
            fields(10) = "Disc"
            fields(11) = "Price"
            fields(12) = "Nett"
            fields(13) = "UnitCost"
            fields(14) = "SerialNo"
            fields(15) = "CustomerPart"

            newStktrans.Add(Join(fields, "~_"))

            i = 0
            For i = 0 To StktransDT.Rows.Count - 1

                salestrans = StktransDT.Rows(i)

                ' ReDim gives a fresh array per row so nothing carries over. Lne is the 1-based
                ' row position, so the third row gets 3. ID, Disc, SerialNo and CustomerPart stay
                ' blank, and the tax code is always G.
                ReDim fields(15)
                fields(0) = Val(salestrans.Item("UID") & "")
                fields(1) = ""
                fields(2) = i + 1
                fields(3) = Trim(salestrans.Item("part") & "")
                fields(4) = Trim(salestrans.Item("description") & "")
                fields(5) = "G"
                fields(6) = Val(salestrans.Item("Ord") & "")
                fields(7) = Val(salestrans.Item("Supp") & "")
                fields(8) = Val(salestrans.Item("B/O") & "")
                fields(9) = Val(salestrans.Item("refprice") & "")
                fields(10) = ""
                fields(11) = Val(salestrans.Item("price") & "")
                fields(12) = Val(salestrans.Item("nett") & "")
                fields(13) = Val(salestrans.Item("cost") & "")
                fields(14) = ""
                fields(15) = ""
                newStktrans.Add(Join(fields, "~_"))

            Next

            newPartStr = ""

            ' The entries are joined with "~|". The blank check only stops a leading separator
            ' before the first entry, so header H and lines A, B give "H~|A~|B".
            For i = 0 To newStktrans.Count - 1
                If Trim(newPartStr & "") = "" Then
                    newPartStr = newStktrans(i)
                Else
                    newPartStr = newPartStr & "~|" & newStktrans(i)
                End If
            Next

            ' The header section uses the same scheme with 40 fields (indexes 0 to 39): a names
            ' entry first, then one entry per PbstransDT row.
            ReDim fields(39)

            Dim PBSdtRow As DataRow
            Dim newPbsTrans As List(Of String)

            newPbsTrans = New List(Of String)

            fields(0) = "UID"
            fields(1) = "QOType"
            fields(2) = "ID"
            fields(3) = "CustCode"
            fields(4) = "Billto"
            fields(5) = "Name"
            fields(6) = "Address1"
            fields(7) = "Address2"
            fields(8) = "Address3"
            fields(9) = "DelNme"
            fields(10) = "DelAd1"
            fields(11) = "DelAd2"
            fields(12) = "DelAd3"
            fields(13) = "Orderno"
            fields(14) = "RefNote"
            fields(15) = "OrderStatus"
            fields(16) = "Salesman"
            fields(17) = "DueDate"
            fields(18) = "Courier"
            fields(19) = "ConNote"
            fields(20) = "Cartons"
            fields(21) = "PackedBy"
            fields(22) = "Weight"
            fields(23) = "Labels"
            fields(24) = "SubTotal"
            fields(25) = "Freight"
            fields(26) = "Labour"
            fields(27) = "SalesTax"
            fields(28) = "Total"
            fields(29) = "Note"
            fields(30) = "Recall"
            fields(31) = "PackSlipNo"
            fields(32) = "Account"
            fields(33) = "Backorders"
            fields(34) = "UserID"
            fields(35) = "CsgnFrom"
            fields(36) = "CsgnList"
            fields(37) = "RetrievedFromQuote"
            fields(38) = "StockOrder"
            fields(39) = "DeletedRows"
            newPbsTrans.Add(Join(fields, "~_"))


            i = 0
            For i = 0 To PbstransDT.Rows.Count - 1

                PBSdtRow = PbstransDT.Rows(i)

                ReDim fields(39)
                ' Each header is sent as new: UID 0, QOType "O" and a blank ID.
                fields(0) = 0
                fields(1) = "O"
                fields(2) = ""
                ' Text fields go through xtrim, while money fields go through Val so they are
                ' always numeric and a blank becomes 0.
                fields(3) = xtrim(PBSdtRow.Item("CustCode"))
                fields(4) = xtrim(PBSdtRow.Item("BillTo"))
                fields(5) = xtrim(PBSdtRow.Item("Name"))
                fields(6) = xtrim(PBSdtRow.Item("Address1"))
                fields(7) = xtrim(PBSdtRow.Item("Address2"))
                fields(8) = xtrim(PBSdtRow.Item("Address3"))
                fields(9) = xtrim(PBSdtRow.Item("DelName"))
                fields(10) = xtrim(PBSdtRow.Item("DelAd1"))
                fields(11) = xtrim(PBSdtRow.Item("DelAd2"))
                fields(12) = xtrim(PBSdtRow.Item("DelAd3"))
                fields(13) = xtrim(PBSdtRow.Item("Orderno"))
                fields(14) = ""
                ' RefNote stays blank except for one order definition, where it repeats the
                ' customer code.
                If LCase(cboOrderDef.Text) = "ebay" Then
                    fields(14) = xtrim(PBSdtRow.Item("CustCode"))
                End If
                fields(15) = ""
                fields(16) = xtrim(PBSdtRow.Item("Salesman"))
                fields(17) = xtrim(PBSdtRow.Item("DueDate"))
                fields(18) = xtrim(PBSdtRow.Item("Courier"))
                fields(19) = xtrim(PBSdtRow.Item("ConNote"))
                fields(20) = xtrim(PBSdtRow.Item("Cartons"))
                fields(21) = xtrim(PBSdtRow.Item("PackedBy"))
                fields(22) = xtrim(PBSdtRow.Item("Weight"))
                fields(23) = ""
                fields(24) = Val(PBSdtRow.Item("SubTotal") & "")
                fields(25) = Val(PBSdtRow.Item("Freight") & "")
                fields(26) = ""
                fields(27) = Val(PBSdtRow.Item("GST") & "")
                fields(28) = Val(PBSdtRow.Item("Total") & "")
                fields(29) = xtrim(PBSdtRow.Item("Message"))
                fields(30) = ""
                fields(31) = ""
                fields(32) = "0"
                fields(33) = "0"
                fields(34) = xtrim(PBSdtRow.Item("UserID"))
                fields(35) = ""
                fields(36) = ""
                fields(37) = ""
                fields(38) = ""
                fields(39) = ""
                newPbsTrans.Add(Join(fields, "~_"))

            Next

            ' Only the names entry and the first header row are used, so rows after the first are
            ' ignored. An empty PbstransDT makes the index fail and ends up as a "!" return.
            hdrs = newPbsTrans(0) & "~|" & newPbsTrans(1)

            Dim newlinestr As String

            ' The payload is the header section, "~~", then the line section. Every & becomes ^,
            ' because an & would otherwise start a new parameter in the "&ds=" value built below;
            ' angle brackets become round ones.
            newlinestr = hdrs & "~~" & newPartStr

            newlinestr = newlinestr.Replace("<", "(")
            newlinestr = newlinestr.Replace(">", ")")
            newlinestr = newlinestr.Replace("&", "^")

            ' CO is set up, processed, and then read. A Status starting with "!" is returned as
            ' the error; otherwise the result is whatever TransactionID CO holds after processing.
            CO.dbLocation = pbsvbLcn
            CO.TransactionID = "CO"
            CO.dxTransaction = "f=updatetransactiondx&ds=" & newlinestr
            CO.ProcessTransaction()

            If Mid(CO.Status, 1, 1) = "!" Then Return CO.Status

            Return CO.TransactionID

        Catch ex As Exception
            ' This covers the thrown new-parts failure as well as any runtime error, keeping the
            ' "!" error convention.
            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Finds or creates a customer for one raw order line and returns its code, or a message
    ''' starting with "!". The code comes from field 7, or from txtCustCode when chkCustCode is
    ''' ticked. If no match exists and no code was forced, the first row of CustomerDT is filled
    ''' from the raw fields and saved.
    ''' </summary>
    Public Function CheckCustomerExists(ByVal rawLne() As String, ByVal ExGst As String) As String

        Dim ds As New DataSet
        Dim CustCode As String
        Dim SQLstring As String
        Dim custDR As DataRow


        CustCode = UCase(Trim(rawLne(7) & ""))

        If chkCustCode.Checked = True Then
            CustCode = Trim(txtCustCode.Text & "")
        End If

        ' Punctuation and spaces are stripped, so "AB-12 3" becomes "AB123". Only the field-7 code
        ' is upper-cased; a typed code keeps its case.
        CustCode = CustCode.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "").Replace("!", "")

        SQLstring = "Select custcode from customer where custcode = '" & CustCode & "'"

        ds = pdb.GetDS(SQLstring, pbsDB, "Customer")

        ' A DataSet with no tables is treated as a failed connection rather than as "not found".
        If ds.Tables.Count > 0 Then

            If ds.Tables(0).Rows.Count > 0 Then
                Return CustCode
            End If

            ' When the code was forced from the text box, a missing customer is reported instead
            ' of created.
            If chkCustCode.Checked = True Then
                Return "!Customer " & CustCode & " Not found - Add to Peach then restart qualenia program"
            End If

            ' The first row of CustomerDT serves as the record to fill, so the table needs at
            ' least one row.
            custDR = CustomerDT.Rows(0)

            ' A code longer than ten characters becomes the text of its hash code. Running the
            ' strip again removes a minus sign, so "-12345" becomes "12345". A second lookup
            ' returns that code if a customer already has it.
            If CustCode.Length > 10 Then
                CustCode = CustCode.GetHashCode
            End If

            CustCode = CustCode.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "").Replace("!", "")

            SQLstring = "Select custcode from customer where custcode = '" & CustCode & "'"

            ds = pdb.GetDS(SQLstring, pbsDB, "Customer")

            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    Return CustCode
                End If
            End If

            custDR.Item("CustCode") = UCase(CustCode)
            ' Field mapping: 8 name, 1 and 2+3 address lines, 4 and 6 through AbvCity into
            ' Address3, 5 postcode, 14 email, and the raw field 7 into Drawer. The text fields are
            ' proper-cased.
            custDR.Item("Name") = StrConv(Trim(rawLne(8) & ""), VbStrConv.ProperCase)
            custDR.Item("Address1") = StrConv(Trim(rawLne(1) & ""), VbStrConv.ProperCase)
            custDR.Item("Address2") = StrConv(Trim(rawLne(2) & "") & " " & Trim(rawLne(3) & ""), VbStrConv.ProperCase)
            custDR.Item("Address3") = StrConv(AbvCity(Trim(rawLne(4) & "")) & " " & AbvCity(Trim(rawLne(6) & "")), VbStrConv.ProperCase)
            custDR.Item("PCode") = Trim(rawLne(5) & "")
            custDR.Item("Internet") = LCase(Trim(rawLne(14) & ""))
            custDR.Item("Drawer") = Trim(rawLne(7) & "")
            Dim ordDefTxt As String
            ' RptCode is the upper-cased order definition, except that two definitions map to
            ' fixed codes; one of them also takes the mobile number from field 23.
            ordDefTxt = UCase(cboOrderDef.Text)
            If LCase(cboOrderDef.Text) = "4wdweb" Then
                ordDefTxt = "eBay"
                custDR.Item("Mobile") = LCase(Trim(rawLne(23) & ""))
            End If
            If LCase(cboOrderDef.Text) = "foxweb" Then
                ordDefTxt = "WEB"
            End If

            custDR.Item("RptCode") = UCase(ordDefTxt)
            custDR.Item("GSTExempt") = ExGst

            ' For this definition the phone comes from field 26, the mobile from field 27 only
            ' when it differs from the phone, and the email from field 28 in place of field 14.
            If LCase(cboOrderDef.Text) = "fsweb" Then
                custDR.Item("Phone") = LCase(Trim(rawLne(26) & ""))
                If LCase(Trim(rawLne(26) & "")) <> LCase(Trim(rawLne(27) & "")) Then
                    custDR.Item("Mobile") = LCase(Trim(rawLne(27) & ""))
                End If
                custDR.Item("Internet") = LCase(Trim(rawLne(28) & ""))
            End If


            Dim updatestr As String

            ' Reset clears the lookup result, so only CustomerDT is passed to pdb.UpdateDS.
            ds.Reset()
            ds.Tables.Add(CustomerDT)

            updatestr = pdb.UpdateDS(ds, pbsDB)

            ' A "!" reply is passed back; otherwise the method falls through and returns the new
            ' code.
            If Mid(updatestr, 1, 1) = "!" Then
                Return updatestr
            End If

        Else
            Return "!Cannot connect to database"
        End If

        Return CustCode

    End Function

    ''' <summary>
    ''' Follows the same find-or-create steps for a different raw layout. The code comes from field
    ''' 1, and "!" is not stripped. RptCode is just the upper-cased order definition, the phone
    ''' comes from field 3, and BillTo can be forced from the form.
    ''' </summary>
    Public Function CheckCustomerExistseBayMethod(ByVal rawLne() As String, ByVal ExGst As String) As String

        Dim ds As New DataSet
        Dim CustCode As String
        Dim SQLstring As String
        Dim custDR As DataRow

        CustCode = UCase(Trim(rawLne(1) & ""))

        If chkCustCode.Checked = True Then
            CustCode = Trim(txtCustCode.Text & "")
        End If

        CustCode = CustCode.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")

        SQLstring = "Select custcode from customer where custcode = '" & CustCode & "'"

        ds = pdb.GetDS(SQLstring, pbsDB, "Customer")

        If ds.Tables.Count > 0 Then

            If ds.Tables(0).Rows.Count > 0 Then
                Return CustCode
            End If

            If chkCustCode.Checked = True Then
                Return "!Customer " & CustCode & " Not found - Add to Peach then restart qualenia program"
            End If

            custDR = CustomerDT.Rows(0)

            If CustCode.Length > 10 Then
                CustCode = CustCode.GetHashCode
            End If

            CustCode = CustCode.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")

            SQLstring = "Select custcode from customer where custcode = '" & CustCode & "'"

            ds = pdb.GetDS(SQLstring, pbsDB, "Customer")

            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    Return CustCode
                End If
            End If

            custDR.Item("CustCode") = UCase(CustCode)
            ' Field mapping: 2 name, 5 and 6+7 address lines, 8 and 10 through AbvCity into
            ' Address3, 9 postcode, 4 email, 3 phone, and the raw field 1 into Drawer.
            custDR.Item("Name") = StrConv(Trim(rawLne(2) & ""), VbStrConv.ProperCase)
            custDR.Item("Address1") = StrConv(Trim(rawLne(5) & ""), VbStrConv.ProperCase)
            custDR.Item("Address2") = StrConv(Trim(rawLne(6) & "") & " " & Trim(rawLne(7) & ""), VbStrConv.ProperCase)
            custDR.Item("Address3") = StrConv(AbvCity(Trim(rawLne(8) & "")) & " " & AbvCity(Trim(rawLne(10) & "")), VbStrConv.ProperCase)
            custDR.Item("PCode") = Trim(rawLne(9) & "")
            custDR.Item("Internet") = LCase(Trim(rawLne(4) & ""))
            custDR.Item("Drawer") = Trim(rawLne(1) & "")
            custDR.Item("RptCode") = UCase(cboOrderDef.Text)
            custDR.Item("GSTExempt") = ExGst
            custDR.Item("Phone") = LCase(Trim(rawLne(3) & ""))

            ' BillTo is set only when chkBillTo is ticked and txtBillTo is not blank; otherwise
            ' the row keeps whatever BillTo it already had.
            If chkBillTo.Checked = True And Trim(txtBillTo.Text & "") > "" Then
                custDR.Item("BillTo") = Trim(txtBillTo.Text & "")
            End If

            Dim updatestr As String

            ds.Reset()
            ds.Tables.Add(CustomerDT)

            updatestr = pdb.UpdateDS(ds, pbsDB)

            If Mid(updatestr, 1, 1) = "!" Then
                Return updatestr
            End If

        Else
            Return "!Cannot connect to database"
        End If

        ' Reached only after a successful save, so the returned code is the one just written.
        Return CustCode

    End Function


End Class
