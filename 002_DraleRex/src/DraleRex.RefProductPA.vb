Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services
Imports System.Web.Mail
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Math
Imports M4USMS.clsM4USMS
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Data.OleDb

Imports GemBox.Spreadsheet
Imports System.Runtime.InteropServices
Partial Public Class DraleRex
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared by every instance of the page, so concurrent requests take turns writing Log.Txt.
    ''' </summary>
    Private Shared ReadOnly logFileLock As New Object

    ''' <summary>
    ''' Decodes a DX table of products and looks each row up in the RefPart table of a reference
    ''' database. It fills in prices, availability, category and warehouse stock, then re-encodes
    ''' the table as DX. Lock problems and errors come back as strings starting with "!".
    ''' </summary>
    Public Function GetRefProductPADX(ByVal dxPA As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim db_ReadOnly As DAO.Database = Nothing
        Try
            Dim sLogMsg As String
            ' A "!" result from the lock check is passed straight back to the caller.
            sLogMsg = getLockStatus(DBLocation, "READ")
            If Mid(sLogMsg, 1, 1) = "!" Then
                Return sLogMsg
            End If
            ' FileMode.Create truncates Log.Txt on each call, so it only ever holds the location
            ' and database name of the latest request.
            SyncLock logFileLock
                Dim fs As New FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "Log.Txt", FileMode.Create, FileAccess.Write, FileShare.None)
                Dim sw As New StreamWriter(fs)
                sw.WriteLine("Location = " & DBLocation)
                sw.WriteLine("db=" & db)
                sw.Flush()
                sw.Close()
                fs.Close()
            End SyncLock
            ' Incoming text carries & as ^ and < as `. Both are turned back before the DX text is
            ' parsed or the path is used.
            dxPA = dxPA.Replace("^", "&")
            dxPA = dxPA.Replace("`", "<")
            DBLocation = DBLocation.Replace("^", "&")
            DBLocation = DBLocation.Replace("`", "<")
            db = db.Replace("^", "&")
            db = db.Replace("`", "<")


            '   dxPA contains the base product with BarCode,Part and SKU as keys
            Dim dtPA As New DataTable
            dtPA = CreateDataTableFromDX(dxPA)
            Dim CurrentDirectory As String
            CurrentDirectory = System.AppDomain.CurrentDomain.BaseDirectory
            '   get columns from the dt for part and SKU and BarCode
            Dim i As Integer
            Dim PartInDB, SKUInDB, BarCodeInDB As String
            Dim BrandInDB, SupplierInDB As String
            Dim StockQty As String
            Dim dbRecordID As Double
            Dim sRefProduct As String
            '   for Reference database
            If Mid(DBLocation, 1, 2) = "./" Then
                DBLocation = CurrentDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                Dim j As Integer
                For j = 1 To Len(DBLocation)
                    If Mid(DBLocation, j, 1) = "/" Then Mid(DBLocation, j, 1) = "\"
                Next
            End If

            Dim engx As New DAO.DBEngine
            ' The third argument True opens the reference database read-only.
            db_ReadOnly = engx.OpenDatabase(DBLocation & "\" & db, False, True, ";pwd=" & dbPwd)

            Dim RecordsetRefPart As DAO.Recordset
            Dim RecordsetWHStock As DAO.Recordset
            Dim wh_Index As Integer
            Dim wh_tname As String
            Dim whStockExists As Boolean
            whStockExists = False
            RecordsetWHStock = Nothing
            ' The WHStock table is optional. It is matched without regard to case and opened on
            ' its SKU index. When it is absent, whStockExists stays False and InStkQty is left
            ' empty.
            For wh_Index = 0 To db_ReadOnly.TableDefs.Count - 1
                wh_tname = db_ReadOnly.TableDefs.Item(wh_Index).Name
                If LCase(wh_tname) = "whstock" Then
                    whStockExists = True
                    RecordsetWHStock = db_ReadOnly.OpenRecordset("WHStock")
                    RecordsetWHStock.Index = "SKU"
                End If
            Next
            RecordsetRefPart = db_ReadOnly.OpenRecordset("RefPart")
            '   get field list
            Dim bPackFieldsExist As Boolean = False
            ' Looks for PackUnit once, up front, so the per-row loop only reads it when the
            ' reference table has that column.
            For Each olddbField As DAO.Field In RecordsetRefPart.Fields
                If LCase(olddbField.Name) = "packunit" Then
                    bPackFieldsExist = True
                    Exit For
                End If
            Next

            '   loop through this table data
            dbRecordID = 0
            ' Each row is matched by three keys in turn, each tried only while no match has been
            ' found. SKU (3+ chars) is sought on the OEM index, then BarCode (10+ chars), then
            ' Part (2+ chars). When the input Brand has 3+ chars, a hit counts only if the first
            ' three letters agree, ignoring case: "Bosch" matches "BOSCH Tools". With a shorter
            ' Brand any hit counts.
            For i = 0 To dtPA.Rows.Count - 1
                PartInDB = Trim(dtPA.Rows(i).Item("Part"))
                BarCodeInDB = Trim(dtPA.Rows(i).Item("BarCode"))
                SKUInDB = Trim(dtPA.Rows(i).Item("SKU"))
                BrandInDB = Trim(dtPA.Rows(i).Item("Brand"))
                SupplierInDB = Trim(dtPA.Rows(i).Item("Supplier"))
                ' Reset for each row so a match from the previous row cannot carry over.
                dbRecordID = 0

                If dbRecordID = 0 Then
                    If Len(SKUInDB) >= 3 Then
                        RecordsetRefPart.Index = "OEM"
                        RecordsetRefPart.Seek("=", SKUInDB)
                        If Not RecordsetRefPart.NoMatch Then
                            If Len(BrandInDB) >= 3 Then
                                If LCase(Mid(Trim(RecordsetRefPart.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(BrandInDB), 1, 3)) Then
                                    dbRecordID = Val(RecordsetRefPart.Fields("UID").Value & "")
                                End If
                            Else
                                dbRecordID = Val(RecordsetRefPart.Fields("UID").Value & "")
                            End If
                        End If
                    End If
                End If

                ' Reached only when the SKU lookup found nothing or the brand did not agree.
                If dbRecordID = 0 Then
                    If Len(BarCodeInDB) >= 10 Then
                        RecordsetRefPart.Index = "BarCode"
                        RecordsetRefPart.Seek("=", BarCodeInDB)
                        If Not RecordsetRefPart.NoMatch Then
                            If Len(BrandInDB) >= 3 Then
                                If LCase(Mid(Trim(RecordsetRefPart.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(BrandInDB), 1, 3)) Then
                                    dbRecordID = Val(RecordsetRefPart.Fields("UID").Value & "")
                                End If
                            Else
                                dbRecordID = Val(RecordsetRefPart.Fields("UID").Value & "")
                            End If
                        End If
                    End If
                End If

                ' Part is the last resort and accepts the shortest key.
                If dbRecordID = 0 Then
                    If Len(PartInDB) >= 2 Then
                        RecordsetRefPart.Index = "Part"
                        RecordsetRefPart.Seek("=", PartInDB)
                        If Not RecordsetRefPart.NoMatch Then
                            If Len(BrandInDB) >= 3 Then
                                If LCase(Mid(Trim(RecordsetRefPart.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(BrandInDB), 1, 3)) Then
                                    dbRecordID = Val(RecordsetRefPart.Fields("UID").Value & "")
                                End If
                            Else
                                dbRecordID = Val(RecordsetRefPart.Fields("UID").Value & "")
                            End If
                        End If
                    End If
                End If


                ' A UID of 0, or one that Val cannot read, counts as no match. The Seek on UID
                ' puts the cursor back on the chosen record whichever index found it, since a
                ' later failed lookup may have moved it.
                If dbRecordID > 0 Then
                    RecordsetRefPart.Index = "UID"
                    RecordsetRefPart.Seek("=", dbRecordID)
                    If Not RecordsetRefPart.NoMatch Then
                        ' PriceA becomes RefPrice and PriceB becomes Price. InStkQty is cleared
                        ' first and only refilled when a WHStock row exists.
                        dtPA.Rows(i)("RefPrice") = Val(RecordsetRefPart.Fields("PriceA").Value & "")
                        dtPA.Rows(i)("Price") = Val(RecordsetRefPart.Fields("PriceB").Value & "")
                        dtPA.Rows(i)("InStkQty") = ""
                        dtPA.Rows(i)("Available") = Trim(RecordsetRefPart.Fields("Status").Value & "")
                        dtPA.Rows(i)("Category") = Trim(RecordsetRefPart.Fields("Category").Value & "")
                        dtPA.Rows(i)("SubCategory") = Trim(RecordsetRefPart.Fields("SubCategory").Value & "")
                        ' PackSize is copied only if the input table has that column. UnitSale
                        ' also needs PackUnit to exist in RefPart.
                        If dtPA.Columns.Contains("PackSize") Then
                            dtPA.Rows(i)("PackSize") = Trim(RecordsetRefPart.Fields("PackSize").Value & "")
                            If bPackFieldsExist Then
                                If dtPA.Columns.Contains("UnitSale") Then dtPA.Rows(i)("UnitSale") = Trim(RecordsetRefPart.Fields("PackUnit").Value & "")
                            End If
                        End If
                        If whStockExists Then
                            ' WHStock is keyed by the reference record's SKU, not the input SKU.
                            ' Rows come out as, for example, "BRI:4,MEL:0,PER:12,Total:16", with
                            ' Val turning empty fields into 0.
                            RecordsetWHStock.Seek("=", Trim(RecordsetRefPart.Fields("SKU").Value & ""))
                            Dim sStockQty As String
                            sStockQty = ""
                            If Not RecordsetWHStock.NoMatch Then
                                sStockQty = sStockQty & "BRI:" & Trim(Val(RecordsetWHStock.Fields("BRI").Value & ""))
                                sStockQty = sStockQty & ",MEL:" & Trim(Val(RecordsetWHStock.Fields("MEL").Value & ""))
                                sStockQty = sStockQty & ",PER:" & Trim(Val(RecordsetWHStock.Fields("PER").Value & ""))
                                sStockQty = sStockQty & ",Total:" & Trim(Val(RecordsetWHStock.Fields("Total").Value & ""))
                                dtPA.Rows(i)("InStkQty") = sStockQty
                            End If
                        End If
                    End If
                End If
            Next

            RecordsetRefPart.Close()
            If whStockExists Then RecordsetWHStock.Close()
            db_ReadOnly.Close()
            sRefProduct = CreateDXFromDataTable(dtPA, 0)
            GetRefProductPADX = sRefProduct
        Catch ex As Exception
            ' Closes the database on failure and returns at most 100 characters of the message
            ' after the "!".
            PBS.CloseAll(db_ReadOnly)
            Return "!" + Mid(ex.Message, 1, 100)
        End Try

    End Function
    ''' <summary>
    ''' Builds a count query by keeping the FROM part of sql and dropping any ORDER BY. For "Select
    ''' Part from Product where Grp='A' order by Part", the slice runs from "from " to just before
    ''' the space ahead of "order by", giving "Select Count (*) from Product where Grp='A'". The
    ''' search ignores case, and sql must contain "from ".
    ''' </summary>
    Private Function getCountSQL(ByVal sql As String) As String
        Dim s As String = ""
        If InStr(sql, ",") > 0 And InStr(sql, ".") = 0 And InStr(LCase(sql), "sum") = 0 And InStr(LCase(sql), "count") = 0 And InStr(LCase(sql), " as ") = 0 Then
            '   replace the columns to be returned
            Dim iStartPos2 As String = InStr(LCase(sql), "from ")
            Dim s1 As String = Mid(sql, 1, iStartPos2)
            Dim s_arr() As String = s1.Split(",")
            '   first remove the keyword SELECT from the first elment
            Dim s0 As String = s_arr(0)
            Dim spos As Integer = 0
            Dim j As Integer
            For j = 1 To Len(s0)
                If Mid(s0, j, 1) = " " Then spos = j
            Next
            s_arr(0) = Mid(s0, spos, Len(s0) - spos + 1)
            '   remove any additional comments/aliases from the last element
            Dim sLast As String = Trim(s_arr(s_arr.Length - 1))
            Dim iSpace As Integer = 0
            Dim i As Integer
            For i = 1 To Len(sLast)
                If Mid(sLast, i, 1) = " " Then
                    iSpace = i
                    Exit For
                End If
            Next
            s_arr(s_arr.Length - 1) = Mid(sLast, 1, iSpace)

            '   join the whole array back into a string
            s = Join(s_arr, ",")
            s = s.Replace(" ", "")
        End If
        '   calulate count(*) as .. part
        Dim iStartPos As String = InStr(LCase(sql), "from ")
        Dim iEndPos As String = InStr(LCase(sql), "order by")
        Dim s3 As String = ""
        If iEndPos > 0 Then
            s3 = "Select Count (*) " & Mid(sql, iStartPos, iEndPos - iStartPos - 1)
        Else
            s3 = "Select Count (*) " & Mid(sql, iStartPos, Len(sql) - iStartPos + 1)
        End If
        getCountSQL = s3
    End Function
    ''' <summary>
    ''' Runs SrchSQL read-only through Jet OLE DB and returns the rows as one CDX string. Fields are
    ''' joined by "~_" and rows by "~|". The first row is the row count followed by the column
    ''' names.
    ''' </summary>
    Public Function GetUserCDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim ds As New DataSet
        Dim CDX As String
        Dim CurrentDirectory As String
        CurrentDirectory = System.AppDomain.CurrentDomain.BaseDirectory
        Dim sLogMsg As String
        Try
            Dim cmd As New OleDbCommand
            Dim i As Integer
            Dim j As Integer
            '   for Reference database
            If Mid(DBLocation, 1, 2) = "./" Then
                '   the below statement relies on directory to be specified 
                '   as "PR" in the db profile
                DBLocation = CurrentDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For j = 1 To Len(DBLocation)
                    If Mid(DBLocation, j, 1) = "/" Then Mid(DBLocation, j, 1) = "\"
                Next
            End If
            '   if nothing is specified, reqd by Purchase history 
            '   dbname has the whole path for that database
            If DBLocation = "" Then
                DBLocation = CurrentDirectory
            End If

            DBLocation = DBLocation.Replace("^", "&")
            DBLocation = DBLocation.Replace("`", "<")

            db = db.Replace("^", "&")
            db = db.Replace("`", "<")

            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")

            ' The trailing backslash lets db be appended directly to the folder.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            Dim sDBConnString As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" _
                & DBLocation & db & ";Jet OLEDB:Database Password=<DB_PASSWORD>;" _
                & "Mode = Read;"
            Dim dbConn As OleDbConnection = New OleDbConnection(sDBConnString)
            Dim arrCDXHeader(0 To 0) As String
            Dim arrCDXData(0 To 0) As String
            Dim lMaxRow As String = ""
            Dim lMaxRowAllowed As Integer = 0
            Dim sSql As String = SrchSQL
            ' Fill opens and closes the connection itself, so there is no explicit Open call.
            Dim da As OleDbDataAdapter = New OleDbDataAdapter(sSql, dbConn)
            da.Fill(ds, "tbl")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Only the first returned row is written to the user log. The log status is
                    ' kept but does not change the CDX result.
                    sLogMsg = UserLog(ds.Tables(0).Rows(0))
                End If
            End If
            da.Dispose()
            dbConn.Dispose()

            Dim iColCount As Integer = ds.Tables(0).Columns.Count()
            Dim iRowCount As Integer = ds.Tables(0).Rows.Count()
            ReDim arrCDXHeader(iColCount)
            ' Slot 0 of the data array holds the header line and slots 1 to iRowCount hold the
            ' rows.
            ReDim arrCDXData(iRowCount)

            ' lMaxRowAllowed stays 0 here, so the header always leads with the actual row count.
            If lMaxRowAllowed > 0 Then
                arrCDXHeader(0) = lMaxRowAllowed
            Else
                arrCDXHeader(0) = iRowCount
            End If

            For i = 0 To iColCount - 1
                arrCDXHeader(i + 1) = ds.Tables(0).Columns(i).ColumnName
            Next i
            arrCDXData(0) = Join(arrCDXHeader, "~_")

            ' Slot 0 of the header array is not overwritten, so each data row also starts with the
            ' count. Two rows of Name and UserName give "2~_Name~_UserName~|2~_v1~_v2~|2~_v3~_v4".
            For j = 0 To iRowCount - 1
                '   get the rows into the array and join
                For i = 0 To iColCount - 1
                    ' The & "" turns DBNull values into empty strings.
                    arrCDXHeader(i + 1) = ds.Tables(0).Rows(j)(i) & ""
                Next i

                arrCDXData(j + 1) = Join(arrCDXHeader, "~_")
                '   ready to get next row
            Next j
            CDX = Join(arrCDXData, "~|")
            ds.Clear()
            GetUserCDX = CDX
        Catch ex As Exception
            Return "!" + ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Appends one comma-separated line to UserLog.txt: Name, UserName, a fixed mask, CustomerName,
    ''' the date as dd/MMM/yyyy and the time as HH:mm. FileShare.ReadWrite lets others keep the file
    ''' open; this write does not take logFileLock. A missing column throws and returns "!" plus the
    ''' message.
    ''' </summary>
    Public Function UserLog(ByVal dr As DataRow) As String
        Dim sLogMsg As String
        Try
            Dim sDelim As String = ","
            Dim sLogText As String = ""

            sLogText = sLogText & dr("Name") & sDelim
            sLogText = sLogText & dr("UserName") & sDelim
            sLogText = sLogText & "********" & sDelim
            sLogText = sLogText & dr("CustomerName") & sDelim
            sLogText = sLogText & Now().ToString("dd/MMM/yyyy") & sDelim
            sLogText = sLogText & Now().ToString("HH:mm")
            Dim logFs As New FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "UserLog.txt", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Dim logSw As New StreamWriter(logFs)
            logSw.WriteLine(sLogText)

            logSw.Flush()
            logSw.Close()
            logFs.Close()
            sLogMsg = "Success"
            UserLog = sLogMsg
        Catch ex As Exception
            sLogMsg = "!" + ex.Message
            Return sLogMsg
        End Try

    End Function

End Class
