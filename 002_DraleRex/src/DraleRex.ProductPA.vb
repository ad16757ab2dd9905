Imports System.IO
Imports DAO

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    'Function to list all the products information for a B2B Product
    'Last Updated on 1.3.2010 to add CustPrce list to the function
    Public Function GetProductPADX(ByVal dxPA As String, ByVal WHArea As String, ByVal CustCode As String, _
                             ByVal SuppCode As String, ByVal DBLocation As String, ByVal RebateYN As Boolean, Optional ByVal ShowZZPrice As Boolean = False) As String

        ' getLockStatus is called in "READ" mode before anything is opened. A result whose first
        ' character is "!" goes straight back to the caller, so the caller gets that text in place
        ' of a DX payload.
        Dim strLockInfo As String = getLockStatus(DBLocation, "READ")

        If Mid(strLockInfo, 1, 1) = "!" Then
            Return strLockInfo
        End If

        ' Callers send "^" in place of "&" and "`" in place of "<", and these are turned back
        ' before the values are used in paths, SQL or parsing. WHArea is not decoded, so it is
        ' used exactly as received.
        CustCode = CustCode.Replace("^", "&").Replace("`", "<")
        SuppCode = SuppCode.Replace("^", "&").Replace("`", "<")
        dxPA = dxPA.Replace("^", "&").Replace("`", "<")
        DBLocation = DBLocation.Replace("^", "&").Replace("`", "<")

        Dim tblPA As New DataTable
        ' Later steps read the columns Part, SKU, BarCode, Brand and Supplier from every row. They
        ' also write InStkQty, RefPrice, Price, Cost and Available, so the DX text must produce
        ' all of these columns or the DataRow indexer throws.
        tblPA = CreateDataTableFromDX(dxPA)

        Dim dbs As DAO.DBEngine
        Dim dbsPBS As DAO.Database


        dbs = New DAO.DBEngine
        Dim CsgnWH As String = ""
        Dim CsgnYN As Boolean
        Dim h As Integer
        Dim tblPrice As New DataTable

        Dim picpath As String = AppDomain.CurrentDomain.BaseDirectory & "pics\"

        Dim DS As New DataSet
        Dim PrPa As String
        Dim CPrice As Double

        ' A "./" prefix makes the path relative to the application base directory. For example,
        ' "./data/shop" becomes BaseDirectory & "data/shop", and the forward slashes then become
        ' backslashes.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        ' A non-empty value with no backslash is read as a dotted path. "shop.main" becomes
        ' "shop\main", while "shop" with no dot becomes "\shop". An empty value skips this block
        ' and falls through to the default folder below.
        If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = False Then
                DBLocation = "\" & DBLocation
            End If
            DBLocation = DBLocation.Replace(".", "\")
        End If
        If DBLocation = "" Then
            DBLocation = "c:\pbsvb"
        End If

        ' The database file is always PBS.Mdb inside the resolved folder. In DAO's OpenDatabase
        ' the second argument (False) is the exclusive flag and the third (True) opens it
        ' read-only; the password comes from dbPwd.
        dbsPBS = dbs.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

        Dim rstInfoDB As DAO.Recordset
        Dim rstPBSINFO As DAO.Recordset
        Dim rstBusInfo As DAO.Recordset
        Dim rstProduct As DAO.Recordset
        Dim rstProdalt As DAO.Recordset
        Dim rstProdcsgn As DAO.Recordset
        Dim rstLogin As DAO.Recordset

        ' The Finally block closes the database whether the loop finishes or throws.
        Try
        ' Open DB tables
        rstInfoDB = dbsPBS.OpenRecordset("Select * From Info")
        ' Info, PBSInfo and BusInfo are only read from the record each recordset opens on; the
        ' code never moves them. They are passed whole to CalcPrice and SpecPriceArray for every
        ' row.
        rstPBSINFO = dbsPBS.OpenRecordset("Select * From PBSInfo")
        rstBusInfo = dbsPBS.OpenRecordset("Select * From BusInfo")

        ' Product and ProdAlt are opened by table name so that Index and Seek can be used. The
        ' Product index is switched several times for each row, so each lookup sets its own index
        ' before seeking.
        rstProduct = dbsPBS.OpenRecordset("Product")
        rstProduct.Index = "Part"
        rstProdalt = dbsPBS.OpenRecordset("ProdAlt")
        rstProdalt.Index = "SupPart"

        ' The ProdCsgn "Part" index is sought with two keys, part then area, as the Seek calls
        ' below show.
        rstProdcsgn = dbsPBS.OpenRecordset("ProdCsgn")
        rstProdcsgn.Index = "Part"

        '** set the configured warehouse area for StkTakePendant

        CsgnWH = Trim(rstInfoDB("CsgnWH") & "")

        ' A WHArea longer than one character replaces the configured consignment warehouse. CsgnWH
        ' is only used for kit component stock; the per-row Available figure uses WHArea directly.
        If Len(Trim(WHArea)) > 1 Then
            CsgnWH = WHArea
        End If

        CsgnYN = Trim(rstInfoDB("CsgnYN"))

        If Trim(CustCode) > "" Then
        End If

        Dim TotalInStkQty As Single
        Dim Product As String
        Dim SuppProd As String = ""

        ' Each input row goes through a matching cascade: barcode, SKU against OEM, Part,
        ' compressed Part, ProdAlt supplier barcode, then ProdAlt supplier part. Every step runs
        ' only while LocalFnd is still 0, so the first step that finds a UID decides the product.
        For h = 0 To tblPA.Rows.Count - 1
            ' 09 Apr 2009 - moved so that this row is cleared every loop
            SuppProd = ""

            Product = Trim(tblPA.Rows(h)("Part"))
            Dim SKU As String = Trim(tblPA.Rows(h)("SKU"))
            Dim BarCode As String = Trim(tblPA.Rows(h)("BarCode"))
            Dim Brand As String = Trim(tblPA.Rows(h)("Brand"))
            Dim Supplier As String = Trim(tblPA.Rows(h)("Supplier"))

            ' 09 Apr 2009 - declared here so that it is reset for every row
            Dim LocalFnd As Double = 0

            'STEP 1 Get the SupplierCode and Brand from the Customer data
            'Search by Brand and SuppBCode = product code
            'Search by Brand and SuppPart  = product code

            If LocalFnd = 0 Then
                ' Only barcodes of ten or more characters are tried. For this and the next three
                ' lookups, the brand test compares the first three letters case-insensitively, so
                ' "Bosch" matches "BOS-X". A product whose own brand is shorter than three
                ' characters is accepted without any brand comparison.
                If Len(BarCode) >= 10 Then
                    rstProduct.Index = "BarCode"


                    ' Seek stops on the first index entry with this key. If that record fails the
                    ' brand test, other products sharing the same barcode are not tried, and the
                    ' cascade moves on.
                    rstProduct.Seek("=", BarCode)

                    If rstProduct.NoMatch = False Then
                        If Len(Trim(rstProduct("Brand") & "")) >= 3 Then
                            If LCase(Mid(Trim(rstProduct("Brand") & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                LocalFnd = Val(rstProduct("UID") & "")
                            End If
                        Else
                            LocalFnd = Val(rstProduct("UID") & "")
                        End If
                    End If
                End If
            End If


            If LocalFnd = 0 Then
                ' SKUs shorter than three characters are skipped. Longer ones are looked up
                ' through the OEM index.
                If Len(SKU) >= 3 Then
                    rstProduct.Index = "OEM"
                    rstProduct.Seek("=", SKU)
                    If rstProduct.NoMatch = False Then
                        If Len(Trim(rstProduct("Brand") & "")) >= 3 Then
                            If LCase(Mid(Trim(rstProduct("Brand") & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                LocalFnd = Val(rstProduct("UID") & "")
                            End If
                        Else
                            LocalFnd = Val(rstProduct("UID") & "")
                        End If
                    End If
                End If
            End If

            If LocalFnd = 0 Then
                ' The Part lookup also requires an incoming brand of at least three characters, so
                ' rows with a blank brand cannot match on part code here.
                If Len(Trim(Product)) >= 2 And Len(Brand) >= 3 Then
                    rstProduct.Index = "Part"
                    rstProduct.Seek("=", Product)
                    If Not rstProduct.NoMatch Then
                        If Len(Trim(rstProduct("Brand") & "")) >= 3 Then
                            If LCase(Mid(Trim(rstProduct("Brand") & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                LocalFnd = Val(rstProduct("UID") & "")
                            End If
                        Else
                            LocalFnd = Val(rstProduct("UID") & "")
                        End If
                    End If
                End If
            End If

            If LocalFnd = 0 Then
                If Len(Trim(Product)) >= 2 And Len(Brand) >= 3 Then
                    rstProduct.Index = "CompressedPart"
                    ' Spaces, hyphens and dots are stripped before seeking, so "AB-12 .3" is
                    ' sought as "AB123". It only matches where the CompressedPart index holds that
                    ' same stripped text.
                    Dim TPart As String = Product.Replace(" ", "").Replace("-", "").Replace(".", "")
                    rstProduct.Seek("=", TPart)
                    If Not rstProduct.NoMatch Then
                        If Len(Trim(rstProduct("Brand") & "")) >= 3 Then
                            If LCase(Mid(Trim(rstProduct("Brand") & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                LocalFnd = Val(rstProduct("UID") & "")
                            End If
                        Else
                            LocalFnd = Val(rstProduct("UID") & "")
                        End If
                    End If
                End If
            End If


            '2013.04.22 
            'If couldn't find the product by its own code, we need to check the ProdAlt JCS table
            'where the supplier code can be held.
            '1. Search by barcode
            If LocalFnd = 0 Then
                ' The Seek only tests whether the barcode exists in ProdAlt. The UID and brand are
                ' then taken from a join with Product that also limits ProdAlt to rows whose
                ' Active flag is "*".
                rstProdalt.Index = "SuppBCode"
                rstProdalt.Seek("=", BarCode)
                If rstProdalt.NoMatch = False Then
                    '18 Apr 2006 - New verification JIC barcode = product
                    If Len(Trim(BarCode)) >= 10 Then
                        Dim newR As String = "Select Product.UID, SuppProd, SuppPart,SuppBCode,Product.Brand from ProdAlt inner join product on product.part=prodalt.suppprod where prodalt.suppbcode = '" & BarCode.Replace("'", "''") & "' and prodalt.Active ='*'"
                        Dim rstProdBarCode As DAO.Recordset = dbsPBS.OpenRecordset(newR)


                        If rstProdBarCode.RecordCount > 0 Then
                            ' Only the first joined row is examined, so when several active
                            ' ProdAlt rows share a barcode, whichever comes first decides.
                            rstProdBarCode.MoveFirst() 'in case there are multiple same barcodes within the prodalt table

                            If Len(Trim(rstProdBarCode("Brand") & "")) >= 3 Then
                                If LCase(Mid(Trim(rstProdBarCode("Brand") & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                    LocalFnd = Val(rstProdBarCode("UID") & "")
                                    ' SuppProd keeps the internal product code reached through
                                    ' ProdAlt, so the row's Part can be replaced with it further
                                    ' down.
                                    SuppProd = Trim(rstProdBarCode("SuppProd")) 'needed to display suppprod as product code 
                                End If
                            Else
                                LocalFnd = Val(rstProdBarCode("UID") & "")
                                SuppProd = Trim(rstProdBarCode("SuppProd")) 'needed to display suppprod as product code
                            End If
                        End If
                        rstProdBarCode.Close()
                    End If
                End If
            End If

            If LocalFnd = 0 Then
                If Len(Trim(Product)) >= 2 Then
                    rstProdalt.Index = "SupPart"
                    rstProdalt.Seek("=", Product)
                    If Not rstProdalt.NoMatch Then
                        ' Unlike the barcode path, this walks every active ProdAlt row for the
                        ' supplier part until one passes the brand test. A product with a brand
                        ' shorter than three characters is accepted on the first row it appears.
                        Dim newR As String = "Select Product.UID, SuppProd, SuppPart,Product.Brand from ProdAlt inner join product on product.part=prodalt.suppprod where prodalt.supppart = '" & Product.Replace("'", "''") & "' and prodalt.active ='*'"
                        Dim rstProdSuppPart As DAO.Recordset = dbsPBS.OpenRecordset(newR)
                        If rstProdSuppPart.RecordCount > 0 Then
                            rstProdSuppPart.MoveFirst()
                            While rstProdSuppPart.EOF = False
                                If Len(Trim(rstProdSuppPart("Brand") & "")) >= 3 Then
                                    If LCase(Mid(Trim(rstProdSuppPart("Brand") & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                        LocalFnd = Val(rstProdSuppPart("UID") & "")
                                        SuppProd = Trim(rstProdSuppPart("SuppProd")) 'needed to display suppprod as product code
                                    End If
                                Else
                                    LocalFnd = Val(rstProdSuppPart("UID") & "")
                                    SuppProd = Trim(rstProdSuppPart("SuppProd")) 'needed to display suppprod as product code
                                End If
                                ' The loop stops at the first accepted row, so earlier rows win
                                ' over later ones in the recordset's order.
                                If LocalFnd > 0 Then Exit While
                                rstProdSuppPart.MoveNext()
                            End While
                        End If
                        rstProdSuppPart.Close()
                    End If
                End If
            End If

            ' InStkQty is cleared first so that unmatched rows go back with an empty stock field
            ' rather than whatever the caller sent.
            tblPA.Rows(h)("InStkQty") = ""
            If LocalFnd > 0 Then
                ' Get the price information
                rstProduct.Index = "UID"
                ' Re-seeking by UID positions rstProduct on the matched product. Every price, cost
                ' and stock value below is read from this current record.
                rstProduct.Seek("=", LocalFnd)
                If rstProduct.NoMatch = False Then
                    ' 09 Apr 2009 - only update the product in the pends if a switch was found
                    If (SuppProd > "") Then
                        ' The "*" prefix marks a row whose part code was swapped for the internal
                        ' code found through ProdAlt. Direct matches keep the caller's code.
                        tblPA.Rows(h)("Part") = "*" & SuppProd
                    End If
                    tblPA.Rows(h)("RefPrice") = Val(rstProduct("Price1") & "")
                    ' Price stays blank unless a customer code was supplied, because only the
                    ' customer pricing block below fills it.
                    tblPA.Rows(h)("Price") = ""
                    tblPA.Rows(h)("Cost") = Val(rstProduct("LastCost") & "")
                    ' When consignment is on and a specific area (other than "ALL") is given,
                    ' Available is that area's stock, or 0 when the part has no row for the area.
                    ' Otherwise Available and InStkQty both come from the product's total stock.
                    If CsgnYN = True And WHArea > "" And UCase(WHArea) <> "ALL" Then
                        rstProdcsgn.Seek("=", rstProduct("Part") & "", WHArea)
                        If Not rstProdcsgn.NoMatch Then
                            tblPA.Rows(h)("Available") = Val(rstProdcsgn("InStkQty") & "")
                        Else
                            tblPA.Rows(h)("Available") = 0
                        End If
                    Else
                        tblPA.Rows(h)("InStkQty") = Val(rstProduct("InStkQty") & "")
                        tblPA.Rows(h)("Available") = Val(rstProduct("InStkQty") & "")
                    End If
                    Dim blKit As Boolean
                    ' With consignment on, InStkQty is overwritten with a breakdown across enabled
                    ' areas. Because Str puts a leading space before non-negative numbers, areas
                    ' MAIN 10 and VAN 5 give "MAIN: 10,VAN: 5,Total: 15". With no area rows it
                    ' becomes an empty string.
                    If CsgnYN = True Then
                        Dim QtyTot As Double = 0

                        Dim QtyRs As DAO.Recordset

                        Dim S1 As String = "Select Part, ProdCsgn.Area, InstkQty from ProdCsgn inner join CsgnArea on CsgnArea.Area = ProdCsgn.Area where ProdCsgn.Part ='" & Trim(rstProduct("Part") & "").Replace("'", "''") & "' and DisableArea = false"
                        QtyRs = dbsPBS.OpenRecordset(S1)
                        Dim S2 As String = ""
                        If QtyRs.RecordCount > 0 Then
                            QtyRs.MoveFirst()
                            While QtyRs.EOF = False
                                If S2 > "" Then S2 = S2 & ","
                                S2 = S2 & Trim(QtyRs("Area") & "") & ":" & Str(Val(QtyRs("InStkQty") & ""))
                                QtyTot = QtyTot + Val(QtyRs("InStkQty") & "")
                                QtyRs.MoveNext()
                            End While

                            S2 = S2 & ",Total:" & Str(QtyTot)
                        End If
                        QtyRs.Close()
                        tblPA.Rows(h)("InStkQty") = S2
                    Else
                        tblPA.Rows(h)("InStkQty") = Val(rstProduct("InStkQty") & "")
                    End If
                    ' CustomerDisc, CustomerPLvl and QtyPriceLevels are shared class fields. They
                    ' are cleared for every matched row so nothing from the previous product
                    ' carries over; CustomerPLvl is read again further down to choose the
                    ' promotion column.
                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    ' Work out the customer price
                    If CustCode > "" Then

                        ' The customer's pricing flags are read from the first record this query
                        ' returns. The same recordset is passed to CalcPrice and SpecPriceArray
                        ' and closed once the row is priced.
                        rstLogin = dbsPBS.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,Cycle from Customer where Custcode = '" & CustCode.Replace("'", "''") & "'")
                        ' Get the refence price and clear the customer disc variable


                        ' Default prices
                        CRefPrice = Val(rstProduct("Price1") & "")
                        ' Both the reference price and the selling price start from Price1.
                        ' CalcPrice then works out the customer's price from their PriceLvl, the
                        ' settings recordsets and the product.
                        CPrice = Val(rstProduct("Price1") & "")
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""

                        CPrice = CalcPrice(rstLogin("PriceLvl") & "", CPrice, rstInfoDB, rstProduct, rstLogin, rstPBSINFO, rstBusInfo, TotalInStkQty)


                        ' Reflex back to last invoice price if required
                        If rstLogin("PriceLastInvoiced") = True Then
                            Dim rsC As DAO.Recordset
                            ' For customers priced at their last invoice, the newest "IE" stock
                            ' transaction for this customer and part is used. It must fall within
                            ' three months before the system PbsDate, and when one exists it
                            ' replaces both prices.
                            rsC = dbsPBS.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Trim(rstLogin("CustCode") & "").Replace("'", "''") & "' and Part ='" & Replace(rstProduct("Part") & "", "'", "''") & "'  and Trntype = 'IE' and DueDate>#" & _
                                                                Format(DateAdd("m", -3, rstInfoDB("PbsDate") & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")
                            If rsC.RecordCount > 0 Then
                                CRefPrice = Val(rsC("RefPrice") & "")
                                CPrice = Val(rsC("Price") & "")
                            End If
                            rsC.Close()
                        End If

                        ' The group key for group-level special prices is chosen in order: the
                        ' product's PriceLvl when Info.PriceLvl is set, else its preferred
                        ' supplier when PriceBySupplier is set, else its GrpCode.
                        If rstInfoDB("PriceLvl") = True Then
                            PrPa = Trim(rstProduct("PriceLvl") & "")
                        ElseIf rstPBSINFO("PriceBySupplier") = True Then
                            PrPa = Trim(rstProduct("PrefSupp") & "")
                        Else
                            PrPa = Trim(rstProduct("GrpCode") & "")
                        End If

                        ' Deal with specific prices later
                        Dim Sql As String

                        ' Special prices are collected for the customer and up to two "price as"
                        ' customers. They must match either this exact part or the group key
                        ' chosen above, and are sorted before being handed to SpecPriceArray.
                        Sql = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                        Sql = Sql & "WHERE ((CustCode = '" & Trim(rstLogin("Custcode") & "").Replace("'", "''") & "'"
                        If Trim(rstLogin("PriceAs") & "") > "" Then
                            Sql = Sql & " or CustCode = '" & Replace(rstLogin("PriceAs") & "", "'", "''") & "'"
                        End If

                        If Trim(rstLogin("PriceAs2") & "") > "" Then
                            Sql = Sql & " or CustCode = '" & Replace(rstLogin("PriceAs2") & "", "'", "''") & "'"
                        End If

                        Sql = Sql & ")"
                        Sql = Sql & " and (Part = '" & Trim(rstProduct("Part") & "").Replace("'", "''") & "'"

                        If PrPa > "" Then
                            Sql = Sql & " or Group = '" & PrPa.Replace("'", "''") & "'"
                        End If
                        Sql = Sql & "))"

                        Sql = Sql & " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"
                        Dim rstCP As DAO.Recordset
                        rstCP = dbsPBS.OpenRecordset(Sql)
                        If rstCP.RecordCount > 0 Then
                            ' DAO only reports the full RecordCount of a query result after moving
                            ' to the last record. MoveLast comes first so GetRows receives every
                            ' row, and MoveFirst then rewinds before the rows are read.
                            rstCP.MoveLast(0)
                            rstCP.MoveFirst()

                            Dim Numbrows As Integer
                            Numbrows = rstCP.RecordCount
                            Dim aArray = New Object
                            If Numbrows > 0 Then
                                aArray = rstCP.GetRows(Numbrows)
                                Dim SpecPrice As Double
                                SpecPrice = SpecPriceArray(rstLogin("PriceLvl") & "", CPrice, rstInfoDB, rstProduct, rstLogin, rstPBSINFO, rstBusInfo, aArray, TotalInStkQty, Numbrows)

                                ' A result of zero from SpecPriceArray is taken to mean no special
                                ' price applied, and the CalcPrice result stands.
                                If SpecPrice <> 0 Then
                                    CPrice = SpecPrice
                                End If
                            End If
                        End If
                        rstCP.Close()

                        ' Additional discount disables unless BUT/CUS at the time of the scripting

                        Dim DiscPr As Double
                        Dim PL As String

                        ' The first letter of the customer price level chosen during pricing
                        ' selects which promotion column applies.
                        PL = UCase(Mid(CustomerPLvl, 1, 1))
                        DiscPr = 0

                        ' Promotions apply only to customers not flagged NoPromo and to products
                        ' with valid start and finish dates. The system PbsDate must fall inside
                        ' that range, both ends included.
                        If rstLogin("NoPromo") = False And IsDate(rstProduct("ProstDate") & "") = True And IsDate(rstProduct("ProFinDate") & "") = True Then
                            Dim dStart As Date
                            Dim dFinish As Date
                            Dim dQuote As Date
                            dStart = rstProduct("ProstDate")
                            dFinish = rstProduct("ProFinDate")
                            dQuote = rstInfoDB("PbsDate") & ""
                            If dQuote >= dStart And dQuote <= dFinish Then
                                ' Levels G to K are treated as A. Any other letter without its own
                                ' line keeps the Promo1 default, so "H" gets Promo1 and "B" gets
                                ' Promo2.
                                If PL > "F" And PL < "L" Then PL = "A"
                                DiscPr = Val(rstProduct("Promo1") & "")

                                If PL = "A" Then DiscPr = Val(rstProduct("Promo1") & "")
                                If PL = "B" Then DiscPr = Val(rstProduct("Promo2") & "")
                                If PL = "C" Then DiscPr = Val(rstProduct("Promo3") & "")
                                If PL = "D" Then DiscPr = Val(rstProduct("Promo4") & "")
                                If PL = "E" Then DiscPr = Val(rstProduct("Promo5") & "")
                                If PL = "F" Then DiscPr = Val(rstProduct("Promo6") & "")
                            End If

                            ' A promotion is used only when it is positive and below the current
                            ' price, so it never raises a price.
                            If DiscPr > 0 And DiscPr < CPrice Then
                                CPrice = DiscPr
                                CustomerDisc = ""
                            End If
                        End If
                        ' The rebate percentage lowers both prices, rounded to the cent, but not
                        ' for products whose PriceLvl is "N". For example, a 5% rebate takes 20.00
                        ' to 19.00.
                        If RebateYN = True And ((Val(rstLogin("Rebate") & "") <> 0) And Not Trim(rstProduct("PriceLvl") & "") = "N") Then
                            CPrice = CPrice * (100 - Val(rstLogin("Rebate") & "")) / 100
                            CPrice = Rounding(CPrice, 0.01)
                            CRefPrice = CRefPrice * (100 - Val(rstLogin("Rebate") & "")) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If

                        ' The markup is applied only when a POLData folder exists beside the
                        ' database and the product's PriceLvl is "N" or "Y". It raises the selling
                        ' price but not the reference price.
                        If Val(rstProduct("Markup") & "") <> 0 And (Trim(rstProduct("PriceLvl") & "") = "N" Or Trim(rstProduct("PriceLvl") & "") = "Y") Then
                            Dim AlnezaPOLExistTest As New DirectoryInfo(DBLocation & "\POLData")
                            If AlnezaPOLExistTest.Exists Then
                                CPrice = CPrice * (100 + Val(rstProduct("Markup") & "")) / 100
                                CPrice = Rounding(CPrice, 0.01)
                            End If
                        End If

                        ' Reflex to future price
                        If Val(rstProduct("Future1") & "") > 0 Or Val(rstProduct("Future2") & "") > 0 Then
                            ' Where POLData exists, a customer on Cycle 1 or 2 gets Future1 or
                            ' Future2 instead of the price worked out so far, if that future price
                            ' is above zero.
                            Dim AlnezaPOLExistTest As New DirectoryInfo(DBLocation & "\POLData")
                            If AlnezaPOLExistTest.Exists Then
                                If Val(rstLogin("Cycle") & "") = 1 And Val(rstProduct("Future1") & "") > 0 Then
                                    CPrice = Val(rstProduct("Future1") & "")
                                End If
                                If Val(rstLogin("Cycle") & "") = 2 And Val(rstProduct("Future2") & "") > 0 Then
                                    CPrice = Val(rstProduct("Future2") & "")
                                End If
                            End If
                        End If

                        ' When POLData exists, both prices are raised by 4% and rounded to the
                        ' cent, so 10.00 becomes 10.40. This step comes after the future-price
                        ' step, so future prices are raised too.
                        Dim AlnezaPOLExist As DirectoryInfo = New DirectoryInfo(DBLocation & "\POLData")
                        If AlnezaPOLExist.Exists Then
                            CPrice = CPrice * 104 / 100
                            CPrice = Rounding(CPrice, 0.01)
                            CRefPrice = CRefPrice * 104 / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If

                        If ShowZZPrice = False Then
                            ' Products in group "ZZ" get a token price of 0.001 unless the caller
                            ' asks to see it with ShowZZPrice.
                            If Trim(rstProduct("GrpCode") & "") = "ZZ" Then
                                CRefPrice = 0.001
                                CPrice = 0.001
                            End If
                        End If

                        ' The output reference price is never lower than the selling price; if the
                        ' steps above left it lower, it is raised to match.
                        If CRefPrice < CPrice Then CRefPrice = CPrice


                        rstLogin.Close()

                        tblPA.Rows(h)("RefPrice") = CRefPrice
                        tblPA.Rows(h)("Price") = CPrice

                    End If

                    blKit = False

                    ' A product counts as a kit when either supplier field is "PACK".
                    If UCase(rstProduct("PrefSupp") & "") = "PACK" Or UCase(rstProduct("PrefSupp2") & "") = "PACK" Then
                        blKit = True
                    End If

                    If blKit Then
                        'Calculate the number of Kit components are in stock
                        Dim rsK As DAO.Recordset
                        Dim InStkKit As Double = 0
                        Dim InStkPartA As Double = 0

                        Dim AvlKit As Double = -1
                        Dim AvlPartA As Double = -1
                        Dim CurKitHeld As Double = 0

                        ' Only components with a quantity of at least .001 are read, which keeps
                        ' the divisions by KitQty below away from zero.
                        rsK = dbsPBS.OpenRecordset("Select * from Kit where KitCode ='" & fnPad(rstProduct("Part") & "").Replace("'", "''") & "' and KitQty >=.001")
                        If rsK.RecordCount > 0 Then
                            rsK.MoveFirst()
                            ' Seeking components moves rstProduct off the matched product. Nothing
                            ' below reads the main product again for this row, and the next row
                            ' re-seeks by UID anyway.
                            rstProduct.Index = "Part"
                            While rsK.EOF = False
                                'Calculate how many entire kits can be built up, using held stock
                                CurKitHeld = Val(rsK("KitQty").Value)

                                InStkKit = 0
                                InStkPartA = 0


                                ' Kit component stock uses the configured or overridden
                                ' consignment warehouse, CsgnWH, rather than WHArea.
                                If CsgnYN = True And CsgnWH > "" And UCase(CsgnWH) <> "ALL" Then

                                    rstProdcsgn.Seek("=", rsK("KitPart").Value & "", CsgnWH)
                                    If rstProdcsgn.NoMatch = False Then
                                        ' InStkKit counts whole kits from stock on hand, and
                                        ' InStkPartA counts them after deducting customer and job
                                        ' orders. With 10 on hand, 2 on customer order, 1 on job
                                        ' order and KitQty 3, these give Int(10/3)=3 and
                                        ' Int(7/3)=2.
                                        InStkKit = Int(Val(rstProdcsgn("Instkqty") & "") / CurKitHeld)
                                        InStkPartA = Int((Val(rstProdcsgn("Instkqty") & "") - Val(rstProdcsgn("CustOrdQty") & "") - Val(rstProdcsgn("JCOrdQty") & "")) / CurKitHeld)
                                    End If
                                Else
                                    rstProduct.Seek("=", rsK("KitPart").Value & "")
                                    If rstProduct.NoMatch = False Then
                                        InStkKit = Int(Val(rstProduct("Instkqty") & "") / CurKitHeld)
                                        InStkPartA = Int((Val(rstProduct("Instkqty") & "") - Val(rstProduct("CustOrdQty") & "") - Val(rstProduct("JCOrdQty") & "")) / CurKitHeld)
                                    End If
                                End If
                                If InStkKit < 0 Then
                                    InStkKit = 0
                                End If
                                If InStkPartA < 0 Then
                                    InStkPartA = 0
                                End If


                                ' The kit count is the minimum across all components, with -1
                                ' meaning no component has been seen yet. A component that cannot
                                ' be found adds 0, which holds the kit count at 0.
                                If InStkKit <= AvlKit Or AvlKit = -1 Then
                                    AvlKit = InStkKit
                                End If
                                If InStkPartA <= AvlPartA Or AvlPartA = -1 Then
                                    AvlPartA = InStkPartA
                                End If
                                rsK.MoveNext()
                            End While
                            ' Kit availability only raises Available, never lowers it. It is
                            ' written as a whole-number string.
                            If AvlPartA > Val(tblPA.Rows(h)("Available")) Then
                                tblPA.Rows(h)("Available") = Format(AvlPartA, "#####0")
                            End If
                        End If
                        rsK.Close()
                    End If
                End If
            End If
        Next


        ' The shared recordsets are closed only after every row is processed, because each row's
        ' lookups reuse them.
        rstInfoDB.Close()
        rstPBSINFO.Close()
        rstBusInfo.Close()

        rstProduct.Close()
        rstProdalt.Close()
        rstProdcsgn.Close()

        Finally
            dbsPBS.Close()
        End Try

        ' The enriched table, with prices, stock and switched part codes filled in, is turned back
        ' into DX text for the caller.
        Return CreateDXFromDataTable(tblPA, 0)


    End Function


End Class
