Imports System.Web.Services
Imports System.IO
Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Core
Imports GemBox.Spreadsheet
Imports System.Web
Imports System.Net.Mail
Imports System.Security.Cryptography


Partial Public Class DraleRex
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Looks up one product by its exact part code and returns one delimited string for the client.
    ''' The string holds a header record of 62 column names and then a data record: stock, area,
    ''' supplier and customer-part details, plus, when a customer code is given, the customer's
    ''' price. The header and data fields are joined with "~_", and the two records are joined with
    ''' "~|". Any failure comes back as a string that starts with "!".
    ''' </summary>
    <WebMethod()>
    Public Function GetSpecificProductDX(ByVal srchPart As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String
        ' A lock status that starts with "!" is returned to the caller unchanged, before any
        ' database is opened, so callers test the first character of the result in the same way
        ' for both lock and exception errors.
        Dim lockCheck As String = getLockStatus(DBLocation, "READ")
        If Mid(lockCheck, 1, 1) = "!" Then
            GetSpecificProductDX = lockCheck
            Exit Function
        End If

        Dim stopWatchSqlHits As New Stopwatch()
        Dim stopWatchLoop As New Stopwatch()
        Dim stopWatchSqlExecute As New Stopwatch()
        Dim stopWatchSqlExecuteGetRows As New Stopwatch()
        stopWatchSqlHits.Start()
        stopWatchLoop.Start()
        stopWatchSqlExecute.Start()
        stopWatchSqlExecuteGetRows.Start()

        Dim wkDBEngine As DAO.DBEngine = New DAO.DBEngine
        Dim DBase As DAO.Database
        Dim PbsInfo As DAO.Recordset
        Dim PBSInfo2 As DAO.Recordset
        Dim BusInfo As DAO.Recordset
        Dim ProductMast As DAO.Recordset
        Dim ProdArea As DAO.Recordset
        Dim ProdAlt As DAO.Recordset
        Dim CustMastTemp As DAO.Recordset
        Dim tempSQL As String = ""
        Dim tempSQLPrice As String = ""
        Dim picPath As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
        Dim ProductResult As String = ""
        ' Slot 0 of RecordSet holds the header record and slot 1 holds the data record. Slot 1 is
        ' only filled when the part is found, so an unknown part returns just the header followed
        ' by an empty second record.
        Dim RecordSet(1) As Object
        ' There are 62 slots, indexed 0 to 61. Slot N of the data record must line up with header
        ' name N set below, so adding a column means growing this array and writing both a header
        ' name and a value at the same index.
        Dim ProdExtractArray(61) As Object
        'Add CustomerPart

        CustCode = CustCode.Replace("^", "&")
        ' The customer code arrives with ^, ` and ~ in place of &, < and =, and these lines map
        ' them back. Single quotes are then doubled because CustCode is pasted inside quoted SQL
        ' literals further down.
        CustCode = CustCode.Replace("`", "<")
        CustCode = CustCode.Replace("~", "=")
        CustCode = CustCode.Replace("'", "''")

        Try
            ' A location starting with "./" is made relative to the application folder, and its
            ' slashes are turned into backslashes. For example, "./data/shop" becomes the base
            ' directory followed by "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A bare location with no backslash is read as a dotted path. "data.shop" becomes
            ' "data\shop", while a name with no dot, such as "data", becomes "\data".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For wkx As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, wkx, 1) = "." Then
                        Mid(DBLocation, wkx, 1) = "\"
                    End If
                Next
            End If
            ' An empty location falls back to a fixed default folder. PBS.Mdb is always opened
            ' from inside whatever folder results.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            'Set database handle
            DBase = wkDBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            'Open recordsets
            PbsInfo = DBase.OpenRecordset("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2 from Info")
            PBSInfo2 = DBase.OpenRecordset("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo")
            BusInfo = DBase.OpenRecordset("Select UseLowestPriceAS,FixedPriceUsePriceLvl from BusInfo")
            ProductMast = DBase.OpenRecordset("Product")
            ' Seek on a DAO table recordset needs an index to be set first. The Part index on
            ' Product and the Part index on ProdCsgn (a part and area pair, as the Seek at 561
            ' shows) are what the lookups below rely on.
            ProductMast.Index = "Part"
            ProdArea = DBase.OpenRecordset("ProdCsgn")
            ProdArea.Index = "Part"

            'Header row
            ProdExtractArray(0) = "1"
            ' These are the lower-case header names. Their order defines the meaning of every data
            ' slot with the same index.
            ProdExtractArray(1) = "part"
            ProdExtractArray(2) = "refpart"
            ProdExtractArray(3) = "descr"
            ProdExtractArray(4) = "grpcode"
            ProdExtractArray(5) = "prefsupp"
            ProdExtractArray(6) = "location"
            ProdExtractArray(7) = "instkqty"
            ProdExtractArray(8) = "available"
            ProdExtractArray(9) = "localinstkqty"
            ProdExtractArray(10) = "localavailable"
            ProdExtractArray(11) = "weight"
            ProdExtractArray(12) = "packsize"
            ProdExtractArray(13) = "volume"
            ProdExtractArray(14) = "picturefile"
            ProdExtractArray(15) = "notes"
            ProdExtractArray(16) = "markup"
            ProdExtractArray(17) = "minlvlqty"
            ProdExtractArray(18) = "maxlvlqty"
            ProdExtractArray(19) = "suppordqty"
            ProdExtractArray(20) = "custordqty"
            ProdExtractArray(21) = "bkordqty"
            ProdExtractArray(22) = "price1"
            ProdExtractArray(23) = "price2"
            ProdExtractArray(24) = "price3"
            ProdExtractArray(25) = "price4"
            ProdExtractArray(26) = "price5"
            ProdExtractArray(27) = "price6"
            ProdExtractArray(28) = "avecost"
            ProdExtractArray(29) = "lastcost"
            ProdExtractArray(30) = "currcost"
            ProdExtractArray(31) = "fixprice"
            ProdExtractArray(32) = "pricelvl"
            ProdExtractArray(33) = "salqtymtd"
            ProdExtractArray(34) = "salqtyytd"
            ProdExtractArray(35) = "salqtyly"
            ProdExtractArray(36) = "avesale"
            ProdExtractArray(37) = "lpurdate"
            ProdExtractArray(38) = "supppart"
            ProdExtractArray(39) = "suppfob"
            ProdExtractArray(40) = "suppcost"
            ProdExtractArray(41) = "unitqty"
            ProdExtractArray(42) = "orderqty"
            ProdExtractArray(43) = "refprice"
            ProdExtractArray(44) = "price"
            ProdExtractArray(45) = "disc"
            ProdExtractArray(46) = "qtypricelevels"
            ProdExtractArray(47) = "barcode"
            ProdExtractArray(48) = "taxcode"
            ProdExtractArray(49) = "subgroup"
            ProdExtractArray(50) = "tag"
            ProdExtractArray(51) = "customerpart"
            ProdExtractArray(52) = "uid"
            ProdExtractArray(53) = "areaqtyavailable"
            ProdExtractArray(54) = "customerpricelevel"
            ProdExtractArray(55) = "zerostock"
            ProdExtractArray(56) = "areadetails"
            ProdExtractArray(57) = "deposit"
            ProdExtractArray(58) = "useqtymtd"
            ProdExtractArray(59) = "useqtyytd"
            ProdExtractArray(60) = "useqtyly"
            ProdExtractArray(61) = "duty"
            ' The header is joined into its string before the array is cleared and reused for the
            ' data record. Reordering these two steps would lose the header names.
            RecordSet(0) = String.Join("~_", ProdExtractArray)
            For wkI As Integer = 0 To ProdExtractArray.Length - 1
                ProdExtractArray(wkI) = ""
            Next

            'Retrieve Part
            ProductMast.Seek("=", srchPart)

            ' Everything below runs only when the part exists. On a miss, the method goes straight
            ' to the final join and returns the header alone.
            If ProductMast.NoMatch = False Then
                stopWatchLoop.Stop()

                ' Slot 0 carries the value 1 in both the header and the data record.
                ProdExtractArray(0) = 1
                ProdExtractArray(1) = Trim(ProductMast.Fields("Part").Value & "")
                ProdExtractArray(2) = Trim(ProductMast.Fields("OEM").Value & "")
                ProdExtractArray(3) = fnPad(ProductMast.Fields("Descr").Value & "")
                ProdExtractArray(4) = fnPad(ProductMast.Fields("GrpCode").Value & "")
                ProdExtractArray(5) = fnPad(ProductMast.Fields("PrefSupp").Value & "")
                ProdExtractArray(6) = fnPad(ProductMast.Fields("Location").Value & "")
                ProdExtractArray(7) = formatN1(Val(ProductMast.Fields("InStkQty").Value & ""))
                ' Available stock is the quantity in stock less customer orders and job-card
                ' orders. For example, 10 in stock with 3 customer-ordered and 2 job-ordered gives
                ' 5.
                ProdExtractArray(8) = formatN1(Val(ProductMast.Fields("InStkQty").Value & "") - Val(ProductMast.Fields("CustOrdQty").Value & "") - Val(ProductMast.Fields("JCOrdQty").Value & ""))

                ' With a warehouse area, the local stock, level and sales figures come from that
                ' area's ProdCsgn row rather than from the product totals.
                If WHArea > "" Then  'read prodcsgn for total area details
                    ProdArea.Seek("=", ProductMast.Fields("Part").Value & "", WHArea)
                    If ProdArea.NoMatch = False Then
                        ProdExtractArray(9) = formatN1(Val(ProdArea.Fields("Instkqty").Value & ""))
                        ProdExtractArray(10) = formatN1(Val(ProdArea.Fields("Instkqty").Value & "") - Val(ProdArea.Fields("CustOrdQty").Value & "") - Val(ProdArea.Fields("JCOrdQty").Value & ""))
                        ProdExtractArray(17) = formatN1(Val(ProdArea.Fields("MinLvlQty").Value & ""))
                        ProdExtractArray(18) = formatN1(Val(ProdArea.Fields("MaxLvlQty").Value & ""))
                        ProdExtractArray(19) = formatN1(Val(ProdArea.Fields("SuppOrdQty").Value & ""))
                        ProdExtractArray(20) = formatN1(Val(ProdArea.Fields("CustOrdQty").Value & ""))
                        ProdExtractArray(21) = formatN1(Val(ProdArea.Fields("BkOrdQty").Value & ""))
                        ProdExtractArray(33) = formatN1(Val(ProdArea.Fields("SalQtyMtd").Value & ""))
                        ProdExtractArray(34) = formatN1(Val(ProdArea.Fields("SalQtyYtd").Value & ""))
                        ProdExtractArray(35) = formatN1(Val(ProdArea.Fields("SalQtyLY").Value & ""))
                        ProdExtractArray(36) = formatN1(Val(ProdArea.Fields("AveSale").Value & ""))
                        ProdExtractArray(58) = formatN1(Val(ProdArea.Fields("UseQtyMtd").Value & ""))
                        ProdExtractArray(59) = formatN1(Val(ProdArea.Fields("UseQtyYtd").Value & ""))
                        ProdExtractArray(60) = formatN1(Val(ProdArea.Fields("UseQtyLY").Value & ""))
                    Else
                        ' When the area has no row for this part, only the stock and order slots
                        ' are set to 0. The sales and usage slots (33 to 36 and 58 to 60) stay
                        ' empty.
                        ProdExtractArray(9) = 0
                        ProdExtractArray(10) = 0
                        ProdExtractArray(17) = 0
                        ProdExtractArray(18) = 0
                        ProdExtractArray(19) = 0
                        ProdExtractArray(20) = 0
                        ProdExtractArray(21) = 0
                    End If
                Else
                    ' Without an area, the local figures simply repeat the product-wide totals.
                    ProdExtractArray(9) = formatN1(Val(ProductMast.Fields("InStkQty").Value & ""))
                    ProdExtractArray(10) = formatN1(Val(ProductMast.Fields("InStkQty").Value & "") - Val(ProductMast.Fields("CustOrdQty").Value & "") - Val(ProductMast.Fields("JCOrdQty").Value & ""))
                    ProdExtractArray(17) = formatN1(Val(ProductMast.Fields("MinLvlQty").Value & ""))
                    ProdExtractArray(18) = formatN1(Val(ProductMast.Fields("MaxLvlQty").Value & ""))
                    ProdExtractArray(19) = formatN1(Val(ProductMast.Fields("SuppOrdQty").Value & ""))
                    ProdExtractArray(20) = formatN1(Val(ProductMast.Fields("CustOrdQty").Value & ""))
                    ProdExtractArray(21) = formatN1(Val(ProductMast.Fields("BkOrdQty").Value & ""))
                    ProdExtractArray(33) = formatN1(Val(ProductMast.Fields("SalQtyMtd").Value & ""))
                    ProdExtractArray(34) = formatN1(Val(ProductMast.Fields("SalQtyYtd").Value & ""))
                    ProdExtractArray(35) = formatN1(Val(ProductMast.Fields("SalQtyLY").Value & ""))
                    ProdExtractArray(58) = formatN1(Val(ProductMast.Fields("UseQtyMtd").Value & ""))
                    ProdExtractArray(59) = formatN1(Val(ProductMast.Fields("UseQtyYtd").Value & ""))
                    ProdExtractArray(60) = formatN1(Val(ProductMast.Fields("UseQtyLY").Value & ""))
                    ProdExtractArray(36) = formatN1(Val(ProductMast.Fields("AveSale").Value & ""))
                End If

                ProdExtractArray(11) = ProductMast.Fields("Weight").Value & ""
                ProdExtractArray(12) = ProductMast.Fields("PackSize").Value & ""
                ProdExtractArray(13) = ProductMast.Fields("Volume").Value & ""

                'IMAGE BELOW
                If File.Exists(picPath & Trim(ProductMast.Fields("Part").Value & "") & ".jpg") Then
                    ' Only the file name is returned, and only when a matching .jpg exists in the
                    ' pics folder under the application directory. Otherwise the slot is blank.
                    ProdExtractArray(14) = Trim(ProductMast.Fields("Part").Value & "") & ".jpg"
                Else
                    ProdExtractArray(14) = ""
                End If
                'IMAGE ABOVE

                ProdExtractArray(15) = Trim(ProductMast.Fields("Notes").Value & "")

                ProdExtractArray(16) = Trim(ProductMast.Fields("Markup").Value & "")

                ' Prices and costs go through Val, so a blank or non-numeric field yields 0 rather
                ' than an error.
                ProdExtractArray(22) = Val(ProductMast.Fields("Price1").Value & "")
                ProdExtractArray(23) = Val(ProductMast.Fields("Price2").Value & "")
                ProdExtractArray(24) = Val(ProductMast.Fields("Price3").Value & "")
                ProdExtractArray(25) = Val(ProductMast.Fields("Price4").Value & "")
                ProdExtractArray(26) = Val(ProductMast.Fields("Price5").Value & "")
                ProdExtractArray(27) = Val(ProductMast.Fields("Price6").Value & "")

                ProdExtractArray(28) = Val(ProductMast.Fields("AveCost").Value & "")
                ProdExtractArray(29) = Val(ProductMast.Fields("LastCost").Value & "")
                ProdExtractArray(30) = Val(ProductMast.Fields("CurrCost").Value & "")

                ProdExtractArray(31) = ProductMast.Fields("FixPrice").Value

                ProdExtractArray(32) = ProductMast.Fields("PriceLvl").Value & ""

                ProdExtractArray(37) = ProductMast.Fields("LPurDate").Value & ""

                ' Supplier fields start blank and are filled only by the supplier lookup further
                ' down. Price fields 43 to 46 stay blank unless a customer is priced.
                ProdExtractArray(38) = ""
                ProdExtractArray(39) = ""
                ProdExtractArray(40) = ""

                ProdExtractArray(41) = Trim(ProductMast.Fields("UnitQty").Value & "")
                ' The order quantity echoes the requested pricing quantity. That same quantity is
                ' also passed into CalcPrice and SpecPriceArray.
                ProdExtractArray(42) = PricingQty
                ProdExtractArray(43) = ""
                ProdExtractArray(44) = ""
                ProdExtractArray(45) = ""
                ProdExtractArray(46) = ""
                ProdExtractArray(47) = Trim(ProductMast.Fields("BarCode").Value & "")
                ProdExtractArray(48) = Trim(ProductMast.Fields("TaxCode").Value & "")
                ProdExtractArray(49) = Trim(ProductMast.Fields("SubGroup").Value & "")
                ProdExtractArray(50) = Trim(ProductMast.Fields("Tag").Value & "")

                ProdExtractArray(55) = ProductMast.Fields("ZeroStock").Value & ""
                ProdExtractArray(57) = Trim(ProductMast.Fields("Deposit").Value & "")
                ProdExtractArray(61) = Trim(ProductMast.Fields("Duty").Value & "")

                ProdExtractArray(51) = "" 'Set to blank in case not customer specific

                ' The customer's own part code is looked up only when the CustomerPart setting is
                ' on. When several CustPrce rows match, the first row returned supplies the value.
                If PBSInfo2.Fields("CustomerPart").Value = True Then
                    Dim CustPartRec As DAO.Recordset = DBase.OpenRecordset("Select custpart from custprce where custcode ='" & CustCode & "' and part ='" & Trim(ProductMast.Fields("Part").Value & "").Replace("'", "''") & "'")
                    If CustPartRec.RecordCount > 0 Then
                        CustPartRec.MoveFirst()
                        ProdExtractArray(51) = Trim(CustPartRec.Fields("CustPart").Value & "")
                    End If
                    CustPartRec.Close()
                End If

                ProdExtractArray(52) = Val(ProductMast.Fields("UID").Value & "")
                ' The total area quantity and the area details are both built from the same
                ' product and area recordsets. Those recordsets are still positioned on this part.
                ProdExtractArray(53) = createAreaQty(WHArea, ProductMast, ProdArea)
                ProdExtractArray(56) = createAreaDetails(WHArea, ProductMast, ProdArea)
                ' When a supplier code is given, the supplier's part code, FOB and cost come from
                ' ProdAlt. If that supplier has no ProdAlt row, our own part code stands in as the
                ' supplier part, and FOB and cost stay blank.
                If SuppCode > "" Then
                    ProdAlt = DBase.OpenRecordset("ProdAlt")
                    ProdAlt.Index = "ProdSupp"
                    ProdAlt.Seek("=", Trim(ProductMast.Fields("Part").Value & ""), SuppCode)
                    If ProdAlt.NoMatch = False Then
                        ProdExtractArray(38) = Trim(ProdAlt.Fields("SuppPart").Value & "")
                        ProdExtractArray(39) = Val(ProdAlt.Fields("SuppFOB").Value & "")
                        ProdExtractArray(40) = Val(ProdAlt.Fields("SuppCost").Value & "")
                    Else
                        ProdExtractArray(38) = Trim(ProductMast.Fields("Part").Value & "")
                    End If
                    ProdAlt.Close()
                End If

                'Pricing Calcs
                CustomerDisc = ""
                ' CustomerDisc, CustomerPLvl and QtyPriceLevels are class-level values written
                ' during pricing and copied into slots 45, 46 and 54. They are cleared here so
                ' that a previous request's values cannot leak into this one.
                CustomerPLvl = ""
                QtyPriceLevels = ""
                ' The whole pricing block is skipped when no customer code is given, which leaves
                ' the reference price, price, discount, quantity levels and customer level blank.
                If CustCode > "" Then
                    stopWatchSqlExecute.Stop()
                    Dim PPrice As Double = 0
                    CustMastTemp = DBase.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,Cycle from Customer where Custcode = '" & CustCode & "'")

                    ' Both the reference price and the working price start at Price1. Each later
                    ' step may then replace or adjust them, in order.
                    CRefPrice = Val(ProductMast.Fields("Price1").Value & "")
                    PPrice = Val(ProductMast.Fields("Price1").Value & "")

                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    ' CalcPrice produces the customer's base price from Price1. It runs before the
                    ' last-invoiced and special-price steps, which may override its result.
                    PPrice = CalcPrice(CustMastTemp.Fields("PriceLvl").Value & "", PPrice, PbsInfo, ProductMast, CustMastTemp, PBSInfo2, BusInfo, PricingQty)
                    If CustMastTemp.Fields("PriceLastInvoiced").Value = True Then
                        ' This picks the newest IE stock transaction for this customer and part
                        ' whose due date falls within three months before the pricing date. When
                        ' one exists, its reference price and price replace the current ones.
                        Dim PriceLastInvoiced As DAO.Recordset = DBase.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Trim(CustMastTemp.Fields("CustCode").Value & "").Replace("'", "''") & "' and Part ='" & (ProductMast.Fields("Part").Value & "").Replace("'", "''") & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, PbsInfo.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")
                        If PriceLastInvoiced.RecordCount > 0 Then
                            CRefPrice = Val(PriceLastInvoiced.Fields("RefPrice").Value & "")
                            PPrice = Val(PriceLastInvoiced.Fields("Price").Value & "")
                        End If
                        PriceLastInvoiced.Close()
                    End If

                    ' The level key has the same precedence as in isSpecialPriceDR: price level,
                    ' then preferred supplier, then group code. It selects the Group-based
                    ' CustPrce rows.
                    Dim lvl As String
                    If PbsInfo.Fields("PriceLvl").Value = True Then
                        lvl = Trim(ProductMast.Fields("PriceLvl").Value & "")
                    ElseIf PBSInfo2.Fields("PriceBySupplier").Value = True Then
                        lvl = Trim(ProductMast.Fields("PrefSupp").Value & "")
                    Else
                        lvl = Trim(ProductMast.Fields("GrpCode").Value & "")
                    End If

                    ' The column order of this select matches the column positions declared in
                    ' SpecPriceArray: Group at 1, Part at 5, StartDate at 9 and EndDate at 10.
                    ' Reordering the list would misalign every positional read.
                    tempSQLPrice = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                    tempSQLPrice = tempSQLPrice & "WHERE ((CustCode = '" & Trim(CustMastTemp.Fields("Custcode").Value & "").Replace("'", "''") & "'"
                    ' Rows are fetched for the customer and for any PriceAs or PriceAs2 account.
                    ' SpecPriceArray then looks them up in the order PriceAS2, PriceAS, own code,
                    ' so the customer's own account wins when several give a price.
                    If Trim(CustMastTemp.Fields("PriceAs").Value & "") > "" Then
                        tempSQLPrice &= " or CustCode = '" & (CustMastTemp.Fields("PriceAs").Value & "").Replace("'", "''") & "'"
                    End If
                    If Trim(CustMastTemp.Fields("PriceAs2").Value & "") > "" Then
                        tempSQLPrice &= " or CustCode = '" & (CustMastTemp.Fields("PriceAs2").Value & "").Replace("'", "''") & "'"
                    End If
                    tempSQLPrice = tempSQLPrice & ")"
                    ' A row qualifies if it names this part, or, when a level key exists, if its
                    ' Group equals that key.
                    tempSQLPrice = tempSQLPrice & " and (Part = '" & Trim(ProductMast.Fields("Part").Value & "").Replace("'", "''") & "'"
                    If lvl > "" Then
                        tempSQLPrice = tempSQLPrice & " or Group = '" & lvl & "'"
                    End If
                    tempSQLPrice = tempSQLPrice & "))"
                    ' The rows are ordered by part, group, subgroup and then ascending quantity
                    ' price, so rows for the same key arrive together with the smallest quantity
                    ' break first.
                    tempSQLPrice &= " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"

                    'Execute SQL
                    Dim SQLStatement As DAO.Recordset = DBase.OpenRecordset(tempSQLPrice)
                    stopWatchSqlExecuteGetRows.Stop()
                    Dim PriceCount As Integer = 0

                    If SQLStatement.RecordCount > 0 Then
                        'Load result into array
                        SQLStatement.MoveLast(0)
                        ' In DAO, RecordCount is only complete after moving to the last record, so
                        ' the count taken next covers every row before GetRows fetches them all.
                        SQLStatement.MoveFirst()
                        PriceCount = SQLStatement.RecordCount
                        Dim resultSet As New Object
                        If PriceCount > 0 Then
                            ' GetRows returns a two-dimensional array indexed by field and then by
                            ' row. It is passed to SpecPriceArray as an Object together with the
                            ' row count.
                            resultSet = SQLStatement.GetRows(PriceCount)
                            'Spread price level discounting
                            Dim SpreadPrice As Double = SpecPriceArray(CustMastTemp.Fields("PriceLvl").Value & "", PPrice, PbsInfo, ProductMast, CustMastTemp, PBSInfo2, BusInfo, resultSet, PricingQty, PriceCount)
                            ' A special price of 0 means none applied, so the CalcPrice or
                            ' last-invoiced price is kept.
                            If SpreadPrice <> 0 Then PPrice = SpreadPrice
                        End If
                    End If

                    SQLStatement.Close()

                    ' The customer's price level letter, as left by the pricing calls, chooses
                    ' which of the six promotion prices applies.
                    Dim TempCustP As String = UCase(Mid(CustomerPLvl, 1, 1))
                    Dim TempPromoPrice As Double = 0

                    ' Promotions are checked only for customers without the NoPromo flag. A
                    ' promotion needs both a valid start date and a valid end date on the product.
                    If CustMastTemp.Fields("NoPromo").Value = False Then
                        If IsDate(ProductMast.Fields("ProstDate").Value & "") = True And IsDate(ProductMast.Fields("ProFinDate").Value & "") = True Then
                            Dim SDate As Date = ProductMast.Fields("ProstDate").Value
                            Dim FDate As Date = ProductMast.Fields("ProFinDate").Value
                            Dim WDate As Date = (PbsInfo.Fields("PbsDate").Value & "")
                            ' Both ends of the range are inclusive. A pricing date equal to the
                            ' start date or the finish date still gets the promotion.
                            If WDate >= SDate And WDate <= FDate Then
                                ' Level letters G to K are treated as level A, so they take
                                ' Promo1.
                                If TempCustP > "F" And TempCustP < "L" Then
                                    TempCustP = "A"
                                End If
                                ' Promo1 is the default. Letters outside A to F that are not
                                ' remapped, such as L or a blank level, therefore also take
                                ' Promo1.
                                TempPromoPrice = Val(ProductMast.Fields("Promo1").Value & "")
                                If TempCustP = "A" Then TempPromoPrice = Val(ProductMast.Fields("Promo1").Value & "")
                                If TempCustP = "B" Then TempPromoPrice = Val(ProductMast.Fields("Promo2").Value & "")
                                If TempCustP = "C" Then TempPromoPrice = Val(ProductMast.Fields("Promo3").Value & "")
                                If TempCustP = "D" Then TempPromoPrice = Val(ProductMast.Fields("Promo4").Value & "")
                                If TempCustP = "E" Then TempPromoPrice = Val(ProductMast.Fields("Promo5").Value & "")
                                If TempCustP = "F" Then TempPromoPrice = Val(ProductMast.Fields("Promo6").Value & "")
                            End If
                        End If
                        ' A promotion is used only if it is positive and cheaper than the current
                        ' price, and it clears the customer discount. For example, a price of 20
                        ' with Promo3 at 15 for level C gives 15.
                        If TempPromoPrice > 0 And TempPromoPrice < PPrice Then
                            PPrice = TempPromoPrice
                            CustomerDisc = ""
                        End If
                    End If

                    ' The rebate applies only when the caller asks for it, the customer has a
                    ' non-zero rebate and the product's price level is not "N". It then reduces
                    ' both the price and the reference price.
                    If RebateYN = True Then
                        If Val(CustMastTemp.Fields("Rebate").Value & "") <> 0 And Trim(ProductMast.Fields("PriceLvl").Value & "") <> "N" Then
                            ' The rebate is taken as a percentage off, and the result is passed to
                            ' Rounding with 0.01. For example, 50 with a 10 rebate gives 45.
                            PPrice = (PPrice * (100 - Val(CustMastTemp.Fields("Rebate").Value & ""))) / 100
                            PPrice = Rounding(PPrice, 0.01)
                            CRefPrice = (CRefPrice * (100 - Val(CustMastTemp.Fields("Rebate").Value & ""))) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If
                    End If

                    ' A markup is added only for products whose price level is N or Y, and only
                    ' when a POLData folder exists beside the database. It raises the price but
                    ' not the reference price.
                    If Val(ProductMast.Fields("Markup").Value & "") <> 0 And (Trim(ProductMast.Fields("PriceLvl").Value & "") = "N" Or Trim(ProductMast.Fields("PriceLvl").Value & "") = "Y") Then
                        Dim DirInfo As DirectoryInfo = New DirectoryInfo(DBLocation & "\POLData")
                        ' For example, a price of 40 with a markup of 25 becomes 50.
                        If DirInfo.Exists Then
                            PPrice = (PPrice * (100 + Val(ProductMast.Fields("Markup").Value & ""))) / 100
                            PPrice = Rounding(PPrice, 0.01)
                        End If
                    End If

                    ' Future prices also depend on the POLData folder. A customer on cycle 1 or
                    ' cycle 2 takes Future1 or Future2 respectively, if that value is positive.
                    ' This replaces every earlier result, including the promotion, rebate and
                    ' markup.
                    If Val(ProductMast.Fields("Future1").Value & "") > 0 Or Val(ProductMast.Fields("Future2").Value & "") > 0 Then
                        Dim DirInfo As DirectoryInfo = New DirectoryInfo(DBLocation & "\POLData")
                        If DirInfo.Exists Then
                            If Val(CustMastTemp.Fields("Cycle").Value & "") = 1 And Val(ProductMast.Fields("Future1").Value & "") > 0 Then
                                PPrice = Val(ProductMast.Fields("Future1").Value & "")
                            End If
                            If Val(CustMastTemp.Fields("Cycle").Value & "") = 2 And Val(ProductMast.Fields("Future2").Value & "") > 0 Then
                                PPrice = Val(ProductMast.Fields("Future2").Value & "")
                            End If
                        End If
                    End If

                    ' The reference price is raised so that it is never below the selling price.
                    ' For example, a reference of 30 with a price of 35 is reported as 35.
                    If CRefPrice < PPrice Then
                        CRefPrice = PPrice
                    End If
                    ' These slots are filled only on the customer path, from the values left after
                    ' all the steps above.
                    ProdExtractArray(43) = CRefPrice
                    ProdExtractArray(44) = PPrice
                    ProdExtractArray(45) = CustomerDisc
                    ProdExtractArray(46) = QtyPriceLevels
                    ProdExtractArray(54) = CustomerPLvl

                    CustMastTemp.Close()
                End If

                ' The data record is joined only for a found part. This happens after every slot,
                ' priced or not, has been set.
                RecordSet(1) = String.Join("~_", ProdExtractArray)

            End If

            ' The header and data records are joined with "~|". A missing part leaves the second
            ' record empty.
            ProductResult = String.Join("~|", RecordSet)
            ' The shared recordsets and the database are closed only on success. The error path
            ' hands the database to PBS.CloseAll instead.
            PbsInfo.Close()
            PBSInfo2.Close()
            BusInfo.Close()
            ProdArea.Close()
            ProductMast.Close()
            DBase.Close()

            stopWatchSqlHits.Stop()

            GetSpecificProductDX = ProductResult
        Catch ex As Exception
            ' Any exception becomes "!" plus its message. This uses the same "!" prefix that
            ' callers already check for lock errors.
            GetSpecificProductDX = "!" & ex.Message
            PBS.CloseAll(DBase)
        End Try

    End Function


End Class
