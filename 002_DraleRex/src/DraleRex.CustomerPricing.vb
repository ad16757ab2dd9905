#Region "Imports"
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.IO
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Net.Mail
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksums
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports M4USMS
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.Drawing

#End Region

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region " Web Services "

    ''' <summary>
    ''' Runs the caller's SQL against PBS.Mdb and copies every returned field into a table named
    ''' SrchTbl. It then appends a CustomerPrice column priced for the customer CustCode. Errors
    ''' come back as a DataSet whose name starts with "!", and an unknown customer comes back as an
    ''' empty DataSet with no tables.
    ''' </summary>
    <WebMethod()> _
Public Function GetProductPriceDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer) As DataSet
        'replaces GetProductPriceDT
        'Build a dataset with pricing applied
        Dim oDS As New DataSet
        Dim PBSdb As DAO.Database
        Dim oRSSrch As DAO.Recordset
        Dim oRSProd As DAO.Recordset
        Dim oRSInfo As DAO.Recordset
        Dim oRSPbsInfo As DAO.Recordset
        Dim oRSBusInfo As DAO.Recordset
        Dim oRSCustomer As DAO.Recordset
        Dim oRSCustPrice As DAO.Recordset
        Dim engine As New DAO.DBEngine
        Dim strDS As String
        Dim i, j, records As Integer
        Dim PriceUsed As Double
        Dim tmpDT As New DataTable("ServerMessage")
        Dim col1 As New DataColumn("Success", GetType(Boolean))
        Dim col2 As New DataColumn("Note", GetType(String))
        Dim col3 As New DataColumn("SQL", GetType(String))
        Dim col4 As New DataColumn("Records", GetType(Integer))
        Dim fld As DAO.Field
        Dim typ As Integer
        Dim nme As String
        Dim PartCol As Integer
        Dim dtData As DataTable
        Dim row As DataRow
        Dim currdir As String
        Dim qty As Integer
        Dim cFieldCount, cRecCount As Integer
        Dim Password As String = "YOUR_DB_PASSWORD"
        Try
            Dim GroupName As String
            Dim groupprice As Double
            Dim RcbType As String
            Dim Prom As Double
            Dim rebatereq As Boolean
            Dim builditems As String

            ' A "./" prefix is resolved against the application base directory, with forward
            ' slashes turned into backslashes. For example, "./data/pbs" becomes BaseDirectory +
            ' "data\pbs".
            If Mid(DBLocation, 1, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is treated as dot-separated. With no dot it only gains
            ' a leading backslash ("pbs" becomes "\pbs"); otherwise every dot becomes a backslash
            ' ("c:.pbsvb.data" becomes "c:\pbsvb\data").
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For r As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, r, 1) = "." Then Mid(DBLocation, r, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The process current directory and drive are switched to the database folder. They
            ' are put back from currdir on each exit: the customer-not-found branch, the normal
            ' end and the Catch.
            currdir = CurDir()
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then
                ChDrive(Mid(DBLocation, 1, 1))
            End If
            ' Opens PBS.Mdb non-exclusive and read-only, with the password in the connect string.
            ' Customer and Product are opened as indexed tables so Seek can find records by
            ' CustCode and Part.
            PBSdb = engine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" + Password)
            ' These settings tables are never moved, so every setting read below comes from the
            ' record current right after opening.
            oRSInfo = PBSdb.OpenRecordset("Info")
            oRSPbsInfo = PBSdb.OpenRecordset("PbsInfo")
            oRSBusInfo = PBSdb.OpenRecordset("BusInfo")
            oRSCustomer = PBSdb.OpenRecordset("Customer")
            oRSCustomer.Index = "CustCode"
            oRSProd = PBSdb.OpenRecordset("Product")
            oRSProd.Index = "Part"
            ' SrchSQL is opened exactly as passed, so its field list decides the columns of the
            ' returned table.
            oRSSrch = PBSdb.OpenRecordset(SrchSQL)
            ' A DAO RecordCount covers only the records visited so far, so MoveLast makes it the
            ' full count that GetRows needs. MoveFirst then rewinds the recordset. The guard
            ' avoids moving on an empty result.
            If oRSSrch.RecordCount > 0 Then
                oRSSrch.MoveLast()
                oRSSrch.MoveFirst()
            End If
            ' The customer record found here stays current for the whole loop, so PriceLvl,
            ' PriceAs, NoPromo and Rebate are read from it for every product row.
            oRSCustomer.Seek("=", CustCode)
            If oRSCustomer.NoMatch Then
                oRSSrch.Close()
                oRSInfo.Close()
                oRSPbsInfo.Close()
                oRSBusInfo.Close()
                oRSCustomer.Close()
                oRSProd.Close()
                PBSdb.Close()
                ChDir(currdir)
                If Mid(currdir, 2, 1) = ":" Then
                    ChDrive(Mid(currdir, 1, 1))
                End If
                ' The empty DataSet returned here has no "!" name, so a caller can tell this case
                ' only by the missing table.
                logError("Function:getProductPriceDS CustCode=" + CustCode, "!Customer Not Found")
                Return oDS
            End If
            ' The name carries the full search count before any SearchRecords cap. For example, 42
            ' matches gives "dsPBS42" even if only 10 rows are returned.
            strDS = "dsPBS" + oRSSrch.RecordCount.ToString
            oDS = New DataSet(strDS)
            dtData = New DataTable(SrchTbl)
            i = 0
            PartCol = -1
            ' Builds one column per search field. Dates become DateTime; Long, Currency, Single
            ' and Double become Double; Boolean stays Boolean; every other type is String.
            For Each fld In oRSSrch.Fields
                typ = fld.Type
                nme = fld.Name
                ' PartCol holds the index of the field named "part" in any letter case. It stays
                ' -1 when there is none, and then no row is priced.
                If LCase(nme) = "part" Then PartCol = i
                Dim dataColumn1 As New DataColumn(nme)
                dataColumn1.DataType = System.Type.GetType("System.String")
                If oRSSrch.Fields(nme).Type = DAO.DataTypeEnum.dbDate Then
                    dataColumn1.DataType = System.Type.GetType("System.DateTime")
                ElseIf oRSSrch.Fields(nme).Type = DAO.DataTypeEnum.dbLong Or oRSSrch.Fields(nme).Type = DAO.DataTypeEnum.dbCurrency Or oRSSrch.Fields(nme).Type = DAO.DataTypeEnum.dbSingle Or oRSSrch.Fields(nme).Type = DAO.DataTypeEnum.dbDouble Then
                    dataColumn1.DataType = System.Type.GetType("System.Double")
                ElseIf oRSSrch.Fields(nme).Type = DAO.DataTypeEnum.dbBoolean Then
                    dataColumn1.DataType = System.Type.GetType("System.Boolean")
                End If
                dataColumn1.ColumnName = nme
                dtData.Columns.Add(dataColumn1)
                i += 1
            Next
            'add price column
            dtData.Columns.Add("CustomerPrice", Type.GetType("System.Double"))
            oDS.Tables.Add(dtData)
            Dim rows As New Object
            cRecCount = oRSSrch.RecordCount
            cFieldCount = oRSSrch.Fields.Count
            records = 0
            If cRecCount > 0 Then
                ' GetRows returns a two-dimensional array indexed by field first and record
                ' second, which is why cells are read as rows(j, i).
                rows = oRSSrch.GetRows(cRecCount)
                For i = 0 To cRecCount - 1
                    'for the search records requested
                    If SearchRecords > 0 And i >= SearchRecords Then
                        Exit For
                    End If
                    row = dtData.NewRow
                    For j = 0 To cFieldCount - 1
                        row(j) = rows(j, i)
                    Next
                    'Calculate Customer Price
                    If PartCol > -1 Then
                        ' When the part is not in Product, CustomerPrice is never assigned for
                        ' this row, so it stays DBNull rather than 0.
                        oRSProd.Seek("=", rows(PartCol, i))
                        If oRSProd.NoMatch Then
                            PriceUsed = 0
                        Else
                            rebatereq = True
                            ' CustomerDisc and QtyPriceLevels are class-level state shared with
                            ' the pricing helpers. They are cleared for each product before
                            ' CalcPrice runs.
                            CustomerDisc = ""
                            QtyPriceLevels = ""
                            ' Gets the base price for the customer's price level. The PriceUsed
                            ' argument still holds the previous row's final price, or 0 on the
                            ' first row.
                            PriceUsed = CalcPrice(oRSCustomer.Fields("PriceLvl").Value & "", PriceUsed, oRSInfo, oRSProd, oRSCustomer, oRSPbsInfo, oRSBusInfo, 0)
                            ' Chooses the group key used to match CustPrce entries. The product's
                            ' PriceLvl is used if Info.PriceLvl is set, otherwise its PrefSupp if
                            ' PbsInfo.PriceBySupplier is set, otherwise its GrpCode.
                            If oRSInfo.Fields("PriceLvl").Value = True Then    'Use product priceLevels
                                GroupName = Trim(oRSProd.Fields("PriceLvl").Value & "") 'Use Price level from Product file
                            ElseIf oRSPbsInfo.Fields("PriceBySupplier").Value = True Then   'Price By Supplier
                                GroupName = Trim(oRSProd.Fields("PrefSupp").Value & "") 'Use Price level from Preffered Supplier in Product Table
                            Else
                                GroupName = Trim(oRSProd.Fields("GrpCode").Value & "") 'Use Group
                            End If
                            ' The query selects special prices for the customer and its PriceAs
                            ' and PriceAs2 codes, for this part or this group. For example,
                            ' customer ABC with PriceAs WHOLE, part X1 and group G1 gives WHERE
                            ' ((CustCode = 'ABC' or CustCode = 'WHOLE') and (Part = 'X1' or Group
                            ' = 'G1')).
                            builditems = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                            ' Apostrophes in each value are doubled so they stay inside the quoted
                            ' SQL literal.
                            builditems = builditems & "WHERE ((CustCode = '" & Replace(Trim(oRSCustomer.Fields("Custcode").Value & ""), "'", "''") & "'"
                            If Trim(oRSCustomer.Fields("PriceAs").Value & "") > "" Then builditems = builditems & " or CustCode = '" & Replace(oRSCustomer.Fields("PriceAs").Value & "", "'", "''") & "'"
                            If Trim(oRSCustomer.Fields("PriceAs2").Value & "") > "" Then builditems = builditems & " or CustCode = '" & Replace(oRSCustomer.Fields("PriceAs2").Value & "", "'", "''") & "'"
                            builditems = builditems + ")"
                            builditems = builditems & " and (Part = '" & Replace(Trim(oRSProd.Fields("Part").Value & ""), "'", "''") & "'"
                            If GroupName > "" Then builditems = builditems & " or Group = '" & Replace(GroupName, "'", "''") & "'"
                            builditems = builditems + "))"
                            ''**2007-02-27 Corrected subgroup order (was DESC)
                            builditems = builditems & " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"
                            oRSCustPrice = PBSdb.OpenRecordset(builditems)
                            If oRSCustPrice.RecordCount > 0 Then
                                oRSCustPrice.MoveLast()
                                oRSCustPrice.MoveFirst()
                                qty = oRSCustPrice.RecordCount
                                Dim priceRows As New Object
                                If qty > 0 Then
                                    priceRows = oRSCustPrice.GetRows(qty)
                                    ' A nonzero special price replaces the level price. A result
                                    ' of 0 keeps the price from CalcPrice.
                                    groupprice = SpecPriceArray(oRSCustomer.Fields("PriceLvl").Value & "", PriceUsed, oRSInfo, oRSProd, oRSCustomer, oRSPbsInfo, oRSBusInfo, priceRows, 1, qty)
                                    If groupprice <> 0 Then
                                        PriceUsed = groupprice
                                    End If
                                End If
                            End If
                            ' The per-product recordset is closed every iteration, including when
                            ' it returned no rows.
                            oRSCustPrice.Close()
                            'Promo
                            'If customer does not have "no promo" checked and the current date falls between
                            'the start end date for a promo we will use the promo amount if it is less than the other pricing
                            RcbType = UCase(Mid(CustomerPLvl, 1, 1))
                            Prom = 0
                            ' ******** begin code changes (assumption made - start and end date fall in the same month)
                            ' ******** not checking start or end month only the current month, current year and comparing date ranges
                            If oRSCustomer.Fields("NoPromo").Value = False And IsDate(oRSProd.Fields("ProstDate").Value & "") = True And IsDate(oRSProd.Fields("ProFinDate").Value & "") = True Then
                                Dim proStartDate As Date = oRSProd.Fields("ProstDate").Value
                                Dim proEndDate As Date = oRSProd.Fields("ProFinDate").Value
                                ' Today is taken from Info.PbsDate, not the system clock, and both
                                ' ends of the promo range are inclusive.
                                Dim todaysdate As Date = (oRSInfo.Fields("PbsDate").Value & "")
                                If (todaysdate >= proStartDate And todaysdate <= proEndDate) Then
                                    'a promo is active set a currency price acordingly
                                    If RcbType > "F" And RcbType < "L" Then RcbType = "A"
                                    ' Promo1 is the default, so any level letter outside A to F
                                    ' also gets Promo1.
                                    Prom = Val(oRSProd.Fields("Promo1").Value & "")
                                    If RcbType = "A" Then Prom = Val(oRSProd.Fields("Promo1").Value & "")
                                    If RcbType = "B" Then Prom = Val(oRSProd.Fields("Promo2").Value & "")
                                    If RcbType = "C" Then Prom = Val(oRSProd.Fields("Promo3").Value & "")
                                    If RcbType = "D" Then Prom = Val(oRSProd.Fields("Promo4").Value & "")
                                    If RcbType = "E" Then Prom = Val(oRSProd.Fields("Promo5").Value & "")
                                    If RcbType = "F" Then Prom = Val(oRSProd.Fields("Promo6").Value & "")
                                End If
                                ' A promo wins only if it is positive and cheaper. For example, a
                                ' price of 12.50 with a promo of 11.00 gives 11.00, while a promo
                                ' of 0 leaves 12.50.
                                If Prom > 0 And Prom < PriceUsed Then
                                    PriceUsed = Prom
                                    CustomerDisc = ""
                                End If
                            End If  ' ******** end code change
                            'TEST Rebates
                            If rebatereq And (Val(oRSCustomer.Fields("Rebate").Value & "") <> 0 And Trim(oRSProd.Fields("PriceLvl").Value & "") <> "N") Then
                                PriceUsed = PriceUsed * (100.0 - Val(oRSCustomer.Fields("Rebate").Value & "")) / 100.0
                                PriceUsed = Rounding(PriceUsed, 0.01)
                            End If
                            row.Item("CustomerPrice") = PriceUsed
                        End If 'product not nomatch
                    Else
                        PriceUsed = 0
                    End If
                    ' Every search row is added, whether it was priced, left unpriced, or had no
                    ' Part column.
                    dtData.Rows.Add(row)
                Next
            Else
                'no matching records
            End If
            ' The normal path closes every recordset and the database, then restores the saved
            ' directory and drive.
            oRSSrch.Close()
            oRSInfo.Close()
            oRSPbsInfo.Close()
            oRSBusInfo.Close()
            oRSCustomer.Close()
            oRSProd.Close()
            PBSdb.Close()
            ChDir(currdir)
            If Mid(currdir, 2, 1) = ":" Then
                ChDrive(Mid(currdir, 1, 1))
            End If
            Return oDS
        Catch e As Exception
            logError("Function=GetProductPriceDS SrchSQL=" + SrchSQL, e.Message)
            PBS.CloseAll(PBSdb)
            PBS.RestoreDirQuiet(currdir)
            ' Callers detect failure by the leading "!" in the DataSet name, followed by at most
            ' 200 characters of the message.
            oDS.DataSetName = "!" + Mid(e.Message, 1, 200)
            Return oDS
        End Try
    End Function

    ''' <summary>
    ''' Takes products as a DX string and returns them as a DX string with the customer pricing
    ''' columns added by GetCustomerPricingDT.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCustomerPricingDX(ByVal dxProduct As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PromoYN As Boolean, ByVal F8Only As Boolean, ByVal showqtypriceYN As Boolean) As String
        'returns the same dx string for the products passed but with customer pricing factored in
        'uses GetCustomerPricingDT() which returns a datatable

        Try
            Dim sStatus As String
            ' A lock status beginning with "!" is returned unchanged, and no pricing is attempted.
            sStatus = getLockStatus(DBLocation, "READ")
            If Mid(sStatus, 1, 1) = "!" Then Return sStatus
            'make sure there are no "^"or "`" symbols in the dx string
            dxProduct = dxProduct.Replace("^", "&").Replace("`", "<")
            Dim dt As DataTable = CreateDataTableFromDX(dxProduct)
            ' No ServerIP is passed, so all data comes from the local database at DBLocation.
            Dim dtOut As DataTable = GetCustomerPricingDT(dt, DBLocation, CustCode, RebateYN, PromoYN, F8Only, "", showqtypriceYN)
            ' GetCustomerPricingDT reports failure through a TableName beginning with "!", which
            ' is returned in place of a DX string.
            If Mid(dtOut.TableName, 1, 1) = "!" Then Return dtOut.TableName
            Return CreateDXFromDataTable(dtOut, 0)

        Catch ex As Exception
            ' Any exception, including one thrown by the settings queries that run before
            ' GetCustomerPricingDT's own Try, becomes "!" plus the message.
            Return "!" + ex.Message
        End Try

    End Function


#End Region
End Class
