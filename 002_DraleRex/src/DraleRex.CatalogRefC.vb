Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports DAO
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.data.SqlClient
Imports GemBox.Spreadsheet
Imports System.Diagnostics

Partial Public Class DraleRex
    Inherits System.Web.UI.Page


#Region " ===== CATALOG FUNCTIONS ===== "

    Private Function GetCatalogRefCDX(SrchSQL As String, DBLocation As String, db As String, CustCode As String, WHArea As String, SearchRecords As Integer, RebateYN As Boolean, PricingQty As Single) As String
        ' 11 Apr 2008 - Gets data from Catalog database.
        Dim BaseDir As String

        Dim ds As New DataSet

        BaseDir = System.AppDomain.CurrentDomain.BaseDirectory

        Dim errstr As String
        Dim DaoEng As New DAO.DBEngine
        Dim ref As DAO.Database, baseRS As DAO.Recordset
        Dim i As Integer, ItemLine As String, IsActiveSeqKey As Boolean
        Dim k As Integer, ItemOK As Boolean
        Dim dr As DataRow, cols As New DataTable

        ' A location starting with "./" is made relative to the application base directory, and
        ' its forward slashes become backslashes. For example, "./data/x" becomes the base
        ' directory & "data\x".
        If Mid(DBLocation, 1, 2) = "./" Then
            DBLocation = BaseDir & Mid(DBLocation, 3, Len(DBLocation) - 2)

            For i = 1 To Len(DBLocation)
                If Mid(DBLocation, i, 1) = "/" Then
                    Mid(DBLocation, i, 1) = "\"
                End If
            Next
        End If

        If DBLocation = "" Then DBLocation = BaseDir
        ' "^" and "`" in the location, the file name and the SQL are turned back into "&" and "<".
        ' GetDX applies the same mapping to its SQL.
        DBLocation = DBLocation.Replace("^", "&")
        DBLocation = DBLocation.Replace("`", "<")
        ' The trailing backslash lets the catalog path in the connection string be built by plain
        ' concatenation with "Catalog\" and the file name.
        If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

        db = db.Replace("^", "&")
        db = db.Replace("`", "<")

        SrchSQL = SrchSQL.Replace("^", "&")
        SrchSQL = SrchSQL.Replace("`", "<")

        Dim sw As Stopwatch

        Dim IntRef As Boolean


        Dim dt As DataTable
        Dim accessConn As OleDbConnection = Nothing

        sw = New Stopwatch
        sw.Start()

        Try

            ' The reference database is opened read-only with the class-level dbPwd. RefPart
            ' supplies the stock, price, pack size and picture data for each catalog row.
            ref = DaoEng.OpenDatabase(DBLocation + "\" & "VELVATIXRef.Mdb", False, True, ";pwd=" + dbPwd)
            baseRS = ref.OpenRecordset("RefPart")

            ' Setting Index to "Part" lets the Seek in the row loop find a RefPart row by part
            ' number. DAO Seek needs a table-type recordset with a current index.
            baseRS.Index = "Part"

            Dim conn As New OleDb.OleDbCommand
            Dim connString As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & "Catalog\" & db & ";Jet OLEDB:Database Password=<CATALOG_DB_PASSWORD>;Mode = Read;"
            accessConn = New OleDbConnection(connString)
            Dim sqlCountString As String


            ' --- get RS count ---
            Dim baseStartLen As Integer, OrdPos As Integer, baseOrdStr As String, recordCountRS As Recordset

            ' The count query reuses the SQL from "from " onward. For "Select * from Parts where
            ' Make='X' order by Part", the text from "from " up to the character before "order by"
            ' is kept, giving "Select Count (*) from Parts where Make='X'". With no "from ", InStr
            ' gives 0, Mid throws, and the call returns "!".
            baseStartLen = InStr(LCase(SrchSQL), "from ")
            OrdPos = InStr(LCase(SrchSQL), "order by")
            If OrdPos > 0 Then
                baseOrdStr = "Select Count (*) " & Mid(SrchSQL, baseStartLen, OrdPos - baseStartLen - 1)
            Else
                baseOrdStr = "Select Count (*) " & Mid(SrchSQL, baseStartLen, Len(SrchSQL) - baseStartLen + 1)
            End If

            ' ========== get total RS count ==========
            Dim recordCount As Integer, dbase As New OleDbDataAdapter(baseOrdStr, accessConn), dt2 As New DataSet
            dbase.Fill(dt2, "tbl")
            ' A count query with no rows gives a total of zero.
            If dt2.Tables(0).Rows.Count > 0 Then
                recordCount = dt2.Tables(0).Rows(0).Item(0)
            Else
                recordCount = 0
            End If

            ' ========== get RS array ==========
            Dim SrchSQL1 As String
            SrchSQL1 = SrchSQL

            Dim dAdapter As New OleDbDataAdapter(SrchSQL1, accessConn)
            dAdapter.Fill(ds, "tbl")

            ' The connection is released once both fills are done. The row loop reads only the
            ' in-memory DataSet and the DAO recordset.
            dAdapter.Dispose()
            accessConn.Dispose()

            Dim colCnt As Integer = ds.Tables(0).Columns.Count
            Dim rowCnt As Integer = ds.Tables(0).Rows.Count

            Dim id1 As Integer, ii As Integer
            ' This holds 35 slots, indices 0 to 34, matching the header names below. Slot 0 holds
            ' the total match count in the header and the zero-based row index in data rows.
            Dim ds1(35) As String
            ' ds2 has one entry for the header plus one per returned row.
            Dim ds2(rowCnt) As String

            ds1(0) = recordCount
            ds1(1) = "Make"
            ds1(2) = "Model"
            ds1(3) = "Series"
            ds1(4) = "Year"
            ds1(5) = "Engine"
            ds1(6) = "Item"
            ds1(7) = "Part"
            ds1(8) = "Description"
            ds1(9) = "PartDesc"
            ds1(10) = "InStkQty"
            ds1(11) = "Available"
            ds1(12) = "Status"
            ds1(13) = "PackSize"
            ds1(14) = "Notes"
            ds1(15) = "RefPrice"
            ds1(16) = "Disc"
            ds1(17) = "Price"
            ds1(18) = "PictureFile"
            ds1(19) = "UID"
            ds1(20) = "QtyPriceLevels"
            ds1(21) = "CustOrdQty"
            ds1(22) = "BkOrdQty"
            ds1(23) = "ConsolidatedInStkQty"
            ds1(24) = "Catalog"
            ds1(25) = "CatalogNotes"
            ds1(26) = "PartNote"
            ds1(27) = "AveCost"
            ds1(28) = "Price1"
            ds1(29) = "Price2"
            ds1(30) = "Price3"
            ds1(31) = "Price4"
            ds1(32) = "Price5"
            ds1(33) = "Price6"
            ds1(34) = "Qty"

            ' this database doesn’t have InStkCost, PadPrice, Price1-6

            ds2(0) = String.Join("~_", ds1)

            sw.Stop()
            sw.Reset()

            sw.Start()
            ' Every slot is cleared for each row, so values from the previous row never carry into
            ' a row whose part has no RefPart match.
            For r = 0 To rowCnt - 1
                ds1(0) = r
                For i = 1 To 34
                    ds1(i) = ""
                Next
                ' Appending "" turns DBNull into an empty string. The Make to PartDesc, Catalog
                ' and UID columns must be in the query result, or the call returns "!".
                ds1(1) = ds.Tables(0).Rows(r).Item("Make") & ""
                ds1(2) = ds.Tables(0).Rows(r).Item("Model") & ""
                ds1(3) = ds.Tables(0).Rows(r).Item("Series") & ""
                ds1(4) = ds.Tables(0).Rows(r).Item("Year") & ""
                ds1(5) = ds.Tables(0).Rows(r).Item("Engine") & ""
                ds1(6) = ds.Tables(0).Rows(r).Item("Item") & ""
                ds1(7) = ds.Tables(0).Rows(r).Item("Part") & ""
                ds1(8) = ds.Tables(0).Rows(r).Item("Description") & ""
                ds1(9) = ds.Tables(0).Rows(r).Item("PartDesc") & ""

                ds1(24) = ds.Tables(0).Rows(r).Item("Catalog") & ""
                ds1(12) = ""
                ' PartNote, and Qty further down, are optional columns, so a query that omits them
                ' still works.
                If ds.Tables(0).Columns.Contains("PartNote") Then
                    ds1(26) = ds.Tables(0).Rows(r).Item("PartNote") & ""
                End If


                ItemLine = ds.Tables(0).Rows(r).Item("Part") & ""
                ' When no RefPart row matches, the stock, pack size, price and picture slots stay
                ' empty.
                baseRS.Seek("=", ItemLine)
                If baseRS.NoMatch = False Then
                    ' Val turns a null or non-numeric value into 0. Available and the consolidated
                    ' quantity both mirror InStkQty, and the order and back-order quantities are
                    ' fixed at 0.
                    ds1(10) = Val(baseRS.Fields("InStkQty").Value & "")
                    ds1(11) = Val(baseRS.Fields("InStkQty").Value & "")
                    ds1(21) = 0
                    ds1(22) = 0
                    ds1(23) = Val(baseRS.Fields("InStkQty").Value & "")
                    ds1(13) = Trim(baseRS.Fields("PackSize").Value & "")

                    ' CRefPrice, CustomerDisc and QtyPriceLevels are class-level fields. Both
                    ' prices come from PriceA, and the reset of QtyPriceLevels here is what slot
                    ' 20 reads for a matched row.
                    CRefPrice = Val(baseRS.Fields("PriceA").Value & "")
                    Dim CPrice As Double
                    CPrice = Val(baseRS.Fields("PriceA").Value & "")
                    CustomerDisc = ""
                    QtyPriceLevels = ""

                    If CRefPrice < CPrice Then
                        CRefPrice = CPrice
                    End If
                    ' A reference price of zero is left blank, while the price in slot 17 is
                    ' always formatted. For example, 12.5 gives "12.50".
                    If CRefPrice > 0 Then
                        ds1(15) = Format(CRefPrice, "#####0.00") 'Ref Price
                    End If
                    If CustomerDisc = "0" Then CustomerDisc = ""
                    ds1(16) = CustomerDisc
                    ds1(17) = Format(CPrice, "#####0.00") 'trd
                    ' Pic off website? -------------------------------------------------
                    Dim di1 As String, PicF As String
                    di1 = ""

                    di1 = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"


                    ' A .jpg in the application's pics folder is preferred over a .png. Only the
                    ' file name goes into the result, not the full path.
                    If System.IO.File.Exists(di1 & Trim(baseRS.Fields("Part").Value) & ".jpg") Then
                        ds1(18) = Trim(baseRS.Fields("Part").Value) & ".jpg"
                    Else
                        If System.IO.File.Exists(di1 & Trim(baseRS.Fields("Part").Value) & ".png") Then
                            ds1(18) = Trim(baseRS.Fields("Part").Value) & ".png"
                        Else
                            ds1(18) = ""
                        End If
                    End If
                End If
                ds1(19) = ds.Tables(0).Rows(r).Item("UID") & "" 'UID
                ds1(20) = QtyPriceLevels
                If ds.Tables(0).Columns.Contains("Qty") Then
                    ds1(34) = ds.Tables(0).Rows(r).Item("Qty") & ""
                End If
                ds2(r + 1) = String.Join("~_", ds1)
            Next
            Dim resultStr As String
            ' With two data rows the result is header & "~|" & row0 & "~|" & row1.
            resultStr = String.Join("~|", ds2)

            ds.Clear()
            baseRS.Close()
            baseRS = Nothing
            ref.Close()
            ref = Nothing
            sw.Stop()
            GetCatalogRefCDX = resultStr

        Catch ex As Exception
            ' The "!" prefix is how callers tell an error message from data.
            errstr = "!" & ex.Message
            GetCatalogRefCDX = errstr
            If accessConn IsNot Nothing Then accessConn.Dispose()
            If baseRS IsNot Nothing Then baseRS.Close()
            If ref IsNot Nothing Then ref.Close()
        End Try


    End Function

    ''' <summary>
    ''' Runs any query against an Access database and returns it in the same "~_" field and "~|" row
    ''' text form as GetCatalogRefCDX. Here the header holds the total count followed by the
    ''' recordset's own field names, and data rows are numbered from 1.
    ''' </summary>
    Public Function GetDX(SrchSQL As String, DBLocation As String, db As String) As String
        ' 11 Apr 08 - Creates ds from a recordset.

        Dim ds As String = ""
        Dim x As New DAO.DBEngine, RS As DAO.Recordset, j As Integer, K As Integer
        Dim TempDS As String = ""
        Dim db1 As DAO.Database
        Try

            With x
                ' "." means the base directory, and "./x/y" is relative to it. A name with no
                ' backslash uses dots as separators, so "pbsvb.data" becomes "pbsvb\data" and
                ' "pbsvb" becomes "\pbsvb". An empty location falls back to c:\pbsvb.
                If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
                If Mid(DBLocation, 1, 2) = "./" Then
                    DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                    DBLocation = DBLocation.Replace("/", "\")
                End If
                If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                    If InStr(DBLocation, ".") = 0 Then
                        DBLocation = "\" & DBLocation
                    End If
                    DBLocation = DBLocation.Replace(".", "\")
                End If

                If DBLocation = "" Then DBLocation = "c:\pbsvb"
                If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
                SrchSQL = SrchSQL.Replace("^", "&")
                SrchSQL = SrchSQL.Replace("`", "<")


                ' Here db is appended directly to the location, so it can hold a subfolder as well
                ' as a file name.
                db1 = .OpenDatabase(DBLocation + db, False, True, ";pwd=" + dbPwd)

                ' ========== get records count ==========
                Dim baseStartLen As Integer, OrdPos As Integer, baseOrdStr As String, recordCountRS As Recordset

                ' The count query is derived as in GetCatalogRefCDX, but it runs through DAO on
                ' the same database handle.
                baseStartLen = InStr(LCase(SrchSQL), "from ")
                OrdPos = InStr(LCase(SrchSQL), "order by")
                If OrdPos > 0 Then
                    baseOrdStr = "Select Count (*) " & Mid(SrchSQL, baseStartLen, OrdPos - baseStartLen - 1)
                Else
                    baseOrdStr = "Select Count (*) " & Mid(SrchSQL, baseStartLen, Len(SrchSQL) - baseStartLen + 1)
                End If

                recordCountRS = db1.OpenRecordset(baseOrdStr)
                Dim recordCount As String = 0
                If recordCountRS.RecordCount > 0 Then
                    recordCount = recordCountRS.Fields(0).Value
                End If
                recordCountRS.Close()

                ' back to your regular code
                RS = db1.OpenRecordset(SrchSQL)

                ' DAO reports the full RecordCount only after moving to the last row. Without
                ' MoveLast, rowCnt could be too low and ds2 too small for the loop below.
                If RS.RecordCount > 0 Then
                    RS.MoveFirst()
                    RS.MoveLast()
                End If

                Dim recCnt As Integer = RS.Fields.Count
                Dim rowCnt As Integer = RS.RecordCount

                ' recCnt + 1 slots hold slot 0 (the count or row number) plus one per field.
                Dim ds1(recCnt) As String
                Dim ds2(rowCnt) As String

                j = 0
                ds1(j) = Trim(Str(recordCount))
                For Each f As DAO.Field In RS.Fields
                    j += 1
                    ds1(j) = f.Name
                Next
                ds2(0) = String.Join("~_", ds1)


                K = 0

                ' With no rows, ds stays "" and the header is not returned either, so callers get
                ' an empty string rather than a count of 0.
                If RS.RecordCount > 0 Then
                    RS.MoveFirst()
                    While Not RS.EOF
                        K += 1
                        j = 0
                        ' Numbering starts at 1 so that ds2(K) falls right after the header at
                        ' ds2(0).
                        ds1(j) = Trim(Str(K))
                        For Each f As DAO.Field In RS.Fields
                            j += 1
                            ' Appending "" turns Null field values into empty strings.
                            ds1(j) = f.Value & ""
                        Next


                        ds2(K) = String.Join("~_", ds1)
                        RS.MoveNext()
                    End While
                    ds = String.Join("~|", ds2)
                End If


                RS.Close()
                RS = Nothing
                db1.Close()
                db1 = Nothing
                GetDX = ds

            End With
        Catch ex As Exception
            ' As in GetCatalogRefCDX, a leading "!" marks the error text, and any open recordset
            ' or database is closed.
            GetDX = "!" & ex.Message
            If RS IsNot Nothing Then RS.Close()
            If db1 IsNot Nothing Then db1.Close()
        End Try

    End Function


#End Region

End Class
