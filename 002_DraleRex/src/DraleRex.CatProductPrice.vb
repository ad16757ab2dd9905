Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Math
Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.UI
Imports System.Net.Mail
Imports System.Web.Mail
Imports M4USMS

Partial Public Class DraleRex
    Inherits System.Web.UI.Page
#Region " Functions "

    ''' <summary>
    ''' Searches the product table by catalog, part prefix or description word and prices each match
    ''' for one customer. Each row starts at Price1, goes through CalcPrice, then the customer's
    ''' special prices, a dated promo and an optional rebate. Quantities can be swapped for a
    ''' consignment warehouse's figures. It returns a "~|"-separated list: a header record, then one
    ''' record per product, with fields separated by "~_". Any failure comes back as "!" followed by
    ''' a message.
    ''' </summary>
    <WebMethod(description:="Get Product & Pricing & PBSInfo.")>
    Public Function GetCatProductPriceDX(ByVal srchPart As String, ByVal srchWord As String, ByVal srchCatalog As String, ByVal srchSubCatalog As String, ByVal srchFromPart As String, ByVal WHArea As String,
                                       ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String,
                                         ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String
#Region " Variables "
        Dim ds As DataSet = New DataSet()
        Dim dbEngine As New DAO.DBEngine
        Dim db As DAO.Database
        Dim rs As DAO.Recordset
        Dim rs2 As DAO.Recordset
        Dim rs4 As DAO.Recordset
        Dim rs5 As DAO.Recordset
        Dim rs6 As DAO.Recordset
        Dim rs7 As DAO.Recordset
        Dim rs9 As DAO.Recordset
        Dim rs10 As DAO.Recordset
        Dim rs11 As DAO.Recordset
        Dim WHCsgnYN As Boolean
        Dim MaxRec As Integer
        Dim sSql As String
        Dim RetStr As String
        Dim WHAreaX As String
#End Region
        RetStr = ""

        ' A caret in any search value becomes an ampersand. A single quote becomes "<", because a
        ' quote would otherwise close the quoted literals in the SQL built below. DBLocation is
        ' not altered here.
        srchPart = srchPart.Replace("^", "&")
        srchPart = srchPart.Replace("'", "<")
        srchWord = srchWord.Replace("^", "&")
        srchWord = srchWord.Replace("'", "<")
        srchCatalog = srchCatalog.Replace("^", "&")
        srchCatalog = srchCatalog.Replace("'", "<")
        srchSubCatalog = srchSubCatalog.Replace("^", "&")
        srchSubCatalog = srchSubCatalog.Replace("'", "<")
        srchFromPart = srchFromPart.Replace("^", "&")
        srchFromPart = srchFromPart.Replace("'", "<")
        WHArea = WHArea.Replace("^", "&")
        WHArea = WHArea.Replace("'", "<")
        CustCode = CustCode.Replace("^", "&")
        CustCode = CustCode.Replace("'", "<")

        Try
            'DB Loc
            If Left(DBLocation, 2) = "./" Then
                ' A relative path starting "./" is resolved against the application's base
                ' directory. For example, "./data/shop" becomes the base directory plus
                ' "data\shop" once the slashes are flipped on the next line.
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A value without any backslash is treated as a dotted shorthand. "pbs" becomes
            ' "\pbs", and "c:.pbs" becomes "c:\pbs" because each dot turns into a backslash.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Opens PBS.Mdb in the resolved folder, not exclusively and read-only, passing the
            ' database password in the connect string.
            db = dbEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            sSql = ""
            ' Each later condition overwrites the statement, so a word search wins over a part
            ' search, which wins over a catalog search. If none is given, the empty statement goes
            ' to OpenRecordset and any exception ends in the Catch below.
            If srchCatalog > "" Then
                sSql = "Select Count (*) from Catalog inner Join Product on Product.Part= Catalog.Part Where [Catalog] = '" & srchCatalog & "'"
                If srchSubCatalog > "" Then sSql = sSql & " and SubCatalog ='" & srchSubCatalog & "'"
            End If
            If srchPart > "" Then sSql = "Select Count (*) from Product Where Product.Part Like '" & srchPart & "*'"
            If srchWord > "" Then sSql = "Select Count (*) from Product Where Product.Descr Like '*" & srchWord & "*'"
            rs = db.OpenRecordset(sSql)
            Dim Reccnt As Integer
            ' A Count(*) query returns a single row. Reccnt is therefore the total number of
            ' matches, not limited by the TOP clause used next.
            If rs.RecordCount > 0 Then
                Reccnt = rs.Fields(0).Value
            Else
                Reccnt = 0
            End If
            ' A SearchRecords of zero means a page of 10 rows.
            If Val(SearchRecords) = 0 Then
                MaxRec = 10
            Else
                MaxRec = Val(SearchRecords)
            End If
            sSql = "Select  top " & Str(MaxRec)
            ' The three branches are mutually exclusive, so only one column list is appended after
            ' "Select top n". A catalog search is used only when neither part nor word is given,
            ' and a part search only when no word is given.
            If srchCatalog > "" And srchPart = "" And srchWord = "" Then
                sSql = sSql & " Product.Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                sSql = sSql & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                sSql = sSql & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                sSql = sSql & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Product.Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                sSql = sSql & " markup,pricelvl,PackSize, Product.PictureFile, Product.Category, SuppOrdDate, Deposit "
                ' Results are ordered by Part so paging works through srchFromPart. A caller
                ' passes the last part of the previous page, and "Product.Part > from" returns the
                ' rows after it.
                sSql = sSql & " from Catalog inner Join Product on Product.Part= Catalog.Part Where [Catalog] = '" & srchCatalog & "'"
                If srchSubCatalog > "" Then sSql = sSql & " and SubCatalog ='" & srchSubCatalog & "'"
                If srchFromPart > "" Then sSql = sSql & " and Product.Part > '" & srchFromPart & "'"
                sSql = sSql & " Order By Product.Part "
            End If
            If srchPart > "" And srchWord = "" Then
                sSql = sSql & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                sSql = sSql & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                sSql = sSql & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                sSql = sSql & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                sSql = sSql & " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit "
                sSql = sSql & " from Product  Where Product.Part like  '" & srchPart & "*'"
                If srchFromPart > "" Then sSql = sSql & " and Product.Part > '" & srchFromPart & "'"
                sSql = sSql & " Order By Product.Part "
            End If
            If srchWord > "" Then
                sSql = sSql & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                sSql = sSql & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                sSql = sSql & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                sSql = sSql & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                sSql = sSql & " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit "
                sSql = sSql & " from Product  Where Product.Descr like  '*" & srchWord & "*'"
                If srchFromPart > "" Then sSql = sSql & " and Product.Part > '" & srchFromPart & "'"
                sSql = sSql & " Order By Product.Part "
            End If
            rs = db.OpenRecordset(sSql)
            ' Only the current first row of Info, PBSInfo and BusInfo is read, and these settings
            ' apply to every product.
            rs4 = db.OpenRecordset("Select * From Info")
            rs9 = db.OpenRecordset("Select * From PBSInfo")
            rs10 = db.OpenRecordset("Select * From BusInfo")
            rs5 = db.OpenRecordset("Select * from Customer where Custcode = '" & CustCode & "'")
            ' ProdAlt, ProdCsgn and Catalog are opened by table name so an index can be set and
            ' Seek used for keyed lookups per product.
            rs2 = db.OpenRecordset("ProdAlt")
            rs2.Index = "ProdSupp"
            rs6 = db.OpenRecordset("ProdCsgn")
            rs6.Index = "Part"
            rs7 = db.OpenRecordset("Catalog")
            rs7.Index = "Part"
            ' The consignment warehouse defaults to Info.CsgnWH. A caller-supplied WHArea replaces
            ' it only if its trimmed length is over one character.
            WHAreaX = Trim(rs4.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then
                WHAreaX = WHArea
            End If
            WHCsgnYN = Trim(rs4.Fields("CsgnYN").Value)
            ' Moving to the last record makes DAO's RecordCount reflect the whole result rather
            ' than only the records visited so far.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If
            ' MaxRec is reused here as the row count that sizes the output array.
            MaxRec = rs.RecordCount
            ' An unknown customer code stops the search with a "!"-prefixed message before any
            ' pricing is done.
            If rs5.RecordCount = 0 Then
                rs.Close()
                rs4.Close()
                rs5.Close()
                db.Close()
                Return "!Customer Not Found..."
            End If
            Dim RecCount As Integer
            Dim RetStrArray() As String
            ' The array has MaxRec+1 slots. Slot 0 holds the header and slots 1 to MaxRec hold
            ' products; it grows below if more rows arrive.
            ReDim RetStrArray(MaxRec)
            Dim conActive As String
            conActive = ""
            ' The array has 35 elements, 0 to 34. Element 34 is never set, so each joined record
            ' ends with an empty field. The same array is reused for every product row.
            Dim CatMyArray(34) As String
            ' Element 0 carries the total match count. Since no row overwrites it, the count also
            ' leads every product record.
            CatMyArray(0) = Trim(Str(Reccnt))
            CatMyArray(1) = "Part"
            CatMyArray(2) = "Descr"
            CatMyArray(3) = "GrpCode"
            CatMyArray(4) = "OEM"
            CatMyArray(5) = "RefPart"
            CatMyArray(6) = "RefPrice"
            CatMyArray(7) = "BarCode"
            CatMyArray(8) = "PriceExGst"
            CatMyArray(9) = "PriceIncGst"
            CatMyArray(10) = "InStkQty"
            CatMyArray(11) = "Available"
            CatMyArray(12) = "Status"
            CatMyArray(13) = "Picture"
            CatMyArray(14) = "Notes"
            CatMyArray(15) = "RecordCount"
            CatMyArray(16) = "AveCost"
            CatMyArray(17) = "Price1"
            CatMyArray(18) = "Price2"
            CatMyArray(19) = "Price3"
            CatMyArray(20) = "Price4"
            CatMyArray(21) = "Price5"
            CatMyArray(22) = "Price6"
            CatMyArray(23) = "Disc"
            CatMyArray(24) = "PackSize"
            CatMyArray(25) = "PictureFile"
            CatMyArray(26) = "QtyPriceLevels"
            CatMyArray(27) = "CustOrdQty"
            CatMyArray(28) = "BkOrdQty"
            CatMyArray(29) = "ConsolidatedInStkQty"
            CatMyArray(30) = "TaxCode"
            CatMyArray(31) = "Category"
            CatMyArray(32) = "SuppOrdDate"
            CatMyArray(33) = "Deposit"
            RetStrArray(0) = String.Join("~_", CatMyArray)
            RecCount = 0
            If rs.RecordCount > 0 Then
                Dim SendXref As Boolean
                SendXref = False
                rs.MoveFirst()
                While Not rs.EOF
                    Dim IncludeRec As Boolean
                    IncludeRec = True
                    If IncludeRec Then
                        RecCount = RecCount + 1
                        ' This grows the output array by one slot whenever the row counter passes
                        ' its last index.
                        If RecCount > RetStrArray.Length() - 1 Then ReDim Preserve RetStrArray(RecCount)
                        If SearchRecords > 0 And RecCount > SearchRecords Then Exit While
                        CatMyArray(1) = fnPad(rs.Fields("Part").Value & "") '"Part"
                        CatMyArray(2) = fnPad(rs.Fields("Descr").Value & "") '"desc"
                        CatMyArray(3) = fnPad(rs.Fields("GrpCode").Value & "") '"Grp"
                        CatMyArray(4) = fnPad(rs.Fields("OEM").Value & "") '"oem"
                        ' When BusInfo.ShowSODate is on and the product has a valid supplier order
                        ' date, the OEM field shows "(S/O date)" instead.
                        If rs10.Fields("ShowSODate").Value = True Then
                            If IsDate(rs.Fields("SuppOrdDate").Value & "") Then
                                CatMyArray(4) = "(S/O " & fnPad(rs.Fields("SuppOrdDate").Value & "") & ")" '"oem"
                            End If
                        End If
                        CatMyArray(5) = fnPad(rs.Fields("RefPart").Value & "") '"refpart"
                        ' The reference price starts as Price1 with two decimals. It may be
                        ' replaced after rebate handling further down.
                        CatMyArray(6) = Format(Val(rs.Fields("Price1").Value & ""), "#####0.00") '"refprice"
                        CatMyArray(7) = fnPad(rs.Fields("BarCode").Value & "") '"barcode"
                        CRefPrice = Val(rs.Fields("Price1").Value & "")
                        Dim CustomerPrice As Double
                        CustomerPrice = Val(rs.Fields("Price1").Value & "")
                        ' These shared fields are reset for each row so a value from the previous
                        ' product is not carried over. Whatever the pricing calls leave in them is
                        ' read back further down.
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        ' CalcPrice receives the customer's price level, Price1 as the starting
                        ' price, the open recordsets and the pricing quantity. Its result becomes
                        ' the customer price before special prices are checked.
                        CustomerPrice = CalcPrice(rs5.Fields("PriceLvl").Value & "",
                                                             CustomerPrice, rs4, rs, rs5, rs9, rs10, PricingQty)
                        Dim AppliedPriceLevel As String
                        ' This picks the code matched against CustPrce.Group. It is the product's
                        ' PriceLvl when Info.PriceLvl is on, otherwise the preferred supplier when
                        ' PBSInfo.PriceBySupplier is on, otherwise the product's group code.
                        If rs4.Fields("PriceLvl").Value = True Then
                            AppliedPriceLevel = Trim(rs.Fields("PriceLvl").Value & "")
                        ElseIf rs9.Fields("PriceBySupplier").Value = True Then
                            AppliedPriceLevel = Trim(rs.Fields("PrefSupp").Value & "")
                        Else
                            AppliedPriceLevel = Trim(rs.Fields("GrpCode").Value & "")
                        End If

                        'Get All CustPrce Records as an Array
                        sSql = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                        ' Special-price rows are collected for the customer and for any PriceAs or
                        ' PriceAs2 accounts it prices as. Each row must match either this exact
                        ' part or the applied group. Quotes in these values are doubled so the
                        ' literals stay intact.
                        sSql = sSql & "WHERE ((CustCode = '" & Replace(Trim(rs5.Fields("Custcode").Value & ""), "'", "''") & "'"
                        If Trim(rs5.Fields("PriceAs").Value & "") > "" Then sSql = sSql & " or CustCode = '" & Replace(rs5.Fields("PriceAs").Value & "", "'", "''") & "'"
                        If Trim(rs5.Fields("PriceAs2").Value & "") > "" Then sSql = sSql & " or CustCode = '" & Replace(rs5.Fields("PriceAs2").Value & "", "'", "''") & "'"
                        sSql = sSql & ")"
                        sSql = sSql & " and (Part = '" & Replace(Trim(rs.Fields("Part").Value & ""), "'", "''") & "'"
                        If AppliedPriceLevel > "" Then sSql = sSql & " or Group = '" & Replace(AppliedPriceLevel, "'", "''") & "'"
                        sSql = sSql & "))"
                        sSql = sSql & " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"
                        rs11 = db.OpenRecordset(sSql)
                        If rs11.RecordCount > 0 Then
                            rs11.MoveLast()
                            rs11.MoveFirst()
                            MaxRec = rs11.RecordCount
                            Dim SpecPriceRows
                            SpecPriceRows = New Object
                            If MaxRec > 0 Then
                                ' GetRows returns the rows as a two-dimensional array. That array
                                ' and its row count are passed to SpecPriceArray, and a non-zero
                                ' result replaces the customer price while zero keeps it.
                                SpecPriceRows = rs11.GetRows(MaxRec)
                                Dim NewSpecPrice As Double
                                NewSpecPrice = SpecPriceArray(rs5.Fields("PriceLvl").Value & "", CustomerPrice,
                                                              rs4, rs, rs5, rs9, rs10, SpecPriceRows, PricingQty, MaxRec)
                                If NewSpecPrice <> 0 Then
                                    CustomerPrice = NewSpecPrice
                                End If
                            End If
                        End If
                        rs11.Close()
                        Dim PromoField As String
                        ' The first letter of the customer's price level picks the promo column.
                        ' For example, "C" reads Promo3, and "H" is mapped to "A" and reads
                        ' Promo1. Any other letter, or an empty level, keeps the Promo1 default
                        ' set below.
                        PromoField = UCase(Mid(CustomerPLvl, 1, 1))
                        Dim PromoPrice As Double
                        PromoPrice = 0
                        ' Promos apply only to customers without NoPromo and to products with both
                        ' promo dates valid. The system date from Info.PbsDate must fall inside
                        ' the window, with both ends inclusive.
                        If rs5.Fields("NoPromo").Value = False And IsDate(rs.Fields("ProstDate").Value & "") _
                            And IsDate(rs.Fields("ProFinDate").Value & "") Then
                            Dim ProstDate As DateTime
                            Dim ProEndDate As DateTime
                            Dim OrdDate As DateTime
                            ProstDate = rs.Fields("ProstDate").Value
                            ProEndDate = rs.Fields("ProFinDate").Value
                            OrdDate = rs4.Fields("PbsDate").Value & ""
                            If OrdDate >= ProstDate And OrdDate <= ProEndDate Then
                                If PromoField > "F" And PromoField < "L" Then PromoField = "A"
                                PromoPrice = Val(rs.Fields("Promo1").Value & "")
                                If PromoField = "A" Then PromoPrice = Val(rs.Fields("Promo1").Value & "")
                                If PromoField = "B" Then PromoPrice = Val(rs.Fields("Promo2").Value & "")
                                If PromoField = "C" Then PromoPrice = Val(rs.Fields("Promo3").Value & "")
                                If PromoField = "D" Then PromoPrice = Val(rs.Fields("Promo4").Value & "")
                                If PromoField = "E" Then PromoPrice = Val(rs.Fields("Promo5").Value & "")
                                If PromoField = "F" Then PromoPrice = Val(rs.Fields("Promo6").Value & "")
                            End If
                            ' A promo is taken only if it is positive and cheaper than the price
                            ' so far. Taking it also clears the discount shown.
                            If PromoPrice > 0 And PromoPrice < CustomerPrice Then
                                CustomerPrice = PromoPrice
                                CustomerDisc = ""
                            End If
                        End If
                        ' A rebate takes a percentage off both the customer price and the
                        ' reference price, rounded to cents. For example, a 10 rebate turns 50.00
                        ' into 45.00. Products with PriceLvl "N" are excluded.
                        If RebateYN = True Then
                            If Val(Trim(rs5.Fields("Rebate").Value & "")) <> 0 Then
                                If Trim(rs.Fields("PriceLvl").Value & "") <> "N" Then
                                    CustomerPrice = CustomerPrice * (100 - Val(Trim(rs5.Fields("Rebate").Value & ""))) / 100
                                    CustomerPrice = Rounding(CustomerPrice, 0.01)
                                    CRefPrice = CRefPrice * (100 - Val(Trim(rs5.Fields("Rebate").Value & ""))) / 100
                                    CRefPrice = Rounding(CRefPrice, 0.01)
                                End If
                            End If
                        End If
                        ' The reference price is never reported below the customer's price.
                        If CRefPrice < CustomerPrice Then CRefPrice = CustomerPrice
                        If CRefPrice > 0 Then CatMyArray(6) = Format(CRefPrice, "#####0.00") '"refprice"
                        ' The ex-GST and inc-GST fields both receive the same figure.
                        CatMyArray(8) = Format(CustomerPrice, "#####0.00")
                        CatMyArray(9) = Format(CustomerPrice, "#####0.00")
                        CatMyArray(10) = Val(rs.Fields("InStkQty").Value & "") 'this includes customer orders quantities
                        ' Available stock is in-stock less customer, job and back orders. For
                        ' example, 20 − 5 − 2 − 3 = 10.
                        CatMyArray(11) = Val(rs.Fields("InStkQty").Value & "") - Val(rs.Fields("CustOrdQty").Value & "") - Val(rs.Fields("JCOrdQty").Value & "") - Val(rs.Fields("BkOrdQty").Value & "")
                        CatMyArray(27) = Val(rs.Fields("CustOrdQty").Value & "")
                        CatMyArray(28) = Val(rs.Fields("BkOrdQty").Value & "")
                        CatMyArray(29) = Val(rs.Fields("InStkQty").Value & "") 'consolidated instock quantity
                        CatMyArray(30) = fnPad(rs.Fields("TaxCode").Value & "")
                        CatMyArray(31) = fnPad(rs.Fields("Category").Value & "")
                        CatMyArray(32) = fnPad(rs.Fields("SuppOrdDate").Value & "")
                        CatMyArray(33) = fnPad(rs.Fields("Deposit").Value & "")
                        ' With consignment on and a specific warehouse other than "ALL",
                        ' quantities come from ProdCsgn for this part and warehouse. Back orders
                        ' are not subtracted in the available figure here. A missing warehouse row
                        ' reports zero stock.
                        If WHCsgnYN = True And WHAreaX > "" And UCase(WHAreaX) <> "ALL" Then
                            rs6.Seek("=", rs.Fields("Part").Value & "", WHAreaX)
                            If Not rs6.NoMatch Then
                                CatMyArray(10) = Format(Val(rs6.Fields("Instkqty").Value & ""), "#####0") '"instockqty"
                                CatMyArray(11) = Format(Val(rs6.Fields("Instkqty").Value & "") - Val(rs6.Fields("CustOrdQty").Value & "") - Val(rs6.Fields("JCOrdQty").Value & ""), "#####0") '"available"
                                CatMyArray(27) = Format(Val(rs6.Fields("CustOrdQty").Value & ""), "#####0")
                                CatMyArray(28) = Format(Val(rs6.Fields("BkOrdQty").Value & ""), "#####0")
                            Else
                                CatMyArray(10) = 0 '"instockqty"
                                CatMyArray(11) = 0 '"available"
                                CatMyArray(27) = 0
                                CatMyArray(28) = 0
                            End If
                        End If
                        If Val(CatMyArray(11)) < 1 Then
                            CatMyArray(12) = "N" 'instock
                        Else
                            CatMyArray(12) = "Y" 'instock
                        End If
                        CatMyArray(12) = Val(rs.Fields("InStkQty").Value & "") 'this include customer order quantities
                        Dim PicFolder As String
                        PicFolder = ""
                        ' The picture is chosen by precedence. It is Part.jpg, then Part.png, in
                        ' the pics folder, then the product's PictureFile, then for part or word
                        ' searches the Catalog's PictureFile. Each later source replaces an
                        ' earlier one only if its file exists.
                        PicFolder = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                        If IO.File.Exists(PicFolder & Trim(rs.Fields("Part").Value) & ".jpg") = True Then
                            CatMyArray(13) = "Y" '"picture"
                            CatMyArray(25) = Trim(rs.Fields("Part").Value) & ".jpg" '"picture"
                        ElseIf IO.File.Exists(PicFolder & Trim(rs.Fields("Part").Value) & ".png") = True Then
                            CatMyArray(13) = "Y" '"picture"
                            CatMyArray(25) = Trim(rs.Fields("Part").Value) & ".png" '"picture"
                        Else
                            CatMyArray(13) = "N" '"picture"
                            CatMyArray(25) = "" '"picture"
                        End If
                        CatMyArray(14) = rs.Fields("Notes").Value & "" '"notes"
                        ' The total match count is repeated in each record under RecordCount.
                        CatMyArray(15) = Str(Trim(Reccnt))
                        CatMyArray(16) = Format(Val(rs.Fields("AveCost").Value & ""), "#####0.00")
                        CatMyArray(17) = Format(Val(rs.Fields("Price1").Value & ""), "#####0.00")
                        CatMyArray(18) = Format(Val(rs.Fields("Price2").Value & ""), "#####0.00")
                        CatMyArray(19) = Format(Val(rs.Fields("Price3").Value & ""), "#####0.00")
                        CatMyArray(20) = Format(Val(rs.Fields("Price4").Value & ""), "#####0.00")
                        CatMyArray(21) = Format(Val(rs.Fields("Price5").Value & ""), "#####0.00")
                        CatMyArray(22) = Format(Val(rs.Fields("Price6").Value & ""), "#####0.00")
                        ' A discount of "0" is sent as blank.
                        If CustomerDisc = "0" Then CustomerDisc = ""
                        CatMyArray(23) = CustomerDisc
                        CatMyArray(24) = Trim(rs.Fields("PackSize").Value & "") '"packsize"
                        ' Only names comparing greater than "." are tried, so empty values skip
                        ' the file check.
                        If Trim(rs.Fields("PictureFile").Value & "") > "." Then
                            If IO.File.Exists(PicFolder & Trim(rs.Fields("PictureFile").Value) & "") Then
                                CatMyArray(13) = "Y" '"picture"
                                CatMyArray(25) = rs.Fields("PictureFile").Value & "" '"picture"
                            End If
                        End If
                        CatMyArray(26) = QtyPriceLevels
                        If srchPart > "" Or srchWord > "" Then
                            ' For part or word searches the Catalog row for the part is looked up.
                            ' Its Features text, when present, replaces the product notes.
                            rs7.Seek("=", Trim(rs.Fields("Part").Value & ""))
                            If Not rs7.NoMatch Then
                                If Trim(rs7.Fields("PictureFile").Value & "") > "." Then
                                    If IO.File.Exists(PicFolder & Trim(rs7.Fields("PictureFile").Value) & "") Then
                                        CatMyArray(13) = "Y" '"picture"
                                        CatMyArray(25) = rs7.Fields("PictureFile").Value & "" '"picture"
                                    End If
                                End If
                                If Trim(rs7.Fields("Features").Value & "") > "." Then CatMyArray(14) = rs7.Fields("Features").Value & "" '"notes"
                            End If
                        End If
                        ' The finished row is stored at its position, after the header in slot 0.
                        RetStrArray(RecCount) = String.Join("~_", CatMyArray)
                        Dim NumXrefs As Integer
                        NumXrefs = 0
                        rs2.Seek("=", fnPad(rs.Fields("Part").Value & ""), "XREF")
                    End If
                    rs.MoveNext()
                End While
            End If
            ' The array is cut to RecCount+1 slots before joining, dropping slots sized for rows
            ' that were never filled.
            ReDim Preserve RetStrArray(RecCount)
            ' Records are joined with "~|" so the header comes first, followed by one record per
            ' product.
            RetStr = String.Join("~|", RetStrArray)
            rs.Close()
            rs4.Close()
            rs9.Close()
            rs10.Close()
            rs2.Close()
            rs5.Close()
            rs6.Close()
            rs7.Close()
            db.Close()
            Return RetStr
        Catch ex As Exception
            If db IsNot Nothing Then db.Close()
            ' Exceptions return the same "!" prefix as the customer check, so a caller can detect
            ' any failure by the leading character.
            Return "!" & ex.Message
        End Try
    End Function
#End Region
End Class
