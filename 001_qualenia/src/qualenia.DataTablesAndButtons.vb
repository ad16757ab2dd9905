' Builds the empty DataTable layouts used for stock lines, customers, multi-order imports and
' carrier export files. It also files processed order files into status folders and handles the
' form's buttons for opening folders, viewing the log, listing orders, preparing the print dialog,
' stopping processing, revealing a hidden tab and starting login. Two controls are shared state:
' cboOrderDef.Text picks columns and behaviour in several methods, and txtOrderImportLocation.Text
' is the base folder for both listing and filing orders. The table builders only define columns,
' so every caller must fill the rows.
Imports DraleRex.POS13
Imports System.IO
Imports PeachDBServer.PBS
Imports qualenia.share

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns a table named "Stktrans" with columns but no rows. Quantities, prices and costs are
    ''' Double, while Disc is String, so a discount can be held as text rather than a number. The
    ''' column order follows the order of the Add calls.
    ''' </summary>
    Private Function CreateStktransDT() As DataTable
        Dim dt As New DataTable("Stktrans")
        Dim strType As Type = Type.GetType("System.String")
        Dim dblType As Type = Type.GetType("System.Double")

        dt.Columns.Add("UID", dblType)
        dt.Columns.Add("Lne", dblType)
        dt.Columns.Add("Part", strType)
        dt.Columns.Add("RefPart", strType)
        dt.Columns.Add("Description", strType)
        dt.Columns.Add("Status", strType)
        dt.Columns.Add("Ord", dblType)
        dt.Columns.Add("Supp", dblType)
        dt.Columns.Add("B/O", dblType)
        dt.Columns.Add("RefPrice", dblType)
        dt.Columns.Add("Disc", strType)
        dt.Columns.Add("Price", dblType)
        dt.Columns.Add("Nett", dblType)
        dt.Columns.Add("StoreID", strType)
        dt.Columns.Add("Cost", dblType)

        Return dt
    End Function
    ''' <summary>
    ''' Unlike the other builders, this returns exactly one row, with every String column set to ""
    ''' and every Double column set to 0. Callers can therefore write into Rows(0) and read back
    ''' without meeting DBNull.
    ''' </summary>
    Private Function CreateCustomerDT() As DataTable
        'ClientUID,CustCode,Name,Address1,Address2,Address3,PCode,Phone
        Dim dt As New DataTable("Customer")
        Dim strType As Type = Type.GetType("System.String")
        Dim dblType As Type = Type.GetType("System.Double")
        Dim blnType As Type = Type.GetType("System.Boolean")
        Dim dr As DataRow

        dt.Columns.Add("UID", dblType)
        dt.Columns.Add("CustCode", strType)
        dt.Columns.Add("Name", strType)
        dt.Columns.Add("Address1", strType)
        dt.Columns.Add("Address2", strType)
        dt.Columns.Add("Address3", strType)
        dt.Columns.Add("PCode", strType)
        dt.Columns.Add("Phone", strType)
        dt.Columns.Add("Fax", strType)
        dt.Columns.Add("Mobile", strType)
        dt.Columns.Add("Internet", strType)
        dt.Columns.Add("RptCode", strType)
        dt.Columns.Add("Drawer", strType)
        dt.Columns.Add("GSTExempt", strType)
        dt.Columns.Add("BillTo", strType)

        ' UCase makes the match ignore case, so "ChannelAdvisor" also adds the four delivery
        ' columns. That gives 19 columns for this definition and 15 for any other.
        If UCase(cboOrderDef.Text) = "CHANNELADVISOR" Then
            dt.Columns.Add("DelAd1", strType)
            dt.Columns.Add("DelAd2", strType)
            dt.Columns.Add("DelAd3", strType)
            dt.Columns.Add("DelPCode", strType)
        End If

        ' NewRow starts every field as DBNull. The row is added first, so the loop below can
        ' address it as Rows(0).
        dr = dt.NewRow()
        dt.Rows.Add(dr)

        ' Every column added above is String or Double, so the two checks give every column a
        ' default. Comparing with Is works because the runtime returns one Type object per type.
        For Each dc As DataColumn In dt.Columns
            If dc.DataType Is Type.GetType("System.String") Then dt.Rows(0)(dc.ColumnName) = ""
            If dc.DataType Is Type.GetType("System.Double") Then dt.Rows(0)(dc.ColumnName) = 0
        Next

        Return dt
    End Function

    ''' <summary>
    ''' The multi-order table has 33 columns, all String, including Quantity, prices and dates. Any
    ''' numeric or date conversion must therefore happen wherever these values are read.
    ''' </summary>
    Private Function CreateMultiEBAYOrdersDT() As DataTable
        Dim dt As New DataTable("MultiOrders")
        Dim strType As Type = Type.GetType("System.String")

        dt.Columns.Add("SalesRecordNumber", strType)
        dt.Columns.Add("UserID", strType)
        dt.Columns.Add("BuyerFullname", strType)
        dt.Columns.Add("BuyerPhoneNumber", strType)
        dt.Columns.Add("BuyerEmail", strType)
        dt.Columns.Add("BuyerAddress1", strType)
        dt.Columns.Add("BuyerAddress2", strType)
        dt.Columns.Add("BuyerCity", strType)
        dt.Columns.Add("BuyerState", strType)
        dt.Columns.Add("BuyerPostcode", strType)
        dt.Columns.Add("BuyerCountry", strType)
        dt.Columns.Add("OrderID", strType)
        dt.Columns.Add("ItemID", strType)
        dt.Columns.Add("TransactionID", strType)
        dt.Columns.Add("ItemTitle", strType)
        dt.Columns.Add("Quantity", strType)
        dt.Columns.Add("SalePrice", strType)
        dt.Columns.Add("PostageandHandling", strType)
        dt.Columns.Add("SalesTax", strType)
        dt.Columns.Add("Insurance", strType)
        dt.Columns.Add("TotalPrice", strType)
        dt.Columns.Add("PaymentMethod", strType)
        dt.Columns.Add("PayPalTransactionID", strType)
        dt.Columns.Add("SaleDate", strType)
        dt.Columns.Add("CheckoutDate", strType)
        dt.Columns.Add("PaidonDate", strType)
        dt.Columns.Add("PostedonDate", strType)
        dt.Columns.Add("PostageService", strType)
        dt.Columns.Add("FeedbackLeft", strType)
        dt.Columns.Add("FeedbackReceived", strType)
        dt.Columns.Add("NotestoYourself", strType)
        dt.Columns.Add("CustomLabel", strType)
        dt.Columns.Add("VariationDetails", strType)

        Return dt
    End Function

    ''' <summary>
    ''' The layout depends on the lowercased definition name: "neto" gives 27 columns, "netoman"
    ''' gives 25 with space-separated names, and any other name returns a table with no columns at
    ''' all.
    ''' </summary>
    Private Function CreateMultiNetoOrdersDT() As DataTable
        Dim dt As New DataTable("MultiOrders")
        Dim strType As Type = Type.GetType("System.String")

        If LCase(cboOrderDef.Text) = "neto" Then
            dt.Columns.Add("OrderID", strType)
            dt.Columns.Add("TransactionID", strType)
            dt.Columns.Add("OrderCreatedDate", strType)
            dt.Columns.Add("BuyerID", strType)
            dt.Columns.Add("BuyerName", strType)
            dt.Columns.Add("BuyerEmail", strType)
            dt.Columns.Add("Address1", strType)
            dt.Columns.Add("Address2", strType)
            dt.Columns.Add("City", strType)
            dt.Columns.Add("StateOrProvince", strType)
            dt.Columns.Add("PostalCode", strType)
            dt.Columns.Add("Country", strType)
            dt.Columns.Add("DelAddress1", strType)
            dt.Columns.Add("DelAddress2", strType)
            dt.Columns.Add("DelCity", strType)
            dt.Columns.Add("DelStateOrProvince", strType)
            dt.Columns.Add("DelPostalCode", strType)
            dt.Columns.Add("DelCountry", strType)
            dt.Columns.Add("ItemId", strType)
            dt.Columns.Add("ItemName", strType)
            dt.Columns.Add("FreightCharge", strType)
            dt.Columns.Add("Quantity", strType)
            dt.Columns.Add("Price", strType)
            dt.Columns.Add("Cost", strType)
            dt.Columns.Add("PaymentMethod", strType)
            dt.Columns.Add("Shipping", strType)
            dt.Columns.Add("GSTEligible", strType)
        End If

        ' This test and the one above cannot both be true, so at most one set of columns is ever
        ' added.
        If LCase(cboOrderDef.Text) = "netoman" Then
            dt.Columns.Add("Order ID", strType)
            dt.Columns.Add("Ship First Name", strType)
            dt.Columns.Add("Ship Last Name", strType)
            dt.Columns.Add("Ship Company", strType)
            dt.Columns.Add("Ship Address 1", strType)
            dt.Columns.Add("Ship Address 2", strType)
            dt.Columns.Add("Ship City", strType)
            dt.Columns.Add("Ship State", strType)
            dt.Columns.Add("Ship Postcode", strType)
            dt.Columns.Add("Ship Country", strType)
            dt.Columns.Add("Shipping Method", strType)
            dt.Columns.Add("SKU", strType)
            dt.Columns.Add("Quantity", strType)
            dt.Columns.Add("Tax Inclusive", strType)
            dt.Columns.Add("Item Unit Price", strType)
            dt.Columns.Add("Total Shipping Cost", strType)
            dt.Columns.Add("Payment Method", strType)
            dt.Columns.Add("Amount Paid", strType)
            dt.Columns.Add("Sales Channel", strType)
            dt.Columns.Add("Delivery Instruction", strType)
            dt.Columns.Add("Date Invoiced", strType)
            dt.Columns.Add("Purchase Order ID", strType)
            dt.Columns.Add("Username", strType)
            dt.Columns.Add("Customer Email", strType)
            dt.Columns.Add("Ship Phone", strType)
        End If

        Return dt
    End Function
    ''' <summary>
    ''' Builds 32 String columns whose names contain spaces. Any code reading them must use these
    ''' exact strings.
    ''' </summary>
    Private Function CreateMultiChannelAdvisorOrdersDT() As DataTable
        Dim dt As New DataTable("MultiOrders")
        Dim strType As Type = Type.GetType("System.String")

        dt.Columns.Add("ChannelAdvisor Order ID", strType)
        dt.Columns.Add("Order Date", strType)
        dt.Columns.Add("Site Name", strType)
        dt.Columns.Add("Order Total", strType)
        dt.Columns.Add("Total Tax Price", strType)
        dt.Columns.Add("Site Order ID", strType)
        dt.Columns.Add("Billing First Name", strType)
        dt.Columns.Add("Billing Last Name", strType)
        dt.Columns.Add("Billing Address Line 1", strType)
        dt.Columns.Add("Billing Address Line 2", strType)
        dt.Columns.Add("Billing City", strType)
        dt.Columns.Add("Billing State or Province", strType)
        dt.Columns.Add("Billing Postal Code", strType)
        dt.Columns.Add("Billing Country", strType)
        dt.Columns.Add("Billing Day Phone", strType)
        dt.Columns.Add("Billing Evening Phone", strType)
        dt.Columns.Add("Buyer", strType)
        dt.Columns.Add("Shipping First Name", strType)
        dt.Columns.Add("Shipping Last Name", strType)
        dt.Columns.Add("Shipping Address Line 1", strType)
        dt.Columns.Add("Shipping Address Line 2", strType)
        dt.Columns.Add("Shipping City", strType)
        dt.Columns.Add("Shipping State or Province", strType)
        dt.Columns.Add("Shipping Postal Code", strType)
        dt.Columns.Add("Shipping Day Phone", strType)
        dt.Columns.Add("Shipping Evening Phone", strType)
        dt.Columns.Add("Total Shipping Price", strType)
        dt.Columns.Add("Total Shipping Tax", strType)
        dt.Columns.Add("Title", strType)
        dt.Columns.Add("SKU", strType)
        dt.Columns.Add("Unit Price", strType)
        dt.Columns.Add("Quantity", strType)

        Return dt
    End Function
    ''' <summary>
    ''' All three carrier tables share the table name "POSTAL", so code that works by table name
    ''' treats them alike. These 17 columns follow the file order listed below.
    ''' </summary>
    Private Function CreatePostalDT_AusPost() As DataTable
        Dim dt As New DataTable("POSTAL")
        Dim strType As Type = Type.GetType("System.String")

        '   In order of the fields to the Australia Post File
        '  merchantCnsgneeCode,cnsgneeName,cnsgneeBusName,
        '  cnsgneeAddrLine1,cnsgneeAddrLine2,cnsgneeAddrLine3,cnsgneeAddrLine4,
        '  cnsgneeSuburb,cnsgneeStateCode,cnsgneePcode,cnsgneeCntryCode,
        '  cnsgneeFaxNbr,cnsgneePhoneNbr,cnsgneeMobile,cnsgneeEmail,
        '  cnsgneeDelivyInstrn,cnsgneeCmnts
        dt.Columns.Add("merchantCnsgneeCode", strType)
        dt.Columns.Add("cnsgneeName", strType)
        dt.Columns.Add("cnsgneeBusName", strType)
        dt.Columns.Add("cnsgneeAddrLine1", strType)
        dt.Columns.Add("cnsgneeAddrLine2", strType)
        dt.Columns.Add("cnsgneeAddrLine3", strType)
        dt.Columns.Add("cnsgneeAddrLine4", strType)
        dt.Columns.Add("cnsgneeSuburb", strType)
        dt.Columns.Add("cnsgneeStateCode", strType)
        dt.Columns.Add("cnsgneePcode", strType)
        dt.Columns.Add("cnsgneeCntryCode", strType)
        dt.Columns.Add("cnsgneeFaxNbr", strType)
        dt.Columns.Add("cnsgneePhoneNbr", strType)
        dt.Columns.Add("cnsgneeMobile", strType)
        dt.Columns.Add("cnsgneeEmail", strType)
        dt.Columns.Add("cnsgneeDelivyInstrn", strType)
        dt.Columns.Add("cnsgneeCmnts", strType)


        Return dt
    End Function
    ''' <summary>
    ''' Builds 14 columns, including the placeholder "City N/A". It keeps its place in the column
    ''' order even though, as noted below, the city is not sent.
    ''' </summary>
    Private Function CreatePostalDT_Fastways() As DataTable
        Dim dt As New DataTable("POSTAL")
        Dim strType As Type = Type.GetType("System.String")

        '   In order of the fields to the Fastways Post File
        '   Account_Number,Company_Name,Contact_Name,
        '   Address_1,Address_2,Suburb,City N/A,Postcode,
        '   Phone,Mobile,Email_Address,
        '   Special_Instructions_1,Special_Instructions_2,Special_Instructions_3,
        dt.Columns.Add("Account_Number", strType)
        dt.Columns.Add("Company_Name", strType)
        dt.Columns.Add("Contact_Name", strType)
        dt.Columns.Add("Address_1", strType)
        dt.Columns.Add("Address_2", strType)
        dt.Columns.Add("Suburb", strType)        'City is left out of Fastways Post File. It is linked on the FW end to the Suburb
        dt.Columns.Add("City N/A", strType)
        dt.Columns.Add("Postcode", strType)
        dt.Columns.Add("Phone", strType)
        dt.Columns.Add("Mobile", strType)
        dt.Columns.Add("Email_Address", strType)
        dt.Columns.Add("Special_Instructions_1", strType)
        dt.Columns.Add("Special_Instructions_2", strType)
        dt.Columns.Add("Special_Instructions_3", strType)
        Return dt
    End Function


    ''' <summary>
    ''' Builds 20 String columns for the third carrier layout, in the order added here.
    ''' </summary>
    Private Function CreatePostalDT_DHL() As DataTable
        Dim dt As New DataTable("POSTAL")
        Dim strType As Type = Type.GetType("System.String")

        dt.Columns.Add("NickName", strType)
        dt.Columns.Add("Contact", strType)
        dt.Columns.Add("Company", strType)
        dt.Columns.Add("City", strType)
        dt.Columns.Add("State", strType)
        dt.Columns.Add("Country", strType)
        dt.Columns.Add("Shipper/Recipient", strType)
        dt.Columns.Add("Address1", strType)
        dt.Columns.Add("Address2", strType)
        dt.Columns.Add("Address3", strType)
        dt.Columns.Add("Postal Code", strType)
        dt.Columns.Add("Phone", strType)
        dt.Columns.Add("Fax", strType)
        dt.Columns.Add("Email", strType)
        dt.Columns.Add("Tax Id", strType)
        dt.Columns.Add("Extension", strType)
        dt.Columns.Add("Bill Account Number", strType)
        dt.Columns.Add("Suburb", strType)
        dt.Columns.Add("CNPJ/CPF Tax Type", strType)
        dt.Columns.Add("CNPJ/CPF Tax Id", strType)
        Return dt
    End Function

    ''' <summary>
    ''' Moves an order file out of the import folder. The destination is either a full path or a
    ''' code: "#0" History, "#1" Error\Duplicate, "#2" Error\TooOld, "#3" Error\BadFormat, "#4"
    ''' Error\Deleted, "#E" Original. Any other text is used as the path itself. For example,
    ''' C:\in\Order1.CSV with "#0" and import location C:\imp ends up at C:\imp\History\order1.csv.
    ''' The target folder must already exist, because File.Move throws if it does not.
    ''' </summary>
    Public Sub fileOrderAway(ByVal FullFileNamePath As String, ByVal destination As String)
        Dim FileName As String = IO.Path.GetFileName(FullFileNamePath)

        ' Trim applies to the whole joined path, so it strips only spaces at the very start and
        ' end.
        If destination = "#0" Then destination = Trim(txtOrderImportLocation.Text & "\History\" & FileName)
        If destination = "#1" Then destination = Trim(txtOrderImportLocation.Text & "\Error\Duplicate\" & FileName)
        ' For the "neto" definition, a too-old file is not moved at all and stays where it was.
        If destination = "#2" Then
            If LCase(cboOrderDef.Text) = "neto" Then
                Return
            Else
                destination = Trim(txtOrderImportLocation.Text & "\Error\TooOld\" & FileName)
            End If
        End If
        If destination = "#3" Then destination = Trim(txtOrderImportLocation.Text & "\Error\BadFormat\" & FileName)
        If destination = "#4" Then destination = Trim(txtOrderImportLocation.Text & "\Error\Deleted\" & FileName)
        If destination = "#E" Then destination = Trim(txtOrderImportLocation.Text & "\Original\" & FileName)

        ' Only the file name is lowercased (the folders keep their case, as Linux paths need), so
        ' the .csv and .txt replaces below find the extension whatever its case.
        destination = IO.Path.Combine(IO.Path.GetDirectoryName(destination), LCase(IO.Path.GetFileName(destination)))

        ' When a file already has that name, it is renamed first so the incoming file can take the
        ' plain name. For example, order1.csv becomes order1_<current ticks>.csv.
        If File.Exists(destination) = True Then
            File.Move(destination, destination.Replace(".csv", "_" & Now.Ticks & ".csv").Replace(".txt", "_" & Now.Ticks & ".txt"))
        End If

        ' This throws if the source is gone or the target folder is missing. Nothing here catches
        ' the error, so it passes to the caller.
        File.Move(FullFileNamePath, destination)

    End Sub

    Private Sub btnOpenProduct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenProduct.Click
        ' Opens the product export folder without checking for a blank path, unlike the orders
        ' button below.
        openWithDesktop(txtProdExportLocation.Text)
    End Sub


    Private Sub btnOpenOrders_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenOrders.Click
        ' Appending "" turns Nothing into "", and any non-empty string compares greater than "".
        ' The folder is therefore opened only when a location has been entered.
        If (Trim(txtOrderImportLocation.Text & "")) > "" Then openWithDesktop(txtOrderImportLocation.Text)
    End Sub

    Private Sub btnOpenCustomer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenCustomer.Click
        openWithDesktop(txtCustExportLocation.Text)
    End Sub

    ''' <summary>
    ''' Opens a folder or file with the desktop's program for it. On Linux Process.Start cannot
    ''' open a folder or a document by itself, so the desktop's opener xdg-open is run with it.
    ''' </summary>
    Public Sub openWithDesktop(ByVal target As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            ' The path is wrapped in quotes so that spaces do not split it into several arguments.
            ' Backslashes become slashes so Windows-style settings still resolve on Linux.
            System.Diagnostics.Process.Start("xdg-open", """" & target.Replace("\", "/") & """")
        Else
            System.Diagnostics.Process.Start(target)
        End If
    End Sub

    Private Sub btnViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewLog.Click
        ' The log dialog gets a copy of the status text taken at this moment. Later status changes
        ' do not show until the button is pressed again.
        viewLogfile.txtOrderStatus.Text = txtOrderStatus.Text
        ' Setting SelectionStart to 0 puts the caret at the start, so the dialog opens showing the
        ' first lines of the log.
        viewLogfile.txtOrderStatus.SelectionStart = 0

        viewLogfile.ShowDialog()
    End Sub

    ''' <summary>
    ''' Lists only the files directly in the import folder, not subfolders, so files already moved
    ''' into History or Error do not appear. The count includes every file, whatever its type. There
    ''' is no Try here, so a blank or missing folder makes GetFiles throw.
    ''' </summary>
    Private Sub lblViewOrders_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblViewOrders.Click
        Dim folder As String = ""
        Dim filePath As String
        Dim fileName As String
        Dim i As Integer = 0
        Dim files() As String = Directory.GetFiles(Trim(txtOrderImportLocation.Text))

        ViewOrders.lblFileCount.Text = "Total Orders: " & files.Length
        ' DoEvents lets the count label repaint before the list is filled, which can be slow for a
        ' large folder.
        Application.DoEvents()

        ViewOrders.ListBox1.Items.Clear()
        For Each filePath In files
            fileName = IO.Path.GetFileName(filePath)
            ViewOrders.ListBox1.Items.Add(fileName)
        Next

        ViewOrders.txtViewOrder.Clear()

        ViewOrders.ShowDialog()
    End Sub

    ''' <summary>
    ''' Fills the print dialog's salesman and area lists from the database, then shows it. Clearing
    ''' both lists first stops repeated clicks from adding duplicate entries. The cursor is reset
    ''' and the dialog shown after the Catch, so the dialog still opens when loading fails, holding
    ''' only the "(All ...)" entries.
    ''' </summary>
    Private Sub btnPrintOrders_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrintOrders.Click
        Try

            Me.Cursor = Cursors.WaitCursor
            establishDBConnection()

            PrintOrders.cboOrdSman.Items.Clear()
            PrintOrders.cboOrdArea.Items.Clear()
            PrintOrders.cboOrdSman.Items.Add("(All Salesman)")
            PrintOrders.cboOrdArea.Items.Add("(All Areas)")
            PrintOrders.cboOrdSman.SelectedIndex = 0
            PrintOrders.cboOrdArea.SelectedIndex = 0

            ' The dialog's radio buttons are copied before the hidden-panel check below. The
            ' dialog therefore gets the main form's state as it was, not the forced Order choice.
            PrintOrders.radOrder.Checked = radOrder.Checked
            PrintOrders.radInvoice.Checked = radInvoice.Checked

            If pnlTransType.Visible = False Then
                ' When the transaction-type panel is hidden, the main form falls back to Order, so
                ' later processing does not depend on a choice the user cannot see.
                radOrder.Checked = True
            End If

            Dim ds As New DataSet
            Dim r As DataRow
            Dim i As Integer

            i = 0
            ' The filter skips rows whose code sorts at or before '.', such as empty codes. Each
            ' kept row appears in the list as "Code - Name".
            ds = pdb.GetDS("Select Code, Name from Salesman where code > '.'", pbsDB, "Salesman")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        r = ds.Tables(0).Rows(i)
                        PrintOrders.cboOrdSman.Items.Add(r("Code") & " - " & r("Name"))

                        Dim printmatch As String
                        ' The salesman to preselect is chosen by the order definition name,
                        ' compared with the code column below.
                        printmatch = cboOrderDef.Text
                        ' The dorvabex definition selects the eBay salesman. Every other
                        ' definition matches a salesman whose code equals the definition name.
                        If LCase(cboOrderDef.Text) = "dorvabex" Then
                            printmatch = "eBay"
                        End If
                        If r("code") = printmatch Then
                            ' Index 0 is "(All Salesman)", so data row i sits at item i + 1. For
                            ' example, the third row (i = 2) selects item 3. If several codes
                            ' match, the last one wins; if none match, "(All Salesman)" stays
                            ' selected.
                            PrintOrders.cboOrdSman.SelectedIndex = i + 1
                        End If
                    Next
                End If
            End If

            ds = New DataSet
            ' A fresh query fills the area list the same way. No area is preselected, so "(All
            ' Areas)" stays chosen.
            ds = pdb.GetDS("Select Area, Name from CsgnArea where area > '.'", pbsDB, "CsgnArea")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        r = ds.Tables(0).Rows(i)
                        PrintOrders.cboOrdArea.Items.Add(r("Area") & " - " & r("Name"))
                    Next
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Me.Cursor = Cursors.Default
        PrintOrders.ShowDialog()
    End Sub

    Private Sub btnStopProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopProcess.Click
        ' Only sets the shared StopOrderProcess flag; DoEvents lets pending window messages run
        ' straight after.
        StopOrderProcess = True
        Application.DoEvents()
    End Sub

    Private Sub txtBusinessName_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtBusinessName.MouseDoubleClick
        Dim pw As String

        ' The tab is added only while tabMissing is True. Clearing it afterwards stops a second
        ' double-click from adding the same tab again.
        If tabMissing Then
            ' The input is lowercased before the comparison, so the entry is matched whatever its
            ' case. Cancelling the box returns "", which never matches.
            pw = LCase(InputBox("Enter password to see the converted order in the datagrid...", "Testing"))

            If pw = "test" Then
                TabControl1.Controls.Add(hiddenTab)
                TabControl1.SelectTab(hiddenTab)
                tabMissing = False
            End If

        End If

    End Sub

    Private Sub txtLoginLcn_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtLoginLcn.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Pressing Enter in this box runs StartLogin.
            StartLogin()
        End If
    End Sub

    ''' <summary>
    ''' Appending "" turns Nothing into "" before trimming, so the caller always gets a String. The
    ''' result is stored back in the Object parameter and converted to String on return.
    ''' </summary>
    Public Function xtrim(ByVal s As Object) As String
        s = Trim(s & "")
        Return s
    End Function

End Class
