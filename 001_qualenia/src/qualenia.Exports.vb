' Exports products and customers from the database to comma-separated text files in folders chosen
' on the form. Each export builds a SQL query from the form's filter fields, loads it with
' pdb.GetDS, then writes one cleaned line per row to a fixed file name (Product.txt or
' Customer.txt). When the order definition is 4wdweb, the product export also loads kit rows and
' replaces each kit's stock with the number of whole kits its component stock can build. Both
' exports disable their button, show progress in a status label with Application.DoEvents, report
' any failure in a message box, and re-enable the button at the end.
Imports System.IO

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    Public Sub exportProducts()
        Try
            ' The case-insensitive 4wdweb check gates three things below: the extra KitYN column
            ' in the query, loading the kit table, and the kit stock calculation for each row.
            Dim is4WDWeb As Boolean = False
            If LCase(cboOrderDef.Text) = "4wdweb" Then
                is4WDWeb = True
            End If
            ' Disabled first because the DoEvents calls below let the form handle clicks
            ' mid-export, so a second click could otherwise start another export over the same
            ' file.
            btnExportProducts.Enabled = False
            lblProdStatus.ForeColor = Color.White
            Call LoadingWaiting()
            Call establishDBConnection()
            ' Runs on the trimmed export folder before any query or file write, so the same folder
            ' text is used here and for the file path below.
            checkExportDirectories(Trim(txtProdExportLocation.Text))
            lblProdStatus.Text = "Getting Products..."
            Application.DoEvents()
            Dim strQueryString As String = ""
            ' The header line comes from these column names in query order, while each data line
            ' is written in a fixed field order further down, so adding or reordering columns
            ' needs both places changed to keep the header aligned.
            strQueryString = "select Part, Descr, Barcode, Codefield as Brand, GrpCode, [group].Name as GrpName, SubGroup, subgroup.name as SubName, InStkQty, "
            strQueryString = strQueryString & "Price1, Price2, Price3, Price4, Price5, Price6, CurrCost as Cost, weight, Notes "
            ' FixPrice is added last in the query and also last in each data line, so the header
            ' and data columns stay in step for foxweb.
            If LCase(cboOrderDef.Text) = "foxweb" Then
                strQueryString = strQueryString & ", FixPrice "
            End If
            If is4WDWeb Then
                ' A constant FALSE placeholder column that the kit loop overwrites for any product
                ' found as a kit code.
                strQueryString = strQueryString & ", 'FALSE' as KitYN "
            End If
            strQueryString = strQueryString & "from ((product left join [group] on product.grpcode = [group].code) "
            ' The bracketed [group] table name avoids the SQL keyword. Using part > '' drops rows
            ' with an empty or null part code.
            strQueryString = strQueryString & "left join subgroup on product.subgroup = subgroup.code) where part > '' "
            If chkActiveOnly.Checked = True Then
                strQueryString = strQueryString & " and (active = true) "
            End If
            If chkPriceList.Checked = True Then
                strQueryString = strQueryString & " and (pricelist = true)  "
            End If
            If Trim(txtGrpCode.Text) > "" Then
                ' Single quotes are doubled so a group code like O'B stays inside the string
                ' literal.
                strQueryString = strQueryString & " and (product.grpcode = '" & Trim(txtGrpCode.Text).Replace("'", "''") & "')  "
            End If
            If Trim(txtPrefSupp.Text) > "" Then
                strQueryString = strQueryString & " and (product.prefsupp = '" & Trim(txtPrefSupp.Text).Replace("'", "''") & "')  "
            End If
            strQueryString = strQueryString & "Order by Part"

            Dim kitDataSet As New DataSet
            Dim productDataSet As New DataSet
            productDataSet = pdb.GetDS(strQueryString, pbsDB, "product")

            ' No tables is treated as a read failure, whereas a table with zero rows is reported
            ' as nothing to export.
            If productDataSet.Tables.Count > 0 Then
                If productDataSet.Tables(0).Rows.Count > 0 Then
                    Dim strKitQuery As String
                    If is4WDWeb Then
                        'get kit info
                        strKitQuery = "select kitcode, kitpart, kitqty, instkqty " & _
                            "from kit left join product on kit.kitpart = product.part where kit.kitqty > 0"
                        ' Kit rows are loaded once per export, only for 4wdweb, and only kits with
                        ' a positive component quantity are included, joined to product to get
                        ' each component's stock.
                        kitDataSet = pdb.GetDS(strKitQuery, pbsDB, "Kit")
                    End If
                    Dim fs As FileStream
                    Dim strFileName As String
                    Dim intcount As Integer
                    Dim intExportCount As Integer
                    strFileName = Trim(txtProdExportLocation.Text) & "\Product.txt"
                    ' FileMode.Create replaces any existing Product.txt in the folder. The Using
                    ' block disposes the writer, which also closes this stream.
                    fs = New FileStream(strFileName, FileMode.Create, System.IO.FileAccess.ReadWrite, FileShare.ReadWrite)
                    Using strOut As New StreamWriter(fs)
                        Dim strValue As String
                        strValue = ""
                        intExportCount = 0
                        If chkExportProdHeaders.Checked Then
                            For intExportCount = 0 To productDataSet.Tables(0).Columns.Count - 1
                                strValue = strValue & productDataSet.Tables(0).Columns(intExportCount).ColumnName & ","
                            Next
                            ' Drops the trailing comma left by the column loop, so three columns
                            ' give "Part,Descr,Barcode".
                            If Mid(strValue, strValue.Length, 1) = "," Then
                                strValue = Mid(strValue, 1, strValue.Length - 1)
                            End If
                            strOut.WriteLine(strValue)
                        End If

                        'procecess values from dataset
                        strValue = ""
                        intcount = 0
                        Dim row As DataRow
                        Dim intStkQty As String
                        Dim intMaxStkQty As Integer
                        For intcount = 0 To productDataSet.Tables(0).Rows.Count - 1
                            row = productDataSet.Tables(0).Rows(intcount)
                            ' Updates the label on every row except multiples of ten, so rows 0,
                            ' 10, 20 and so on do not refresh it.
                            If (intcount Mod 10) <> 0 Then
                                lblProdStatus.Text = "Exporting Products: " & intcount & " of " & productDataSet.Tables(0).Rows.Count & " - " & productDataSet.Tables(0).Rows(intcount).Item("Part")
                                Application.DoEvents()
                            End If

                            If is4WDWeb Then
                                'this code turns off kit parts as standard stock parts - only will work if order in def is set to 4wdweb
                                Dim intCountKit As Integer = 0
                                Dim dvFindKit As New DataView
                                ' Scans the kit rows for the first whose KitCode equals this part,
                                ' and the Exit For below stops the scan after that match, so each
                                ' product is worked out at most once.
                                For intCountKit = 0 To kitDataSet.Tables(0).Rows.Count - 1
                                    If Trim(CStr(row.Item("Part") & "")) = Trim(CStr(kitDataSet.Tables(0).Rows(intCountKit).Item("KitCode") & "")) Then
                                        row.Item("KitYn") = True
                                        ' A fresh copy of the kit table is used for each kit
                                        ' product, so the deductions below are scratch work. Every
                                        ' kit starts from the database stock, and a component
                                        ' shared by two kits counts in full for each.
                                        dvFindKit.Table = kitDataSet.Tables(0).Copy
                                        dvFindKit.RowFilter = "KitCode = '" & Trim(CStr(row.Item("Part") & "")).Replace("'", "''") & "'"
                                        'Deduct from instkqty 
                                        Dim boolHasStock As Boolean = True
                                        Dim intInStk As Integer = 0
                                        Dim intCountKitStock As Integer = 0
                                        ' Each pass takes one kit's worth from every component.
                                        ' For example, with A needing 2 of 5 in stock and B
                                        ' needing 1 of 3, pass one leaves 3 and 2, pass two leaves
                                        ' 1 and 1, and pass three fails on A, giving 2 kits.
                                        While boolHasStock = True
                                            For intCountKitStock = 0 To dvFindKit.Count - 1
                                                If Val(CStr(dvFindKit.Item(intCountKitStock).Item("InStkQty") & "")) >= Val(CStr(dvFindKit.Item(intCountKitStock).Item("KitQty") & "")) Then
                                                    dvFindKit.Item(intCountKitStock).Item("InStkQty") = Val(CStr(dvFindKit.Item(intCountKitStock).Item("InStkQty") & "")) - Val(CStr(dvFindKit.Item(intCountKitStock).Item("KitQty") & ""))
                                                Else
                                                    boolHasStock = False
                                                    Exit While
                                                End If
                                            Next
                                            ' Reached only when the For loop takes from every
                                            ' component, because a shortfall exits the While
                                            ' first, so the count equals the whole kits built.
                                            intInStk = intInStk + 1
                                        End While
                                        ' The component-limited kit count replaces the product's
                                        ' own on-hand quantity in the exported stock field.
                                        row.Item("InStkQty") = intInStk
                                        Exit For
                                    End If
                                Next
                            End If

                            ' Holds text, not a number, so it can later carry a value like "50+".
                            ' A blank stock becomes 0 through Val.
                            intStkQty = CInt(Val(CStr(row.Item("instkqty") & "")))
                            intMaxStkQty = CInt(Val(txtQtyMask.Text & ""))
                            ' A positive mask caps the shown stock. With a mask of 50, a stock of
                            ' 73 is written as "50+", while a mask of 0 or blank shows the real
                            ' figure.
                            If intMaxStkQty > 0 And Val(intStkQty) > intMaxStkQty Then
                                intStkQty = CStr(intMaxStkQty) & "+"
                            End If

                            ' Runs after the cap, and Val("50+") is 50, so only a real negative
                            ' stock is changed to 0 here.
                            If chkNegStkAsZero.Checked = True And Val(intStkQty) < 0 Then
                                intStkQty = 0
                            End If

                            strValue = Trim(CStr(row.Item("Part") & "")) & ","
                            ' Commas are stripped from free-text fields so they cannot split a
                            ' column. Code fields such as part and group code are written as they
                            ' are.
                            strValue = strValue & Trim(CStr(row.Item("descr") & "")).Replace(",", "") & ","
                            strValue = strValue & Trim(CStr(row.Item("barcode") & "")).Replace(",", "") & ","
                            strValue = strValue & Trim(CStr(row.Item("brand") & "")).Replace(",", "") & ","
                            strValue = strValue & Trim(CStr(row.Item("grpcode") & "")) & ","
                            strValue = strValue & Trim(CStr(row.Item("grpname") & "")).Replace(",", "") & ","
                            strValue = strValue & Trim(CStr(row.Item("subgroup") & "")) & ","
                            strValue = strValue & Trim(CStr(row.Item("subname") & "")).Replace(",", "") & ","
                            strValue = strValue & Trim(CStr(intStkQty) & "") & ","
                            ' Each price and the cost go through Val first, so a blank or null
                            ' becomes 0 before the format rounds it to at most two decimals.
                            strValue = strValue & Format(Val(row.Item("price1") & ""), "####0.#0") & ","
                            strValue = strValue & Format(Val(row.Item("price2") & ""), "#####0.#0") & ","
                            strValue = strValue & Format(Val(row.Item("price3") & ""), "#####0.#0") & ","
                            strValue = strValue & Format(Val(row.Item("price4") & ""), "#####0.#0") & ","
                            strValue = strValue & Format(Val(row.Item("price5") & ""), "#####0.#0") & ","
                            strValue = strValue & Format(Val(row.Item("price6") & ""), "#####0.#0") & "," 'price 6
                            strValue = strValue & Format(Val(row.Item("cost") & ""), "#####0.#0") & ","
                            strValue = strValue & Trim(CStr(row.Item("weight") & "")) & ","
                            strValue = strValue & Trim(CStr(row.Item("notes") & "")).Replace(",", "")
                            If LCase(cboOrderDef.Text) = "foxweb" Then
                                strValue = strValue & "," & Trim(CStr(row.Item("FixPrice") & "")) 'fixed price for fox
                            End If
                            If is4WDWeb Then
                                strValue = strValue & "," & Trim(CStr(row.Item("KitYN") & ""))
                            End If

                            ' Embedded carriage returns and line feeds are removed so every
                            ' product takes exactly one line in the file.
                            strValue = strValue.Replace(vbLf, "").Replace(vbCr, "")
                            strOut.WriteLine(strValue)
                            strValue = ""
                        Next
                    End Using
                    ' The total is the number of data rows and leaves out the header line.
                    lblProdStatus.Text = "Completed Export...  Total Lines: " & productDataSet.Tables(0).Rows.Count
                    Application.DoEvents()
                Else
                    MsgBox("No Products to Export...", MsgBoxStyle.Exclamation)
                    lblProdStatus.Text = "No Products to Export..."
                    Application.DoEvents()
                End If
            Else
                MsgBox("Error reading Product Table...", MsgBoxStyle.Exclamation)
                lblProdStatus.Text = "Error reading Product Table..."
                Application.DoEvents()
            End If
        Catch ex As Exception
            ' Any failure, such as a query or file error, is shown both in a message box and in
            ' the status label, and the rest of the export is skipped.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            lblProdStatus.Text = ex.Message
            Application.DoEvents()
        End Try
        ' Runs after both success and a caught error, so the button is always re-enabled.
        Call LoadingFinished()
        btnExportProducts.Enabled = True
    End Sub

    Public Sub exportRefFile()
    End Sub

    ''' <summary>
    ''' Same flow as the product export, but with no kit or stock handling. The customer filter is
    ''' market code only, and the output is written to Customer.txt in its own folder.
    ''' </summary>
    Private Sub btnExportCustomers_Click(sender As Object, e As EventArgs) Handles btnExportCustomers.Click
        Try
            btnExportCustomers.Enabled = False
            lblCustStatus.ForeColor = Color.White
            Call LoadingWaiting()
            Call establishDBConnection()
            checkExportDirectories(Trim(txtCustExportLocation.Text))
            lblCustStatus.Text = "Getting Customers..."
            Application.DoEvents()
            Dim strQueryString As String = ""
            strQueryString = "select CustCode, Billto, Name, Address1, Address2, Address3, Pcode, DelAd1, DelAd2, DelAd3, DelPcode, "
            strQueryString = strQueryString & "Phone, Fax, mobile, Internet as Email, Area, RptCode, MktCode, Salesman, Cycle, PriceLvl, Courier, Terms "
            ' CustCode > '' leaves out customers whose code is empty or null.
            strQueryString = strQueryString & "from customer where CustCode > '' "

            If Trim(txtMktCode.Text) > "" Then
                ' The market code filter doubles single quotes in the same way as the product
                ' filters.
                strQueryString = strQueryString & " and (mktcode = '" & Trim(txtMktCode.Text).Replace("'", "''") & "')  "
            End If

            strQueryString = strQueryString & "Order by CustCode"

            Dim myDataSet As New DataSet
            myDataSet = pdb.GetDS(strQueryString, pbsDB, "Customer")

            If myDataSet.Tables.Count > 0 Then
                If myDataSet.Tables(0).Rows.Count > 0 Then
                    Dim fs As FileStream
                    Dim strFileName As String
                    Dim intcount As Integer
                    Dim intExportCount As Integer
                    strFileName = Trim(txtCustExportLocation.Text) & "\Customer.txt"
                    ' FileMode.Create replaces any existing Customer.txt in the folder.
                    fs = New FileStream(strFileName, FileMode.Create, System.IO.FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim strOut As New StreamWriter(fs)
                    Dim strValue As String
                    strValue = ""
                    intExportCount = 0
                    If chkExportCustHeaders.Checked Then
                        For intExportCount = 0 To myDataSet.Tables(0).Columns.Count - 1
                            strValue = strValue & myDataSet.Tables(0).Columns(intExportCount).ColumnName & ","
                        Next
                        ' Terms is the last column, so replacing "Terms," with "Terms" removes the
                        ' trailing comma from the header.
                        strOut.WriteLine(strValue.Replace("Terms,", "Terms"))
                    End If

                    'procecess values from dataset
                    strValue = ""
                    intcount = 0
                    Dim row As DataRow
                    For intcount = 0 To myDataSet.Tables(0).Rows.Count - 1
                        row = myDataSet.Tables(0).Rows(intcount)
                        ' As in the product loop, rows at multiples of ten do not update the
                        ' label.
                        If (intcount Mod 10) <> 0 Then
                            lblCustStatus.Text = "Exporting Customers: " & intcount & " of " & myDataSet.Tables(0).Rows.Count & " - " & myDataSet.Tables(0).Rows(intcount).Item("CustCode")
                            Application.DoEvents()
                        End If
                        strValue = Trim(CStr(row.Item("CustCode") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Billto") & "")) & ","
                        ' Commas are removed from the name and address fields only. Phone, email
                        ' and code fields are written as they are.
                        strValue = strValue & Trim(CStr(row.Item("Name") & "")).Replace(",", "") & ","
                        strValue = strValue & Trim(CStr(row.Item("Address1") & "")).Replace(",", "") & ","
                        strValue = strValue & Trim(CStr(row.Item("Address2") & "")).Replace(",", "") & ","
                        strValue = strValue & Trim(CStr(row.Item("Address3") & "")).Replace(",", "") & ","
                        strValue = strValue & Trim(CStr(row.Item("Pcode") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("DelAd1") & "")).Replace(",", "") & ","
                        strValue = strValue & Trim(CStr(row.Item("DelAd2") & "")).Replace(",", "") & ","
                        strValue = strValue & Trim(CStr(row.Item("DelAd3") & "")).Replace(",", "") & ","
                        strValue = strValue & Trim(CStr(row.Item("DelPcode") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Phone") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Fax") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Mobile") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Email") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Area") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("RptCode") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("MktCode") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Salesman") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Cycle") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("PriceLvl") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Courier") & "")) & ","
                        strValue = strValue & Trim(CStr(row.Item("Terms") & ""))

                        ' Line breaks, for example inside address text, are removed so each
                        ' customer stays on a single line.
                        strValue = strValue.Replace(vbLf, "").Replace(vbCr, "")
                        strOut.WriteLine(strValue)
                        strValue = ""
                    Next
                    ' Closing the writer flushes its buffered lines into the file and closes the
                    ' underlying stream.
                    strOut.Close()
                    lblCustStatus.Text = "Completed Export...  Total Lines: " & myDataSet.Tables(0).Rows.Count
                    Application.DoEvents()
                Else
                    MsgBox("No Customers to Export...", MsgBoxStyle.Exclamation)
                    lblCustStatus.Text = "No Customers to Export..."
                    Application.DoEvents()
                End If
            Else
                MsgBox("Error reading Customer Table...", MsgBoxStyle.Exclamation)
                lblCustStatus.Text = "Error reading Customer Table..."
                Application.DoEvents()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            lblCustStatus.Text = ex.Message
            Application.DoEvents()
        End Try
        Call LoadingFinished()
        btnExportCustomers.Enabled = True
    End Sub

End Class
