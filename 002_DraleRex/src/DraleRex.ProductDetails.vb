Option Strict Off
Option Explicit On

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Resolves each product line in dx against the PBS database and returns dx rebuilt with a
    ''' header line plus one line of product, stock and pricing values per item. The result uses the
    ''' same "~_" and "~|" separators as the input. WHArea selects consignment stock, CustCode turns
    ''' on customer pricing, SuppCode adds supplier part and costs, and RebateYN applies the
    ''' customer rebate. ProductFields is a comma list of extra Product columns appended after the
    ''' fixed slots. Any exception returns "! " followed by the message instead of data.
    ''' </summary>
    Function GetProductDetailsDX(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal DBLocation As String, ByVal RebateYN As Boolean, Optional ByVal ProductFields As String = "") As String

        Dim db, pbo As DAO.Database

        ' Positions of the values inside each incoming item line: the caller's part code, a
        ' reference or alternate code, the quantity, and an optional fourth value that is copied
        ' to the columndetails slot.
        Dim PartIdx = 0, RefIdx = 1, QtyIdx = 2, PriceIdx = 3
        Dim strPart, strRefPart As String
        ' The customer code arrives with ^, ` and ~ in place of &, < and =. These are mapped back
        ' before the code is used in any query, for example "A^B" becomes "A&B".
        CustCode = CustCode.Replace("^", "&").Replace("`", "<").Replace("~", "=")
        Try
            Dim DBE As DAO.DBEngine = New DAO.DBEngine()
            Dim pInfo, pbsInfo, binfo, prod, ProdSupp, ProdCsgn, cust, pricer As DAO.Recordset
            Dim pQty As Single
            Dim areastr As String = ""
            Dim UseCsgn As Boolean
            Dim im As Integer
            Dim Sql As String
            Dim impath As String = AppDomain.CurrentDomain.BaseDirectory & "pics\"

            ' DBLocation can be relative, dotted or empty. "./data/x" becomes the application base
            ' directory plus "data\x". "acme.sub", which has no backslash, becomes "acme\sub".
            ' "acme", with no dot either, becomes "\acme". An empty value falls back to c:\pbsvb.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Both databases are opened non-exclusive and read-only with the class-level dbPwd
            ' password. They stay open until the end of the method, or until the Catch hands them
            ' to PBS.CloseAll.
            db = DBE.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            pbo = DBE.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)
            pInfo = db.OpenRecordset("Select * From Info")
            pbsInfo = db.OpenRecordset("Select * From PBSInfo")
            binfo = db.OpenRecordset("Select * From BusInfo")
            ' Product, ProdAlt and ProdCsgn are opened as table recordsets with an Index set
            ' because DAO Seek only works that way. Product's index is switched later between
            ' Part, BarCode and CompressedPart depending on which lookup is running.
            prod = db.OpenRecordset("Product")
            prod.Index = "Part"
            ProdSupp = db.OpenRecordset("ProdAlt")
            ProdSupp.Index = "SupPart"
            ' ProdCsgn's Part index is sought with two keys, part and warehouse area, to find the
            ' stock record for one area.
            ProdCsgn = db.OpenRecordset("ProdCsgn")
            ProdCsgn.Index = "Part"

            areastr = Trim(pInfo.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then areastr = WHArea
            UseCsgn = CBool(Trim(pInfo.Fields("CsgnYN").Value))

            Dim pCount As Integer
            Dim strnPrice As Double
            Dim dxArr(), PS() As String
            Dim FS As String = Chr(149)
            Dim RS As String = Chr(151)
            Dim LS As String = Chr(155)
            dx = dx.Replace("~~", FS)
            dx = dx.Replace("~_", RS)
            dx = dx.Replace("~|", LS)
            dxArr = dx.Split(CChar(LS))

            ' Highest fixed slot index. Requested extra fields occupy slots 64 onward. For
            ' example, ProductFields "Colour,Size" gives UIDCount 2, an array of 0..65, and names
            ' in slots 64 and 65.
            Dim uidFldsMaxInd As Integer = 63

            Dim UIDCount As Integer = 0
            Dim UIDFlds() As String = Nothing
            If ProductFields > "" Then
                UIDCount = ProductFields.Split(CChar(",")).Length
                UIDFlds = ProductFields.Split(CChar(","))
            End If
            Dim uidFldsArr() As Object
            ReDim uidFldsArr(uidFldsMaxInd + UIDCount)

            ' In the header line, slot 0 holds the number of item lines (the upper bound of
            ' dxArr). Slots 1 to 63 and beyond hold the field names that label each value position
            ' in the data lines.
            uidFldsArr(0) = dxArr.GetUpperBound(0)
            uidFldsArr(1) = "part"
            uidFldsArr(2) = "refpart"
            uidFldsArr(3) = "descr"
            uidFldsArr(4) = "grpcode"
            uidFldsArr(5) = "prefsupp"
            uidFldsArr(6) = "location"
            uidFldsArr(7) = "instkqty"
            uidFldsArr(8) = "available"
            uidFldsArr(9) = "localinstkqty"
            uidFldsArr(10) = "localavailable"
            uidFldsArr(11) = "weight"
            uidFldsArr(12) = "packsize"
            uidFldsArr(13) = "volume"
            uidFldsArr(14) = "picturefile"
            uidFldsArr(15) = "notes"
            uidFldsArr(16) = "markup"
            uidFldsArr(17) = "minlvlqty"
            uidFldsArr(18) = "maxlvlqty"
            uidFldsArr(19) = "suppordqty"
            uidFldsArr(20) = "custordqty"
            uidFldsArr(21) = "bkordqty"
            uidFldsArr(22) = "price1"
            uidFldsArr(23) = "price2"
            uidFldsArr(24) = "price3"
            uidFldsArr(25) = "price4"
            uidFldsArr(26) = "price5"
            uidFldsArr(27) = "price6"
            uidFldsArr(28) = "avecost"
            uidFldsArr(29) = "lastcost"
            uidFldsArr(30) = "currcost"
            uidFldsArr(31) = "taxcode"
            uidFldsArr(32) = "pricelvl"
            uidFldsArr(33) = "salqtymtd"
            uidFldsArr(34) = "salqtyytd"
            uidFldsArr(35) = "salqtyly"
            uidFldsArr(36) = "avesale"
            uidFldsArr(37) = "lpurdate"
            uidFldsArr(38) = "supppart"
            uidFldsArr(39) = "suppfob"
            uidFldsArr(40) = "suppcost"
            uidFldsArr(41) = "unitqty"
            uidFldsArr(42) = "orderqty"
            uidFldsArr(43) = "refprice"
            uidFldsArr(44) = "price"
            uidFldsArr(45) = "disc"
            uidFldsArr(46) = "qtypricelevels"
            uidFldsArr(47) = "barcode"
            uidFldsArr(48) = "active"
            uidFldsArr(49) = "subgroup"
            uidFldsArr(50) = "tag"
            uidFldsArr(51) = "customerpart"
            uidFldsArr(52) = "uid"
            uidFldsArr(53) = "areaqtyavailable"
            uidFldsArr(54) = "customerpricelevel"
            uidFldsArr(55) = "zerostock"
            uidFldsArr(56) = "areadetails"
            uidFldsArr(57) = "deposit"
            uidFldsArr(58) = "columndetails"
            uidFldsArr(59) = "useqtymtd"
            uidFldsArr(60) = "useqtyytd"
            uidFldsArr(61) = "useqtyly"
            uidFldsArr(62) = "fixprice"
            uidFldsArr(63) = "duty"

            Dim aC, i As Integer
            If UIDCount > 0 Then
                For i = 0 To UIDCount - 1
                    uidFldsArr(uidFldsMaxInd + i + 1) = UIDFlds(i)
                Next
            End If

            dxArr(0) = String.Join("~_", uidFldsArr)

            ' Each item line is resolved through a cascade of lookups. Each later step runs only
            ' while prod.NoMatch is still set, so the first successful step decides the product.
            For im = 1 To dxArr.GetUpperBound(0)
                PS = dxArr(im).Split(CChar(RS))

                strPart = PS(PartIdx)
                strRefPart = PS(RefIdx)

                ' Puts Product back on the Part index, because the barcode or compressed-code
                ' steps for the previous line may have left it on another index.
                If LCase(prod.Index <> "part") Then prod.Index = "Part"
                prod.Seek("=", strPart)
                ' When the part code is not found but a different, non-blank reference code is
                ' given, the reference code is tried. On a hit the two values are swapped, so
                ' PS(0) holds the stored code and PS(1) keeps the caller's original code.
                If prod.NoMatch And (Trim(LCase(strRefPart)) <> Trim(LCase(strPart)) And Trim(strRefPart) > "") Then
                    prod.Seek("=", strRefPart)
                    If Not prod.NoMatch Then
                        PS(PartIdx) = strRefPart
                        PS(RefIdx) = strPart
                        strPart = PS(PartIdx)
                    End If
                End If

                If prod.NoMatch Then
                    ' Only codes of 10 or more characters whose first three characters read as a
                    ' positive number are tried as barcodes. For example, "9312345678901" is tried
                    ' because Val("931") > 0, but "ABC1234567" is not tried because Val gives 0.
                    If Len(Trim(strPart)) >= 10 And Val(Mid(strPart, 1, 3)) > 0 Then
                        prod.Index = "BarCode"
                        prod.Seek("=", strPart)
                        If Not prod.NoMatch Then
                            PS(PartIdx) = CStr(prod.Fields("Part").Value & "")
                            PS(RefIdx) = strRefPart
                            strPart = PS(PartIdx)
                        End If
                    End If
                End If

                Dim compressedpart As String
                If prod.NoMatch Then
                    ' Codes of at least 2 characters are tried with spaces, hyphens and dots
                    ' removed against the CompressedPart index. For example, "AB-12 3.4" is sought
                    ' as "AB1234".
                    If Len(Trim(strPart)) >= 2 Then
                        prod.Index = "CompressedPart"
                        compressedpart = strPart.Replace(" ", "").Replace("-", "").Replace(".", "")
                        prod.Seek("=", compressedpart)
                        If Not prod.NoMatch Then
                            PS(PartIdx) = CStr(prod.Fields("Part").Value & "")
                            PS(RefIdx) = strRefPart
                            strPart = PS(PartIdx)
                        End If
                    End If
                End If

                ' Codes longer than 3 characters are looked up as a supplier part in ProdAlt. A
                ' hit follows SuppProd back to Product on the Part index and puts the supplier's
                ' part code in the reference slot.
                If prod.NoMatch Then
                    If Len(Trim(strPart)) > 3 Then
                        ProdSupp.Seek("=", strPart)
                        If Not ProdSupp.NoMatch Then
                            prod.Index = "Part"
                            prod.Seek("=", Trim(CStr(ProdSupp.Fields("SuppProd").Value & "")))
                            If Not prod.NoMatch Then
                                PS(PartIdx) = CStr(prod.Fields("Part").Value & "")
                                PS(RefIdx) = Trim(CStr(ProdSupp.Fields("SuppPart").Value & ""))
                                strPart = PS(PartIdx)
                            End If
                        End If
                    End If
                End If
                ' Same supplier-part fallback, this time using the caller's reference code.
                If prod.NoMatch Then
                    If Len(Trim(strRefPart)) > 3 Then
                        ProdSupp.Seek("=", strRefPart)
                        If Not ProdSupp.NoMatch Then
                            prod.Index = "Part"
                            prod.Seek("=", Trim(CStr(ProdSupp.Fields("SuppProd").Value & "")))
                            If Not prod.NoMatch Then
                                PS(PartIdx) = CStr(prod.Fields("Part").Value & "")
                                PS(RefIdx) = Trim(CStr(ProdSupp.Fields("SuppPart").Value & ""))
                                strPart = PS(PartIdx)
                            End If
                        End If
                    End If
                End If

                ' Every slot except 0 is cleared so values from the previous item cannot leak into
                ' this line. Slot 0 is not cleared.
                For aC = 1 To uidFldsArr.GetUpperBound(0)
                    uidFldsArr(aC) = ""
                Next

                ' The fourth incoming value is optional; lines with only three values leave
                ' columndetails empty.
                If PS.GetUpperBound(0) >= PriceIdx Then
                    uidFldsArr(58) = PS(PriceIdx)
                Else
                    uidFldsArr(58) = ""
                End If

                ' An unresolved item echoes back its quantity, part and reference. It is marked
                ' with the description "Not Found" and an available value of "X", which callers
                ' can test for.
                If prod.NoMatch Then

                    uidFldsArr(42) = PS(QtyIdx)
                    uidFldsArr(1) = PS(PartIdx)
                    uidFldsArr(2) = PS(RefIdx)
                    uidFldsArr(3) = "Not Found"
                    uidFldsArr(8) = "X"
                Else
                    ' Val turns a non-numeric quantity into 0 rather than failing.
                    pQty = Val(PS(QtyIdx))
                    uidFldsArr(0) = 1
                    uidFldsArr(1) = Trim(prod.Fields("Part").Value & "")
                    uidFldsArr(2) = Trim(prod.Fields("OEM").Value & "")
                    uidFldsArr(3) = fnPad(CStr(prod.Fields("Descr").Value & ""))

                    uidFldsArr(4) = fnPad(CStr(prod.Fields("GrpCode").Value & ""))
                    uidFldsArr(5) = fnPad(CStr(prod.Fields("PrefSupp").Value & ""))
                    uidFldsArr(6) = fnPad(CStr(prod.Fields("Location").Value & ""))
                    uidFldsArr(7) = formatN1(Val(CStr(prod.Fields("InStkQty").Value & "")))
                    ' Available stock is the in-stock quantity minus customer-ordered and
                    ' job-ordered quantities. For example, 10 in stock, 3 customer and 2 job gives
                    ' 5.
                    uidFldsArr(8) = formatN1(Val(CStr(prod.Fields("InStkQty").Value & "")) -
                                             Val(CStr(prod.Fields("CustOrdQty").Value & "")) -
                                             Val(CStr(prod.Fields("JCOrdQty").Value & "")))

                    ' With a warehouse area, the local quantities, stock levels and usage figures
                    ' come from that area's ProdCsgn record. Without one, they repeat the main
                    ' Product figures.
                    If WHArea > "" Then
                        ProdCsgn.Seek("=", CStr(prod.Fields("Part").Value & ""), WHArea)
                        If Not ProdCsgn.NoMatch Then
                            uidFldsArr(9) = formatN1(Val(CStr(ProdCsgn.Fields("Instkqty").Value & "")))
                            uidFldsArr(10) = formatN1(Val(CStr(ProdCsgn.Fields("Instkqty").Value & "")) -
                                                      Val(CStr(ProdCsgn.Fields("CustOrdQty").Value & "")) -
                                                      Val(CStr(ProdCsgn.Fields("JCOrdQty").Value & "")))

                            uidFldsArr(17) = formatN1(Val(ProdCsgn.Fields("MinLvlQty").Value & ""))
                            uidFldsArr(18) = formatN1(Val(ProdCsgn.Fields("MaxLvlQty").Value & ""))
                            uidFldsArr(19) = formatN1(Val(ProdCsgn.Fields("SuppOrdQty").Value & ""))
                            uidFldsArr(20) = formatN1(Val(ProdCsgn.Fields("CustOrdQty").Value & ""))
                            uidFldsArr(21) = formatN1(Val(ProdCsgn.Fields("BkOrdQty").Value & ""))

                            uidFldsArr(33) = formatN1(Val(ProdCsgn.Fields("SalQtyMtd").Value & ""))
                            uidFldsArr(34) = formatN1(Val(ProdCsgn.Fields("SalQtyYtd").Value & ""))
                            uidFldsArr(35) = formatN1(Val(ProdCsgn.Fields("SalQtyLY").Value & ""))
                            uidFldsArr(36) = formatN1(Val(ProdCsgn.Fields("AveSale").Value & ""))

                            uidFldsArr(59) = formatN1(Val(ProdCsgn.Fields("UseQtyMtd").Value & ""))
                            uidFldsArr(60) = formatN1(Val(ProdCsgn.Fields("UseQtyYtd").Value & ""))
                            uidFldsArr(61) = formatN1(Val(ProdCsgn.Fields("UseQtyLY").Value & ""))
                        Else
                            ' When the part has no record for the area, the local and level slots
                            ' are 0. The sales and usage slots (33 to 36 and 59 to 61) stay empty.
                            uidFldsArr(9) = 0
                            uidFldsArr(10) = 0
                            uidFldsArr(17) = 0
                            uidFldsArr(18) = 0
                            uidFldsArr(19) = 0
                            uidFldsArr(20) = 0
                            uidFldsArr(21) = 0

                        End If
                    Else
                        uidFldsArr(9) = formatN1(Val(CStr(prod.Fields("InStkQty").Value & "")))
                        uidFldsArr(10) = formatN1(Val(CStr(prod.Fields("InStkQty").Value & "")) -
                                                  Val(CStr(prod.Fields("CustOrdQty").Value & "")) -
                                                  Val(CStr(prod.Fields("JCOrdQty").Value & "")))

                        uidFldsArr(17) = formatN1(Val(CStr(prod.Fields("MinLvlQty").Value & "")))
                        uidFldsArr(18) = formatN1(Val(CStr(prod.Fields("MaxLvlQty").Value & "")))
                        uidFldsArr(19) = formatN1(Val(CStr(prod.Fields("SuppOrdQty").Value & "")))
                        uidFldsArr(20) = formatN1(Val(CStr(prod.Fields("CustOrdQty").Value & "")))
                        uidFldsArr(21) = formatN1(Val(CStr(prod.Fields("BkOrdQty").Value & "")))

                        uidFldsArr(33) = formatN1(Val(CStr(prod.Fields("SalQtyMtd").Value & "")))
                        uidFldsArr(34) = formatN1(Val(CStr(prod.Fields("SalQtyYtd").Value & "")))
                        uidFldsArr(35) = formatN1(Val(CStr(prod.Fields("SalQtyLY").Value & "")))
                        uidFldsArr(36) = formatN1(Val(CStr(prod.Fields("AveSale").Value & "")))

                        uidFldsArr(59) = formatN1(Val(CStr(prod.Fields("UseQtyMtd").Value & "")))
                        uidFldsArr(60) = formatN1(Val(CStr(prod.Fields("UseQtyYtd").Value & "")))
                        uidFldsArr(61) = formatN1(Val(CStr(prod.Fields("UseQtyLY").Value & "")))

                    End If

                    uidFldsArr(11) = prod.Fields("Weight").Value & ""
                    uidFldsArr(12) = prod.Fields("PackSize").Value & ""
                    uidFldsArr(13) = prod.Fields("Volume").Value & ""

                    uidFldsArr(62) = prod.Fields("FixPrice").Value & ""

                    ' Only the file name is returned, and only when a <Part>.jpg exists in the
                    ' pics folder under the application base directory.
                    If System.IO.File.Exists(impath & Trim(prod.Fields("Part").Value & "") & ".jpg") Then
                        uidFldsArr(14) = Trim(prod.Fields("Part").Value & "") & ".jpg"
                    Else
                        uidFldsArr(14) = ""
                    End If

                    uidFldsArr(15) = Trim(prod.Fields("Notes").Value & "")
                    uidFldsArr(16) = Trim(prod.Fields("Markup").Value & "")

                    uidFldsArr(22) = Val(prod.Fields("Price1").Value & "")
                    uidFldsArr(23) = Val(prod.Fields("Price2").Value & "")
                    uidFldsArr(24) = Val(prod.Fields("Price3").Value & "")
                    uidFldsArr(25) = Val(prod.Fields("Price4").Value & "")
                    uidFldsArr(26) = Val(prod.Fields("Price5").Value & "")
                    uidFldsArr(27) = Val(prod.Fields("Price6").Value & "")

                    uidFldsArr(28) = Val(prod.Fields("AveCost").Value & "")
                    uidFldsArr(29) = Val(prod.Fields("LastCost").Value & "")
                    uidFldsArr(30) = Val(prod.Fields("CurrCost").Value & "")

                    uidFldsArr(31) = prod.Fields("TaxCode").Value & ""
                    uidFldsArr(32) = prod.Fields("PriceLvl").Value & ""
                    uidFldsArr(37) = prod.Fields("LPurDate").Value & ""
                    uidFldsArr(38) = ""
                    uidFldsArr(39) = ""
                    uidFldsArr(40) = ""

                    uidFldsArr(41) = Trim(prod.Fields("UnitQty").Value & "")
                    uidFldsArr(42) = pQty

                    uidFldsArr(43) = ""
                    uidFldsArr(44) = ""
                    uidFldsArr(45) = ""
                    uidFldsArr(46) = ""

                    uidFldsArr(47) = Trim(prod.Fields("BarCode").Value & "")
                    uidFldsArr(48) = prod.Fields("Active").Value
                    uidFldsArr(49) = Trim(prod.Fields("SubGroup").Value & "")
                    uidFldsArr(50) = Trim(prod.Fields("Tag").Value & "")
                    uidFldsArr(55) = prod.Fields("ZeroStock").Value & ""
                    uidFldsArr(57) = Trim(prod.Fields("Deposit").Value & "")
                    uidFldsArr(63) = Trim(prod.Fields("Duty").Value & "")

                    uidFldsArr(51) = ""


                    ' The customer's own part number is looked up only when the PBSInfo
                    ' CustomerPart flag is on and a customer code was supplied. Apostrophes are
                    ' doubled so the code stays inside the SQL string literal.
                    If pbsInfo.Fields("CustomerPart").Value = True And CustCode > "" Then
                        Dim CustPartRS As DAO.Recordset = db.OpenRecordset("Select custpart from custprce where custcode ='" & Replace(CustCode, "'", "''") & "' and part ='" & Replace(Trim(prod.Fields("Part").Value & ""), "'", "''") & "'")
                        If CustPartRS.RecordCount > 0 Then
                            CustPartRS.MoveFirst()
                            uidFldsArr(51) = Trim(CStr(CustPartRS.Fields("CustPart").Value & ""))

                        End If
                        CustPartRS.Close()

                    End If
                    uidFldsArr(52) = Val(prod.Fields("UID").Value & "")

                    ' Both helpers receive the area and the recordsets still positioned on this
                    ' product and its area record. Their results fill the areaqtyavailable and
                    ' areadetails slots.
                    uidFldsArr(53) = createAreaQty(WHArea, prod, ProdCsgn)
                    uidFldsArr(56) = createAreaDetails(WHArea, prod, ProdCsgn)

                    ' With a supplier code, the supplier's part, FOB and cost are read from
                    ' ProdAlt by part and supplier. If that supplier has no row, the supplier part
                    ' falls back to this product's own code and FOB and cost stay empty.
                    If SuppCode > "" Then
                        Dim Prodsup As DAO.Recordset = db.OpenRecordset("ProdAlt")
                        Prodsup.Index = "ProdSupp"
                        Prodsup.Seek("=", Trim(prod.Fields("Part").Value & ""), SuppCode)
                        If Not Prodsup.NoMatch Then
                            uidFldsArr(38) = Trim(CStr(Prodsup.Fields("SuppPart").Value & ""))
                            uidFldsArr(39) = Val(CStr(Prodsup.Fields("SuppFOB").Value & ""))
                            uidFldsArr(40) = Val(CStr(Prodsup.Fields("SuppCost").Value & ""))
                        Else
                            uidFldsArr(38) = Trim(prod.Fields("Part").Value & "")
                        End If
                        Prodsup.Close()
                    End If

                    ' These class-level values are reset for every found product. They are read
                    ' back after CalcPrice and SpecPriceArray run, so the disc, qtypricelevels and
                    ' customerpricelevel slots carry whatever those calls leave in them.
                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    If CustCode > "" Then
                        cust = db.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8 from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
                        If Not cust.EOF Then
                            Dim CurPLvl As String
                            ' The group key used for special prices comes from one of three
                            ' places. It is the product's PriceLvl when the Info PriceLvl flag is
                            ' set. Otherwise it is the preferred supplier when pricing is by
                            ' supplier. Otherwise it is the product group.
                            If pInfo.Fields("PriceLvl").Value = True Then
                                CurPLvl = Trim(prod.Fields("PriceLvl").Value & "")
                            Else
                                If pbsInfo.Fields("PriceBySupplier").Value = True Then
                                    CurPLvl = Trim(prod.Fields("PrefSupp").Value & "")
                                Else
                                    CurPLvl = Trim(prod.Fields("GrpCode").Value & "")
                                End If
                            End If
                            ' Special-price rows are collected for this customer and its PriceAs
                            ' and PriceAs2 alias customers. They must match either this exact part
                            ' or the group key, and are ordered by part, group, subgroup and
                            ' ascending quantity break before being passed to SpecPriceArray.
                            Sql = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                            Sql = Sql & "WHERE ((CustCode = '" & Replace(Trim(cust.Fields("Custcode").Value & ""), "'", "''") & "'"
                            If Trim(cust.Fields("PriceAs").Value & "") > "" Then Sql = Sql & " or CustCode = '" & Replace(cust.Fields("PriceAs").Value & "", "'", "''") & "'"
                            If Trim(cust.Fields("PriceAs2").Value & "") > "" Then Sql = Sql & " or CustCode = '" & Replace(cust.Fields("PriceAs2").Value & "", "'", "''") & "'"
                            Sql = Sql & ")"
                            Sql = Sql & " and (Part = '" & Replace(Trim(prod.Fields("Part").Value & ""), "'", "''") & "'"
                            If CurPLvl > "" Then Sql = Sql & " or Group = '" & Replace(CurPLvl, "'", "''") & "'"
                            Sql = Sql & "))"
                            Sql = Sql & " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"
                            pricer = db.OpenRecordset(Sql)
                            ' Moving to the last row makes the DAO RecordCount hold the full
                            ' count, not just the rows visited so far. That count sizes GetRows.
                            If pricer.RecordCount > 0 Then
                                pricer.MoveLast()
                                pricer.MoveFirst()
                            End If
                            pCount = pricer.RecordCount
                            Dim pRows As Object = New Object()
                            If pCount > 0 Then
                                ' GetRows returns a two-dimensional array of fields by rows. When
                                ' there are no rows, pRows stays a plain Object and pCount is 0.
                                pRows = pricer.GetRows(pCount)
                            End If


                            ' Both reference and net prices start at Price1. The net price is then
                            ' recalculated for the customer's price level by CalcPrice.
                            CRefPrice = Val(prod.Fields("Price1").Value & "")
                            strnPrice = Val(prod.Fields("Price1").Value & "")
                            CustomerDisc = ""
                            CustomerPLvl = ""
                            QtyPriceLevels = ""
                            strnPrice = CalcPrice(cust.Fields("PriceLvl").Value & "", strnPrice, pInfo, prod, cust, pbsInfo, binfo, pQty)
                            Dim nPrice As Double
                            Dim pPLvl As String
                            Dim PromoPrice As Double
                            ' For customers priced at their last invoice, the latest 'IE' stock
                            ' transaction for this customer and part overrides both prices. It
                            ' must have a DueDate within three months before the system date held
                            ' in Info.PbsDate.
                            If cust.Fields("PriceLastInvoiced").Value = True Then
                                Dim InvPriceRsdb As DAO.Recordset = db.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Replace(Trim(cust.Fields("CustCode").Value & ""), "'", "''") & "' and Part ='" & Replace(prod.Fields("Part").Value & "", "'", "''") & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, pInfo.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")
                                If InvPriceRsdb.RecordCount > 0 Then
                                    CRefPrice = Val(InvPriceRsdb.Fields("RefPrice").Value & "")
                                    strnPrice = Val(InvPriceRsdb.Fields("Price").Value & "")
                                End If
                                InvPriceRsdb.Close()
                            End If

                            ' CInt rounds the quantity to a whole number before matching quantity
                            ' breaks, with halves going to the even number, so 2.5 becomes 2. A
                            ' zero result from SpecPriceArray keeps the current net price.
                            nPrice = SpecPriceArray(cust.Fields("PriceLvl").Value & "", CStr(strnPrice), pInfo, prod, cust, pbsInfo, binfo, pRows, CInt(pQty), pCount)
                            If nPrice <> 0 Then strnPrice = nPrice

                            pPLvl = UCase(Mid(CustomerPLvl, 1, 1))
                            PromoPrice = 0
                            ' A promotion applies only to customers not flagged NoPromo and only
                            ' when both promotion dates are valid. The date range is inclusive and
                            ' is checked against Info.PbsDate rather than the machine clock.
                            If cust.Fields("NoPromo").Value = False And IsDate(prod.Fields("ProstDate").Value & "") = True And IsDate(prod.Fields("ProFinDate").Value & "") = True Then
                                Dim PromoStartDate, PromoFInDate, ToDay As Date
                                PromoStartDate = prod.Fields("ProstDate").Value
                                PromoFInDate = prod.Fields("ProFinDate").Value
                                ToDay = CDate(pInfo.Fields("PbsDate").Value & "")
                                If ToDay >= PromoStartDate And ToDay <= PromoFInDate Then
                                    ' Levels G through K are priced as level A. Any level outside
                                    ' A to F, including an empty one, also uses Promo1 because it
                                    ' is assigned first.
                                    If pPLvl > "F" And pPLvl < "L" Then
                                        pPLvl = "A"
                                    End If
                                    PromoPrice = Val(prod.Fields("Promo1").Value & "")
                                    If pPLvl = "A" Then PromoPrice = Val(prod.Fields("Promo1").Value & "")
                                    If pPLvl = "B" Then PromoPrice = Val(prod.Fields("Promo2").Value & "")
                                    If pPLvl = "C" Then PromoPrice = Val(prod.Fields("Promo3").Value & "")
                                    If pPLvl = "D" Then PromoPrice = Val(prod.Fields("Promo4").Value & "")
                                    If pPLvl = "E" Then PromoPrice = Val(prod.Fields("Promo5").Value & "")
                                    If pPLvl = "F" Then PromoPrice = Val(prod.Fields("Promo6").Value & "")
                                End If
                                ' The promotion price wins only if it is positive and below the
                                ' price reached so far. It also clears the discount description,
                                ' since the discount no longer applies.
                                If PromoPrice > 0 And PromoPrice < strnPrice Then
                                    strnPrice = PromoPrice
                                    CustomerDisc = ""
                                End If

                            End If

                            ' The rebate percentage reduces both prices, except for products whose
                            ' PriceLvl is "N". For example, a price of 50.00 with a rebate of 10
                            ' becomes 45.00 before Rounding with a 0.01 step.
                            If RebateYN = True Then
                                If Val(CStr(cust.Fields("Rebate").Value & "")) <> 0 And Trim(CStr(prod.Fields("PriceLvl").Value & "")) <> "N" Then
                                    strnPrice = strnPrice * (100 - Val(CStr(cust.Fields("Rebate").Value & ""))) / 100
                                    strnPrice = Rounding(strnPrice, 0.01)
                                    CRefPrice = (CRefPrice * (100 - Val(CStr(cust.Fields("Rebate").Value & "")))) / 100
                                    CRefPrice = Rounding(CRefPrice, 0.01)
                                End If
                            End If
                            ' Markup is added only for products whose PriceLvl is "N" or "Y", and
                            ' only when a POLData folder exists under the database location. For
                            ' example, 40.00 with a markup of 25 becomes 50.00.
                            If Val(CStr(prod.Fields("Markup").Value & "")) <> 0 And (Trim(CStr(prod.Fields("PriceLvl").Value & "")) = "N" Or Trim(CStr(prod.Fields("PriceLvl").Value & "")) = "Y") Then
                                Dim d As New System.IO.DirectoryInfo(DBLocation & "\POLData")
                                If d.Exists Then
                                    strnPrice = strnPrice * (100 + Val(CStr(prod.Fields("Markup").Value & ""))) / 100
                                    strnPrice = Rounding(strnPrice, 0.01)
                                End If
                            End If


                            ' The reference price is never reported below the net price. Both are
                            ' written with two decimals.
                            If CRefPrice < strnPrice Then CRefPrice = strnPrice
                            uidFldsArr(43) = Format(CRefPrice, "#####0.00")
                            uidFldsArr(44) = Format(strnPrice, "#####0.00")
                            uidFldsArr(45) = CustomerDisc
                            uidFldsArr(46) = QtyPriceLevels
                            uidFldsArr(54) = CustomerPLvl

                            pricer.Close()
                        End If
                        cust.Close()
                    End If
                End If

                ' Extra requested columns are read from the Product row by name, so an unknown
                ' name raises an error and the whole call returns the "! " message. DAO type codes
                ' below 8 (Boolean through Double) go through Val; dates, text and others are
                ' returned trimmed as text.
                If UIDCount > 0 AndAlso Not prod.NoMatch Then
                    For i = 0 To UIDCount - 1
                        If prod.Fields(UIDFlds(i)).Type < 8 Then
                            uidFldsArr(uidFldsMaxInd + i + 1) = Val(prod.Fields(UIDFlds(i)).Value & "")
                        Else
                            uidFldsArr(uidFldsMaxInd + i + 1) = Trim(prod.Fields(UIDFlds(i)).Value & "")
                        End If
                    Next
                End If
                dxArr(im) = String.Join("~_", uidFldsArr)
            Next
            ' Any internal separator character that reached the header through the requested field
            ' names is turned back into its "~_" form.
            dxArr(0) = dxArr(0).Replace(RS, "~_")
            ' Lines are rejoined with the two-character "~|" separator, so the result uses the
            ' same escapes as the input.
            dx = String.Join("~|", dxArr)

            pInfo.Close()
            pbsInfo.Close()
            binfo.Close()
            prod.Close()
            ProdSupp.Close()
            ProdCsgn.Close()
            db.Close()
            pbo.Close()

            GetProductDetailsDX = dx
        Catch ex As Exception
            ' Callers can tell failure from data by the leading "! ". Both database handles are
            ' passed to PBS.CloseAll because the normal closing steps were skipped.
            GetProductDetailsDX = "! " & ex.Message
            PBS.CloseAll(pbo, db)
        End Try

    End Function

End Class
