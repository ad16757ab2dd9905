Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.OleDb
Imports Microsoft.ReportingServices
Imports Microsoft.Reporting.WebForms
Imports Microsoft.SqlServer.ReportingServices2010
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports GemBox
Imports GemBox.Spreadsheet
Imports M4USMS
Imports System.Data.Odbc

Imports System.Web
Imports System.Web.Mail
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Net.Mime
Imports System.Text.RegularExpressions


Partial Public Class DraleRex
    Inherits System.Web.UI.Page


#Region "Web Methods 1"

#Region "Catalog & Page Layout Web Methods"

    Private Function GetCatalogCDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal CustCode As String, ByVal WHArea As String, ByVal SearchRecords As Integer, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String
        'Purpose:   To Search the Catalog to find part items.
        'Accepts:   Search Sql to  be used in search
        '           Database Location
        '           CustCode being used for pricing any special prices
        '           RebateYN is used to determine if to include the rebate discount in the price
        'Returns:   a delimited string with the Part Info, or "!" and an error message.

        Dim retString As String
        Dim ds As New DataSet
        Dim I As Integer
        Dim CurrentDir As String
        CurrentDir = System.AppDomain.CurrentDomain.BaseDirectory
        Dim iDBEngine As New DAO.DBEngine
        Dim BaseDB As DAO.Database
        Dim rs1, rs, rsPB, rsPBS, rsBusInfo, rsTempCG, rsCSI As DAO.Recordset
        Dim rs3, RsIOC As DAO.Recordset
        Dim CsgnWH As String = ""
        Dim CsgnYN As Boolean
        Dim HasQtyPrices As Integer

        Dim ByPassCatalogDB As Boolean = False
        ' A location starting with "./" is relative to the application base directory. The prefix
        ' is dropped, the rest is appended to BaseDirectory, and every "/" is turned into "\". For
        ' example, "./data/shop" becomes BaseDirectory & "data\shop".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = CurrentDir & Mid(DBLocation, 3, Len(DBLocation) - 2)
            For I = 1 To Len(DBLocation)
                If Mid(DBLocation, I, 1) = "/" Then Mid(DBLocation, I, 1) = "\"       'change / to \
            Next
        End If

        If DBLocation = "" Then DBLocation = CurrentDir
        ' Incoming strings carry "^" for "&" and "`" for "<". These are mapped back here for the
        ' path, the database name and the search SQL, and "&gt;" in the SQL is also turned back
        ' into ">".
        DBLocation = DBLocation.Replace("^", "&")
        DBLocation = DBLocation.Replace("`", "<")
        'Attach '\'
        If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
        db = db.Replace("^", "&")
        db = db.Replace("`", "<")
        SrchSQL = SrchSQL.Replace("^", "&")
        SrchSQL = SrchSQL.Replace("`", "<")
        SrchSQL = SrchSQL.Replace("&gt;", ">")
        Dim searchWatch As Stopwatch = New Stopwatch
        searchWatch.Start()
        Dim accessCon As OleDbConnection = Nothing

        Try
            ' PBS.Mdb in DBLocation is opened through DAO as not exclusive and read-only. Its
            ' tables supply customer, stock, consignment and pricing data for each catalog row,
            ' while the catalog itself is read separately through OleDb.
            BaseDB = iDBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            rs1 = BaseDB.OpenRecordset("Select * From Info")
            rsPB = BaseDB.OpenRecordset("Select * From PBSInfo")
            rsBusInfo = BaseDB.OpenRecordset("Select * From Businfo")
            ' Single quotes in the customer code are doubled so the code stays a valid Jet string
            ' literal. The customer's record drives the price level, PriceAs accounts, rebate and
            ' promo eligibility.
            rsTempCG = BaseDB.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' Product, ProdCsgn, ProdSpec and Catalog are opened as table recordsets with the
            ' "Part" index so that Seek can be used per row. ProdCsgn is sought by part and area
            ' together.
            rs3 = BaseDB.OpenRecordset("Product")
            rs3.Index = "Part"

            RsIOC = BaseDB.OpenRecordset("ProdCsgn")
            RsIOC.Index = "Part"

            rsPBS = BaseDB.OpenRecordset("ProdSpec")
            rsPBS.Index = "Part"
            ' MoveLast forces DAO to visit every record so RecordCount is exact. If ProdSpec holds
            ' more than 100 records, notes are later taken from ProdSpec.Specs instead of
            ' Product.Notes and the catalog's CatalogNotes.
            If rsPBS.RecordCount > 0 Then
                rsPBS.MoveFirst()
                rsPBS.MoveLast(0)

                If rsPBS.RecordCount > 100 Then ByPassCatalogDB = True
            End If

            rs = BaseDB.OpenRecordset("Catalog")
            rs.Index = "Part"

            ' The consignment warehouse defaults to Info.CsgnWH. A WHArea argument with more than
            ' one non-blank character overrides it, so a one-letter area is ignored.
            CsgnWH = Trim(rs1.Fields("CsgnWH").Value & "")
            If Len(Trim(WHArea)) > 1 Then CsgnWH = WHArea

            CsgnYN = Trim(rs1.Fields("CsgnYN").Value)

            ' For an unknown customer, every recordset and the database are closed, and "!
            ' Customer Not Found..." is returned before the catalog database is touched.
            If rsTempCG.RecordCount = 0 Then
                rs1.Close()
                rsPB.Close()
                rsBusInfo.Close()
                RsIOC.Close()
                rsTempCG.Close()
                rsPBS.Close()
                rs3.Close()
                rs.Close()
                BaseDB.Close()

                GetCatalogCDX = "! " & "Customer Not Found..."
                Exit Function
            End If

            'OleDb connection 
            Dim olecmd As OleDbCommand = New OleDbCommand()
            Dim selectQuery As String

            ' The catalog database is the file named by db inside the Catalog subfolder of
            ' DBLocation, opened in read mode.
            Dim myConnectionString As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & "Catalog\" & db & ";Jet OLEDB:Database Password=<catalog-db-password>;Mode = Read;"
            accessCon = New OleDbConnection(myConnectionString)

            ' The count query is derived from SrchSQL by keeping the text from "from " up to just
            ' before "order by". The lowercased copy is used only to find positions, so the
            ' original casing is kept. For example, "Select * from T order by P" gives from=10 and
            ' order=17, so 17-10-1=6 characters are kept and the result is "Select Count (*) from
            ' T". Without ORDER BY, everything from "from " to the end is kept.
            Dim cntinstr As Integer = InStr(LCase(SrchSQL), "from ", CompareMethod.Binary)
            Dim ordinstr As Integer = InStr(LCase(SrchSQL), "order by", CompareMethod.Binary)

            Dim selCount As String
            If ordinstr > 0 Then
                selCount = "Select Count (*) " & Mid(SrchSQL, cntinstr, ordinstr - cntinstr - 1)
            Else
                selCount = "Select Count (*) " & Mid(SrchSQL, cntinstr, Len(SrchSQL) - cntinstr + 1)
            End If

            Dim da1 As OleDbDataAdapter = New OleDbDataAdapter(selCount, accessCon)
            Dim TotalResults As DataSet = New DataSet()
            da1.Fill(TotalResults, "tbl")
            Dim TotalResultsCount As Integer
            If TotalResults.Tables(0).Rows.Count > 0 Then
                TotalResultsCount = TotalResults.Tables(0).Rows(0).Item(0)
            Else
                TotalResultsCount = 0
            End If

            selectQuery = SrchSQL
            Dim da As OleDbDataAdapter = New OleDbDataAdapter(selectQuery, accessCon)
            da.Fill(ds, "tbl")

            ' Rows are re-sorted by PartDesc whatever ORDER BY the search used, so SrchSQL must
            ' return a PartDesc column. The sorted copy replaces the original table in ds.
            ds.Tables(0).DefaultView.Sort = "PartDesc"	' HardCode  Sort by description
            Dim sortedTbl As DataTable = ds.Tables(0).DefaultView.ToTable()
            ds.Tables.Clear()
            ds.Tables.Add(sortedTbl)

            da.Dispose()
            accessCon.Dispose()

            Dim cols, rows As Integer

            cols = ds.Tables(0).Columns.Count
            rows = ds.Tables(0).Rows.Count

            ' rstr holds the 36 output fields for one record (0 to 35). Results has rows+1 slots:
            ' the header at 0 and data row r at r+1.
            Dim rstr(35) As String
            Dim Results(rows) As String

            'Load Total Results Count

            rstr(0) = CStr(TotalResultsCount)

            'Add Column Header Names
            rstr(1) = "Make"
            rstr(2) = "Model"
            rstr(3) = "Series"
            rstr(4) = "Year"
            rstr(5) = "Engine"
            rstr(6) = "Item"
            rstr(7) = "Part"
            rstr(8) = "Description"
            rstr(9) = "PartDesc"
            rstr(10) = "InStkQty"
            rstr(11) = "Available"
            rstr(12) = "Status"
            rstr(13) = "PackSize"
            rstr(14) = "Notes"
            rstr(15) = "RefPrice"
            rstr(16) = "Disc"
            rstr(17) = "Price"
            rstr(18) = "PictureFile"
            rstr(19) = "UID"  'build last UID sent to end of parm string
            rstr(20) = "QtyPriceLevels"
            rstr(21) = "CustOrdQty"  'Open customer Orders for customer
            rstr(22) = "BkOrdQty"   'Backorder Qty 
            rstr(23) = "ConsolidatedInStkQty"
            rstr(24) = "Catalog"
            rstr(25) = "CatalogNotes"
            rstr(26) = "PartNote"
            rstr(27) = "AveCost"
            rstr(28) = "Price1"
            rstr(29) = "Price2"
            rstr(30) = "Price3"
            rstr(31) = "Price4"
            rstr(32) = "Price5"
            rstr(33) = "Price6"
            rstr(34) = "Qty"
            rstr(35) = "Category"

            ' In the header record, field 0 is the full match count from the count query, followed
            ' by the 35 column names. Fields are joined with "~_" and records later with "~|".
            Results(0) = Join(rstr, "~_")

            searchWatch.Stop()
            Dim stopWatch2 As Stopwatch = New Stopwatch


            Dim seekPart As String
            For r = 0 To rows - 1

                'Tag the front with the DataTable Row #
                rstr(0) = r
                'Init all entries excluding first one
                For d = 1 To rstr.GetUpperBound(0)

                    rstr(d) = ""

                Next
                'Load info from Catalog
                rstr(1) = ds.Tables(0).Rows(r).Item("Make") & ""
                rstr(2) = ds.Tables(0).Rows(r).Item("Model") & ""
                rstr(3) = ds.Tables(0).Rows(r).Item("Series") & ""
                rstr(4) = ds.Tables(0).Rows(r).Item("Year") & ""
                rstr(5) = ds.Tables(0).Rows(r).Item("Engine") & ""
                rstr(6) = ds.Tables(0).Rows(r).Item("Item") & ""
                rstr(7) = ds.Tables(0).Rows(r).Item("Part") & ""
                rstr(8) = ds.Tables(0).Rows(r).Item("Description") & ""
                rstr(9) = ds.Tables(0).Rows(r).Item("PartDesc") & ""

                rstr(24) = ds.Tables(0).Rows(r).Item("Catalog") & ""

                ' Category, PartNote, CatalogNotes and Qty are optional. They are read only when
                ' the search SQL returned those columns.
                If ds.Tables(0).Columns.Contains("Category") Then rstr(35) = ds.Tables(0).Rows(r).Item("Category") & ""

                rstr(12) = ""

                If ds.Tables(0).Columns.Contains("PartNote") Then rstr(26) = ds.Tables(0).Rows(r).Item("PartNote") & ""

                seekPart = ds.Tables(0).Rows(r).Item("Part") & ""

                ' When the part is not in Product, all stock, price, picture and note fields stay
                ' blank. Only the catalog fields, UID, QtyPriceLevels and Qty are sent for that
                ' row.
                rs3.Seek("=", seekPart)
                If Not rs3.NoMatch Then
                    rstr(10) = Val(rs3.Fields("InStkQty").Value & "")
                    ' Available is computed as in-stock minus customer-order quantity minus
                    ' JCOrdQty. For example, 10 in stock with 3 and 2 on order gives 7.
                    rstr(11) = Val(rs3.Fields("InStkQty").Value & "") - Val(rs3.Fields("CustOrdQty").Value & "") - Val(rs3.Fields("JCOrdQty").Value & "")
                    rstr(21) = Format(Val(rs3.Fields("CustOrdQty").Value & ""), "#####0")
                    rstr(22) = Format(Val(rs3.Fields("BkOrdQty").Value & ""), "#####0")

                    ' With consignment on and a specific warehouse other than "ALL", the stock
                    ' figures come from the ProdCsgn row for this part and area. If that row is
                    ' missing, all four figures become 0.
                    If CsgnYN And CsgnWH > "" And UCase(CsgnWH) <> "ALL" Then
                        RsIOC.Seek("=", rs3.Fields("Part").Value & "", CsgnWH)
                        If Not RsIOC.NoMatch Then
                            rstr(10) = Format(Val(RsIOC.Fields("Instkqty").Value & ""), "#####0")
                            rstr(11) = Format(Val(RsIOC.Fields("Instkqty").Value & "") - Val(RsIOC.Fields("CustOrdQty").Value & "") - Val(RsIOC.Fields("JCOrdQty").Value & ""), "#####0")
                            rstr(21) = Format(Val(RsIOC.Fields("CustOrdQty").Value & ""), "#####0")
                            rstr(22) = Format(Val(RsIOC.Fields("BkOrdQty").Value & ""), "#####0")
                        Else
                            rstr(10) = 0
                            rstr(11) = 0
                            rstr(21) = 0
                            rstr(22) = 0
                        End If
                    End If

                    ' ConsolidatedInStkQty sums InStkQty over this part's ProdCsgn rows whose
                    ' CsgnArea is not disabled. For example, areas holding 4 and 6 plus a disabled
                    ' area holding 5 give 10. Without consignment, the Product in-stock figure is
                    ' used instead.
                    If CsgnYN Then

                        Dim tempInStk As Double = 0
                        Dim CsgnRs As DAO.Recordset
                        Dim csgnQuery As String = "Select Part, InstkQty from ProdCsgn inner join CsgnArea on CsgnArea.Area = ProdCsgn.Area where" _
                            & " ProdCsgn.Part ='" & Replace(Trim(rs3.Fields("Part").Value & ""), "'", "''") & "' and DisableArea = false"
                        CsgnRs = BaseDB.OpenRecordset(csgnQuery)
                        If CsgnRs.RecordCount > 0 Then
                            CsgnRs.MoveFirst()
                            While Not CsgnRs.EOF
                                tempInStk += Val(CsgnRs.Fields("InStkQty").Value & "")
                                CsgnRs.MoveNext()
                            End While
                        End If
                        CsgnRs.Close()


                        rstr(23) = tempInStk
                    Else
                        rstr(23) = Val(rs3.Fields("InStkQty").Value & "")
                    End If

                    'generate Totalinstock
                    Dim SendOutEstimate As Boolean = False

                    ' A part whose first or second preferred supplier is "PACK" is treated as a
                    ' kit, and its availability is worked out from its component parts.
                    If UCase(rs3.Fields("PrefSupp").Value & "") = "PACK" Or UCase(rs3.Fields("PrefSupp2").Value & "") = "PACK" Then SendOutEstimate = True

                    If SendOutEstimate Then
                        Dim rs4, rs5 As DAO.Recordset
                        Dim InStk As Double = 0
                        Dim TotalInstk As Double = 0
                        Dim AvailPacks As Double = -1
                        Dim AvailTotal As Double = -1
                        Dim kitqty As Double = 0

                        rs5 = BaseDB.OpenRecordset("Product")
                        rs5.Index = "Part"

                        ' Kit lines for this part are looked up by the fnPad-formatted code. Lines
                        ' with KitQty below .001 are skipped, which also keeps the divisions by
                        ' kitqty below away from zero.
                        rs4 = BaseDB.OpenRecordset("Select * from Kit where KitCode ='" & Replace(fnPad(rs3.Fields("Part").Value & ""), "'", "''") & "' and KitQty >=.001")
                        If rs4.RecordCount > 0 Then
                            rs4.MoveFirst()
                            Do Until rs4.EOF

                                kitqty = Val(rs4.Fields("KitQty").Value)

                                InStk = 0
                                TotalInstk = 0

                                If CsgnYN And CsgnWH > "" And UCase(CsgnWH) <> "ALL" Then
                                    RsIOC.Seek("=", rs4.Fields("KitPart").Value & "", CsgnWH)
                                    If Not RsIOC.NoMatch Then
                                        ' For each component, the number of whole kits its stock
                                        ' can make is Int(stock / kitqty). For example, 25 in
                                        ' stock with kitqty 4 gives 6. The available figure does
                                        ' the same after subtracting the order quantities.
                                        InStk = Int(Val(RsIOC.Fields("Instkqty").Value & "") / kitqty)
                                        TotalInstk = Int((Val(RsIOC.Fields("Instkqty").Value & "") - Val(RsIOC.Fields("CustOrdQty").Value & "") - Val(RsIOC.Fields("JCOrdQty").Value & "")) / kitqty)
                                    End If
                                Else 'Use the inventory from the product table.

                                    rs5.Seek("=", rs4.Fields("KitPart").Value & "")
                                    If Not rs5.NoMatch Then
                                        InStk = Int(Val(rs5.Fields("Instkqty").Value & "") / kitqty)
                                        TotalInstk = Int((Val(rs5.Fields("Instkqty").Value & "") - Val(rs5.Fields("CustOrdQty").Value & "") - Val(rs5.Fields("JCOrdQty").Value & "")) / kitqty)
                                    End If

                                End If


                                If InStk < 0 Then InStk = 0
                                If TotalInstk < 0 Then TotalInstk = 0


                                ' -1 marks "no component seen yet". After that, each value keeps
                                ' the minimum across components, so the scarcest component sets
                                ' the kit count. For example, components allowing 6 and 3 kits
                                ' give 3.
                                If InStk <= AvailPacks Or AvailPacks = -1 Then AvailPacks = InStk
                                If TotalInstk <= AvailTotal Or AvailTotal = -1 Then AvailTotal = TotalInstk


                                rs4.MoveNext()
                            Loop


                            ' Kit figures replace InStkQty and Available only when they are
                            ' larger. Status was blank (Val gives 0), so it receives the kit count
                            ' only when at least one kit can be built.
                            If AvailPacks > Val(rstr(10)) Then rstr(10) = Format(AvailPacks, "#####0")
                            If AvailTotal > Val(rstr(11)) Then rstr(11) = Format(AvailTotal, "#####0")

                            If AvailPacks > Val(rstr(12)) Then rstr(12) = Format(AvailPacks, "#####0")
                        End If
                        rs4.Close()
                        rs5.Close()
                    End If
                    rstr(13) = Trim(rs3.Fields("PackSize").Value & "")

                    If Not ByPassCatalogDB Then
                        rstr(14) = rs3.Fields("Notes").Value & ""
                        If ds.Tables(0).Columns.Contains("CatalogNotes") Then rstr(25) = ds.Tables(0).Rows(r).Item("CatalogNotes") & ""
                    Else

                        ' When a ProdSpec row exists for the trimmed part, Notes is blanked and
                        ' Specs goes into the CatalogNotes field. With no match, both stay blank
                        ' from the row reset.
                        rsPBS.Seek("=", Trim(rs3.Fields("Part").Value))
                        If Not rsPBS.NoMatch Then
                            rstr(14) = ""
                            rstr(25) = rsPBS.Fields("Specs").Value & ""
                        End If
                    End If

                    ' CRefPrice, CustomerDisc and QtyPriceLevels are not local. They are reset on
                    ' each row before the pricing calls, and CustomerDisc and QtyPriceLevels are
                    ' read back into the output afterwards.
                    CRefPrice = Val(rs3.Fields("Price1").Value & "")

                    Dim LevelPrice As Double
                    LevelPrice = Val(rs3.Fields("Price1").Value & "")
                    CustomerDisc = ""
                    QtyPriceLevels = ""

                    stopWatch2.Start()

                    ' The starting price is Product.Price1. It is passed through CalcPrice with
                    ' the customer's price level, the shared recordsets and PricingQty.
                    LevelPrice = CalcPrice(rsTempCG.Fields("PriceLvl").Value & "", LevelPrice, rs1, rs3, rsTempCG, rsPB, rsBusInfo, PricingQty)

                    Dim pText As String
                    'Find the Pricing Level to use
                    If rs1.Fields("PriceLvl").Value = True Then
                        pText = Trim(rs3.Fields("PriceLvl").Value & "")
                    Else
                        If rsPB.Fields("PriceBySupplier").Value = True Then
                            pText = Trim(rs3.Fields("PrefSupp").Value & "")
                        Else
                            pText = Trim(rs3.Fields("GrpCode").Value & "")
                        End If
                    End If


                    Dim CustPriceselect As String
                    ' The query selects CustPrce rows for this customer or its PriceAs/PriceAs2
                    ' accounts that match either this part or the chosen group. Rows are ordered
                    ' by Part, Group, SubGroup and then ascending QtyPrice before being handed to
                    ' SpecPriceArray.
                    CustPriceselect = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                    CustPriceselect = CustPriceselect & "WHERE ((CustCode = '" & Replace(Trim(rsTempCG.Fields("Custcode").Value & ""), "'", "''") & "'"

                    If Trim(rsTempCG.Fields("PriceAs").Value & "") > "" Then CustPriceselect = CustPriceselect & " or CustCode = '" & Replace(rsTempCG.Fields("PriceAs").Value & "", "'", "''") & "'"
                    If Trim(rsTempCG.Fields("PriceAs2").Value & "") > "" Then CustPriceselect = CustPriceselect & " or CustCode = '" & Replace(rsTempCG.Fields("PriceAs2").Value & "", "'", "''") & "'"

                    CustPriceselect = CustPriceselect & ")"

                    CustPriceselect = CustPriceselect & " and (Part = '" & Replace(Trim(rs3.Fields("Part").Value & ""), "'", "''") & "'"
                    If pText > "" Then
                        CustPriceselect = CustPriceselect & " or Group = '" & Replace(pText, "'", "''") & "'"
                    End If

                    CustPriceselect = CustPriceselect & "))"

                    CustPriceselect = CustPriceselect & " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"


                    rsCSI = BaseDB.OpenRecordset(CustPriceselect)

                    ' MoveLast followed by MoveFirst makes RecordCount exact so GetRows copies
                    ' every row. A result of 0 from SpecPriceArray leaves the CalcPrice price
                    ' unchanged.
                    If rsCSI.RecordCount > 0 Then
                        rsCSI.MoveLast(0)
                        rsCSI.MoveFirst()
                        HasQtyPrices = rsCSI.RecordCount

                        Dim CustomerPricingList As Object = New Object
                        If HasQtyPrices > 0 Then

                            CustomerPricingList = rsCSI.GetRows(HasQtyPrices)
                            Dim TempQtyPrice As Double
                            TempQtyPrice = SpecPriceArray(rsTempCG.Fields("PriceLvl").Value & "", LevelPrice, rs1, rs3, rsTempCG, rsPB, rsBusInfo, CustomerPricingList, PricingQty, HasQtyPrices)

                            If TempQtyPrice <> 0 Then LevelPrice = TempQtyPrice
                        End If
                    End If

                    rsCSI.Close()

                    Dim PriceLvl As String
                    PriceLvl = UCase(Mid(CustomerPLvl, 1, 1))

                    Dim Promo As Double = 0

                    ' A promo price is considered only when the customer's NoPromo flag is off,
                    ' both promo dates are valid dates, and Info.PbsDate falls within them,
                    ' inclusive of both ends.
                    If rsTempCG.Fields("NoPromo").Value = False And
                            IsDate(rs3.Fields("ProstDate").Value & "") And
                            IsDate(rs3.Fields("ProFinDate").Value & "") Then

                        Dim ProStDate As Date = rs3.Fields("ProstDate").Value
                        Dim ProFiDate As Date = rs3.Fields("ProFinDate").Value
                        Dim TDate As Date = rs1.Fields("PbsDate").Value & ""

                        If TDate >= ProStDate And TDate <= ProFiDate Then


                            ' Levels G to K are treated as A. Promo1 is the default, so any level
                            ' outside A to F, such as blank or "M", also uses Promo1. For example,
                            ' "H" becomes "A" and uses Promo1.
                            If PriceLvl > "F" And PriceLvl < "L" Then PriceLvl = "A"

                            Promo = Val(rs3.Fields("Promo1").Value & "")

                            If PriceLvl = "A" Then Promo = Val(rs3.Fields("Promo1").Value & "")
                            If PriceLvl = "B" Then Promo = Val(rs3.Fields("Promo2").Value & "")
                            If PriceLvl = "C" Then Promo = Val(rs3.Fields("Promo3").Value & "")
                            If PriceLvl = "D" Then Promo = Val(rs3.Fields("Promo4").Value & "")
                            If PriceLvl = "E" Then Promo = Val(rs3.Fields("Promo5").Value & "")
                            If PriceLvl = "F" Then Promo = Val(rs3.Fields("Promo6").Value & "")
                        End If
                        ' The promo is used only when it is positive and lower than the price
                        ' reached so far. It also clears the discount text.
                        If Promo > 0 And Promo < LevelPrice Then
                            LevelPrice = Promo
                            CustomerDisc = ""
                        End If
                    End If

                    ' A customer rebate percentage lowers both the price and the reference price,
                    ' each rounded to 0.01, unless the product's PriceLvl is "N". For example,
                    ' 20.00 with a rebate of 5 gives 19.00.
                    If RebateYN And
                            Val(rsTempCG.Fields("Rebate").Value & "") <> 0 And Trim(rs3.Fields("PriceLvl").Value & "") <> "N" Then

                        LevelPrice = LevelPrice * (100 - Val(rsTempCG.Fields("Rebate").Value & "")) / 100
                        LevelPrice = Rounding(LevelPrice, 0.01)
                        CRefPrice = CRefPrice * (100 - Val(rsTempCG.Fields("Rebate").Value & "")) / 100

                        CRefPrice = Rounding(CRefPrice, 0.01)

                    End If

                    stopWatch2.Stop()

                    ' The reference price is never shown below the final price. It is left blank
                    ' when it is 0, and a discount of "0" is shown blank.
                    If CRefPrice < LevelPrice Then CRefPrice = LevelPrice

                    If CRefPrice > 0 Then rstr(15) = Format(CRefPrice, "#####0.00")
                    If CustomerDisc = "0" Then CustomerDisc = ""
                    rstr(16) = CustomerDisc
                    rstr(17) = Format(LevelPrice, "#####0.00")

                    Dim PictureDir As String = ""
                    PictureDir = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"


                    ' Pictures are looked up by trimmed part number in the pics folder under the
                    ' base directory, with .jpg preferred over .png. Only the file name is
                    ' returned.
                    If System.IO.File.Exists(PictureDir & Trim(rs3.Fields("Part").Value) & ".jpg") Then
                        rstr(18) = Trim(rs3.Fields("Part").Value) & ".jpg"
                    ElseIf System.IO.File.Exists(PictureDir & Trim(rs3.Fields("Part").Value) & ".png") Then
                        rstr(18) = Trim(rs3.Fields("Part").Value) & ".png"
                    Else
                        rstr(18) = ""

                    End If


                    ' Average cost and the six list prices are sent as stored, separately from the
                    ' customer-specific Price field.
                    rstr(27) = Format(Val(rs3.Fields("AveCost").Value & ""), "#####.#0")


                    rstr(28) = Format(Val(rs3.Fields("Price1").Value & ""), "#####.#0")
                    rstr(29) = Format(Val(rs3.Fields("Price2").Value & ""), "#####.#0")
                    rstr(30) = Format(Val(rs3.Fields("Price3").Value & ""), "#####.#0")
                    rstr(31) = Format(Val(rs3.Fields("Price4").Value & ""), "#####.#0")
                    rstr(32) = Format(Val(rs3.Fields("Price5").Value & ""), "#####.#0")
                    rstr(33) = Format(Val(rs3.Fields("Price6").Value & ""), "#####.#0")

                End If

                ' UID and QtyPriceLevels are filled on every row, including rows whose part is not
                ' in Product.
                rstr(19) = ds.Tables(0).Rows(r).Item("UID") & ""     'Last UID is used for UID Popup code

                rstr(20) = QtyPriceLevels     'Added This section to carry Brackets with us right away for another AJAX call

                If ds.Tables(0).Columns.Contains("Qty") Then
                    rstr(34) = ds.Tables(0).Rows(r).Item("Qty") & ""
                End If

                Results(r + 1) = Join(rstr, "~_")

            Next

            ' The final response is the header and all data records joined with "~|". Any
            ' exception instead returns "!" followed by the message.
            retString = Join(Results, "~|")
            ds.Clear()

            rs1.Close()
            rsPB.Close()
            rsBusInfo.Close()
            rsTempCG.Close()
            RsIOC.Close()
            rsPBS.Close()
            rs3.Close()
            rs.Close()
            BaseDB.Close()
            stopWatch2.Stop()


            GetCatalogCDX = retString
        Catch ex As Exception
            If accessCon IsNot Nothing Then accessCon.Dispose()
            If BaseDB IsNot Nothing Then BaseDB.Close()
            GetCatalogCDX = "!" & ex.Message
        End Try

    End Function

#End Region


#End Region

End Class
