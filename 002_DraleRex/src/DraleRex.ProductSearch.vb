Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Object
Imports System.Diagnostics
Imports System.IO
Imports System.Console
Imports System.Security.Cryptography
Imports System.Math
Imports System.Convert
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls.WebControl
Imports Microsoft.Web.UI
Imports Microsoft.Web.UI.WebControls
Imports Microsoft.VisualBasic.ControlChars
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports Microsoft.Web
Imports DAO
Imports ICSharpCode.SharpZipLib
Imports GemBox.Spreadsheet
Imports Microsoft.Reporting
Imports Microsoft.ReportingServices
Imports Microsoft.Reporting.WebForms
Imports System.Drawing

Partial Class DraleRex
Inherits System.Web.UI.Page

#Region " Parts Searching Project "

    ''' <summary>
    ''' Runs a count query and a top-N query on Product, and optionally the same pair on Product
    ''' joined to ProdAlt. It copies every returned row into one DataTable, sorts the table by Part,
    ''' and formats at most dbRecords rows into a single delimited string. Record 0 is a header that
    ''' holds the total match count followed by the column names.
    ''' </summary>
    Public Function GetProductSearchDX(ByVal SrchSQL As String, ByVal SrchAltSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer) As String
        Dim dsPBS As DataSet = New DataSet
        Dim dapProduct As OleDbDataAdapter
        Dim dbSvrCaseCode As String
        Dim MyDBEngine As DBEngine = New DBEngine
        Dim MyDB As Database
        Dim BOC As Recordset
        Dim rstPBSInfo As Recordset
        Dim rstBusInfo As Recordset
        Dim rstProdCsgn As Recordset
        Dim cmdString, cszLocation, stringFields As String
        Dim dsDataSetName, dtTableName As String
        Dim intCount, i, intColumnCount As Integer
        Dim intCounter As Integer
        Dim strArrayData As String(,)
        Dim editCell As Boolean
        Dim pbsloc As String
        Dim WHInUse As String = ""
        Dim IsVat As String
        Dim CsgnRead As Boolean
        Dim ProductCount As Integer
        Dim ProdAltCount As Integer
        Dim dbRecords As Integer
        Dim picpath As String = AppDomain.CurrentDomain.BaseDirectory & "pics\"


        Dim sw As New System.Diagnostics.Stopwatch()
        Dim sw2 As New System.Diagnostics.Stopwatch()
        sw.start()
        sw2.start()

        Try

            ' A location starting with "./" is made relative to the application base folder, with
            ' forward slashes turned into backslashes; for example "./data/shop" becomes base
            ' folder & "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A non-empty location with no backslash is read as a dotted path, and each "." is
            ' replaced by "\"; "srv.share" becomes "srv\share", while "pbsdata" (no dot) becomes
            ' "\pbsdata".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' The database is opened non-exclusive and read-only, with the connect string
            ' supplying the password.
            MyDB = MyDBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            ' The SQL fragments arrive with "^" standing in for "&" and "`" for "<"; these are put
            ' back before the fragments are concatenated into the queries.
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")

            SrchAltSQL = SrchAltSQL.Replace("^", "&")
            SrchAltSQL = SrchAltSQL.Replace("`", "<")

            ' A record limit of 0 falls back to 10 rows per query.
            If Val(SearchRecords) = 0 Then
                dbRecords = 10
            Else
                dbRecords = CInt(Val(SearchRecords))
            End If


            ' The count ignores the TOP limit, so the header can report more matches than are
            ' actually returned.
            stringFields = ""
            cmdString = "Select count(*)"
            cmdString = cmdString + " from Product"
            cmdString = cmdString & " Where " & SrchSQL
            BOC = MyDB.OpenRecordset(cmdString)
            If BOC.RecordCount > 0 Then
                ProductCount = BOC.Fields(0).Value
            Else
                ProductCount = 0
            End If
            BOC.Close()

            ' Str puts a leading space before positive numbers, which SQL tolerates after TOP.
            cmdString = "Select  top " & Str(dbRecords)
            stringFields = ""

            ' The field order fixes the DataTable column order and the GetRows positions; the
            ' ProdAlt query must list the same fields in the same order, because its rows are
            ' copied into this table by index.
            stringFields &= " product.uid,part, oem, descr, price1, grpcode, subgroup, prefsupp, location, "
            stringFields &= " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile "
            cmdString = cmdString & stringFields & " from Product  "
            cmdString = cmdString & "Where " & srchsql
            cmdString &= " Order By Part "

            BOC = MyDB.OpenRecordset(cmdString)

            dsDataSetName = "dsPBS"
            dsPBS = New DataSet(dsDataSetName)

            dtTableName = "Product"
            Dim dtPBS As New DataTable(dtTableName)
            ' Dates become DateTime columns, and long, currency, single and double fields become
            ' Double. Booleans stay Boolean, and every other DAO type, including dbInteger, is
            ' held as String.
            For Each fld As DAO.Field In BOC.Fields
                Dim columnType As Integer = fld.Type
                Dim columnName As String = fld.Name
                Dim Column As New DataColumn(columnName)
                Column.DataType = System.Type.GetType("System.String")
                If BOC.Fields(columnName).Type = DAO.DataTypeEnum.dbDate Then
                    Column.DataType = System.Type.GetType("System.DateTime")
                ElseIf BOC.Fields(columnName).Type = DAO.DataTypeEnum.dbLong Or BOC.Fields(columnName).Type = DAO.DataTypeEnum.dbCurrency Or BOC.Fields(columnName).Type = DAO.DataTypeEnum.dbSingle Or BOC.Fields(columnName).Type = DAO.DataTypeEnum.dbDouble Then
                    Column.DataType = System.Type.GetType("System.Double")
                ElseIf BOC.Fields(columnName).Type = DAO.DataTypeEnum.dbBoolean Then
                    Column.DataType = System.Type.GetType("System.Boolean")
                End If
                Column.ColumnName = columnName
                dtPBS.Columns.Add(Column)
            Next
            dsPBS.Tables.Add(dtpbs)
            ' MoveLast then MoveFirst makes DAO RecordCount report the full row count rather than
            ' only the rows visited so far, and GetRows depends on that count.
            If BOC.RecordCount > 0 Then
                BOC.MoveLast()
                BOC.MoveFirst()


                Dim objArray As New Object
                Dim intRows As Integer = BOC.RecordCount
                Dim intColumns As Integer = BOC.Fields.Count
                intCounter = 0
                Dim drPBS As DataRow

                If intRows > 0 Then
                    BOC.MoveFirst()
                    ' GetRows returns a two-dimensional array indexed as (field, row), which is
                    ' why cells are read as objArray(j, i).
                    objArray = BOC.GetRows(intRows)
                    For i = 0 To intRows - 1
                        drPBS = dtPBS.NewRow

                        For j = 0 To intColumns - 1
                            drPBS(j) = objArray(j, i)
                        Next
                        dtPBS.Rows.Add(drPBS)
                    Next
                Else

                End If
            End If

            BOC.Close()

            sw.Stop()

            'Check Suppliers prodalt table
            ProdAltCount = 0
            ' The alternate search runs only when SrchAltSQL is non-blank. It matches
            ' ProdAlt.SuppProd against Product.Part and aliases supppart as oem, so the supplier's
            ' part number fills the OEM column of the appended rows.
            If Trim(SrchAltSQL) > "" Then
                cmdstring = "Select count (*)"
                cmdstring = cmdstring + " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd"
                cmdstring = cmdstring & " Where " & SrchAltSQL
                BOC = MyDB.OpenRecordset(cmdString)
                If BOC.RecordCount > 0 Then
                    ProdAltCount = BOC.Fields(0).Value
                Else
                    ProdAltCount = 0
                End If
                BOC.Close()

                ' Alternate rows get their own TOP limit, so the table can hold up to twice
                ' dbRecords rows. With dbRecords 10, for example, 10 product rows plus 10
                ' alternate rows give 20, and only the first 10 by Part survive the cut below.
                If ProdAltCount > 0 Then
                    cmdstring = "Select  top " & Str(dbRecords)

                    stringFields = ""

                    stringFields &= " product.uid,part, supppart as oem, descr, price1, grpcode, subgroup, prefsupp, location, "
                    stringFields &= " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile "
                    cmdstring = cmdstring & stringFields & " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd "
                    cmdstring = cmdstring & "Where " & SrchAltSQL
                    cmdString &= " Order By Part,SuppPart "
                    BOC = MyDB.OpenRecordset(cmdstring)

                    If BOC.RecordCount > 0 Then
                        BOC.MoveLast()
                        BOC.MoveFirst()


                        Dim objArray2 As New Object
                        Dim intRows As Integer = BOC.RecordCount
                        Dim intColumns As Integer = BOC.Fields.Count
                        intCounter = 0
                        Dim drPBS As DataRow

                        If intRows > 0 Then
                            BOC.MoveFirst()
                            objArray2 = BOC.GetRows(intRows)
                            For i = 0 To intRows - 1
                                drPBS = dtPBS.NewRow

                                For j = 0 To intColumns - 1
                                    drPBS(j) = objArray2(j, i)
                                Next
                                dtPBS.Rows.Add(drPBS)
                            Next
                        Else

                        End If
                    End If

                    BOC.Close()

                End If
            End If

            'clean up search results, no wh column data needed
            Dim Timer3 As New System.Diagnostics.Stopwatch()
            Timer3.Start()

            ' Sorting the default view by Part interleaves product rows and alternate rows before
            ' the cut to dbRecords is made.
            Dim view2 As DataView = dsPBS.Tables(0).DefaultView
            view2.Sort = "Part"

            intCounter = view2.Count
            Dim rowcount As Integer
            If intCounter > dbRecords Then
                intCounter = dbRecords
            End If

            ' Info supplies the default consignment warehouse and the CsgnYN switch. ProdCsgn is
            ' opened as a table on its Part index so that Seek can take a part together with a
            ' warehouse key.
            BOC = MyDB.OpenRecordset("Select * From Info")
            rstPbsInfo = MyDB.OpenRecordset("Select * From PBSInfo")
            rstBusInfo = MyDB.OpenRecordset("Select * From BusInfo")
            rstProdCsgn = MyDB.OpenRecordset("ProdCsgn")
            rstProdCsgn.index = "Part"

            'Get Warehouse Area (if any)
            WHInUse = Trim(BOC.Fields("CsgnWH").Value & "")
            ' The WHArea argument overrides the Info warehouse only when its trimmed length is
            ' more than one character, so a one-character or blank value is ignored.
            If Len(Trim(WHArea)) > 1 Then
                WHInUse = WHArea
            End If
            'Check multiple warehouses - Read ProdCsgn
            CsgnRead = Trim(BOC.Fields("CsgnYN").Value)

            Dim strBuffer As String = ""
            ' Slot 0 holds the header and slots 1 to intCounter hold the rows; each record has 16
            ' fields.
            Dim strArray(intCounter) As String
            Dim strRecord(15) As String

            ' The header's first field is the sum of both counts, not the number of rows that
            ' follow.
            strRecord(0) = Trim(Str(ProductCount + ProdAltCount))

            strRecord(1) = "part"
            strRecord(2) = "oem"
            strRecord(3) = "descr"
            strRecord(4) = "grpcode"
            strRecord(5) = "prefsupp"
            strRecord(6) = "location"
            strRecord(7) = "instkqty"
            strRecord(8) = "available"
            strRecord(9) = "areainstkqty"
            strRecord(10) = "areaavailable"
            strRecord(11) = "price1"
            strRecord(12) = "packsize"
            strRecord(13) = "notes"
            strRecord(14) = "picturefile"
            strRecord(15) = "uid"

            ' "~_" separates fields and "~|" separates records, giving output such as
            ' "25~_part~_oem...~|ABC1~_...".
            strArray(0) = String.Join("~_", strRecord)


            rowCount = 0

            If intCounter > 0 Then
                For rowCount = 0 To intCounter - 1

                    editCell = True

                    If editCell Then
                        If rowCount > strArray.Length - 1 Then ReDim Preserve strArray(rowCount)
                        If rowCount > dbRecords Then
                            Exit For
                        End If

                        Dim drvResult As DataRowview = view2(rowcount)

                        strRecord(1) = fnPad(drvResult("Part") & "")
                        strRecord(2) = fnPad(drvResult("OEM") & "")
                        strRecord(3) = fnPad(drvResult("Descr") & "")
                        strRecord(4) = fnPad(drvResult("GrpCode") & "")

                        strRecord(5) = fnPad(drvResult("PrefSupp") & "")
                        strRecord(6) = fnPad(drvResult("Location") & "")

                        strRecord(7) = Format(Val(drvResult("InStkQty") & ""), "#####0")
                        ' Available stock is InStkQty minus CustOrdQty minus JCOrdQty; for example
                        ' 20 − 5 − 3 gives "12". BkOrdQty is not subtracted here.
                        strRecord(8) = Format(Val(drvResult("InStkQty") & "") - Val(drvResult("CustOrdQty") & "") - Val(drvResult("JCOrdQty") & ""), "#####0")
                        ' When consignment reading is on and a warehouse is set, the area columns
                        ' come from the ProdCsgn row for this part and warehouse, and both are "0"
                        ' if there is no match. Otherwise the area columns repeat the product
                        ' totals.
                        If CsgnRead And WHInUse > "" Then
                            rstProdCsgn.Seek("=", drvResult("Part") & "", WHInUse)
                            If Not rstProdCsgn.NoMatch Then
                                strRecord(9) = Format(Val(rstProdCsgn.Fields("Instkqty").Value & ""), "#####0")
                                strRecord(10) = Format(Val(rstProdCsgn.Fields("Instkqty").Value & "") - Val(rstProdCsgn.Fields("CustOrdQty").Value & "") - Val(rstProdCsgn.Fields("JCOrdQty").Value & ""), "#####0")
                            Else
                                strRecord(9) = 0
                                strRecord(10) = 0
                            End If
                        Else
                            strRecord(9) = Format(Val(drvResult("InStkQty") & ""), "#####0")
                            strRecord(10) = Format(Val(drvResult("InStkQty") & "") - Val(drvResult("CustOrdQty") & "") - Val(drvResult("JCOrdQty") & ""), "#####0")
                        End If

                        ' Prices are always written with two decimals, for example 7.5 becomes
                        ' "7.50".
                        strRecord(11) = Format(Val(drvresult("Price1") & ""), "#####0.00")
                        strRecord(12) = drvResult("PackSize") & ""

                        strRecord(13) = drvResult("Notes") & ""

                        ' The picture column reports "Part.jpg" only if that file exists in the
                        ' pics folder; the picturefile value from the query is not used.
                        If File.Exists(picpath & Trim(drvResult("Part")) & ".jpg") Then
                            strRecord(14) = Trim(drvResult("Part")) & ".jpg"

                        Else
                            strRecord(14) = ""
                        End If

                        ' A missing or non-numeric UID becomes "0".
                        strRecord(15) = Val(drvResult("UID") & "")
                        strArray(rowCount + 1) = String.Join("~_", strRecord)
                    End If
                Next
            Else

            End If

            Timer3.Stop()
            strBuffer = String.Join("~|", strArray)

            BOC.Close()
            rstPBSInfo.Close()
            rstBusInfo.Close()
            rstProdCsgn.Close()

            MyDB.Close()

            sw2.Stop()
            Return strBuffer

        Catch ex As Exception
            ' On any exception the method returns the message prefixed with "!", which is how
            ' callers tell an error apart from result data.
            Return "!" & ex.Message

        End Try
    End Function

#End Region

End Class
