Imports System.IO

Partial Public Class DraleRex
    Inherits System.Web.UI.Page


    Public Function GetProductPriceDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String

        ' getLockStatus is asked about a READ lock first. Any reply beginning with "!" is returned
        ' unchanged as this function's result. The "!" prefix is how this method signals failure
        ' to its caller, as the customer check and the Catch block below also do.
        Dim Temp As String = getLockStatus(DBLocation, "READ")

        If Mid(Temp, 1, 1) = "!" Then
            GetProductPriceDX = Temp
            Exit Function
        End If

        Dim i As Integer

        Dim ds As New DataSet()
        Dim DX As New DAO.DBEngine
        Dim Db As DAO.Database = Nothing
        Dim Rs0 As DAO.Recordset
        Dim Rs As DAO.Recordset = Nothing
        Dim Rs1 As DAO.Recordset
        Dim Rs2 As DAO.Recordset
        Dim Rs3 As DAO.Recordset
        Dim Rs4 As DAO.Recordset
        Dim Rs5 As DAO.Recordset
        Dim Rs6 As DAO.Recordset
        Dim Rs7 As DAO.Recordset
        Dim Sql As String

        Dim Resp As String
        Dim Records As Integer
        Dim Last As Integer
        Dim PartX As String = ""
        Dim CustomerPartNo As String
        Dim x01 As Integer
        Dim x02 As Integer

        Dim SpecProd As Boolean = False
        Dim CsgnWH As String = ""

        Dim CsgnYN As Boolean

        Dim CountInStk As Integer

        Dim ListingCount As Integer
        Dim ListingCount1 As Integer

        Dim ValX As Boolean
        Dim PriceValX As Double
        Dim PLvl As String
        Dim PromoPrice As Double
        Dim dirAttDT As DirectoryInfo
        Dim ServerLocal As String

        Dim sw As New Stopwatch
        Dim sw1 As New Stopwatch
        Dim sw2 As New Stopwatch

        sw.Start()
        sw1.Start()
        sw2.Start()
        Try


            ' A location starting with "./" is made relative to the application base folder, with
            ' its slashes turned into backslashes. For example, "./data/shop" becomes the base
            ' directory followed by "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")

            End If

            ' A location with no backslash is read as a dotted path. Every "." is replaced by "\",
            ' so "Shop.Sub" becomes "Shop\Sub". A name with no dot at all is given a leading
            ' backslash, so "Shop" becomes "\Shop".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)

                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If

                Next

            End If
            ' An empty location falls back to the fixed folder c:\pbsvb. PBS.Mdb is then opened
            ' inside whichever folder was chosen.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' In DAO's OpenDatabase, the False and True arguments open the file non-exclusive and
            ' read-only. The password goes in the connect string.
            Db = DX.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            ' These three recordsets are settings tables, read at their current record throughout
            ' the method. Info supplies CsgnWH, CsgnYN, PriceLvl and PbsDate. PBSInfo supplies
            ' CustomerPart and PriceBySupplier. BusInfo supplies ShowSODate.
            Rs2 = Db.OpenRecordset("Info", , , )
            Rs4 = Db.OpenRecordset("PBSInfo", , , )
            Rs5 = Db.OpenRecordset("BusInfo", , , )
            ' The incoming filter carries "&" as "^" and "<" as "`", so those characters are
            ' restored before the text is put into SQL.
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")

            Dim FieldListX As String = ""
            Dim searchsqly As String = ""
            Dim CustPart As String = ""
            Dim yCustParts As Boolean = False

            ' When customer part numbers are enabled, the second quoted literal in the filter is
            ' tried as the customer's own part code. For example, "Part like 'AB*' and OEM like
            ' 'XY12*'" splits on quotes so that element 3 is "XY12*", which becomes "XY12" once
            ' the "*" is removed.
            If Rs4.Fields("CustomerPart").Value = True Then


                If SrchSQL.Split("'").Length > 3 Then

                    CustPart = SrchSQL.Split("'")(3).Replace("*", "")

                    Rs7 = Db.OpenRecordset("CustPrce", , , )
                    Rs7.Index = "CustomerPart"
                    ' Codes of two characters or fewer are not looked up. The Seek uses the
                    ' CustomerPart index with the customer code and the customer's part code as
                    ' the two keys.
                    If Len(Trim(CustPart)) > 2 Then

                        Rs7.Seek("=", CustCode, CustPart)

                        If Rs7.NoMatch = False Then

                            PartX = Rs7.Fields("Part").Value & ""
                            If PartX > "" Then

                                ' A matching CustPrce row maps the customer code to one internal
                                ' Part. Only that product is fetched, ListingCount is set to 1,
                                ' and yCustParts makes the general search below be skipped.
                                searchsqly = "Select  top 1"
                                FieldListX = FieldListX & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                                FieldListX = FieldListX & " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                                FieldListX = FieldListX & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                                FieldListX = FieldListX & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes,  CurrCost,LastCost,AveCost,TaxCode, "
                                FieldListX = FieldListX & " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit "
                                searchsqly = searchsqly & FieldListX & " from Product "
                                searchsqly = searchsqly & "Where Product.Part = '" & PartX & "'"

                                Rs = Db.OpenRecordset(searchsqly, , , )

                                If Rs.RecordCount > 0 Then
                                    Rs.MoveFirst()
                                    ListingCount = 1
                                    yCustParts = True
                                End If


                            End If
                        End If
                    End If
                    Rs7.Close()
                End If

            End If

            ' The count query gives the total number of matches, regardless of the TOP limit. That
            ' total is reported to the caller in Fields(0) and Fields(15), even though only
            ' ListingCount1 rows are fetched.
            If yCustParts = False Then
                searchsqly = "Select Count (*) from Product Where " & SrchSQL
                Rs = Db.OpenRecordset(searchsqly, , , )
                If Rs.RecordCount > 0 Then
                    ListingCount = Rs.Fields(0).Value
                Else
                    ListingCount = 0
                End If
                Rs.Close()


                ' A SearchRecords of 0 means the default of 10 rows. Any other value is used as
                ' the TOP size.
                If Val(SearchRecords) = 0 Then
                    ListingCount1 = 10
                Else
                    ListingCount1 = Val(SearchRecords)
                End If


                searchsqly = "Select  top " & Str(ListingCount1)
                searchsqly = searchsqly & " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                searchsqly = searchsqly & " PriceLvl, GrpCode, SubGroup,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                searchsqly = searchsqly & " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                searchsqly = searchsqly & " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, PrefSupp, PrefSupp2, CurrCost,LastCost,AveCost,TaxCode, "
                searchsqly = searchsqly & " markup,pricelvl,PackSize, PictureFile, Category,SuppOrdDate, Deposit "
                FieldListX = searchsqly

                searchsqly = searchsqly & " from Product  "
                searchsqly = searchsqly & "Where " & SrchSQL
                ' Rows are sorted by Part only when more than one row can come back.
                If ListingCount1 > 1 Then
                    searchsqly = searchsqly & " Order By Part "

                End If

                Rs = Db.OpenRecordset(searchsqly, , , )
                sw.Stop()


            End If

            Rs1 = Db.OpenRecordset("ProdAlt", , , )
            Rs1.Index = "ProdSupp"

            ' Single quotes in the customer code are doubled so the literal stays intact. For
            ' example, O'Neil becomes O''Neil.
            Rs0 = Db.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'", , , )

            Rs6 = Db.OpenRecordset("ProdSpec", , , )
            Rs6.Index = "Part"

            ' MoveLast makes RecordCount cover the whole ProdSpec table. Per-row spec lookups are
            ' switched on only when it holds more than 100 records; otherwise the product's Notes
            ' are always used.
            If Rs6.RecordCount > 0 Then
                Rs6.MoveFirst()
                Rs6.MoveLast(0)
                If Rs6.RecordCount > 100 Then
                    SpecProd = True
                End If
            End If


            ' ProdCsgn holds stock per part and consignment warehouse. Seeks on it below pass the
            ' Part and then the warehouse as keys.
            Rs7 = Db.OpenRecordset("ProdCsgn", , , )
            Rs7.Index = "Part"

            ' The default warehouse comes from Info, with & "" turning a Null into an empty
            ' string. A WHArea of two or more characters replaces it.
            CsgnWH = Trim(Rs2.Fields("CsgnWH").Value & "")

            If Len(Trim(WHArea)) > 1 Then
                CsgnWH = WHArea

            End If

            CsgnYN = Trim(Rs2.Fields("CsgnYN").Value)

            ' A DAO dynaset only counts the rows it has visited. Moving to the last row and back
            ' makes RecordCount the full result size, which is then used to size Resp1.
            If Rs.RecordCount > 0 Then
                Rs.MoveLast(0)
                Rs.MoveFirst()
            End If

            Records = Rs.RecordCount

            sw1.Stop()
            ' An unknown customer code closes every open recordset and the database, then returns
            ' an error string instead of a listing.
            If Rs0.RecordCount = 0 Then
                Rs.Close()
                Rs7.Close()
                Rs6.Close()
                Rs2.Close()
                Rs4.Close()
                Rs5.Close()
                Rs1.Close()
                Rs0.Close()
                Db.Close()
                GetProductPriceDX = "!Customer Not Found..."
                Exit Function
            End If

            Resp = ""
            ' Slot 0 of Resp1 holds the header line, and slots 1 onward hold one line per accepted
            ' product.
            Dim Resp1(Records) As String



            ' The array has indices 0 to 34, but only 0 to 33 are filled. Index 34 stays empty, so
            ' every joined line ends with one empty field. The same array is reused for each data
            ' row, so Fields(0) keeps the ListingCount value in every line.
            Dim Fields(34) As String

            Fields(0) = Trim(Str(ListingCount))
            Fields(1) = "Part"
            Fields(2) = "Descr"
            Fields(3) = "GrpCode"
            Fields(4) = "OEM"
            Fields(5) = "RefPart"
            Fields(6) = "RefPrice"
            Fields(7) = "BarCode"
            Fields(8) = "PriceExGst"
            Fields(9) = "PriceIncGst"
            Fields(10) = "InStkQty"
            Fields(11) = "Available"
            Fields(12) = "Status"
            Fields(13) = "Picture"
            Fields(14) = "Notes"
            Fields(15) = "RecordCount"
            Fields(16) = "AveCost"
            Fields(17) = "Price1"
            Fields(18) = "Price2"
            Fields(19) = "Price3"
            Fields(20) = "Price4"
            Fields(21) = "Price5"
            Fields(22) = "Price6"
            Fields(23) = "Disc"
            Fields(24) = "PackSize"
            Fields(25) = "PictureFile"
            Fields(26) = "QtyPriceLevels"
            Fields(27) = "CustOrdQty"
            Fields(28) = "BkOrdQty"
            Fields(29) = "ConsolidatedInStkQty"
            Fields(30) = "TaxCode"
            Fields(31) = "Category"
            Fields(32) = "SuppOrdDate"
            Fields(33) = "Deposit"
            Resp1(0) = Join(Fields, "~_")
            ' Records now counts accepted rows and doubles as the index of the next slot in Resp1.
            Records = 0
            If Rs.RecordCount > 0 Then

                Dim SearchPartNumber As Boolean = False
                ' A filter containing "and brand" has its text between the first quote and the
                ' first "*" taken as a part-number prefix. For example, "OEM like 'ABC12*' and
                ' brand = 'X'" gives "ABC12". Prefix checking is switched on only when that prefix
                ' ends in a digit.
                If InStr(LCase(SrchSQL), "and brand") > 0 Then
                    x01 = InStr(SrchSQL, "'")
                    x02 = InStr(SrchSQL, "*")
                    If x02 > x01 + 1 Then
                        CustomerPartNo = Mid(SrchSQL, x01 + 1, x02 - x01 - 1)
                        Dim yy = Mid(CustomerPartNo, Len(CustomerPartNo), 1)
                        If yy >= "0" And yy <= "9" Then
                            SearchPartNumber = True
                        End If
                    End If

                End If

                Rs.MoveFirst()

                While Not Rs.EOF
                    ValX = True

                    ' With prefix checking on, a row is rejected when its OEM continues the prefix
                    ' with another digit. With prefix ABC12, OEM "ABC123" is dropped because the
                    ' next character is "3", while "ABC12-A" is kept. Products found through the
                    ' customer part lookup are never filtered this way.
                    If SearchPartNumber = True And yCustParts = False Then

                        x01 = InStr(SrchSQL, "'")
                        x02 = InStr(SrchSQL, "*")

                        CustomerPartNo = Trim(Mid(SrchSQL, x01 + 1, x02 - x01 - 1))
                        Dim yy = Mid(CustomerPartNo, Len(CustomerPartNo), 1)
                        If yy >= "0" And yy <= "9" Then
                            SearchPartNumber = True
                        Else
                            SearchPartNumber = False

                        End If

                        If SearchPartNumber = True Then
                            If Len(Trim(Rs.Fields("OEM").Value & "")) > Len(CustomerPartNo) Then
                                yy = Mid(Trim(Rs.Fields("OEM").Value & ""), Len(CustomerPartNo) + 1, 1)
                                If yy >= "0" And yy <= "9" Then
                                    ValX = False

                                End If

                            End If


                        End If

                    End If

                    If ValX = True Then
                        Records = Records + 1


                        ' The array grows if the accepted count passes its current upper bound, so
                        ' the row can always be stored at index Records.
                        If Records > UBound(Resp1) Then
                            ReDim Preserve Resp1(Records)
                        End If

                        ' Once a positive SearchRecords limit is exceeded, the increment is undone
                        ' and the loop stops. For example, with a limit of 5, the sixth accepted
                        ' row leaves Records at 5.
                        If SearchRecords > 0 AndAlso Records > SearchRecords Then
                            Records = Records - 1
                            Exit While
                        End If

                        Fields(1) = fnPad(Rs.Fields("Part").Value & "")
                        Fields(2) = fnPad(Rs.Fields("Descr").Value & "")
                        Fields(3) = fnPad(Rs.Fields("GrpCode").Value & "")
                        Fields(4) = fnPad(Rs.Fields("OEM").Value & "")

                        ' When ShowSODate is set and the product has a valid supplier order date,
                        ' the OEM column shows "(S/O date)" instead of the OEM code.
                        If Rs5.Fields("ShowSODate").Value = True Then
                            If IsDate(Rs.Fields("SuppOrdDate").Value & "") = True Then
                                Fields(4) = "(S/O " & fnPad(Rs.Fields("SuppOrdDate").Value & "") & ")"

                            End If
                        End If
                        Fields(5) = fnPad(Rs.Fields("RefPart").Value & "")
                        ' For a product found by customer part number, the first row shows the
                        ' customer's own code in both the OEM and RefPart columns.
                        If yCustParts = True And Records = 1 Then
                            Fields(4) = CustPart
                            Fields(5) = CustPart

                        End If

                        ' RefPrice starts as Price1 and is overwritten further down only if the
                        ' computed reference price is above zero.
                        Fields(6) = Format(Val(Trim(Rs.Fields("Price1").Value & "")), "#####0.00")
                        Fields(7) = fnPad(Rs.Fields("BarCode").Value & "")

                        ' CRefPrice, CustomerDisc, QtyPriceLevels and CustomerPLvl are class
                        ' fields shared with the pricing calls. They are reset for every row
                        ' before CalcPrice runs and are read back afterwards.
                        CRefPrice = Val(Trim(Rs.Fields("Price1").Value & ""))
                        PriceValX = Val(Trim(Rs.Fields("Price1").Value & ""))
                        CustomerDisc = ""
                        QtyPriceLevels = ""

                        CustomerPLvl = ""
                        ' The base price is Price1. CalcPrice receives the customer's price level,
                        ' the base price, the recordsets at their current rows and the quantity
                        ' being priced. Its result is the starting point for every later
                        ' adjustment.
                        PriceValX = CalcPrice(Rs0.Fields("PriceLvl").Value & "", PriceValX, Rs2, Rs, Rs0, Rs4, Rs5, PricingQty)
                        sw2.Stop()

                        ' For customers priced at their last invoice, the newest IE transaction
                        ' for this customer and part within three months before PbsDate overrides
                        ' both the reference price and the selling price.
                        If Rs0.Fields("PriceLastInvoiced").Value = True Then


                            Rs3 = Db.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Replace(Trim(Rs0.Fields("CustCode").Value & ""), "'", "''") & "' and Part ='" & Rs.Fields("Part").Value & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, Rs2.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ", , , )


                            If Rs3.RecordCount > 0 Then
                                CRefPrice = Val(Rs3.Fields("RefPrice").Value & "")
                                PriceValX = Val(Rs3.Fields("Price").Value & "")
                            End If
                            Rs3.Close()

                        End If


                        ' PLvl picks the group that CustPrce rows may match. It is the product's
                        ' PriceLvl when Info enables price levels, otherwise the preferred
                        ' supplier when pricing by supplier, and otherwise the product's GrpCode.
                        If Rs2.Fields("PriceLvl").Value = True Then
                            PLvl = Trim(Rs.Fields("PriceLvl").Value & "")
                        Else
                            If Rs4.Fields("PriceBySupplier").Value = True Then

                                PLvl = Trim(Rs.Fields("PrefSupp").Value & "")
                            Else
                                PLvl = Trim(Rs.Fields("GrpCode").Value & "")

                            End If
                        End If

                        ' Special prices are gathered for the customer and up to two PriceAs
                        ' customers, matched by this exact Part or by the PLvl group. For example,
                        ' with PriceAs P1 the filter becomes ((CustCode = 'C1' or CustCode = 'P1')
                        ' and (Part = 'X' or Group = 'G')).
                        sql = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                        sql = sql & "WHERE ((CustCode = '" & Replace(Trim(Rs0.Fields("Custcode").Value & ""), "'", "''") & "'"

                        If Trim(Rs0.Fields("PriceAs").Value & "") > "" Then
                            sql = sql & " or CustCode = '" & Replace(Rs0.Fields("PriceAs").Value & "", "'", "''") & "'"
                        End If

                        If Trim(Rs0.Fields("PriceAs2").Value & "") > "" Then
                            sql = sql & " or CustCode = '" & Replace(Rs0.Fields("PriceAs2").Value & "", "'", "''") & "'"
                        End If

                        sql = sql & ")"

                        sql = sql & " and (Part = '" & Trim(Rs.Fields("Part").Value & "") & "'"

                        If PLvl > "" Then
                            sql = sql & " or Group = '" & PLvl & "'"

                        End If

                        sql = sql & "))"
                        sql = sql & " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"

                        Rs3 = Db.OpenRecordset(sql, , , )

                        ' All matching rows are loaded with GetRows, which returns a
                        ' fields-by-rows array, and handed to SpecPriceArray together with their
                        ' count. A result of zero leaves the current price as it is.
                        If Rs3.RecordCount > 0 Then
                            Rs3.MoveLast(0)
                            Rs3.MoveFirst()
                            CountInStk = Rs3.RecordCount
                            Dim xrows As New Object
                            If CountInStk > 0 Then
                                xrows = Rs3.GetRows(CountInStk)
                                Dim xResp As Double

                                xResp = SpecPriceArray(Rs0.Fields("PriceLvl").Value & "", PriceValX, Rs2, Rs, Rs0, Rs4, Rs5, xrows, PricingQty, CountInStk)

                                If xResp <> 0 Then
                                    PriceValX = xResp
                                End If


                            End If

                        End If
                        Rs3.Close()


                        ' From here on, PLvl holds the upper-cased first letter of the customer
                        ' price level left in CustomerPLvl.
                        PLvl = UCase(Mid(CustomerPLvl, 1, 1))
                        PromoPrice = 0

                        ' A promotion applies only to customers without NoPromo, to products with
                        ' both promotion dates valid, and when PbsDate falls inside that range
                        ' with both ends included.
                        If Rs0.Fields("NoPromo").Value = False Then
                            If IsDate(Rs.Fields("ProstDate").Value & "") = True Then
                                If IsDate(Rs.Fields("ProFinDate").Value & "") = True Then
                                    Dim MyD1 As Date
                                    Dim MyD2 As Date
                                    Dim MyD3 As Date
                                    MyD1 = Rs.Fields("ProstDate").Value
                                    MyD2 = Rs.Fields("ProFinDate").Value
                                    MyD3 = Rs2.Fields("PbsDate").Value & ""
                                    If MyD3 >= MyD1 And MyD3 <= MyD2 Then
                                        ' Levels G to K are treated as A. Promo1 is the default,
                                        ' and levels A to F pick Promo1 to Promo6.
                                        If PLvl > "F" And PLvl < "L" Then
                                            PLvl = "A"
                                        End If
                                        PromoPrice = Val(Trim(Rs.Fields("Promo1").Value & ""))
                                        If PLvl = "A" Then PromoPrice = Val(Trim(Rs.Fields("Promo1").Value & ""))
                                        If PLvl = "B" Then PromoPrice = Val(Trim(Rs.Fields("Promo2").Value & ""))
                                        If PLvl = "C" Then PromoPrice = Val(Trim(Rs.Fields("Promo3").Value & ""))
                                        If PLvl = "D" Then PromoPrice = Val(Trim(Rs.Fields("Promo4").Value & ""))
                                        If PLvl = "E" Then PromoPrice = Val(Trim(Rs.Fields("Promo5").Value & ""))
                                        If PLvl = "F" Then PromoPrice = Val(Trim(Rs.Fields("Promo6").Value & ""))

                                    End If
                                    ' A promotion price is taken only if it is positive and lower
                                    ' than the price so far. Taking it clears the customer
                                    ' discount text so no discount is shown.
                                    If PromoPrice > 0 And PromoPrice < PriceValX Then
                                        PriceValX = PromoPrice
                                        CustomerDisc = ""
                                    End If

                                End If
                            End If
                        End If

                        ' A customer rebate percentage reduces both the price and the reference
                        ' price, then rounds to 0.01. For example, 50.00 with a 10 rebate gives
                        ' 45.00. Products whose PriceLvl is "N" are exempt.
                        If RebateYN = True Then
                            If Val(Trim(Rs0.Fields("Rebate").Value & "")) <> 0 Then
                                If Trim(Rs.Fields("PriceLvl").Value & "") <> "N" Then
                                    PriceValX = PriceValX * (100 - Val(Trim(Rs0.Fields("Rebate").Value & ""))) / 100
                                    PriceValX = Rounding(PriceValX, 0.01)
                                    CRefPrice = CRefPrice * (100 - Val(Trim(Rs0.Fields("Rebate").Value & ""))) / 100
                                    CRefPrice = Rounding(CRefPrice, 0.01)
                                End If
                            End If
                        End If

                        ' Markup is added only to products with PriceLvl N or Y, and only when a
                        ' POLData folder exists under the database location. For example, 40.00
                        ' with a markup of 25 becomes 50.00.
                        If Val(Trim(Rs.Fields("Markup").Value & "")) <> 0 Then
                            If Trim(Rs.Fields("PriceLvl").Value & "") = "N" Or Trim(Rs.Fields("PriceLvl").Value & "") = "Y" Then
                                dirAttDT = New DirectoryInfo(DBLocation & "\POLData")
                                If dirAttDT.Exists = True Then

                                    PriceValX = PriceValX * (100 + Val(Trim(Rs.Fields("Markup").Value & ""))) / 100
                                    PriceValX = Rounding(PriceValX, 0.01)
                                End If
                            End If
                        End If

                        ' When POLData exists, a customer on Cycle 1 or 2 takes the positive
                        ' Future1 or Future2 price outright. This replaces everything calculated
                        ' so far.
                        If Val(Rs.Fields("Future1").Value & "") > 0 Or Val(Trim(Rs.Fields("Future2").Value & "")) > 0 Then
                            dirAttDT = New DirectoryInfo(DBLocation & "\POLData")
                            If dirAttDT.Exists = True Then
                                If Val(Rs0.Fields("Cycle").Value & "") = 1 And Val(Rs.Fields("Future1").Value & "") > 0 Then
                                    PriceValX = Val(Rs.Fields("Future1").Value & "")

                                End If
                                If Val(Rs0.Fields("Cycle").Value & "") = 2 And Val(Rs.Fields("Future2").Value & "") > 0 Then
                                    PriceValX = Val(Rs.Fields("Future2").Value & "")

                                End If


                            End If
                        End If

                        ' When POLData exists, the price and the reference price are both raised
                        ' by 4 percent and rounded. For example, 45.00 becomes 46.80.
                        dirAttDT = New DirectoryInfo(DBLocation & "\POLData")

                        If dirAttDT.Exists = True Then
                            PriceValX = PriceValX * 104 / 100
                            PriceValX = Rounding(PriceValX, 0.01)

                            CRefPrice = CRefPrice * 104 / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If


                        ' The reference price is never shown below the selling price.
                        If CRefPrice < PriceValX Then
                            CRefPrice = PriceValX
                        End If


                        If CRefPrice > 0 Then
                            Fields(6) = Format(CRefPrice, "#####0.00")
                        End If
                        ' The ex-GST and inc-GST columns are both given the same final price.
                        Fields(8) = Format(PriceValX, "#####0.00")
                        Fields(9) = Format(PriceValX, "#####0.00")
                        Fields(10) = Val(Rs.Fields("InStkQty").Value & "")
                        ' Available is stock minus customer orders minus JC orders, and back
                        ' orders are not subtracted. For example, 10 - 3 - 2 gives 5.
                        Fields(11) = Val(Rs.Fields("InStkQty").Value & "") - Val(Rs.Fields("CustOrdQty").Value & "") - Val(Rs.Fields("JCOrdQty").Value & "")
                        Fields(27) = Val(Rs.Fields("CustOrdQty").Value & "")
                        Fields(28) = Val(Rs.Fields("BkOrdQty").Value & "")

                        Fields(29) = Val(Rs.Fields("InStkQty").Value & "")
                        Fields(30) = fnPad(Rs.Fields("TaxCode").Value & "")

                        Fields(31) = fnPad(Rs.Fields("Category").Value & "")
                        Fields(32) = fnPad(Rs.Fields("SuppOrdDate").Value & "")
                        Fields(33) = fnPad(Rs.Fields("Deposit").Value & "")

                        ' A specific consignment warehouse, meaning anything other than empty or
                        ' "ALL", replaces the product-level quantities with that warehouse's
                        ' ProdCsgn figures. If the part has no row there, the quantities become
                        ' zero.
                        If CsgnYN = True And CsgnWH > "" And UCase(CsgnWH) <> "ALL" Then
                            Rs7.Seek("=", Rs.Fields("Part").Value & "", CsgnWH)
                            If Rs7.NoMatch = False Then
                                Fields(10) = Format(Val(Rs7.Fields("Instkqty").Value & ""), "#####0")
                                Fields(11) = Format(Val(Rs7.Fields("Instkqty").Value & "") - Val(Rs7.Fields("CustOrdQty").Value & "") - Val(Rs7.Fields("JCOrdQty").Value & ""), "#####0")
                                Fields(27) = Format(Val(Rs7.Fields("CustOrdQty").Value & ""), "#####0")
                                Fields(28) = Format(Val(Rs7.Fields("BkOrdQty").Value & ""), "#####0")
                            Else
                                Fields(10) = 0
                                Fields(11) = 0
                                Fields(27) = 0
                                Fields(28) = 0

                            End If
                        End If

                        ' With consignment on, the consolidated quantity is the sum of InStkQty
                        ' over all ProdCsgn rows whose area is not disabled. Otherwise it is the
                        ' product's own stock.
                        If CsgnYN = True Then
                            Dim CountOnOrderX As Double = 0
                            Dim RsCsgn As DAO.Recordset
                            Dim CsgnSql As String = "Select Part, InstkQty from ProdCsgn inner join CsgnArea on CsgnArea.Area = ProdCsgn.Area where ProdCsgn.Part ='" & Trim(Rs.Fields("Part").Value & "") & "' and DisableArea = false"
                            RsCsgn = Db.OpenRecordset(CsgnSql, , , )
                            If RsCsgn.RecordCount > 0 Then
                                RsCsgn.MoveFirst()
                                While Not RsCsgn.EOF
                                    CountOnOrderX = CountOnOrderX + Val(RsCsgn.Fields("InStkQty").Value & "")
                                    RsCsgn.MoveNext()

                                End While
                            End If
                            RsCsgn.Close()
                            Fields(29) = CountOnOrderX
                        Else
                            Fields(29) = Val(Rs.Fields("InStkQty").Value & "")

                        End If

                        If Val(Fields(11)) < 1 Then
                            Fields(12) = "N"
                        Else
                            Fields(12) = "Y"

                        End If
                        Fields(12) = Val(Rs.Fields("InStkQty").Value & "")

                        ' A product whose first or second preferred supplier is "PACK" is a kit.
                        ' Its quantities can be raised to the number of kits its components could
                        ' make.
                        Dim KitX As Boolean = False
                        If UCase(Rs.Fields("PrefSupp").Value & "") = "PACK" Or UCase(Rs.Fields("PrefSupp2").Value & "") = "PACK" Then
                            KitX = True
                        End If

                        If KitX = True Then
                            Dim RsProd As DAO.Recordset
                            Dim KtProdSpare As Double = 0
                            Dim CsgnSpareQty As Double = 0
                            Dim KtProdPart As Double = -1
                            Dim CsgnProdQty As Double = -1
                            Dim KitQty As Double = 0

                            RsProd = Db.OpenRecordset("Product")
                            RsProd.Index = "Part"

                            ' Each component line with KitQty of at least .001 gives whole kits
                            ' from stock, Int(stock / KitQty), and whole kits from available
                            ' stock. Negative results are clamped to 0. A component that is not
                            ' found counts as 0 kits.
                            Rs3 = Db.OpenRecordset("Select * from Kit where KitCode ='" & fnPad(Rs.Fields("Part").Value & "") & "' and KitQty >=.001")
                            If Rs3.RecordCount > 0 Then
                                Rs3.MoveFirst()
                                While Not Rs3.EOF
                                    KitQty = Val(Rs3.Fields("KitQty").Value)

                                    KtProdSpare = 0
                                    CsgnSpareQty = 0
                                    If CsgnYN = True And CsgnWH > "" And UCase(CsgnWH) <> "ALL" Then
                                        Rs7.Seek("=", Rs3.Fields("KitPart").Value & "", CsgnWH)
                                        If Rs7.NoMatch = False Then
                                            KtProdSpare = Int(Val(Rs7.Fields("Instkqty").Value & "") / KitQty)
                                            CsgnSpareQty = Int((Val(Rs7.Fields("Instkqty").Value & "") - Val(Rs7.Fields("CustOrdQty").Value & "") - Val(Rs7.Fields("JCOrdQty").Value & "")) / KitQty)
                                        End If
                                    Else
                                        RsProd.Seek("=", Rs3.Fields("KitPart").Value & "")
                                        If RsProd.NoMatch = False Then
                                            KtProdSpare = Int(Val(RsProd.Fields("Instkqty").Value & "") / KitQty)
                                            CsgnSpareQty = Int((Val(RsProd.Fields("Instkqty").Value & "") - Val(RsProd.Fields("CustOrdQty").Value & "") - Val(RsProd.Fields("JCOrdQty").Value & "")) / KitQty)

                                        End If
                                    End If
                                    If KtProdSpare < 0 Then KtProdSpare = 0
                                    If CsgnSpareQty < 0 Then CsgnSpareQty = 0

                                    ' The -1 starting value marks "no component seen yet", so both
                                    ' running values end as the minimum across components. For
                                    ' example, components giving 5 and 7 kits leave 5.
                                    If KtProdSpare <= KtProdPart Or KtProdPart = -1 Then
                                        KtProdPart = KtProdSpare
                                    End If

                                    If CsgnSpareQty <= CsgnProdQty Or CsgnProdQty = -1 Then
                                        CsgnProdQty = CsgnSpareQty
                                    End If
                                    Rs3.MoveNext()
                                End While

                                ' Kit figures only raise the displayed quantities and never lower
                                ' them.
                                If KtProdPart > Val(Fields(10)) Then
                                    Fields(10) = Format(KtProdPart, "#####0")
                                End If

                                If CsgnProdQty > Val(Fields(11)) Then
                                    Fields(11) = Format(CsgnProdQty, "#####0")
                                End If

                                If KtProdPart > Val(Fields(12)) Then
                                    Fields(12) = Format(KtProdPart, "#####0")
                                End If

                            End If
                            Rs3.Close()
                            RsProd.Close()
                        End If


                        ' The picture is looked for under the application's pics folder as
                        ' Part.jpg, then Part.png.
                        ServerLocal = AppDomain.CurrentDomain.BaseDirectory & "pics\"
                        If File.Exists(ServerLocal & Trim(Rs.Fields("Part").Value) & ".jpg") Then


                            Fields(13) = "Y"
                            Fields(25) = Trim(Rs.Fields("Part").Value) & ".jpg"

                        Else
                            If File.Exists(ServerLocal & Trim(Rs.Fields("Part").Value) & ".png") Then


                                Fields(13) = "Y"
                                Fields(25) = Trim(Rs.Fields("Part").Value) & ".png"

                            Else
                                Fields(13) = "N"
                                Fields(25) = ""
                            End If
                        End If

                        ' When the ProdSpec table is large enough to be searched, its Specs text
                        ' replaces Notes for parts that have an entry.
                        If SpecProd = True Then
                            Rs6.Seek("=", Trim(Rs.Fields("Part").Value))

                            If Rs6.NoMatch = False Then
                                Fields(14) = Rs6.Fields("Specs").Value & ""
                            Else
                                Fields(14) = Rs.Fields("Notes").Value & ""
                            End If

                        Else
                            Fields(14) = Rs.Fields("Notes").Value & ""

                        End If

                        ' Str puts a leading space before a non-negative number, so this column
                        ' carries one.
                        Fields(15) = Str(Trim(ListingCount))
                        Fields(16) = Format(Val(Rs.Fields("AveCost").Value & ""), "#####0.00")
                        Fields(17) = Format(Val(Trim(Rs.Fields("Price1").Value & "")), "#####0.00")
                        Fields(18) = Format(Val(Trim(Rs.Fields("Price2").Value & "")), "#####0.00")
                        Fields(19) = Format(Val(Trim(Rs.Fields("Price3").Value & "")), "#####0.00")
                        Fields(20) = Format(Val(Trim(Rs.Fields("Price4").Value & "")), "#####0.00")
                        Fields(21) = Format(Val(Trim(Rs.Fields("Price5").Value & "")), "#####0.00")
                        Fields(22) = Format(Val(Trim(Rs.Fields("Price6").Value & "")), "#####0.00")

                        ' A discount of "0" is sent as empty.
                        If CustomerDisc = "0" Then
                            CustomerDisc = ""
                        End If

                        Fields(23) = CustomerDisc
                        Fields(24) = Trim(Rs.Fields("PackSize").Value & "")
                        ' A PictureFile value that sorts above "." and exists in the pics folder
                        ' overrides the Part-named image found earlier.
                        If Trim(Rs.Fields("PictureFile").Value & "") > "." Then
                            If File.Exists(ServerLocal & Trim(Rs.Fields("PictureFile").Value)) = True Then
                                Fields(13) = "Y"
                                Fields(25) = Rs.Fields("PictureFile").Value & ""

                            End If

                        End If

                        Fields(26) = QtyPriceLevels
                        Resp1(Records) = Join(Fields, "~_")
                    End If


                    Rs.MoveNext()
                End While
            Else


            End If

            ' The array is trimmed to the header plus the accepted rows. The result joins lines
            ' with "~|" and the fields within a line with "~_", so a header and two products give
            ' three "~|"-separated segments.
            ReDim Preserve Resp1(Records)
            Last = InStr(Resp1(0), "~")
            Resp = String.Join("~|", Resp1)
            Resp = String.Join("~|", Resp1)


            Rs.Close()
            Rs1.Close()
            Rs2.Close()
            Rs4.Close()
            Rs5.Close()
            Rs0.Close()
            Rs7.Close()
            Rs6.Close()
            Db.Close()
            sw2.Stop()
            GetProductPriceDX = Resp

        Catch ex As Exception
            ' Any exception is returned as "!" followed by its message. The database handle is
            ' then passed to PBS.CloseAll.
            GetProductPriceDX = "!" & ex.Message
            PBS.CloseAll(Db)
        End Try

    End Function




End Class
