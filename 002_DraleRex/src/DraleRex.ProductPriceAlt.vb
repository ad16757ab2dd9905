Imports System.IO

Partial Public Class DraleRex
    Inherits System.Web.UI.Page


#Region "GENERAL FUNCTIONS"

    Public Function GetProductPriceAltDX(ByVal SrchSQL As String, ByVal SrchAltSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String

        ' getLockStatus is checked before any table is read or the database is opened. A result
        ' starting with "!" is passed back to the caller unchanged, and the caller treats that
        ' same "!" prefix as an error, as it does for the other error returns in this function.
        Dim lsLockStatus As String = getLockStatus(DBLocation, "READ")
        If Mid(lsLockStatus, 1, 1) = "!" Then
            Return lsLockStatus
        End If

        Dim swStart As New Stopwatch()
        Dim swSearchSQLGet As New Stopwatch()
        Dim swMakeDataTable As New Stopwatch()

        Dim ds As New DataSet
        Dim dt As DataTable
        Dim dtPBSInfo As DataTable
        Dim dtBUSInfo As DataTable

        Dim DBCon As New DAO.DBEngine

        Dim db As DAO.Database = Nothing
        Dim rsProduct As DAO.Recordset = Nothing
        Dim rsProdAlt As DAO.Recordset
        Dim rsProdCsgn As DAO.Recordset
        Dim rsProdSpec As DAO.Recordset
        Dim dtCustomer As DataTable
        Dim dtCustPrce As DataTable
        Dim swTXT As Boolean = False
        Dim CsgnWH As String = ""
        Dim bSwcsgn As Boolean
        Dim rowIndex As Integer
        Dim iPriceLvlCnt As Integer
        Dim strSelectCmd As String
        Dim iTopRecords As Integer
        Dim iFound As Boolean
        Dim SwPartExact As Boolean = False
        Dim i As Integer

        swStart.Start()
        ' These three settings queries load the Info, PBSInfo and BusInfo rows that the pricing
        ' steps below read through Rows(0). They run outside the Try, so an exception here
        ' propagates to the caller instead of coming back as a "!" message.
        dt = GetPBSData("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2,CsgnYN, CsgnWH from Info", "Info", DBLocation).Tables(0)
        dtPBSInfo = GetPBSData("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo", "PBSInfo", DBLocation).Tables(0)
        dtBUSInfo = GetPBSData("Select UseLowestPriceAS,FixedPriceUsePriceLvl,ShowSODate from BusInfo", "BUSInfo", DBLocation).Tables(0)

        Try
            ' A location starting with "./" is resolved against the application's base directory,
            ' with forward slashes turned into backslashes. For example, "./data/shop" becomes the
            ' base directory followed by "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is treated as a dotted path. If it has no dot at all it
            ' gets a leading backslash, and then every dot becomes a backslash. For example,
            ' "c.pbs" becomes "c\pbs" and "pbs" becomes "\pbs".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' The file is opened non-exclusive and read-only with the shared password. Every
            ' recordset opened below comes from this one connection, so it must stay open until
            ' the final Close.
            db = DBCon.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            ' These two replacements put back characters in SrchSQL: each "^" becomes "&" and each
            ' "`" becomes "<".
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")

            ' A zero or missing record limit falls back to 10 rows, and that cap is used for both
            ' the main and the alternate searches.
            If Val(SearchRecords) = 0 Then
                iTopRecords = 10
            Else
                iTopRecords = Val(SearchRecords)
            End If

            Dim iNoOfRecords As Integer
            Dim iNoOfAltRecords As Integer
            Dim strSelectEndCmd As String = ""
            Dim strCustomerPartNo As String = ""
            Dim strRef As String = ""
            iNoOfRecords = 0
            iNoOfAltRecords = 0

            If dtPBSInfo.Rows(0).Item("CustomerPart") = True Then
                ' The customer part number is taken as the text between the first two single
                ' quotes of SrchSQL, with "*" removed, so "Part like 'AB12*'" gives "AB12". If
                ' SrchSQL has no quote, the index throws and the Catch returns "!" plus the
                ' message.
                strCustomerPartNo = SrchSQL.Split("'"c)(1).Replace("*", "")
                Dim CustomerPartSearch As DAO.Recordset = db.OpenRecordset("CustPrce")
                CustomerPartSearch.Index = "CustomerPart"
                ' Only part numbers longer than two non-blank characters are looked up. The Seek
                ' uses the CustomerPart index with the customer code and the part number as its
                ' two keys.
                If Len(Trim(strCustomerPartNo)) > 2 Then
                    CustomerPartSearch.Seek("=", CustCode, strCustomerPartNo)
                    If CustomerPartSearch.NoMatch = False Then
                        strRef = CustomerPartSearch.Fields("Part").Value & ""
                        If strRef > "" Then
                            ' A customer part match fetches exactly one Product row by its real
                            ' part number. The column list must match the general search column
                            ' for column, because rows are later copied by position into a single
                            ' table.
                            strSelectCmd = "Select  top 1"
                            strSelectEndCmd += " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                            strSelectEndCmd += " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                            strSelectEndCmd += " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                            strSelectEndCmd += " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes,  CurrCost,LastCost,AveCost,TaxCode, "
                            strSelectEndCmd += " markup,pricelvl,PackSize, PictureFile,Category,SuppOrdDate,Deposit "
                            strSelectCmd = strSelectCmd & strSelectEndCmd & " from Product "
                            strSelectCmd = strSelectCmd & "Where Product.Part = '" & strRef.Replace("'", "''") & "'"
                            rsProduct = db.OpenRecordset(strSelectCmd)
                            ' If the mapped part is missing from Product, the recordset is closed
                            ' and SwPartExact stays False, so the normal search below runs
                            ' instead.
                            If rsProduct.RecordCount > 0 Then
                                rsProduct.MoveFirst()
                                iNoOfRecords = 1
                                SwPartExact = True
                            Else
                                rsProduct.Close()
                            End If
                        End If
                    End If
                End If
                CustomerPartSearch.Close()
            End If
            ' The general search first counts every match with no row limit. That total later goes
            ' into the header, even though only iTopRecords rows are returned.
            If SwPartExact = False Then
                'get the count of records satisfying the select condition
                strSelectCmd = "Select count(*)"
                strSelectCmd += " from Product"
                strSelectCmd = strSelectCmd & " Where " & SrchSQL

                rsProduct = db.OpenRecordset(strSelectCmd)
                If rsProduct.RecordCount > 0 Then
                    iNoOfRecords = rsProduct.Fields(0).Value
                Else
                    iNoOfRecords = 0
                End If
                rsProduct.Close()

                ' Str adds a leading space for positive numbers, for example " 10". This only adds
                ' an extra space after "top" and does not change the query.
                strSelectCmd = "Select  top " & Str(iTopRecords)
                strSelectEndCmd = ""
                strSelectEndCmd += " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                strSelectEndCmd += " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                strSelectEndCmd += " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                strSelectEndCmd += " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes,  CurrCost,LastCost,AveCost,TaxCode, "
                strSelectEndCmd += " markup,pricelvl,PackSize, PictureFile,Category,SuppOrdDate,Deposit "
                strSelectCmd = strSelectCmd & strSelectEndCmd & " from Product  "
                strSelectCmd = strSelectCmd & "Where " & SrchSQL
                strSelectCmd += " Order By Part "

                rsProduct = db.OpenRecordset(strSelectCmd)
            End If

            Dim TabName As String = "dsPBS"
            ds = New DataSet(TabName)

            ''Building structure of the output dataset
            Dim dtProduct As DataTable
            dtProduct = New DataTable("Product")
            Dim fld As DAO.Field
            Dim iTypeno As Integer
            Dim strFldName As String

            ' The output table's columns are built from the recordset's fields even when no row
            ' matched, because the alternate rows are added to this same table. Date fields become
            ' DateTime, Long, Currency, Single and Double become Double, Boolean stays Boolean,
            ' and every other type becomes String.
            For Each fld In rsProduct.Fields
                iTypeno = fld.Type
                strFldName = fld.Name
                Dim col As New DataColumn(strFldName)
                col.DataType = System.Type.GetType("System.String")
                If rsProduct.Fields(strFldName).Type = DAO.DataTypeEnum.dbDate Then
                    col.DataType = System.Type.GetType("System.DateTime")
                ElseIf rsProduct.Fields(strFldName).Type = DAO.DataTypeEnum.dbLong Or rsProduct.Fields(strFldName).Type = DAO.DataTypeEnum.dbCurrency Or rsProduct.Fields(strFldName).Type = DAO.DataTypeEnum.dbSingle Or rsProduct.Fields(strFldName).Type = DAO.DataTypeEnum.dbDouble Then
                    col.DataType = System.Type.GetType("System.Double")
                ElseIf rsProduct.Fields(strFldName).Type = DAO.DataTypeEnum.dbBoolean Then
                    col.DataType = System.Type.GetType("System.Boolean")
                End If
                col.ColumnName = strFldName
                dtProduct.Columns.Add(col)
            Next
            ds.Tables.Add(dtProduct)

            Dim drProduct As DataRow
            If rsProduct.RecordCount > 0 Then
                ' Moving to the last row makes DAO count every row, so RecordCount is the full
                ' total before GetRows is asked for that many rows.
                rsProduct.MoveLast(0)
                rsProduct.MoveFirst()
                Dim Source As System.Object = New System.Object
                Dim iRecCount As Integer = rsProduct.RecordCount
                Dim iFldCnt As Integer = rsProduct.Fields.Count
                Dim ip As Integer
                Dim ie As Integer

                rowIndex = 0
                If iRecCount > 0 Then
                    rsProduct.MoveFirst()
                    ' GetRows returns a two-dimensional array indexed as (field, row), which is
                    ' why the copy below reads Source(ie, ip) and fills the row's columns by
                    ' position.
                    Source = rsProduct.GetRows(iRecCount)
                    For ip = 0 To iRecCount - 1
                        drProduct = dtProduct.NewRow()
                        For ie = 0 To iFldCnt - 1
                            drProduct(ie) = Source(ie, ip)
                        Next
                        dtProduct.Rows.Add(drProduct)
                    Next
                End If
            End If
            rsProduct.Close()

            ' The alternate search runs only when no customer part match was found. It joins
            ' Product to ProdAlt on the supplier part, and SuppPart is returned as RefPart.
            If SwPartExact = False Then
                'get the count of records satisfying the select condition
                strSelectCmd = "Select count (*)"
                strSelectCmd += " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd"
                strSelectCmd = strSelectCmd & " Where " & SrchAltSQL

                rsProduct = db.OpenRecordset(strSelectCmd)
                If rsProduct.RecordCount > 0 Then
                    iNoOfAltRecords = rsProduct.Fields(0).Value
                Else
                    iNoOfAltRecords = 0
                End If
                rsProduct.Close()

                ' The alternate rows are fetched only when the count found at least one. They are
                ' appended to the same table as the main rows, so the two column lists must keep
                ' the same order.
                If iNoOfAltRecords > 0 Then
                    strSelectCmd = "Select  top " & Str(iTopRecords)

                    strSelectEndCmd = ""
                    ' The column order here repeats the main query's list exactly, except that
                    ' RefPart comes from SuppPart instead of OEM.
                    strSelectEndCmd += " Part, SuppPart as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                    strSelectEndCmd += " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                    strSelectEndCmd += " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                    strSelectEndCmd += " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,JCOrdQty,BarCode, Notes, CurrCost,LastCost,AveCost,TaxCode, "
                    strSelectEndCmd += " markup,pricelvl,PackSize, PictureFile, Category, SuppOrdDate, Deposit "

                    strSelectCmd = strSelectCmd & strSelectEndCmd & " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd "
                    strSelectCmd = strSelectCmd & "Where " & SrchAltSQL
                    strSelectCmd += " Order By Part,SuppPart "

                    rsProduct = db.OpenRecordset(strSelectCmd)

                    If rsProduct.RecordCount > 0 Then
                        rsProduct.MoveLast(0)
                        rsProduct.MoveFirst()
                        Dim Source As System.Object = New System.Object
                        Dim iRecCount As Integer = rsProduct.RecordCount
                        Dim iFldCnt As Integer = rsProduct.Fields.Count
                        Dim ip As Integer
                        Dim ie As Integer

                        rowIndex = 0
                        If iRecCount > 0 Then
                            rsProduct.MoveFirst()
                            Source = rsProduct.GetRows(iRecCount)
                            For ip = 0 To iRecCount - 1
                                drProduct = dtProduct.NewRow()
                                For ie = 0 To iFldCnt - 1
                                    drProduct(ie) = Source(ie, ip)
                                Next
                                dtProduct.Rows.Add(drProduct)
                            Next
                        End If
                    End If
                    rsProduct.Close()
                End If
            End If

            ' Sorting the default view by Part interleaves the main and alternate rows. For
            ' example, 10 main rows plus 4 alternate rows with a limit of 10 give 14 view rows,
            ' and only the first 10 by Part are output.
            Dim dvProduct As DataView
            dvProduct = ds.Tables(0).DefaultView
            dvProduct.Sort = "Part"

            ' On a customer part match the view holds that single row. It is relabelled so RefPart
            ' shows the customer's own part number and OEM shows the real part number.
            If SwPartExact Then
                dvProduct.Item(0).Item("RefPart") = strCustomerPartNo
                dvProduct.Item(0).Item("OEM") = strRef
            End If
            Dim iNoOfDVRows As Integer = dvProduct.Count
            If iNoOfDVRows > iTopRecords Then
                iNoOfDVRows = iTopRecords
            End If

            ' Product specs are looked up per row only when ProdSpec holds more than 100 records.
            ' MoveLast is needed here so RecordCount reflects the whole table.
            rsProdSpec = db.OpenRecordset("ProdSpec")
            rsProdSpec.Index = "Part"
            If rsProdSpec.RecordCount > 0 Then
                rsProdSpec.MoveFirst()
                rsProdSpec.MoveLast(0)
                If rsProdSpec.RecordCount > 100 Then swTXT = True
            End If

            rsProdAlt = db.OpenRecordset("ProdAlt")
            rsProdAlt.Index = "ProdSupp"

            ' rsProduct is reused as an indexed table recordset so that kit components can be
            ' found by Seek on Part further down.
            rsProduct = db.OpenRecordset("Product")
            rsProduct.Index = "Part"

            ' ProdCsgn is opened on its Part index, and every Seek on it passes two keys: the part
            ' and then the warehouse area.
            rsProdCsgn = db.OpenRecordset("ProdCsgn")
            rsProdCsgn.Index = "Part"

            ' The consignment warehouse comes from Info and is replaced by WHArea when WHArea has
            ' more than one non-blank character. The CsgnYN text is converted to a Boolean that
            ' switches all consignment handling on or off.
            CsgnWH = Trim(dt.Rows(0).Item("CsgnWH") & "")
            If Len(Trim(WHArea)) > 1 Then CsgnWH = WHArea
            bSwcsgn = Trim(dt.Rows(0).Item("CsgnYN"))

            swStart.Stop()
            swSearchSQLGet.Start()

            ' An unknown customer closes every open recordset and the database before returning
            ' the "!" error, because no price can be worked out without the customer's price
            ' level.
            dtCustomer = GetPBSData("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'", "Customer", DBLocation).Tables(0)
            If dtCustomer.Rows.Count = 0 Then
                rsProdCsgn.Close()
                rsProdSpec.Close()
                rsProdAlt.Close()
                rsProduct.Close()
                db.Close()
                Return "!Customer Not Found..."
            End If

            Dim strResults As String = ""
            ' arrayFin(0) is the header record, and each priced product is added after it.
            ' arrayPart is reused for every row, so element 0 keeps the total match count set here
            ' in every data record.
            Dim arrayFin(0) As String
            Dim arrayPart(34) As String
            ' The header's first element is the combined main and alternate match count before any
            ' capping, for example 37 + 5 gives "42". Elements 1 to 33 name the fields in the
            ' order the data records fill them.
            arrayPart(0) = Trim(Str(iNoOfRecords + iNoOfAltRecords))
            arrayPart(1) = "Part"
            arrayPart(2) = "Descr"
            arrayPart(3) = "GrpCode"
            arrayPart(4) = "OEM"
            arrayPart(5) = "RefPart"
            arrayPart(6) = "RefPrice"
            arrayPart(7) = "BarCode"
            arrayPart(8) = "PriceExGst"
            arrayPart(9) = "PriceIncGst"
            arrayPart(10) = "InStkQty"
            arrayPart(11) = "Available"
            arrayPart(12) = "Status"
            arrayPart(13) = "Picture"
            arrayPart(14) = "Notes"
            arrayPart(15) = "RecordCount"
            arrayPart(16) = "AveCost"
            arrayPart(17) = "Price1"
            arrayPart(18) = "Price2"
            arrayPart(19) = "Price3"
            arrayPart(20) = "Price4"
            arrayPart(21) = "Price5"
            arrayPart(22) = "Price6"
            arrayPart(23) = "Disc"
            arrayPart(24) = "PackSize"
            arrayPart(25) = "PictureFile"
            arrayPart(26) = "QtyPriceLevels"
            arrayPart(27) = "CustOrdQty"
            arrayPart(28) = "BkOrdQty"
            arrayPart(29) = "ConsolidatedInStkQty"
            arrayPart(30) = "TaxCode"
            arrayPart(31) = "Category"
            arrayPart(32) = "SuppOrdDate"
            arrayPart(33) = "Deposit"
            ' "~_" separates the fields of a record. Element 34 is never assigned, so each joined
            ' record ends with an empty last field.
            arrayFin(0) = String.Join("~_", arrayPart)

            swSearchSQLGet.Stop()
            swMakeDataTable.Start()

            Dim arrayFinCnt As Integer
            Dim dvRow As DataRowView
            Dim bxFormulaPrice As Double
            Dim iTildePos As Integer

            rowIndex = 0
            arrayFinCnt = 0
            If iNoOfDVRows > 0 Then
                For rowIndex = 0 To iNoOfDVRows - 1
                    iFound = True
                    If iFound Then
                        arrayFinCnt += 1
                        ' arrayFin grows by one slot per product, so the row written at 588 lands
                        ' at index arrayFinCnt after the header.
                        ReDim Preserve arrayFin(arrayFinCnt)
                        If arrayFinCnt > iTopRecords Then
                            Exit For
                        End If
                        dvRow = dvProduct(rowIndex)
                        arrayPart(1) = fnPad(dvRow("Part") & "")
                        arrayPart(2) = fnPad(dvRow("Descr") & "")
                        arrayPart(3) = fnPad(dvRow("GrpCode") & "")
                        arrayPart(4) = fnPad(dvRow("OEM") & "")
                        ' When ShowSODate is on and the supplier order date parses as a date, the
                        ' OEM field shows "(S/O date)" in place of the OEM number.
                        If dtBUSInfo.Rows(0).Item("ShowSODate") = True Then
                            If IsDate(dvRow("SuppOrdDate") & "") Then arrayPart(4) = "(S/O " & fnPad(dvRow("SuppOrdDate") & "") & ")"
                        End If
                        arrayPart(5) = fnPad(dvRow("RefPart") & "")
                        arrayPart(6) = Format(Val(dvRow("Price1") & ""), "#####0.00")
                        arrayPart(7) = fnPad(dvRow("BarCode") & "")
                        ' CRefPrice, CustomerDisc, CustomerPLvl and QtyPriceLevels are shared
                        ' class fields. They are cleared for each row so that values from the
                        ' previous product do not reach this row's output at 456, 579 and 587.
                        CRefPrice = Val(dvRow("Price1") & "")
                        bxFormulaPrice = Val(dvRow("Price1") & "")
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        ' CalcPriceDR receives Price1 and the customer's price level, and its
                        ' result becomes the working price that every later step adjusts.
                        bxFormulaPrice = CalcPriceDR(dtCustomer.Rows(0).Item("PriceLvl") & "", bxFormulaPrice, dt, dvRow, dtCustomer, dtPBSInfo, dtBUSInfo, PricingQty)

                        Dim strPriceGroup As String
                        ' The group used for customer special prices is the product's price level
                        ' when Info.PriceLvl is on, otherwise the preferred supplier when
                        ' PriceBySupplier is on, and otherwise the product group.
                        If dt.Rows(0).Item("PriceLvl") = True Then
                            strPriceGroup = Trim(dvRow("PriceLvl") & "")
                        ElseIf dtPBSInfo.Rows(0).Item("PriceBySupplier") = True Then
                            strPriceGroup = Trim(dvRow("PrefSupp") & "")
                        Else
                            strPriceGroup = Trim(dvRow("GrpCode") & "")
                        End If

                        ' The query fetches special-price rows for this customer and for any
                        ' PriceAs or PriceAs2 customer whose prices it shares, where the row names
                        ' this part or its price group. Rows are ordered by part, group, subgroup
                        ' and ascending quantity.
                        strSelectCmd = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                        strSelectCmd = strSelectCmd & "WHERE ((CustCode = '" & Trim(dtCustomer.Rows(0).Item("Custcode") & "").Replace("'", "''") & "'"
                        If Trim(dtCustomer.Rows(0).Item("PriceAs") & "") > "" Then strSelectCmd = strSelectCmd & " or CustCode = '" & (dtCustomer.Rows(0).Item("PriceAs") & "").Replace("'", "''") & "'"
                        If Trim(dtCustomer.Rows(0).Item("PriceAs2") & "") > "" Then strSelectCmd = strSelectCmd & " or CustCode = '" & (dtCustomer.Rows(0).Item("PriceAs2") & "").Replace("'", "''") & "'"
                        strSelectCmd += ")"
                        strSelectCmd = strSelectCmd & " and (Part = '" & Trim(dvRow("Part") & "").Replace("'", "''") & "'"
                        If strPriceGroup > "" Then strSelectCmd = strSelectCmd & " or Group = '" & strPriceGroup & "'"
                        strSelectCmd += "))"
                        strSelectCmd += " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"
                        dtCustPrce = GetPBSData(strSelectCmd, "CustPrce", DBLocation).Tables(0)
                        iPriceLvlCnt = dtCustPrce.Rows.Count
                        Dim dvCustPrce As DataView = dtCustPrce.DefaultView
                        Dim dblPromoPrice As Double
                        Dim IsDirectoryExists As DirectoryInfo
                        Dim swPackKit As Boolean
                        Dim strPicture As String

                        ' SpecPriceArrayDR receives every matching special-price row, and a
                        ' nonzero result replaces the working price. A zero result leaves the
                        ' CalcPriceDR price in place.
                        If dvCustPrce.Count > 0 Then
                            Dim dblSpecPrice As Double = SpecPriceArrayDR(dtCustomer.Rows(0).Item("PriceLvl") & "", bxFormulaPrice, dt, dvRow, dtCustomer, dtPBSInfo, dtBUSInfo, dvCustPrce, CInt(PricingQty), dvCustPrce.Count)
                            If dblSpecPrice <> 0 Then bxFormulaPrice = dblSpecPrice
                        End If

                        dblPromoPrice = 0
                        ' A promotion applies only when the customer allows promos, both promo
                        ' dates are valid, and the Info PbsDate falls within the promo period,
                        ' start and end included.
                        If dtCustomer.Rows(0).Item("NoPromo") = False And IsDate(dvRow("ProstDate") & "") And IsDate(dvRow("ProFinDate") & "") Then
                            Dim dtPromoStart As Date = CDate(dvRow("ProstDate"))
                            Dim dtPromoFin As Date = CDate(dvRow("ProFinDate"))
                            Dim dtPBSDate As Date = CDate(dt.Rows(0).Item("pbsdate"))
                            Dim strPromoLvl As String = UCase(Mid(dtCustomer.Rows(0).Item("PriceLvl") & "", 1, 1))
                            If dtPBSDate >= dtPromoStart And dtPBSDate <= dtPromoFin Then
                                ' Price levels G to K use the level A promo. For example, "H"
                                ' becomes "A" and reads Promo1. Any other letter outside A to F,
                                ' or an empty level, keeps the Promo1 default set on the next
                                ' line.
                                If strPromoLvl > "F" And strPromoLvl < "L" Then strPromoLvl = "A"
                                dblPromoPrice = Val(dvRow("Promo1") & "")
                                If strPromoLvl = "A" Then dblPromoPrice = Val(dvRow("Promo1") & "")
                                If strPromoLvl = "B" Then dblPromoPrice = Val(dvRow("Promo2") & "")
                                If strPromoLvl = "C" Then dblPromoPrice = Val(dvRow("Promo3") & "")
                                If strPromoLvl = "D" Then dblPromoPrice = Val(dvRow("Promo4") & "")
                                If strPromoLvl = "E" Then dblPromoPrice = Val(dvRow("Promo5") & "")
                                If strPromoLvl = "F" Then dblPromoPrice = Val(dvRow("Promo6") & "")
                            End If
                            ' A promo price replaces the working price only when it is positive
                            ' and lower. It also clears the customer discount, since the promo is
                            ' shown undiscounted.
                            If dblPromoPrice > 0 And dblPromoPrice < bxFormulaPrice Then
                                bxFormulaPrice = dblPromoPrice
                                CustomerDisc = ""
                            End If
                        End If

                        ' A rebate is applied only when the caller asks for it, the customer has a
                        ' nonzero rebate, and the product's price level is not "N". For example,
                        ' 100.00 with a 5% rebate becomes 95.00, and the reference price is
                        ' reduced by the same rate.
                        If RebateYN And (Val(dtCustomer.Rows(0).Item("Rebate") & "") <> 0 And Trim(dvRow("PriceLvl") & "") <> "N") Then
                            bxFormulaPrice = bxFormulaPrice * (100 - Val(dtCustomer.Rows(0).Item("Rebate") & "")) / 100
                            bxFormulaPrice = Rounding(bxFormulaPrice, 0.01)
                            CRefPrice = CRefPrice * (100 - Val(dtCustomer.Rows(0).Item("Rebate") & "")) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If

                        ' A product markup is added only for price level "N" or "Y" and only when
                        ' a POLData folder exists under the database location. For example, 50.00
                        ' with a markup of 20 becomes 60.00.
                        If Val(dvRow("Markup") & "") <> 0 And (Trim(dvRow("PriceLvl") & "") = "N" Or Trim(dvRow("PriceLvl") & "") = "Y") Then
                            Dim diPOLData As New DirectoryInfo(DBLocation & "\POLData")
                            If diPOLData.Exists Then
                                bxFormulaPrice = bxFormulaPrice * (100 + Val(dvRow("Markup") & "")) / 100
                                bxFormulaPrice = Rounding(bxFormulaPrice, 0.01)
                            End If
                        End If

                        ' When POLData exists, a positive Future1 or Future2 price replaces the
                        ' working price outright for customers on cycle 1 or 2. This replaces any
                        ' promo, rebate or markup result from the steps above.
                        If Val(dvRow("Future1") & "") > 0 Or Val(dvRow("Future2") & "") > 0 Then
                            Dim diFuture As New DirectoryInfo(DBLocation & "\POLData")
                            If diFuture.Exists Then
                                If Val(dtCustomer.Rows(0).Item("Cycle") & "") = 1 And Val(dvRow("Future1") & "") > 0 Then bxFormulaPrice = Val(dvRow("Future1") & "")
                                If Val(dtCustomer.Rows(0).Item("Cycle") & "") = 2 And Val(dvRow("Future2") & "") > 0 Then bxFormulaPrice = Val(dvRow("Future2") & "")
                            End If
                        End If

                        ' The presence of the POLData folder adds a flat 4% to both the working
                        ' and reference prices. For example, 60.00 becomes 62.40.
                        IsDirectoryExists = New DirectoryInfo(DBLocation & "\POLData")
                        If IsDirectoryExists.Exists Then
                            bxFormulaPrice = bxFormulaPrice * 104 / 100
                            bxFormulaPrice = Rounding(bxFormulaPrice, 0.01)
                            CRefPrice = CRefPrice * 104 / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If
                        ' The reference price is raised to the selling price when lower. If it
                        ' ends at zero, the Price1 text written at 363 is kept.
                        If CRefPrice < bxFormulaPrice Then CRefPrice = bxFormulaPrice
                        If CRefPrice > 0 Then arrayPart(6) = Format(CRefPrice, "#####0.00")
                        ' The ex-GST and inc-GST fields are both given the same working price.
                        arrayPart(8) = Format(bxFormulaPrice, "#####0.00")
                        arrayPart(9) = Format(bxFormulaPrice, "#####0.00")
                        arrayPart(10) = CStr(Val(dvRow("InStkQty") & ""))
                        ' Available stock is on-hand stock less customer, back and job orders. For
                        ' example, 10 in stock with 2, 1 and 0 on order gives 7.
                        arrayPart(11) = CStr(Val(dvRow("InStkQty") & "") - Val(dvRow("CustOrdQty") & "") - Val(dvRow("BkOrdQty") & "") - Val(dvRow("JCOrdQty") & ""))
                        arrayPart(27) = CStr(Val(dvRow("CustOrdQty") & ""))
                        arrayPart(28) = CStr(Val(dvRow("BkOrdQty") & ""))
                        arrayPart(29) = CStr(Val(dvRow("InStkQty") & ""))
                        arrayPart(30) = fnPad(dvRow("TaxCode") & "")
                        arrayPart(31) = fnPad(dvRow("Category") & "")
                        arrayPart(32) = fnPad(dvRow("SuppOrdDate") & "")
                        arrayPart(33) = fnPad(dvRow("Deposit") & "")

                        ' With consignment on and a single warehouse chosen (not "ALL"), the stock
                        ' figures come from that warehouse's ProdCsgn row. Available there
                        ' excludes back orders, and all four figures are zero when the part has no
                        ' row in that warehouse.
                        If bSwcsgn And CsgnWH > "" And UCase(CsgnWH) <> "ALL" Then
                            rsProdCsgn.Seek("=", dvRow("Part") & "", CsgnWH)
                            If Not rsProdCsgn.NoMatch Then
                                arrayPart(10) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & ""), "#####0")
                                arrayPart(11) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "") - Val(rsProdCsgn.Fields("JCOrdQty").Value & ""), "#####0")
                                arrayPart(27) = Format(Val(rsProdCsgn.Fields("CustOrdQty").Value & ""), "#####0")
                                arrayPart(28) = Format(Val(rsProdCsgn.Fields("BkOrdQty").Value & ""), "#####0")
                            Else
                                arrayPart(10) = CStr(0)
                                arrayPart(11) = CStr(0)
                                arrayPart(27) = CStr(0)
                                arrayPart(28) = CStr(0)
                            End If
                        End If

                        'consolidated in stock over all enabled consignment areas
                        If bSwcsgn Then
                            ' The consolidated figure adds up on-hand stock over every consignment
                            ' area not marked DisableArea. Without consignment it is simply the
                            ' product's own on-hand stock.
                            Dim dblConsolidated As Double = 0
                            Dim rsCsgnArea As DAO.Recordset
                            Dim strCsgnSQL As String = "Select Part, InstkQty from ProdCsgn inner join CsgnArea on CsgnArea.Area = ProdCsgn.Area where ProdCsgn.Part ='" & Trim(dvRow("Part") & "").Replace("'", "''") & "' and DisableArea = false"
                            rsCsgnArea = db.OpenRecordset(strCsgnSQL)
                            If rsCsgnArea.RecordCount > 0 Then
                                rsCsgnArea.MoveFirst()
                                Do While Not rsCsgnArea.EOF
                                    dblConsolidated += Val(rsCsgnArea.Fields("InStkQty").Value & "")
                                    rsCsgnArea.MoveNext()
                                Loop
                            End If
                            rsCsgnArea.Close()
                            arrayPart(29) = CStr(dblConsolidated)
                        Else
                            arrayPart(29) = CStr(Val(dvRow("InStkQty") & ""))
                        End If

                        If Val(arrayPart(11)) < 1 Then
                            arrayPart(12) = "N"
                        Else
                            arrayPart(12) = "Y"
                        End If
                        arrayPart(12) = CStr(Val(dvRow("InStkQty") & ""))

                        swPackKit = False
                        ' A product whose first or second preferred supplier is "PACK", in any
                        ' letter case, is a kit, and its stock is also worked out from its
                        ' components.
                        If UCase(dvRow("PrefSupp") & "") = "PACK" Or UCase(dvRow("PrefSupp2") & "") = "PACK" Then swPackKit = True
                        If swPackKit Then
                            Dim rsKit As DAO.Recordset
                            Dim dblKitInStk As Double = 0
                            Dim dblKitAvail As Double = 0
                            Dim dblMinInStk As Double = -1
                            Dim dblMinAvail As Double = -1
                            Dim dblKitQty As Double = 0
                            ' Only components with a kit quantity of at least .001 are read, which
                            ' keeps the divisions below from dividing by zero.
                            rsKit = db.OpenRecordset("Select * from Kit where KitCode ='" & fnPad(dvRow("Part") & "").Replace("'", "''") & "' and KitQty >=.001")
                            If rsKit.RecordCount > 0 Then
                                rsKit.MoveFirst()
                                Do While Not rsKit.EOF
                                    dblKitQty = Val(rsKit.Fields("KitQty").Value)
                                    dblKitInStk = 0
                                    dblKitAvail = 0
                                    If bSwcsgn And CsgnWH > "" And UCase(CsgnWH) <> "ALL" Then
                                        rsProdCsgn.Seek("=", rsKit.Fields("KitPart").Value & "", CsgnWH)
                                        If Not rsProdCsgn.NoMatch Then
                                            ' Int truncates, so the kit count is how many whole
                                            ' kits the component stock covers. For example, 25 on
                                            ' hand at 4 per kit gives 6.
                                            dblKitInStk = Int(Val(rsProdCsgn.Fields("Instkqty").Value & "") / dblKitQty)
                                            dblKitAvail = Int((Val(rsProdCsgn.Fields("Instkqty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "") - Val(rsProdCsgn.Fields("JCOrdQty").Value & "")) / dblKitQty)
                                        End If
                                    Else
                                        rsProduct.Seek("=", rsKit.Fields("KitPart").Value & "")
                                        If Not rsProduct.NoMatch Then
                                            dblKitInStk = Int(Val(rsProduct.Fields("Instkqty").Value & "") / dblKitQty)
                                            dblKitAvail = Int((Val(rsProduct.Fields("Instkqty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("JCOrdQty").Value & "")) / dblKitQty)
                                        End If
                                    End If
                                    ' Negative component figures are floored at zero. The minimums
                                    ' start at -1 to mean "no component seen yet," so the first
                                    ' component always sets them.
                                    If dblKitInStk < 0 Then dblKitInStk = 0
                                    If dblKitAvail < 0 Then dblKitAvail = 0
                                    ' Each kit figure is the minimum over all its components. For
                                    ' example, components that cover 6 and 3 kits give 3.
                                    If dblKitInStk <= dblMinInStk Or dblMinInStk = -1 Then dblMinInStk = dblKitInStk
                                    If dblKitAvail <= dblMinAvail Or dblMinAvail = -1 Then dblMinAvail = dblKitAvail
                                    rsKit.MoveNext()
                                Loop
                                ' The kit-derived figures only raise the product's own on-hand,
                                ' available and status values, and never lower them.
                                If dblMinInStk > Val(arrayPart(10)) Then arrayPart(10) = Format(dblMinInStk, "#####0")
                                If dblMinAvail > Val(arrayPart(11)) Then arrayPart(11) = Format(dblMinAvail, "#####0")
                                If dblMinInStk > Val(arrayPart(12)) Then arrayPart(12) = Format(dblMinInStk, "#####0")
                            End If
                            rsKit.Close()
                        End If

                        ' A picture is looked up in the "pics" folder under the application's base
                        ' directory by part number. A .jpg is used first, then a .png.
                        strPicture = AppDomain.CurrentDomain.BaseDirectory & "pics\"
                        If File.Exists(strPicture & Trim(dvRow("Part")) & ".jpg") Then
                            arrayPart(13) = "Y"
                            arrayPart(25) = Trim(dvRow("Part")) & ".jpg"
                        ElseIf File.Exists(strPicture & Trim(dvRow("Part")) & ".png") Then
                            arrayPart(13) = "Y"
                            arrayPart(25) = Trim(dvRow("Part")) & ".png"
                        Else
                            arrayPart(13) = "N"
                            arrayPart(25) = ""
                        End If

                        ' The specs text from ProdSpec replaces Notes only when ProdSpec is large
                        ' enough (see 262) and holds a row for this part. Otherwise Notes is used.
                        If swTXT Then
                            rsProdSpec.Seek("=", Trim(dvRow("Part")))
                            If Not rsProdSpec.NoMatch Then arrayPart(14) = rsProdSpec.Fields("Specs").Value & "" Else arrayPart(14) = dvRow("Notes") & ""
                        Else
                            arrayPart(14) = dvRow("Notes") & ""
                        End If
                        arrayPart(15) = Str(Trim(CStr(iNoOfDVRows)))
                        arrayPart(16) = Format(Val(dvRow("AveCost") & ""), "#####0.00")
                        arrayPart(17) = Format(Val(dvRow("Price1") & ""), "#####0.00")
                        arrayPart(18) = Format(Val(dvRow("Price2") & ""), "#####0.00")
                        arrayPart(19) = Format(Val(dvRow("Price3") & ""), "#####0.00")
                        arrayPart(20) = Format(Val(dvRow("Price4") & ""), "#####0.00")
                        arrayPart(21) = Format(Val(dvRow("Price5") & ""), "#####0.00")
                        arrayPart(22) = Format(Val(dvRow("Price6") & ""), "#####0.00")
                        ' A discount of "0" is output as blank.
                        If CustomerDisc = "0" Then CustomerDisc = ""
                        arrayPart(23) = CustomerDisc
                        arrayPart(24) = Trim(dvRow("PackSize") & "")
                        ' A PictureFile value that sorts after "." and names an existing file in
                        ' the pics folder overrides the part-number picture found above.
                        If Trim(dvRow("PictureFile") & "") > "." Then
                            If File.Exists(strPicture & Trim(dvRow("PictureFile"))) Then
                                arrayPart(13) = "Y"
                                arrayPart(25) = dvRow("PictureFile") & ""
                            End If
                        End If
                        arrayPart(26) = QtyPriceLevels
                        ' The finished product record is stored after the header, using the same
                        ' "~_" field separator.
                        arrayFin(arrayFinCnt) = String.Join("~_", arrayPart)
                    End If
                Next
            End If

            iTildePos = InStr(arrayFin(0), "~")
            ' Records are joined with "~|", with the header first and then one record per product,
            ' in Part order.
            strResults = String.Join("~|", arrayFin)
            rsProdAlt.Close()
            rsProduct.Close()
            rsProdCsgn.Close()
            rsProdSpec.Close()
            db.Close()
            swMakeDataTable.Stop()
            Return strResults

        Catch ex As Exception
            ' On any error the database is closed if it was opened, and the message is returned
            ' with the "!" prefix that callers check for.
            If db IsNot Nothing Then db.Close()
            Return "!" & ex.Message
        End Try
    End Function

#End Region

End Class
