Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.OleDb
Imports System.IO.File
Imports System.IO.StringReader
Imports System.Net
Imports System.Text
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports GemBox.Spreadsheet
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region "OSCAR"

    ''' <summary>
    ''' Builds a parts list for one vehicle group and subgroup from the Oscar parts web service,
    ''' prices each part and returns the list as a DX string; errors come back as a string starting
    ''' with "!". The parts are first filtered by fluid subcategory (only when the subgroup ID
    ''' contains "*") and by the Brand table's DisplayOnline flag. Next a row-aligned helper table
    ''' is serialised and sent to one or more pricing sources: local GetProductPADX, a remote
    ''' dralerex.aspx POST, or a reference location. Their answers are copied back into the pbs* and
    ''' pol* columns by row index. Each row then gets a status code, and the list is sorted by
    ''' subcategory, status and original position.
    ''' </summary>
    Public Function getOscarVehiclePartsDX(ByVal vehicleID As String, ByVal groupID As String, ByVal subgroupID As String, ByVal dbLocation As String, ByVal custCode As String, ByVal rebateYN As Boolean, ByVal POLServerIP As String, ByVal LocalDBLocation As String, ByVal LocalCustCode As String) As String
        ' Callers use a leading "!" to mean failure, so a read-lock refusal is passed back
        ' unchanged before any web service or database work starts.
        Dim lockStatus As String = getLockStatus(dbLocation, "READ")

        If Mid(lockStatus, 1, 1) = "!" Then
            getOscarVehiclePartsDX = lockStatus
            Exit Function
        End If

        Dim result As String = ""
        Dim oscarWS As New OscarWS.TeltenixASPwebservice
        ' This is a process-wide ServicePointManager setting, so every later HTTP post in this
        ' function sends its body without waiting for a 100-Continue reply.
        System.Net.ServicePointManager.Expect100Continue = False
        Dim checkBrandStock As Boolean = True

        ' A "*" anywhere in the subgroup ID is a flag, not part of the number: "12*" becomes
        ' subgroup 12 with the fluid-subcategory filter below switched on.
        If InStr(subgroupID, "*") > 0 Then
            checkBrandStock = False
            subgroupID = subgroupID.Replace("*", "")
        End If

        ' Val reads only the leading digits, so a vehicle ID such as "123_4" gives 123 here, and a
        ' non-numeric group ID gives 0 rather than an error.
        Dim vehid As Integer = Val(vehicleID)
        Dim grpid As Integer = Val(groupID)
        Dim subgrpid As Integer
        Try
            ' Unlike the other IDs, a subgroup that is not an integer (after the "*" is removed)
            ' is rejected, and the conversion message is returned with the "!" prefix.
            subgrpid = CInt(subgroupID)
        Catch ex As Exception
            getOscarVehiclePartsDX = "!" & ex.Message : Exit Function
        End Try

        Dim partsDT As New DataTable
        Dim pblDT As New DataTable
        Dim prevPriceDT As New DataTable

        ' getOscarUser gets the full ID, including any "_" suffix; oscarUser and oscarPwd, used in
        ' the service call below, are read only after it has returned True.
        If getOscarUser(vehicleID) = False Then
            getOscarVehiclePartsDX = "!OWS User Details not found..." : Exit Function
        End If

        vehicleID = vehicleID.Split("_")(0)
        ' The first replacement is undone by the second, so the net effect is that "^" and "&"
        ' both end up as "^" and "<" becomes "`".
        custCode = custCode.Replace("^", "&").Replace("&", "^").Replace("<", "`")

        Try
            Dim stop_watch As New Stopwatch
            stop_watch.Start()
            partsDT = oscarWS.PartsListC(oscarUser, oscarPwd, vehid, grpid, subgrpid, 0, "", "", custCode).Tables(0)
            ' DisplayOnline is a scratch flag; both filters below set it per row and then keep
            ' only rows where it is true.
            partsDT.Columns.Add("DisplayOnline", GetType(Boolean))


            Dim subgroupDesc As String = ""

            If checkBrandStock = False Then
                Dim cdv1 As DataView = partsDT.DefaultView
                ' Each row starts visible, and any row whose subcategory description contains one
                ' of the fluid names is hidden.
                For r As Integer = 0 To partsDT.Rows.Count - 1

                    partsDT.Rows(r).Item("DisplayOnline") = True
                    subgroupDesc = partsDT.Rows(r).Item("subcatdescription")
                    If InStr(subgroupDesc, "Engine Oil") > 0 _
                                        Or InStr(subgroupDesc, "Brake Fluid") > 0 _
                                        Or InStr(subgroupDesc, "Auto Transmission Fluid") > 0 _
                                        Or InStr(subgroupDesc, "Manual Trans Oil") > 0 _
                                        Or InStr(subgroupDesc, "Engine Coolant / Antifreeze Fluid") > 0 Then
                        partsDT.Rows(r).Item("DisplayOnline") = False
                    End If
                Next
                cdv1 = partsDT.DefaultView
                cdv1.RowFilter = "DisplayOnline = true"
                ' ToTable builds a new table holding only the visible rows, so partsDT is
                ' replaced, and later row indexes refer to the filtered list.
                partsDT = cdv1.ToTable
            End If

            Dim cBname As String = ""
            Dim rBrand As String = "Select * from Brand order by Code"
            Dim pblDS As DataSet = GetPBSData(rBrand, "Brand", dbLocation)
            ' If the Brand query fails (its DataSetName starts with "!") or returns nothing, the
            ' brand filter is skipped and every part stays in the list.
            If Mid(pblDS.DataSetName, 1, 1) <> "!" Then
                If pblDS.Tables.Count > 0 Then
                    pblDT = pblDS.Tables(0)
                    Dim pblDV As DataView = pblDT.DefaultView
                    ' The view is sorted by Name so FindRows can match each part's BrandNotes
                    ' against brand names; the first matching brand decides visibility.
                    pblDV.Sort = "Name"
                    If pblDT.Rows.Count > 0 Then
                        Dim cdv1 As DataView
                        For r As Integer = 0 To partsDT.Rows.Count - 1
                            ' Parts whose brand is not found in the Brand table stay visible; a
                            ' matched brand copies its own DisplayOnline value onto the part.
                            partsDT.Rows(r).Item("DisplayOnline") = True
                            cBname = partsDT.Rows(r).Item("BrandNotes")
                            Dim currRow() As DataRowView = pblDV.FindRows(cBname)
                            If currRow.Length > 0 Then
                                partsDT.Rows(r).Item("DisplayOnline") = currRow(0).Item("DisplayOnline")
                            End If
                        Next
                        cdv1 = partsDT.DefaultView
                        cdv1.RowFilter = "DisplayOnline = true"
                        partsDT = cdv1.ToTable
                    End If
                End If
            End If

            stop_watch.Stop()
            ' The result columns are added only after filtering, because each ToTable call above
            ' creates a new table and the filtering passes do not need these columns.
            partsDT.Columns.Add("pbsPart", GetType(String))
            partsDT.Columns.Add("pbsRefPrice", GetType(Double))
            partsDT.Columns.Add("pbsPrice", GetType(Double))
            partsDT.Columns.Add("pbsCost", GetType(Double))
            partsDT.Columns.Add("pbsInStkQty", GetType(String))
            partsDT.Columns.Add("pbsAvailable", GetType(String))
            partsDT.Columns.Add("pbsSupplier", GetType(String))

            partsDT.Columns.Add("polPart", GetType(String))
            partsDT.Columns.Add("polRefPrice", GetType(Double))
            partsDT.Columns.Add("polPrice", GetType(Double))
            partsDT.Columns.Add("polCost", GetType(Double))
            partsDT.Columns.Add("polInStkQty", GetType(String))
            partsDT.Columns.Add("polAvailable", GetType(String))
            partsDT.Columns.Add("polSupplier", GetType(String))
            partsDT.Columns.Add("polSKU", GetType(String))
            partsDT.Columns.Add("polCategory", GetType(String))
            partsDT.Columns.Add("polSubCategory", GetType(String))
            partsDT.Columns.Add("polPackSize", GetType(String))
            partsDT.Columns.Add("polUnitSale", GetType(String))
            partsDT.Columns.Add("Lne", GetType(Double))
            partsDT.Columns.Add("Status", GetType(String))

            ' cldt1 holds one row per part in the same order as partsDT; every copy loop below
            ' reads row n of the pricing result into row n of partsDT, so each pricing call must
            ' return the same rows in the same order.
            Dim cldt1 As New DataTable
            cldt1.Columns.Add("Part")
            cldt1.Columns.Add("BarCode")
            cldt1.Columns.Add("SKU")
            cldt1.Columns.Add("Brand")
            cldt1.Columns.Add("Supplier")
            cldt1.Columns.Add("RefPrice")
            cldt1.Columns.Add("Price")
            cldt1.Columns.Add("Cost")
            cldt1.Columns.Add("InStkQty")
            cldt1.Columns.Add("Available")
            cldt1.Columns.Add("Category")
            cldt1.Columns.Add("SubCategory")
            cldt1.Columns.Add("PackSize")
            cldt1.Columns.Add("UnitSale")
            Dim indx As Integer = 0
            For n As Integer = 0 To partsDT.Rows.Count - 1
                Dim crow As DataRow = cldt1.NewRow
                crow("Part") = partsDT.Rows(n).Item("PartNo")
                crow("BarCode") = partsDT.Rows(n).Item("BarCode")
                crow("SKU") = partsDT.Rows(n).Item("SKU")
                crow("Brand") = partsDT.Rows(n).Item("BrandNotes")
                cldt1.Rows.Add(crow)
            Next

            ' The pricing fields are sent blank so the DX payload carries only part identity (part
            ' number, barcode, SKU, brand) for the pricing source to fill in.
            For n As Integer = 0 To cldt1.Rows.Count - 1
                cldt1.Rows(n).Item("RefPrice") = ""
                cldt1.Rows(n).Item("Price") = ""
                cldt1.Rows(n).Item("Cost") = ""
                cldt1.Rows(n).Item("InStkQty") = ""
                cldt1.Rows(n).Item("Available") = ""
                cldt1.Rows(n).Item("PackSize") = ""
                cldt1.Rows(n).Item("UnitSale") = ""
            Next

            Dim dxdt1 As String = CreateDXFromDataTable(cldt1, 0.0)
            ' The same "&" to "^" and "<" to "`" substitution as for the customer code is applied
            ' to the payload and the local location before they are passed on.
            dxdt1 = dxdt1.Replace("&", "^").Replace("<", "`")
            LocalDBLocation = LocalDBLocation.Replace("&", "^").Replace("<", "`")
            ' With a local database, local pricing fills the pbs* columns and a remote server may
            ' fill the pol* columns; without one, pricing from dbLocation fills the pol* columns
            ' directly.
            If Not LocalDBLocation = "" Then
                dxdt1 = GetProductPADX(dxdt1, "", LocalCustCode, "", LocalDBLocation, rebateYN, False)
                cldt1 = CreateDataTableFromDX(dxdt1)
                For n As Integer = 0 To partsDT.Rows.Count - 1
                    partsDT.Rows(n).Item("PBSRefPrice") = Val(cldt1.Rows(n).Item("RefPrice") & "")
                    partsDT.Rows(n).Item("PBSPrice") = Val(cldt1.Rows(n).Item("Price") & "")
                    partsDT.Rows(n).Item("PBSCost") = Val(cldt1.Rows(n).Item("Cost") & "")
                    partsDT.Rows(n).Item("PBSInStkQty") = Trim(cldt1.Rows(n).Item("InStkQty") & "")
                    partsDT.Rows(n).Item("PBSAvailable") = Trim(cldt1.Rows(n).Item("Available") & "")
                    partsDT.Rows(n).Item("PBSPart") = Trim(cldt1.Rows(n).Item("Part") & "")
                Next
                ' The POL server is asked only when no reference location is configured; otherwise
                ' the reference lookup further down supplies the pol* values.
                If oscarRefLocation = "" Then
                    ' Values returned by local pricing are cleared so the remote server receives
                    ' the same identity-only payload.
                    For n As Integer = 0 To cldt1.Rows.Count - 1
                        cldt1.Rows(n).Item("RefPrice") = ""
                        cldt1.Rows(n).Item("Price") = ""
                        cldt1.Rows(n).Item("Cost") = ""
                        cldt1.Rows(n).Item("InStkQty") = ""
                        cldt1.Rows(n).Item("Available") = ""
                        cldt1.Rows(n).Item("PackSize") = ""
                        cldt1.Rows(n).Item("UnitSale") = ""
                    Next
                    dxdt1 = CreateDXFromDataTable(cldt1, 0.0)
                    Dim url As String = "http://" & POLServerIP & "/peltalia/dralerex.aspx"
                    Dim responsereader As String = ""
                    ' The request names the remote function getproductpadx and sends the payload,
                    ' customer code and location through formValue; the warehouse and supplier
                    ' fields are sent empty.
                    Dim postData As String = "f=getproductpadx&dxpa=" & formValue(dxdt1.Replace("&", "^")) & " &wh=" & "&custcode=" & formValue(custCode) & "&suppcode=" & "&lcn=" & formValue(dbLocation) & "&rebate=" & rebateYN
                    Using client As New WebClient
                        ' Setting Proxy to Nothing sends the request straight to POLServerIP
                        ' without any configured proxy.
                        client.Proxy = Nothing
                        client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
                        Dim response As Byte() = client.UploadData(New Uri(url), "POST", bytes)
                        responsereader = System.Text.Encoding.UTF8.GetString(response)
                        dxdt1 = responsereader
                    End Using
                    ' The response body is read as a DX table and copied back by row index, so a
                    ' response with fewer rows than partsDT throws and the outer catch returns "!"
                    ' plus the message.
                    cldt1 = CreateDataTableFromDX(dxdt1)
                    For n As Integer = 0 To partsDT.Rows.Count - 1
                        partsDT.Rows(n).Item("POLRefPrice") = Val(cldt1.Rows(n).Item("RefPrice") & "")
                        partsDT.Rows(n).Item("POLPrice") = Val(cldt1.Rows(n).Item("Price") & "")
                        partsDT.Rows(n).Item("POLCost") = Val(cldt1.Rows(n).Item("Cost") & "")
                        partsDT.Rows(n).Item("POLInStkQty") = Trim(cldt1.Rows(n).Item("InStkQty") & "")
                        partsDT.Rows(n).Item("POLAvailable") = Trim(cldt1.Rows(n).Item("Available") & "")
                        partsDT.Rows(n).Item("POLPackSize") = Trim(cldt1.Rows(n).Item("PackSize") & "")
                        partsDT.Rows(n).Item("POLUnitSale") = Trim(cldt1.Rows(n).Item("UnitSale") & "")
                        partsDT.Rows(n).Item("PBSPart") = Trim(cldt1.Rows(n).Item("Part") & "")
                    Next

                End If
            Else
                dxdt1 = GetProductPADX(dxdt1, "", custCode, "", dbLocation, rebateYN, False)
                cldt1 = CreateDataTableFromDX(dxdt1)
                For n As Integer = 0 To partsDT.Rows.Count - 1
                    partsDT.Rows(n).Item("POLRefPrice") = Val(cldt1.Rows(n).Item("RefPrice") & "")
                    partsDT.Rows(n).Item("POLPrice") = Val(cldt1.Rows(n).Item("Price") & "")
                    partsDT.Rows(n).Item("POLCost") = Val(cldt1.Rows(n).Item("Cost") & "")
                    partsDT.Rows(n).Item("POLInStkQty") = Trim(cldt1.Rows(n).Item("InStkQty") & "")
                    partsDT.Rows(n).Item("POLAvailable") = Trim(cldt1.Rows(n).Item("Available") & "")
                    partsDT.Rows(n).Item("POLPackSize") = Trim(cldt1.Rows(n).Item("PackSize") & "")
                    partsDT.Rows(n).Item("POLUnitSale") = Trim(cldt1.Rows(n).Item("UnitSale") & "")
                    partsDT.Rows(n).Item("PBSPart") = Trim(cldt1.Rows(n).Item("Part") & "")
                Next
            End If

            ' A non-empty oscarRefLocation turns on a reference-price lookup that fills pol*
            ' values only for parts the earlier pricing left without a POL reference price.
            If oscarRefLocation > "" Then
                For n As Integer = 0 To cldt1.Rows.Count - 1
                    cldt1.Rows(n).Item("RefPrice") = ""
                    cldt1.Rows(n).Item("Price") = ""
                    cldt1.Rows(n).Item("Cost") = ""
                    cldt1.Rows(n).Item("InStkQty") = ""
                    cldt1.Rows(n).Item("Available") = ""
                    cldt1.Rows(n).Item("PackSize") = ""
                    cldt1.Rows(n).Item("UnitSale") = ""
                Next
                dxdt1 = CreateDXFromDataTable(cldt1, 0.0)
                ' If oscarRefIP has no "." the lookup is made in-process through
                ' GetRefProductPADX; otherwise it is treated as a host and the request is posted
                ' to its dralerex.aspx.
                If InStr(oscarRefIP, ".") = 0 Then
                    dxdt1 = GetRefProductPADX(dxdt1, oscarRefLocation, oscarRefDB)
                Else
                    Dim url As String = "http://" & oscarRefIP & "/peltalia/dralerex.aspx"
                    Dim responsereader As String = ""
                    Dim postData As String = "f=getrefproductpadx&dxpa=" & formValue(dxdt1.Replace("&", "^")) & "&lcn=" & formValue(oscarRefLocation) & "&db=" & formValue(oscarRefDB)
                    Using client As New WebClient
                        client.Proxy = Nothing
                        client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
                        Dim response As Byte() = client.UploadData(New Uri(url), "POST", bytes)
                        responsereader = System.Text.Encoding.UTF8.GetString(response)
                        dxdt1 = responsereader
                    End Using
                End If
                cldt1 = CreateDataTableFromDX(dxdt1)
                For n As Integer = 0 To partsDT.Rows.Count - 1
                    ' Only parts with a positive reference RefPrice and a zero POLRefPrice are
                    ' overwritten; for example, RefPrice 80 with POLRefPrice 0 copies stock, pack,
                    ' part and RefPrice 80, and sets POLPrice to 0 so it can be priced below.
                    If Val(cldt1.Rows(n).Item("RefPrice") & "") > 0 Then
                        If Val(partsDT.Rows(n).Item("POLRefPrice") & "") = 0 Then
                            partsDT.Rows(n).Item("POLInStkQty") = Trim(cldt1.Rows(n).Item("InStkQty") & "")
                            partsDT.Rows(n).Item("POLAvailable") = Trim(cldt1.Rows(n).Item("Available") & "")
                            partsDT.Rows(n).Item("POLPackSize") = Trim(cldt1.Rows(n).Item("PackSize") & "")
                            partsDT.Rows(n).Item("POLUnitSale") = Trim(cldt1.Rows(n).Item("UnitSale") & "")
                            partsDT.Rows(n).Item("POLPart") = Trim(cldt1.Rows(n).Item("Part") & "")
                            partsDT.Rows(n).Item("POLRefPrice") = Val(cldt1.Rows(n).Item("RefPrice") & "")
                            partsDT.Rows(n).Item("POLPrice") = 0
                        End If
                    End If
                Next

                ' Any exception in this block is caught and ignored, so rows keep the values
                ' already set and the function still returns a list.
                Dim strTx As String = ""
                Try
                    Dim cdt2 As DataTable
                    Dim dt As DataTable
                    ' These are string comparisons: a blank value, or "." itself, fails them, and
                    ' the customer and category are then read from dbLocation with custCode.
                    If LocalDBLocation > "." And LocalCustCode > "." Then
                        strTx = "Select CustCode,CustomerType,GSTExempt from Customer where CustCode = '" & LocalCustCode.Replace("'", "''") & "'"
                        cdt2 = GetPBSData(strTx, "Customer", LocalDBLocation).Tables(0)
                        strTx = "Select * from Category Order By Category, SubCategory"
                        dt = GetPBSData(strTx, "Category", LocalDBLocation).Tables(0)
                    Else
                        strTx = "Select CustCode,CustomerType,GSTExempt from Customer where CustCode = '" & custCode.Replace("'", "''") & "'"
                        cdt2 = GetPBSData(strTx, "Customer", dbLocation).Tables(0)
                        strTx = "Select * from Category Order By Category, SubCategory"
                        dt = GetPBSData(strTx, "Category", dbLocation).Tables(0)
                    End If

                    ' Category-based pricing runs only when both the category list and the
                    ' customer row were found; the GST settings always come from dbLocation's
                    ' PBSInfo.
                    If dt.Rows.Count > 0 And cdt2.Rows.Count > 0 Then
                        Dim dv As New DataView(dt)
                        dv.Sort = "Category,SubCategory"
                        Dim pbi As DataTable = GetPBSData("Select TaxRateG,  GSTIncPrice from PBSInfo", "PBSInfo", dbLocation).Tables(0)
                        For n1 As Integer = 0 To partsDT.Rows.Count - 1
                            ' Rows priced by earlier steps keep their POLPrice; only rows with a
                            ' reference price and a zero POLPrice get a price computed from their
                            ' category's price level.
                            If Val(cldt1.Rows(n1).Item("RefPrice") & "") > 0 Then
                                If Val(partsDT.Rows(n1).Item("POLPrice") & "") = 0 Then
                                    partsDT.Rows(n1).Item("POLPart") = Trim(cldt1.Rows(n1).Item("Part") & "")
                                    partsDT.Rows(n1).Item("POLRefPrice") = Val(cldt1.Rows(n1).Item("RefPrice") & "")
                                    partsDT.Rows(n1).Item("POLPrice") = 0
                                    If dv.Count > 0 Then
                                        ' The two-part key must match the view's sort order,
                                        ' Category then SubCategory; Find returns -1 when the pair
                                        ' is not in the category table.
                                        Dim orw As Integer = dv.Find({Trim(cldt1.Rows(n1).Item("Category") & ""), Trim(cldt1.Rows(n1).Item("SubCategory") & "")})
                                        If orw > -1 Then
                                            ' PriceLvl01 is the default; CustomerType "T" switches
                                            ' to PriceLvl02 and "D" to PriceLvl03.
                                            Dim pCode As String = Trim(dv.Item(orw).Item("PriceLvl01") & "")
                                            If cdt2.Rows(0).Item("CustomerType") = "T" Then
                                                pCode = Trim(dv.Item(orw).Item("PriceLvl02") & "")
                                            End If
                                            If cdt2.Rows(0).Item("CustomerType") = "D" Then
                                                pCode = Trim(dv.Item(orw).Item("PriceLvl03") & "")
                                            End If
                                            If Trim(pCode) > "" Then
                                                ' "X" marks up cost by the number after it: cost 40
                                                ' with "X25" gives 40 × 125 / 100 = 50; if prices
                                                ' include GST and the customer is not exempt, a
                                                ' TaxRateG of 10 makes it 55.
                                                If Mid(pCode, 1, 1) = "X" Then
                                                    Dim cstc As Double = Val(cldt1.Rows(n1).Item("Cost") & "") * (100.0 + Val(Mid(pCode, 2, 6))) / 100.0
                                                    If pbi.Rows(0).Item("GSTIncPrice") = True Then
                                                        If cdt2.Rows(0).Item("GSTExempt") = False Then
                                                            Dim gstRate As Double = Val(pbi.Rows(0).Item("TaxRateG"))
                                                            cstc *= (100.0 + gstRate) / 100.0
                                                        End If
                                                    End If
                                                    partsDT.Rows(n1).Item("POLPrice") = cstc
                                                ElseIf Mid(pCode, 1, 1) = "A" Then
                                                    If Val(cldt1.Rows(n1).Item("RefPrice") & "") * (100.0 - Val(Mid(pCode, 2, 6))) / 100.0 > Val(cldt1.Rows(n1).Item("Cost") & "") Then
                                                        partsDT.Rows(n1).Item("POLPrice") = Val(cldt1.Rows(n1).Item("RefPrice") & "") * (100.0 - Val(Mid(pCode, 2, 6))) / 100.0
                                                    End If
                                                Else
                                                    ' A code with no letter prefix is read from its
                                                    ' first character as a discount percent: "15" on
                                                    ' RefPrice 100 gives 85, again used only if above
                                                    ' cost.
                                                    If Val(cldt1.Rows(n1).Item("RefPrice") & "") * (100.0 - Val(Mid(pCode, 1, 6))) / 100.0 > Val(cldt1.Rows(n1).Item("Cost") & "") Then
                                                        partsDT.Rows(n1).Item("POLPrice") = Val(cldt1.Rows(n1).Item("RefPrice") & "") * (100.0 - Val(Mid(pCode, 1, 6))) / 100.0
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' POLCost is set whenever the category list has rows, even
                                        ' when no category matched or no price was computed.
                                        partsDT.Rows(n1).Item("POLCost") = Val(cldt1.Rows(n1).Item("Cost") & "")
                                    End If
                                End If

                            End If
                            ' This runs for every row: if POLPrice is still 0, the reference
                            ' source's own Price, when positive, is used as a last fallback.
                            If Val(partsDT.Rows(n1).Item("POLPrice") & "") = 0.0 And Val(cldt1.Rows(n1).Item("Price") & "") > 0.0 Then
                                partsDT.Rows(n1).Item("POLPrice") = Val(cldt1.Rows(n1).Item("Price") & "")
                            End If
                        Next

                    End If
                Catch ex As Exception

                End Try
            End If
            For n As Integer = 0 To partsDT.Rows.Count - 1
                ' Lne keeps the row's position in the filtered list so the final sort can restore
                ' the original order within the same subcategory and status.
                partsDT.Rows(n).Item("Lne") = n
                partsDT.Rows(n).Item("Status") = "N"
                ' The pbs checks come after the pol checks and overwrite them: a priced part in
                ' stock locally is "A1" and priced but not in stock locally is "B2"; otherwise a
                ' pol-priced part is "B1" in stock or "B3" not in stock, and an unpriced part
                ' stays "N".
                If Val(partsDT.Rows(n).Item("POLPrice") & "") > 0 Then
                    If Val(partsDT.Rows(n).Item("POLAvailable") & "") > 0 Then
                        partsDT.Rows(n).Item("Status") = "B1"
                    Else
                        partsDT.Rows(n).Item("Status") = "B3"
                    End If
                End If
                If Val(partsDT.Rows(n).Item("PBSPrice") & "") > 0 Then
                    If Val(partsDT.Rows(n).Item("PBSAvailable") & "") > 0 Then
                        partsDT.Rows(n).Item("Status") = "A1"
                    Else
                        partsDT.Rows(n).Item("Status") = "B2"
                    End If
                End If
                ' A price of exactly 0.001 is zeroed only after the status is set, so the row
                ' keeps its priced status while showing a zero price.
                If Val(partsDT.Rows(n).Item("POLPrice") & "") = 0.001 Then
                    partsDT.Rows(n).Item("POLRefPrice") = 0
                    partsDT.Rows(n).Item("POLPrice") = 0
                End If
                If Val(partsDT.Rows(n).Item("PBSPrice") & "") = 0.001 Then
                    partsDT.Rows(n).Item("PBSPrice") = 0
                    partsDT.Rows(n).Item("PBSRefPrice") = 0
                End If
            Next
            Dim dv1 As DataView = partsDT.DefaultView
            ' Statuses sort as text, so within each subcategory the order is A1, B1, B2, B3, then
            ' N, with ties kept in Lne order.
            dv1.Sort = "SubCatDescription ASC,Status ASC,Lne ASC"
            result = CreateDXFromDataTable(dv1.ToTable, 0.0)
            getOscarVehiclePartsDX = result
        Catch ex As Exception
            ' Any failure from the service call to the final sort, including a row count mismatch
            ' in the copy loops, returns "!" plus the exception message.
            getOscarVehiclePartsDX = "!" & ex.Message
        End Try

    End Function

#End Region


End Class
