' Looks up one product by exact part code and returns its details as one delimited string that a
' caller splits into named fields. GetSpecificProductSQLDX reads three settings tables, then the
' Product row, then optional area stock, supplier part, customer part and customer price rows,
' filling a 62-slot array whose order matches a header row of field names. Customer pricing starts
' from Price1 and passes through CalcPriceDR, then optional last-invoice, special-price,
' promotion, rebate and markup steps, each able to replace the running price. Several pricing
' values are not declared in this method, so they are reset before customer pricing begins.
Imports System.Web.Services
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO

Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Web.HttpContext
Imports System.Net.Mail
Imports System.Xml.XPath
Imports System.Security.Cryptography
Imports GemBox.Spreadsheet

Partial Public Class DraleRex
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns a header record and a value record joined by "~|", each made of 62 fields joined by
    ''' "~_". When the part is not found, the value record is 62 empty fields. Any exception instead
    ''' gives "!" followed by the exception message.
    ''' </summary>
    Public Function GetSpecificProductSQLDX(ByVal srchPart As String, ByVal WHArea As String, ByVal DBLocation As String,
                                                ByVal CustCode As String, ByVal SuppCode As String, ByVal RebateYN As Boolean,
                                                ByVal PricingQty As Single) As String

        Dim dtH As New DataTable
        Dim dtPart As New DataTable
        Dim dtProdAlt As New DataTable
        Dim dtQtyPrices As New DataTable
        Dim dtCust As New DataTable
        Dim dtProd As New DataTable
        Dim dtP As New DataTable
        Dim dtCPrice As New DataTable
        Dim dtPan As New DataTable
        Dim SQL As String = ""
        Dim SQL1 As String = ""
        ' Product pictures are looked for in a pics folder under the application's base directory,
        ' named after the trimmed part code with a .jpg extension.
        Dim dir As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
        Dim sqr As String = ""


        ' Maps "^" to "&", "`" to "<" and "~" to "=" before the customer code is used in any
        ' query, so for example "A^B" is looked up as "A&B".
        CustCode = CustCode.Replace("^", "&").Replace("`", "<").Replace("~", "=")

        Try
            ' Only the first row of each settings table is read later, so Info and PBSInfo must
            ' each hold at least one row or indexing Rows(0) raises and the method returns the "!"
            ' error string.
            dtH = getD("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2 from Info").Tables(0)
            dtP = getD("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo").Tables(0)
            dtPan = getD("Select UseLowestPriceAS,FixedPriceUsePriceLvl from BusInfo").Tables(0)

            ' Slot 0 holds the header record and slot 1 the value record; both are built from the
            ' same ProductDetails array, first filled with names and then with values.
            Dim ProductArray(1) As Object
            ' The 62 slots are positional: a caller matches value N to header name N, so adding or
            ' moving a field means changing both the name list and the value assignments. Names 31
            ' and 48 are both "taxcode", and both values come from the TaxCode column.
            Dim ProductDetails(61) As Object

            ' Header slot 0 is "1"; in the value record, slot 0 becomes 1 only when a product row
            ' is found and stays empty otherwise, so it works as a found flag.
            ProductDetails(0) = "1"
            ProductDetails(1) = "part"
            ProductDetails(2) = "refpart"
            ProductDetails(3) = "descr"
            ProductDetails(4) = "grpcode"
            ProductDetails(5) = "prefsupp"
            ProductDetails(6) = "location"
            ProductDetails(7) = "instkqty"
            ProductDetails(8) = "available"
            ProductDetails(9) = "localinstkqty"
            ProductDetails(10) = "localavailable"
            ProductDetails(11) = "weight"
            ProductDetails(12) = "packsize"
            ProductDetails(13) = "volume"
            ProductDetails(14) = "picturefile"
            ProductDetails(15) = "notes"
            ProductDetails(16) = "markup"
            ProductDetails(17) = "minlvlqty"
            ProductDetails(18) = "maxlvlqty"
            ProductDetails(19) = "suppordqty"
            ProductDetails(20) = "custordqty"
            ProductDetails(21) = "bkordqty"
            ProductDetails(22) = "price1"
            ProductDetails(23) = "price2"
            ProductDetails(24) = "price3"
            ProductDetails(25) = "price4"
            ProductDetails(26) = "price5"
            ProductDetails(27) = "price6"
            ProductDetails(28) = "avecost"
            ProductDetails(29) = "lastcost"
            ProductDetails(30) = "currcost"
            ProductDetails(31) = "taxcode"
            ProductDetails(32) = "pricelvl"
            ProductDetails(33) = "salqtymtd"
            ProductDetails(34) = "salqtyytd"
            ProductDetails(35) = "salqtyly"
            ProductDetails(36) = "avesale"
            ProductDetails(37) = "lpurdate"
            ProductDetails(38) = "supppart"
            ProductDetails(39) = "suppfob"
            ProductDetails(40) = "suppcost"
            ProductDetails(41) = "unitqty"
            ProductDetails(42) = "orderqty"
            ProductDetails(43) = "refprice"
            ProductDetails(44) = "price"
            ProductDetails(45) = "disc"
            ProductDetails(46) = "qtypricelevels"
            ProductDetails(47) = "barcode"
            ProductDetails(48) = "taxcode"
            ProductDetails(49) = "subgroup"
            ProductDetails(50) = "tag"
            ProductDetails(51) = "customerpart"
            ProductDetails(52) = "uid"
            ProductDetails(53) = "areaqtyavailable"
            ProductDetails(54) = "customerpricelevel"
            ProductDetails(55) = "zerostock"
            ProductDetails(56) = "areadetails"
            ProductDetails(57) = "deposit"
            ProductDetails(58) = "useqtymtd"
            ProductDetails(59) = "useqtyytd"
            ProductDetails(60) = "useqtyly"
            ProductDetails(61) = "duty"

            ' The header record is joined now because the loop below overwrites every name with an
            ' empty string for reuse as the value record.
            ProductArray(0) = String.Join("~_", ProductDetails)

            For i = 0 To ProductDetails.Length - 1
                ProductDetails(i) = ""
            Next

            'Product Table
            SQL = ""
            SQL &= " Select Part, Uid, Oem , Descr, Grpcode, Subgroup, Prefsupp, Location, Barcode, PriceLVL, Tag, Deposit, Duty, "
            SQL &= " InStkQty,CustOrdQty,BkOrdQty,SuppOrdQty,JCOrdQty,MinLvlQty, MaxLvlQty, MarkUp, UnitQty, TaxCode, ZeroStock, "
            SQL &= " Notes, Weight, Packsize, Volume, Picturefile, Price1,Price2, Price3, Price4, Price5, Price6, AveCost, LastCost, CurrCost, "
            SQL &= " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
            SQL &= " SalQtyMtd, SalQtyYtd, SalQtyLY, AveSale, FPurDate, LPurDate,FSaleDate, LSaleDate "
            ' Single quotes in the part code are doubled so it stays one string literal in the
            ' query; the match is exact, so a part code with stray spaces finds nothing.
            SQL &= " from Product where Part ='" & Replace(srchPart, "'", "''") & "'"

            ' When several rows match, only the first row of the default view is used.
            dtProd = getD(SQL).Tables(0).Copy

            If (dtProd.Rows.Count > 0) Then

                Dim drv As DataRowView = dtProd.DefaultView.Item(0)

                ProductDetails(0) = 1
                ProductDetails(1) = Trim(drv.Item("Part") & "")
                ProductDetails(2) = Trim(drv.Item("OEM") & "")
                ProductDetails(3) = fnPad(drv.Item("Descr") & "")
                ProductDetails(4) = fnPad(drv.Item("GrpCode") & "")
                ProductDetails(5) = fnPad(drv.Item("PrefSupp") & "")
                ProductDetails(6) = fnPad(drv.Item("Location") & "")
                ' InStkQty is shown as a whole number; an empty or non-numeric column reads as 0
                ' through Val.
                ProductDetails(7) = Format(Val(drv.Item("InStkQty") & ""), "#####0")
                ' Available stock is on-hand less customer orders and JCOrdQty, e.g. 50 in stock,
                ' 12 on customer order and 3 on JCOrdQty gives 35. The result can be negative, and
                ' it always comes from the product-wide totals, whatever area is given.
                ProductDetails(8) = Format((Val(drv.Item("InStkQty") & "") - Val(drv.Item("CustOrdQty") & "") - Val(drv.Item("JCOrdQty") & "")), "#####0")


                ' A non-empty area switches the local figures to that area's ProdCsgn row; an
                ' empty area (or Nothing, which VB compares as "") uses the product-wide figures
                ' instead.
                If WHArea > "" Then

                    SQL1 = "Select Part, InStkQty,CustOrdQty,BkOrdQty,SuppOrdQty,JCOrdQty,MinLvlQty, MaxLvlQty,SalQtyMtd,SalQtyYtd,SalQtyLY,UseQtyMtd,UseQtyYtd,UseQtyLY,AveSale "
                    ' The ProdCsgn lookup uses the part code as stored on the product row,
                    ' untrimmed, together with the area code.
                    SQL1 &= "from ProdCsgn where Part ='" & Replace(drv.Item("Part") & "", "'", "''") & "' and Area ='" & Replace(WHArea, "'", "''") & "'"

                    dtPart = getD(SQL1).Tables(0)

                    If (dtPart.Rows.Count > 0) Then
                        ProductDetails(9) = formatN1(Val(dtPart.Rows(0).Item("InStkQty") & ""))
                        ' Local available uses the same formula as the product-wide figure but
                        ' with the area's quantities, e.g. area stock 10, customer orders 4 and
                        ' JCOrdQty 1 give 5.
                        ProductDetails(10) = formatN1(Val(dtPart.Rows(0).Item("InStkQty") & "") - Val(dtPart.Rows(0).Item("CustOrdQty") & "") - Val(dtPart.Rows(0).Item("JCOrdQty") & ""))
                        ProductDetails(17) = formatN1(Val(dtPart.Rows(0).Item("MinLvlQty") & ""))
                        ProductDetails(18) = formatN1(Val(dtPart.Rows(0).Item("MaxLvlQty") & ""))
                        ProductDetails(19) = formatN1(Val(dtPart.Rows(0).Item("SuppOrdQty") & ""))
                        ProductDetails(20) = formatN1(Val(dtPart.Rows(0).Item("CustOrdQty") & ""))
                        ProductDetails(21) = formatN1(Val(dtPart.Rows(0).Item("BkOrdQty") & ""))
                        ProductDetails(33) = formatN1(Val(dtPart.Rows(0).Item("SalQtyMtd") & ""))
                        ProductDetails(34) = formatN1(Val(dtPart.Rows(0).Item("SalQtyYtd") & ""))
                        ProductDetails(35) = formatN1(Val(dtPart.Rows(0).Item("SalQtyLY") & ""))
                        ProductDetails(36) = formatN1(Val(dtPart.Rows(0).Item("AveSale") & ""))
                        ProductDetails(58) = formatN1(Val(dtPart.Rows(0).Item("UseQtyMtd") & ""))
                        ProductDetails(59) = formatN1(Val(dtPart.Rows(0).Item("UseQtyYtd") & ""))
                        ProductDetails(60) = formatN1(Val(dtPart.Rows(0).Item("UseQtyLY") & ""))
                    Else
                        ' With no row for this area, only the stock and order quantities become 0;
                        ' the sales and usage slots (33 to 36 and 58 to 60) keep their empty
                        ' values.
                        ProductDetails(9) = 0
                        ProductDetails(10) = 0
                        ProductDetails(17) = 0
                        ProductDetails(18) = 0
                        ProductDetails(19) = 0
                        ProductDetails(20) = 0
                        ProductDetails(21) = 0
                    End If

                Else

                    ' With no area, the local slots repeat the product-wide figures, so slots 9
                    ' and 10 hold the same quantities as 7 and 8 but formatted through formatN1.
                    ProductDetails(9) = formatN1(Val(drv.Item("InStkQty") & ""))
                    ProductDetails(10) = formatN1(Val(drv.Item("InStkQty") & "") - Val(drv.Item("CustOrdQty") & "") - Val(drv.Item("JCOrdQty") & ""))
                    ProductDetails(17) = formatN1(Val(drv.Item("MinLvlQty") & ""))
                    ProductDetails(18) = formatN1(Val(drv.Item("MaxLvlQty") & ""))
                    ProductDetails(19) = formatN1(Val(drv.Item("SuppOrdQty") & ""))
                    ProductDetails(20) = formatN1(Val(drv.Item("CustOrdQty") & ""))
                    ProductDetails(21) = formatN1(Val(drv.Item("BkOrdQty") & ""))
                    ProductDetails(33) = formatN1(Val(drv.Item("SalQtyMtd") & ""))
                    ProductDetails(34) = formatN1(Val(drv.Item("SalQtyYtd") & ""))
                    ProductDetails(35) = formatN1(Val(drv.Item("SalQtyLY") & ""))
                    ProductDetails(58) = formatN1(Val(drv.Item("UseQtyMtd") & ""))
                    ProductDetails(59) = formatN1(Val(drv.Item("UseQtyYtd") & ""))
                    ProductDetails(60) = formatN1(Val(drv.Item("UseQtyLY") & ""))
                    ProductDetails(36) = formatN1(Val(drv.Item("AveSale") & ""))

                End If

                ProductDetails(11) = drv.Item("Weight") & ""
                ProductDetails(12) = drv.Item("PackSize") & ""
                ProductDetails(13) = drv.Item("Volume") & ""

                ' The picture name is returned only when the file is present on disk, so the
                ' caller gets an empty name rather than a broken file name.
                If File.Exists(dir & Trim(drv.Item("Part") & "") & ".jpg") Then
                    ProductDetails(14) = Trim(drv.Item("Part") & "") & ".jpg"
                Else
                    ProductDetails(14) = ""
                End If

                ProductDetails(15) = Trim(drv.Item("Notes") & "")
                ProductDetails(16) = Trim(drv.Item("Markup") & "")
                ' "#####.#0" always gives two decimal places but no leading zero, so 12.5 shows as
                ' "12.50" and 0.5 as ".50", unlike the "#####0.00" format used for the customer
                ' prices.
                ProductDetails(22) = Format(Val(drv.Item("Price1") & ""), "#####.#0")
                ProductDetails(23) = Format(Val(drv.Item("Price2") & ""), "#####.#0")
                ProductDetails(24) = Format(Val(drv.Item("Price3") & ""), "#####.#0")
                ProductDetails(25) = Format(Val(drv.Item("Price4") & ""), "#####.#0")
                ProductDetails(26) = Format(Val(drv.Item("Price5") & ""), "#####.#0")
                ProductDetails(27) = Format(Val(drv.Item("Price6") & ""), "#####.#0")
                ProductDetails(28) = Format(Val(drv.Item("AveCost") & ""), "#####.#0")
                ProductDetails(29) = Format(Val(drv.Item("LastCost") & ""), "#####.#0")
                ProductDetails(30) = Format(Val(drv.Item("CurrCost") & ""), "#####.#0")
                ProductDetails(31) = drv.Item("TaxCode") & ""
                ProductDetails(32) = drv.Item("PriceLvl") & ""
                ProductDetails(37) = drv.Item("LPurDate") & ""
                ' Supplier and customer price slots start empty and are filled further on only
                ' when a supplier or customer code is given, so callers without those codes get
                ' blanks there.
                ProductDetails(38) = ""
                ProductDetails(39) = ""
                ProductDetails(40) = ""
                ProductDetails(41) = Trim(drv.Item("UnitQty") & "")
                ' The requested pricing quantity is returned as given and is also passed to the
                ' price helpers below.
                ProductDetails(42) = PricingQty
                ProductDetails(43) = ""
                ProductDetails(44) = ""
                ProductDetails(45) = ""
                ProductDetails(46) = ""
                ProductDetails(47) = Trim(drv.Item("BarCode") & "")
                ProductDetails(48) = Trim(drv.Item("TaxCode") & "")
                ProductDetails(49) = Trim(drv.Item("SubGroup") & "")
                ProductDetails(50) = Trim(drv.Item("Tag") & "")
                ProductDetails(55) = drv.Item("ZeroStock") & ""
                ProductDetails(57) = Trim(drv.Item("Deposit") & "")
                ProductDetails(61) = Trim(drv.Item("Duty") & "")
                ProductDetails(51) = ""

                ' Customer part numbers are looked up only when the PBSInfo CustomerPart setting
                ' is on; otherwise slot 51 stays empty even for a known customer.
                If dtP.Rows(0).Item("CustomerPart") = True Then
                    SQL = "Select custpart from custprce where custcode ='" & Replace(CustCode, "'", "''") & "' and part ='" & Replace(Trim(drv.Item("Part") & ""), "'", "''") & "'"
                    dtCPrice = getD(SQL).Tables(0).Copy

                    If dtCPrice.Rows.Count > 0 Then
                        ProductDetails(51) = Trim(dtCPrice.Rows(0).Item("CustPart") & "")
                    End If
                End If

                ' Val turns an empty or non-numeric UID into 0.
                ProductDetails(52) = Val(drv.Item("UID") & "")

                'Contains Area Quantity AvailableHTML
                ProductDetails(53) = createAreaQtySQL(WHArea, drv)

                'Contains Area Details HTML
                ProductDetails(56) = createAreaDetailsSQL(WHArea, drv)

                ' The supplier lookup matches ProdAlt.SuppProd against the search text as passed
                ' in, not against the trimmed part code from the product row.
                If SuppCode > "" Then

                    SQL = "Select SuppPart,SuppCost,SuppFOB from ProdAlt where SuppProd = '" & Replace(srchPart, "'", "''") & "' and SuppCode = '" & Replace(SuppCode, "'", "''") & "'"
                    dtProdAlt = getD(SQL).Tables(0).Copy

                    If (dtProdAlt.Rows.Count > 0) Then
                        ProductDetails(38) = Trim(dtProdAlt.Rows(0).Item("SuppPart") & "")
                        ProductDetails(39) = Format(Val(dtProdAlt.Rows(0).Item("SuppFOB") & ""), "#####.#0")
                        ProductDetails(40) = Format(Val(dtProdAlt.Rows(0).Item("SuppCost") & ""), "#####.#0")
                    Else
                        ' When the supplier has no alternate row for this part, the product's own
                        ' part code stands in as the supplier part, while FOB and cost stay empty.
                        ProductDetails(38) = Trim(drv.Item("Part") & "")
                    End If

                End If


                ' Customer pricing runs only with a customer code; without one, slots 43 to 46 and
                ' 54 stay empty.
                If CustCode > "" Then

                    Dim SQTL As Integer = 0
                    Dim QtyPrice As Double = 0


                    SQL = "Select CustCode, PriceLvl, PriceAs, PriceAs2, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8 from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'"
                    dtCust = getD(SQL).Tables(0).copy

                    ' These four values are not declared in this method, so they are reset here
                    ' before pricing; their final values are what slots 43, 45, 46 and 54 carry.
                    CRefPrice = Val(drv.Item("Price1") & "")
                    QtyPrice = Val(drv.Item("Price1") & "")
                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""


                    ' Price1 is the starting price handed to CalcPriceDR together with the
                    ' customer's price level, the settings rows, the product row and the pricing
                    ' quantity; its return value becomes the running price.
                    QtyPrice = CalcPriceDR(dtCust.Rows(0).Item("PriceLvl") & "", QtyPrice, dtH, drv, dtCust, dtP, dtPan, PricingQty)

                    'Check if Price By Last Invoiced (CSP)
                    If dtCust.Rows(0).Item("PriceLastInvoiced") = True Then

                        ' With PriceLastInvoiced on, the most recent 'IE' transaction for this
                        ' customer and part dated after three months before PbsDate wins. For
                        ' example, a PbsDate of the 15th of June gives a cut-off of the 15th of
                        ' March. The "#...#" date literal is built with the dd/MMM/yyyy pattern.
                        sqr = "Select top 1 Part,RefPrice,Price from Stktrans " &
                        "where Reference ='" & Replace(Trim(dtCust.Rows(0).Item("CustCode") & ""), "'", "''") & "' " &
                        "and Part ='" & Replace(drv.Item("Part") & "", "'", "''") & "'  and Trntype = 'IE' " &
                        "and DueDate>#" & Format(DateAdd("m", -3, dtH.Rows(0).Item("PbsDate") & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc "


                        Dim dtLastCSP As DataTable = getD(sqr).Tables(0).Copy

                        If dtLastCSP.Rows.Count > 0 Then

                            ' When such a transaction exists, its reference price and price
                            ' replace both the CalcPriceDR result and the Price1 reference price;
                            ' otherwise both stay as they were.
                            CRefPrice = Val(dtLastCSP.Rows(0).Item("RefPrice") & "")
                            QtyPrice = Val(dtLastCSP.Rows(0).Item("Price") & "")
                        End If

                    End If

                    If dtCust.Rows.Count > 0 Then

                        Dim PriceLvl As String
                        ' The key matched against CustPrce.Group comes from the product's PriceLvl
                        ' when the Info PriceLvl flag is on, otherwise from its preferred supplier
                        ' when PriceBySupplier is on, and otherwise from its group code.
                        If dtH.Rows(0).Item("PriceLvl") = True Then
                            PriceLvl = Trim(drv.Item("PriceLvl") & "")
                        ElseIf dtP.Rows(0).Item("PriceBySupplier") = True Then
                            PriceLvl = Trim(drv.Item("PrefSupp") & "")
                        Else
                            PriceLvl = Trim(drv.Item("GrpCode") & "")
                        End If

                        ' The query fetches special prices for the customer and its PriceAs and
                        ' PriceAs2 customers, either for this exact part or for the chosen group
                        ' key, ordered so that rows for the same part or group are adjacent with
                        ' quantity breaks ascending.
                        sqr = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "

                        sqr &= "WHERE ((CustCode = '" & Replace(Trim(dtCust.Rows(0).Item("Custcode") & ""), "'", "''") & "'"

                        ' PriceAs and PriceAs2 each add an OR branch only when non-empty, so the
                        ' customer code condition can name one, two or three customers.
                        If Trim(dtCust.Rows(0).Item("PriceAs") & "") > "" Then
                            sqr &= " or CustCode = '" & Replace(dtCust.Rows(0).Item("PriceAs") & "", "'", "''") & "'"
                        End If
                        If Trim(dtCust.Rows(0).Item("PriceAs2") & "") > "" Then
                            sqr &= " or CustCode = '" & Replace(dtCust.Rows(0).Item("PriceAs2") & "", "'", "''") & "'"
                        End If
                        sqr &= ")"


                        sqr &= " and (Part = '" & Replace(Trim(drv.Item("Part") & ""), "'", "''") & "'))"

                        sqr &= " OR ((CustCode = '" & Replace(Trim(dtCust.Rows(0).Item("Custcode") & ""), "'", "''") & "'"

                        If Trim(dtCust.Rows(0).Item("PriceAs") & "") > "" Then
                            sqr &= " or CustCode = '" & Replace(dtCust.Rows(0).Item("PriceAs") & "", "'", "''") & "'"
                        End If
                        If Trim(dtCust.Rows(0).Item("PriceAs2") & "") > "" Then
                            sqr &= " or CustCode = '" & Replace(dtCust.Rows(0).Item("PriceAs2") & "", "'", "''") & "'"
                        End If
                        sqr &= ")"

                        sqr &= " and (Group = '" & Replace(PriceLvl, "'", "''") & "'))"

                        sqr &= " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"

                        ' Special prices are read through GetPBSData with DBLocation, unlike the
                        ' other lookups here, which all go through getD.
                        dtCPrice = GetPBSData(sqr, "CustPrce", DBLocation).Tables(0)
                        SQTL = dtCPrice.Rows.Count

                        Dim vCP As DataView = dtCPrice.DefaultView

                        If vCP.Count > 0 Then
                            ' SpecPriceArrayDR gets the running price and every matching
                            ' special-price row; a result of 0 means no special price applied and
                            ' the running price is kept, while any other value replaces it.
                            Dim QtyPrice1 As Double = SpecPriceArrayDR(dtCust.Rows(0).Item("PriceLvl") & "", QtyPrice, dtH, drv, dtCust, dtP, dtPan, vCP, PricingQty, vCP.Count)

                            If QtyPrice1 = 0 Then
                            Else
                                QtyPrice = QtyPrice1
                            End If

                        End If

                        Dim BPromoPrice As Double = 0

                        ' Promotions are considered only for customers without NoPromo and only
                        ' when both promotion dates on the product parse as dates.
                        If dtCust.Rows(0).Item("NoPromo") = False And
                            IsDate(drv.Item("ProstDate") & "") And
                            IsDate(drv.Item("ProFinDate") & "") Then

                            Dim ProStartDate As Date = drv.Item("ProstDate")
                            Dim ProEndDate As Date = drv.Item("ProFinDate")
                            Dim pbsDate As Date = dtH.Rows(0).Item("pbsdate")

                            ' The promotion slot follows the first letter of the customer's price
                            ' level, upper-cased, so "b2" selects Promo2.
                            Dim PromoLevel As String = UCase(Mid(dtCust.Rows(0).Item("PriceLvl") & "", 1, 1))

                            If pbsDate >= ProStartDate And pbsDate <= ProEndDate Then

                                ' Letters G to K fall back to level A; any other first letter
                                ' outside A to F, or an empty level, keeps the Promo1 default set
                                ' just below.
                                If PromoLevel > "F" And PromoLevel < "L" Then
                                    PromoLevel = "A"
                                End If

                                BPromoPrice = Val(drv.Item("Promo1") & "")

                                If PromoLevel = "A" Then BPromoPrice = Val(drv.Item("Promo1") & "")
                                If PromoLevel = "B" Then BPromoPrice = Val(drv.Item("Promo2") & "")
                                If PromoLevel = "C" Then BPromoPrice = Val(drv.Item("Promo3") & "")
                                If PromoLevel = "D" Then BPromoPrice = Val(drv.Item("Promo4") & "")
                                If PromoLevel = "E" Then BPromoPrice = Val(drv.Item("Promo5") & "")
                                If PromoLevel = "F" Then BPromoPrice = Val(drv.Item("Promo6") & "")

                            End If

                            ' A promotion replaces the running price only when it is positive and
                            ' lower, and it then clears the customer discount text. Outside the
                            ' promotion dates BPromoPrice stays 0, so nothing changes.
                            If BPromoPrice > 0 And BPromoPrice < QtyPrice Then
                                QtyPrice = BPromoPrice
                                CustomerDisc = ""
                            End If

                        End If


                        ' The rebate percentage comes off both prices when the caller asks for it,
                        ' the customer has a non-zero Rebate and the product's price level is not
                        ' "N". For example, 20.00 with a rebate of 5 becomes 19.00 after Rounding
                        ' to 0.01.
                        If RebateYN = True And (Val(dtCust.Rows(0).Item("Rebate") & "") <> 0 And Trim(drv.Item("PriceLvl") & "") <> "N") Then
                            'Calculate Rebate
                            QtyPrice = QtyPrice * (100 - Val(dtCust.Rows(0).Item("Rebate") & "")) / 100
                            QtyPrice = Rounding(QtyPrice, 0.01)

                            CRefPrice = CRefPrice * (100 - Val(dtCust.Rows(0).Item("Rebate") & "")) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If

                        ' Markup is added only to the selling price, and only for products with
                        ' price level "N" or "Y" and a non-zero markup when a POLData folder
                        ' exists under DBLocation; e.g. 10.00 with markup 25 becomes 12.50.
                        If Val(drv.Item("Markup") & "") <> 0 And (Trim(drv.Item("PriceLvl") & "") = "N" Or Trim(drv.Item("PriceLvl") & "") = "Y") Then
                            Dim dir1 As New DirectoryInfo(DBLocation & "\POLData")
                            If dir1.Exists Then

                                'Apply Markup on QtyPrice
                                QtyPrice = QtyPrice * (100 + Val(drv.Item("Markup") & "")) / 100
                                QtyPrice = Rounding(QtyPrice, 0.01)

                            End If
                        End If

                        ' The reference price is never returned below the selling price, e.g. a
                        ' reference of 12.00 against a marked-up price of 12.50 is raised to
                        ' 12.50.
                        If CRefPrice < QtyPrice Then
                            CRefPrice = QtyPrice
                        End If

                        If CRefPrice < QtyPrice Then
                            CRefPrice = QtyPrice
                        End If

                        ' Both customer prices use "#####0.00", which always keeps a leading
                        ' digit, so zero shows as "0.00".
                        ProductDetails(43) = Format(CRefPrice, "#####0.00")
                        ProductDetails(44) = Format(QtyPrice, "#####0.00")
                        ProductDetails(45) = CustomerDisc
                        ProductDetails(46) = QtyPriceLevels
                        ProductDetails(54) = CustomerPLvl

                    End If
                End If
            End If

            ' The value record is joined with the same "~_" separator as the header, so field N of
            ' each record lines up.
            ProductArray(1) = String.Join("~_", ProductDetails)
            Return String.Join("~|", ProductArray)

        Catch ex As Exception
            ' Errors come back as a normal string marked by a leading "!", so callers must check
            ' the first character before splitting the result.
            Return "!" & ex.Message

        End Try

    End Function

End Class
