' Builds one delimited text payload from the stock transaction lines of a single document,
' identified by srchID, merged with product data. It reads a settings table, then runs one SQL
' query joining stktrans to product, and also to prodcsgn when a warehouse area is given. Each
' line becomes a record of 75 slots joined with "~_". The records are joined with "~|" behind a
' header record that lists the slot names. Some lines trigger extra lookups for a customer part,
' ProdAlt supplier data or area details. Any exception is returned as text starting with "!"
' instead of being thrown.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports GemBox.Spreadsheet
Imports System.Net.Mail
Imports System.Web.HttpContext
Imports M4USMS

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' srchID is matched against stktrans.id, and its first two characters decide the ProdAlt
    ''' lookup. A non-empty WHArea switches stock figures to prodcsgn for that area. AreaDetailsYN
    ''' fills slots 64 and 65. The result is "" when no lines match, "!" plus the message on
    ''' failure, and otherwise the joined payload.
    ''' </summary>
    Public Function GetStktransProductSQLDX(ByVal srchID As String _
                                            , ByVal WHArea As String _
                                            , ByVal DBLocation As String _
                                            , Optional ByVal AreaDetailsYN As Boolean = False) As String

        Dim strLeft As String = ""
        Dim errLoc As String = ""
        Dim PicPath As String
        Dim GetResults As String = ""
        Dim product As String = ""

        Try
            'Step 2 - Setup
            Dim dts, dtp, dts1, dts2, dtSOE, dtSOEH, dtsT, dtsU As New DataTable
            Dim ItemsAvail As String = ""
            Dim SuppDesc As String = ""
            Dim strProdAlt As String = ""

            'Testing only
            '=====================================================================
            Dim stpw As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch()
            stpw.Start()

            Dim PA As Boolean = False
            ' For example, "SO1234" gives "SO", so PA is True and each line later looks up ProdAlt
            ' using its Reference as the supplier code. An id shorter than two characters simply
            ' fails the test.
            If Mid$(srchID, 1, 2) = "SO" Or Mid$(srchID, 1, 2) = "SO" Then
                PA = True
            End If

            'Image path relative to the application
            PicPath = AppDomain.CurrentDomain.BaseDirectory & "pics\"

            '=====================================================================
            'Step 4 - Grab relevant data from Default tables like CurrNo, Info tables          
            dts = PBS.getD("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2 from Info").Tables(0)
            ' Only CustomerPart from this row is read, once per line, and always from row 0. If
            ' PBSInfo has no rows, that access throws and the call returns the "!" error text.
            dtsT = PBS.getD("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo").Tables(0)
            dtsU = PBS.getD("Select UseLowestPriceAS,FixedPriceUsePriceLvl from BusInfo").Tables(0)

            '=====================================================================

            Dim rs(1) As Object
            ' The upper bound works out to 74, so every record has exactly 75 slots. The receiver
            ' can therefore read each value by position, using the names listed in the header.
            Dim rsfield((20 - 1) + 34 + 1 + 20) As Object
            rsfield(0) = "recordcount"
            rsfield(1) = "part"
            rsfield(2) = "refpart"
            rsfield(3) = "descr"
            rsfield(4) = "grpcode"
            rsfield(5) = "prefsupp"
            rsfield(6) = "location"                 'Added for Stock status viewer
            rsfield(7) = "instkqty"
            rsfield(8) = "available"
            rsfield(9) = "localinstkqty"
            rsfield(10) = "localavailable"
            rsfield(11) = "weight"
            rsfield(12) = "packsize"
            rsfield(13) = "volume"
            rsfield(14) = "picturefile"
            rsfield(15) = "notes"
            rsfield(16) = "markup"
            rsfield(17) = "minlvlqty"
            rsfield(18) = "maxlvlqty"
            'Added for Qty in Stock Viewer
            rsfield(19) = "suppordqty"
            rsfield(20) = "custordqty"
            rsfield(21) = "bkordqty"
            rsfield(22) = "price1"
            rsfield(23) = "price2"
            rsfield(24) = "price3"
            rsfield(25) = "price4"
            rsfield(26) = "price5"
            rsfield(27) = "price6"
            rsfield(28) = "avecost"
            rsfield(29) = "lastcost"
            rsfield(30) = "currcost"
            rsfield(31) = "taxcode"
            rsfield(32) = "pricelvl"
            rsfield(33) = "salqtymtd"
            rsfield(34) = "salqtyytd"
            rsfield(35) = "salqtyly"
            rsfield(36) = "avesale"
            rsfield(37) = "lpurdate"
            'add 2203, supp part, suppfob, & suppcost
            rsfield(38) = "supppart"
            rsfield(39) = "suppfob"
            rsfield(40) = "suppcost"
            rsfield(41) = "unitqty"
            rsfield(42) = "orderqty"
            rsfield(43) = "refprice"
            rsfield(44) = "price"
            rsfield(45) = "disc"
            rsfield(46) = "qtypricelevels"
            rsfield(47) = "barcode"
            'Add for Stock Levels Report
            rsfield(48) = "serialno"
            rsfield(49) = "subgroup"
            rsfield(50) = "fixprice"
            'StkTrans fields (Flattens Table relation between stktrans table and stktrans Product)
            rsfield(51) = "ord"
            rsfield(52) = "supp"
            rsfield(53) = "bkord"
            rsfield(54) = "orderno"
            rsfield(55) = "cost"
            rsfield(56) = "nett"
            rsfield(57) = "partslabour"
            rsfield(58) = "status"
            rsfield(59) = "id"
            rsfield(60) = "profit"
            rsfield(61) = "uid"
            rsfield(62) = "serialnumbers"
            'Added 9 Jul 2014 to handle Tiered Pricing in ValidateFixedPrice routine
            rsfield(63) = "customerpricelevel"
            rsfield(64) = "areaqtyavailable"
            rsfield(65) = "areadetails"
            rsfield(66) = "customerpart"
            rsfield(67) = "tag"
            rsfield(68) = "zerostock"
            rsfield(69) = "deposit"
            'Added 18 Mar 2017 for multiple Lots
            rsfield(70) = "useqtymtd"
            rsfield(71) = "useqtyytd"
            rsfield(72) = "useqtyly"
            'Add 14 Apr 2016
            rsfield(73) = "duty"
            'Add 18 Nov 2016
            rsfield(74) = "suspended"
            '=================================================================================

            'Default StkTrans table
            If WHArea > "" Then

                '16 Jan 2017, Fixed duplicated fields
                strLeft = "Select stktrans.uid, id, trntype, lne, stktrans.reference, stktrans.part, ord,supp ,bkord, supppart, [desc], stktrans.taxcode, refprice, disc, price,"
                strLeft = strLeft & " cost, nett, profit, partslabour, orderno, stktrans.status, serialno, serialnumbers,suspended,"
                strLeft = strLeft & " product.GrpCode, PrefSupp,Product.Location,"
                strLeft = strLeft & " product.InStkQty as ProductInstkQty, product.CustOrdQty as ProductCustOrdQty,product.JCOrdQty as ProductJCOrdQty,"
                strLeft = strLeft & " prodcsgn.InStkQty, prodcsgn.CustOrdQty,prodcsgn.JCOrdQty, prodcsgn.MinLvlQty,prodcsgn. MaxLvlQty, prodcsgn.SuppOrdQty, prodcsgn.BkOrdQty, "
                strLeft = strLeft & " Weight, Volume, Product.PackSize, Price1, Price2, Price3, Price4, Price5, Price6, Product.AveCost, Product.LastCost, Product.CurrCost, PriceLvl,"
                strLeft = strLeft & " prodcsgn.SalQtyMtd, prodcsgn.SalQtyYtd, prodcsgn.SalQtyLY, prodcsgn.AveSale, UnitQty, Product.LPurDate, BarCode, Product.SubGroup, Notes, Markup,product.deposit,"
                strLeft = strLeft & " prodcsgn.UseQtyMtd, prodcsgn.UseQtyYtd, prodcsgn.UseQtyLY, product.duty ,product.tag, zerostock "
                ' The area is embedded as a literal, so single quotes are doubled to keep the SQL
                ' string valid.
                strLeft = strLeft & " from (stktrans left join product on product.part=stktrans.part) left join prodcsgn on prodcsgn.part=product.part and prodcsgn.area ='" & Replace(WHArea, "'", "''") & "'"

            Else

                '16 Jan 2017, Fixed duplicated fields
                strLeft = "Select stktrans.uid, id, trntype, lne, stktrans.reference, stktrans.part, ord,supp ,bkord, supppart, [desc], stktrans.taxcode, refprice, disc, price,"
                strLeft = strLeft & " cost, nett, profit, partslabour, orderno, stktrans.status, serialno, serialnumbers, suspended,"
                strLeft = strLeft & " product.GrpCode, PrefSupp,Product.Location,"
                strLeft = strLeft & " product.InStkQty as ProductInstkQty, product.CustOrdQty as ProductCustOrdQty,product.JCOrdQty as ProductJCOrdQty,"
                strLeft = strLeft & " product.InStkQty, product.CustOrdQty, product.JCOrdQty,"
                strLeft = strLeft & " product.MinLvlQty,product. MaxLvlQty, product.SuppOrdQty, product.BkOrdQty, "
                strLeft = strLeft & " Weight, Volume, Product.PackSize, Price1, Price2, Price3, Price4, Price5, Price6, AveCost, LastCost, CurrCost, PriceLvl,"
                strLeft = strLeft & " product.SalQtyMtd, product.SalQtyYtd, product.SalQtyLY, product.AveSale, UnitQty, LPurDate, BarCode, Product.SubGroup, Notes, Markup,product.deposit,"
                strLeft = strLeft & " product.UseQtyMtd, product.UseQtyYtd, product.UseQtyLY, product.duty, product.tag, zerostock "
                strLeft = strLeft & " from stktrans left join product on product.part=stktrans.part"

            End If

            ' Sorting by lne is required by the duplicate check in the loop, which only compares
            ' each row with the one before it.
            strLeft = strLeft & " where id = '" & Replace(srchID, "'", "''") & "' order by lne"

            'Step 5 - Get the data
            dts2 = PBS.getD(strLeft).Tables(0)

            'Step 6 - Count the number of rows before mapping to array
            If dts2.Rows.Count > 0 Then
                ' Str puts a leading space before non-negative numbers, for example Str(3) = " 3",
                ' so Trim gives "3" for the header's slot 0.
                rsfield(0) = Trim(Str(dts2.Rows.Count))
            Else
                rsfield(0) = Trim(Str(0))
            End If

            'Step 7 - Map the data from the table to the array
            rs(0) = String.Join("~_", rsfield)
            Dim rsLen As Integer = 0
            Dim xParent As Integer = -1

            'For Datagrid
            Dim ds As DataView = dts2.DefaultView
            If dts2.Rows.Count > 0 Then
                ' One slot is made for the header plus one per row. Skipped duplicate lines leave
                ' spare slots, which are trimmed after the loop.
                ReDim Preserve rs(dts2.Rows.Count)

                For rowindex As Integer = 0 To dts2.Rows.Count - 1

                    ' Do not add duplicated line number - added 4 Jan 2014
                    If dts2.Rows(rowindex)("Lne") <> xParent Then

                        ' rsfield still holds the header names or the previous line's values.
                        ' Clearing it stops those from leaking into slots that this line sets only
                        ' conditionally, such as 38 to 40 and 66.
                        For i = 0 To rsfield.Length - 1
                            rsfield(i) = ""
                        Next
                        ' This is the raw query row count, including any skipped duplicates, not
                        ' the number of records emitted.
                        rsfield(0) = dts2.Rows.Count
                        rsfield(1) = Trim(dts2.Rows(rowindex)("Part") & "")
                        ' The refpart slot carries the line's SuppPart, not a product reference.
                        rsfield(2) = Trim(dts2.Rows(rowindex)("SuppPart") & "")
                        rsfield(3) = Trim(dts2.Rows(rowindex)("Desc") & "")
                        rsfield(51) = Val(dts2.Rows(rowindex)("Ord") & "")
                        rsfield(52) = Val(dts2.Rows(rowindex)("Supp") & "")
                        rsfield(53) = Val(dts2.Rows(rowindex)("BkOrd") & "")
                        rsfield(54) = Trim(dts2.Rows(rowindex)("OrderNo") & "")
                        ' Val turns empty or non-numeric text into 0 and reads a leading number,
                        ' so "12.5x" becomes 12.5.
                        rsfield(43) = Val(dts2.Rows(rowindex)("RefPrice") & "")
                        rsfield(44) = Val(dts2.Rows(rowindex)("Price") & "")
                        rsfield(45) = Trim(dts2.Rows(rowindex)("Disc") & "")
                        rsfield(48) = Trim(dts2.Rows(rowindex)("SerialNo") & "")
                        rsfield(62) = Trim(dts2.Rows(rowindex)("SerialNumbers") & "")
                        rsfield(55) = Val(dts2.Rows(rowindex)("Cost") & "")
                        rsfield(56) = Val(dts2.Rows(rowindex)("Nett") & "")
                        rsfield(57) = Trim(dts2.Rows(rowindex)("partslabour") & "")
                        rsfield(58) = Trim(dts2.Rows(rowindex)("Status") & "")
                        rsfield(59) = Trim(dts2.Rows(rowindex)("ID") & "")
                        rsfield(60) = Val(dts2.Rows(rowindex)("Profit") & "")
                        rsfield(61) = Val(dts2.Rows(rowindex)("UID") & "")

                        'Added 9 Jul 2014 to handle Tiered Pricing in ValidateFixedPrice routine
                        rsfield(63) = Trim(dts2.Rows(rowindex)("Disc") & "")

                        '14 Nov 2016
                        rsfield(74) = Trim(dts2.Rows(rowindex)("Suspended") & "")

                        ' Get ProductAlt data
                        product = Trim(dts2.Rows(rowindex)("Part") & "")

                        rsfield(4) = fnPad(dts2.Rows(rowindex)("GrpCode") & "")
                        rsfield(5) = fnPad(dts2.Rows(rowindex)("PrefSupp") & "")
                        rsfield(6) = fnPad(dts2.Rows(rowindex)("Location") & "")
                        rsfield(7) = formatN1(Val(dts2.Rows(rowindex)("ProductInstkQty") & ""))
                        ' Available stock is in-stock minus customer-ordered minus JCOrdQty. For
                        ' example, 10 - 3 - 2 gives 5. Slot 10 applies the same sum to the area or
                        ' product columns chosen by the query.
                        rsfield(8) = formatN1((Val(dts2.Rows(rowindex)("ProductInstkQty") & "")) - Val(dts2.Rows(rowindex)("ProductCustOrdQty") & "") - Val(dts2.Rows(rowindex)("ProductJCOrdQty") & ""))
                        ' Local in-stock uses the "#####0" format, unlike the neighbouring slots
                        ' that use formatN1.
                        rsfield(9) = Format(Val(dts2.Rows(rowindex)("Instkqty") & ""), "#####0")
                        rsfield(10) = formatN1((Val(dts2.Rows(rowindex)("Instkqty") & "")) - Val(dts2.Rows(rowindex)("CustOrdQty") & "") - Val(dts2.Rows(rowindex)("JCOrdQty") & ""))
                        rsfield(17) = formatN1(Val(dts2.Rows(rowindex)("MinLvlQty") & ""))
                        rsfield(18) = formatN1(Val(dts2.Rows(rowindex)("MaxLvlQty") & ""))
                        rsfield(19) = formatN1(Val(dts2.Rows(rowindex)("SuppOrdQty") & ""))
                        rsfield(20) = formatN1(Val(dts2.Rows(rowindex)("CustOrdQty") & ""))
                        rsfield(21) = formatN1(Val(dts2.Rows(rowindex)("BkOrdQty") & ""))
                        rsfield(33) = formatN1(Val(dts2.Rows(rowindex)("SalQtyMtd") & ""))
                        rsfield(34) = formatN1(Val(dts2.Rows(rowindex)("SalQtyYtd") & ""))
                        rsfield(35) = formatN1(Val(dts2.Rows(rowindex)("SalQtyLY") & ""))
                        rsfield(36) = formatN1(Val(dts2.Rows(rowindex)("AveSale") & ""))

                        '18 Mar 2017
                        rsfield(70) = formatN1(Val(dts2.Rows(rowindex)("UseQtyMtd") & ""))
                        rsfield(71) = formatN1(Val(dts2.Rows(rowindex)("UseQtyYtd") & ""))
                        rsfield(72) = formatN1(Val(dts2.Rows(rowindex)("UseQtyLY") & ""))


                        rsfield(11) = dts2.Rows(rowindex)("Weight") & ""
                        rsfield(12) = dts2.Rows(rowindex)("PackSize") & ""
                        rsfield(13) = dts2.Rows(rowindex)("Volume") & ""
                        ' This checks the disk for a file named after the part in the
                        ' application's pics folder, once per line. Only the file name is sent,
                        ' not the full path.
                        If System.IO.File.Exists(PicPath & Trim(dts2.Rows(rowindex)("Part") & "") & ".jpg") Then
                            rsfield(14) = Trim(dts2.Rows(rowindex)("Part") & "") & ".jpg"
                        Else
                            rsfield(14) = ""
                        End If
                        rsfield(15) = Trim(dts2.Rows(rowindex)("Notes") & "")
                        rsfield(16) = Trim(dts2.Rows(rowindex)("Markup") & "")
                        ' The format "#####.#0" always gives two decimals but no leading zero. For
                        ' example, 12.3 gives "12.30" and 0.5 gives ".50".
                        rsfield(22) = Format(Val(dts2.Rows(rowindex)("Price1") & ""), "#####.#0")
                        rsfield(23) = Format(Val(dts2.Rows(rowindex)("Price2") & ""), "#####.#0")
                        rsfield(24) = Format(Val(dts2.Rows(rowindex)("Price3") & ""), "#####.#0")
                        rsfield(25) = Format(Val(dts2.Rows(rowindex)("Price4") & ""), "#####.#0")
                        rsfield(26) = Format(Val(dts2.Rows(rowindex)("Price5") & ""), "#####.#0")
                        rsfield(27) = Format(Val(dts2.Rows(rowindex)("Price6") & ""), "#####.#0")
                        rsfield(28) = Format(Val(dts2.Rows(rowindex)("AveCost") & ""), "#####.#0")
                        rsfield(29) = Format(Val(dts2.Rows(rowindex)("LastCost") & ""), "#####.#0")
                        rsfield(30) = Format(Val(dts2.Rows(rowindex)("CurrCost") & ""), "#####.#0")

                        rsfield(31) = dts2.Rows(rowindex)("TaxCode") & ""
                        rsfield(32) = dts2.Rows(rowindex)("PriceLvl") & ""

                        rsfield(37) = dts2.Rows(rowindex)("LPurDate") & ""

                        ' The supplier part, FOB and cost slots stay empty unless the ProdAlt
                        ' lookup below finds a row.
                        rsfield(38) = ""
                        rsfield(39) = ""
                        rsfield(40) = ""

                        rsfield(41) = Trim(dts2.Rows(rowindex)("UnitQty") & "")
                        rsfield(42) = ""
                        rsfield(46) = ""
                        rsfield(47) = Trim(dts2.Rows(rowindex)("BarCode") & "")

                        'Stock Level Report
                        rsfield(49) = Trim(dts2.Rows(rowindex)("SubGroup") & "")

                        ' The customer part of a customer's order, invoice or quote line, as the DAO version reads it.
                        Dim lineType As String = Trim(dts2.Rows(rowindex)("TrnType") & "")
                        ' The customer part is looked up only when the CustomerPart setting is
                        ' True and the line type is CO, IE or QT. In that case the line's
                        ' Reference is used as the customer code.
                        If dtsT.Rows(0)("CustomerPart") = True And (lineType = "CO" Or lineType = "IE" Or lineType = "QT") Then
                            ' This query passes its values as parameters. Only the first matching
                            ' custprce row is used, and slot 66 stays empty when none matches.
                            Dim dtc As DataTable = PBS.getParamD("Select custpart from custprce where custcode = @p0 and part = @p1", Trim(dts2.Rows(rowindex)("Reference") & ""), Trim(dts2.Rows(rowindex)("Part") & "")).Tables(0)
                            If dtc.Rows.Count > 0 Then rsfield(66) = Trim(dtc.Rows(0)("CustPart") & "")
                        End If
                        rsfield(67) = Trim(dts2.Rows(rowindex)("Tag") & "")
                        rsfield(68) = dts2.Rows(rowindex)("ZeroStock") & ""

                        'Added 18 Mar 2017
                        rsfield(69) = Trim(dts2.Rows(rowindex)("Deposit") & "")

                        rsfield(73) = Trim(dts2.Rows(rowindex)("Duty") & "")

                        If PA = True Then
                            ' Unlike the other reads, Reference is assigned without & "". A null
                            ' reference therefore raises an exception that ends the whole call
                            ' with the "!" result.
                            Dim SuppProd As String = dts2.Rows(rowindex)("Reference")

                            strProdAlt = "Select SuppPart, SuppCost, SuppFOB"
                            strProdAlt = strProdAlt & " from ProdAlt where SuppProd ='" & Replace(product, "'", "''") & "' and SuppCode ='" & Replace(SuppProd, "'", "''") & "'"
                            dtp = PBS.getD(strProdAlt).Tables(0)

                            If dtp.Rows.Count > 0 Then

                                ' The supplier part comes from the line's SuppPart, while FOB and
                                ' cost come from the first ProdAlt row for this part and supplier.
                                rsfield(38) = Trim(dts2.Rows(rowindex)("SuppPart") & "")
                                rsfield(39) = Format(Val(dtp.Rows(0)("SuppFOB") & ""), "#####.#0")
                                rsfield(40) = Format(Val(dtp.Rows(0)("SuppCost") & ""), "#####.#0")
                            End If

                        End If

                        'Added 6 Nov 2013
                        Dim row As DataRowView = ds.Item(rowindex)

                        ' The DefaultView has no sort or filter, so row index rowindex points to
                        ' the same row as dts2.Rows(rowindex).
                        If AreaDetailsYN Then
                            rsfield(64) = createAreaQtySQL(WHArea, row)
                            rsfield(65) = createAreaDetailsSQL(WHArea, row)
                        Else
                            rsfield(64) = ""
                            rsfield(65) = ""
                        End If

                        ' The record goes at rsLen + 1 because slot 0 holds the header. rsLen
                        ' counts the records emitted so far.
                        rs(rsLen + 1) = String.Join("~_", rsfield)
                        rsLen = rsLen + 1

                    End If
                    ' xParent is updated for every row, including skipped ones, so a run of three
                    ' rows with the same Lne still yields one record.
                    xParent = dts2.Rows(rowindex)("Lne")
                Next

                ' This drops the spare slots left by skipped lines. For example, 5 rows with one
                ' duplicate start with 6 slots and end with 5 (the header plus 4 records), so the
                ' join adds no empty trailing records.
                ReDim Preserve rs(rsLen)

                stpw.Stop()
                '=====================================================================
                'Finally combine everything
                GetResults = String.Join("~|", rs)

            End If
            ' When the query returns no rows, GetResults is still "", so the caller gets an empty
            ' string rather than a header with a count of 0.
            GetStktransProductSQLDX = GetResults

        Catch ex As Exception
            ' The leading "!" separates an error message from a normal payload, which always
            ' starts with the header's count.
            GetStktransProductSQLDX = "!" & ex.Message
        End Try

    End Function


End Class
