Imports GemBox.Spreadsheet
Imports System
Imports System.IO
Imports System.IO.Directory
Imports System.IO.Compression
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Web.Mail
Imports System.Web.HttpServerUtility
Imports System.Web
Imports System.web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Configuration.ConfigurationManager
Imports System.Data.SqlClient
Imports System.Math
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports GemBox.Document
Imports GemBox.Document.Tables
Imports System.Web.Services
Imports System.Web.Services.Description

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Applies a batch of row changes, sent as delimited text, to SQL Server tables inside one
    ''' transaction. It then bumps BusInfo.LastPostingUID and appends a line to PBSPost.LOG under
    ''' dbLocation. dxTable lists table names separated by "~~". dx holds one block per table in the
    ''' same order: blocks are split by "~~", record lines by "~|" and fields by "~_". Returns
    ''' "Success", or "!" plus the error message, in which case every change in the batch is rolled
    ''' back.
    ''' </summary>
    Function UpdatePBSDataSQLDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        Dim sqlConn As New SqlConnection(PBS.SQLConnectionString)
        Dim sqlConn2 As New SqlConnection(PBS.SQLConnectionString)
        sqlConn.Open()
        sqlConn2.Open()
        ' Captured before any unescaping, so the log line records the payload exactly as it was
        ' received.
        Dim dxs As String = dxTable & "||" & dx
        Dim dtField As New DataTable
        Dim dt As New DataTable
        Dim sqlString As String = ""
        Dim updFields As String = ""
        Dim updValue As String = ""
        Dim fieldValue As String = ""
        Dim stringDelim As String = ""
        Dim fieldCount As Integer = 0
        Dim bytesWritten As Integer = 0
        ' "^" and "`" stand in for "&" and "<" in the transport text and are turned back here, so
        ' data values can contain those characters.
        dx = dx.Replace("^", "&")
        dx = dx.Replace("`", "<")
        Dim i, j, rows, cols As Integer
        Dim fieldName As String
        Dim tableName() As String, row() As String, col() As String, fields() As String
        ' Each two-character delimiter is swapped for a single character, so Split, given a
        ' one-character string, can break the text on it.
        Dim tilde As String = Chr(149)
        Dim Uline As String = Chr(151)
        Dim Pipe As String = Chr(155)
        dxTable = dxTable.Replace("~~", tilde)
        dx = dx.Replace("~~", tilde)
        dx = dx.Replace("~_", Uline)
        dx = dx.Replace("~|", Pipe)
        tableName = dxTable.Split(tilde)
        row = dx.Split(tilde)
        Dim sqlCmd As SqlCommand = sqlConn.CreateCommand
        Dim transaction As SqlTransaction = sqlConn.BeginTransaction("PBSTransaction")
        sqlCmd.Connection = sqlConn
        sqlCmd.Transaction = transaction
        Try
            ' tableName(i) pairs with block row(i). A block with no matching name throws
            ' IndexOutOfRange and the whole batch rolls back.
            For i = 0 To row.Length - 1
                fields = row(i).Split(Pipe)
                cols = 0
                ' The first record line of a block is a header of column names, kept in fields2 so
                ' later lines are matched by position. For example, header "UID~_Name~_Qty" and
                ' line "7~_Bob~_3" give Name=Bob and Qty=3 for UID 7.
                col = fields(0).Split(Uline)
                cols = col.GetUpperBound(0) + 1
                Dim fields2(cols) As String
                For j = 0 To cols - 1
                    fields2(j) = col(j)
                Next
                rows = fields.GetUpperBound(0)
                ' Loads the target table's column names and SQL types. Only header names found
                ' here are written, and DATA_TYPE decides how each value is converted.
                sqlString = "select COLUMN_NAME, DATA_TYPE from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME='" & tableName(i).Replace("'", "''") & "'"
                dtField = PBS.getD(sqlString).Tables.Item(0)
                ' Keying on COLUMN_NAME lets Rows.Find look up the lowercased header name. This
                ' relies on the DataTable comparing case-insensitively, which is its default.
                Dim pKey(2) As DataColumn
                pKey(0) = dtField.Columns(0)
                dtField.PrimaryKey = pKey
                ' Starts at 1 to skip the header line. rows is the upper bound of fields, so j
                ' reaches the last record line.
                For j = 1 To rows
                    col = fields(j).Split(Uline)
                    cols = col.GetUpperBound(0) + 1
                    ' A blank trailing record line splits into one element and is dropped here as
                    ' well.
                    If col.Length < 2 Then ' Skip Invalid records.  so if wrong number of fields come through 
                        Continue For       '  it is ok.
                    End If
                    sqlString = ""
                    ' Parameters are cleared for every record line because one command object
                    ' serves every statement in the batch.
                    sqlCmd.Parameters.Clear()
                    Dim paramValue As Object
                    ' The UID in the first field picks the action. A negative value deletes the
                    ' record whose UID is its absolute value: "-42" gives "where UID =  42", with
                    ' Str adding a leading space. A positive value updates that UID. Zero or
                    ' non-numeric text inserts a new row.
                    If Val(col(0)) < 0 Then
                        sqlString = "DELETE FROM " & QuoteTableName(tableName(i)) & " where UID =  " & Str(CInt(Val(col(0) & "") * -1))
                    Else
                        If Val(col(0)) > 0 Then
                            updFields = ""
                            updValue = ""
                            fieldValue = ""
                            fieldCount = 0
                            'first do the updates
                            For k = 0 To cols - 1
                                ' UID and RecordCount columns are never assigned; the UID is used
                                ' only in the WHERE clause.
                                fieldName = LCase(fields2(k))
                                If fieldName = "uid" Or fieldName = "recordcount" Then
                                    Continue For
                                End If
                                Dim drField As DataRow = dtField.Rows.Find(fieldName)
                                If Not drField Is Nothing Then
                                    fieldCount += 1
                                    ' varchar values are trimmed. datetime values that parse with
                                    ' a year after 1900 pass through as text, and anything else
                                    ' becomes NULL. Every other type goes through Val, so "12abc"
                                    ' becomes 12, while blank becomes NULL.
                                    Select Case LCase(drField("DATA_TYPE"))
                                        Case "varchar"
                                            paramValue = Trim(col(k))
                                        Case "datetime"
                                            If IsDate(col(k)) Then
                                                If Year(col(k)) > 1900 Then
                                                    paramValue = col(k)
                                                Else
                                                    paramValue = DBNull.Value
                                                End If
                                            Else
                                                paramValue = DBNull.Value
                                            End If
                                        Case Else
                                            If Trim(col(k)) <> "" Then
                                                paramValue = Val(col(k))
                                            Else
                                                paramValue = DBNull.Value
                                            End If
                                    End Select
                                    ' Parameters are numbered by matched fields only, so skipped
                                    ' columns leave no gaps. With headers UID, Code, Bad, Qty,
                                    ' where Bad is not a column, the clause is "code=@p1,qty=@p2".
                                    If fieldCount > 1 Then updFields += "," ' Don't put in leading comma on first one
                                    updFields &= fieldName & "=@p" & fieldCount
                                    sqlCmd.Parameters.AddWithValue("@p" & fieldCount, paramValue)
                                End If


                            Next

                            sqlString = "UPDATE " & QuoteTableName(tableName(i)) & " Set " & updFields
                            sqlString &= " where uid =@uid"
                            ' Val of the first field is bound as @uid, the only parameter that is
                            ' not numbered.
                            sqlCmd.Parameters.AddWithValue("@uid", Val(col(0)))

                        Else
                            updFields = ""
                            updValue = ""

                            fieldCount = 0

                            sqlString &= ") Values ("
                            fieldCount = 0
                            ' Builds matching column and value lists using the same numbering and
                            ' type rules as the update branch. Header names not in the table are
                            ' left out of both lists.
                            For k = 0 To cols - 1
                                fieldName = LCase(fields2(k))
                                If fieldName = "uid" Or fieldName = "recordcount" Then
                                    Continue For
                                End If

                                Dim drField As DataRow = dtField.Rows.Find(fieldName)
                                If Not drField Is Nothing Then
                                    fieldCount += 1
                                    Select Case LCase(drField("DATA_TYPE"))
                                        Case "varchar"
                                            paramValue = Trim(col(k))
                                        Case "datetime"
                                            If IsDate(col(k)) Then
                                                If Year(col(k)) > 1900 Then
                                                    paramValue = col(k)
                                                Else
                                                    paramValue = DBNull.Value
                                                End If
                                            Else
                                                paramValue = DBNull.Value
                                            End If
                                        Case Else
                                            If Trim(col(k)) <> "" Then
                                                paramValue = Val(col(k))
                                            Else
                                                paramValue = DBNull.Value
                                            End If
                                    End Select
                                    If fieldCount > 1 Then
                                        updFields += ","
                                        updValue += "," 'Don't put in leading comma on first one
                                    End If
                                    updFields &= fieldName
                                    updValue &= "@p" & fieldCount
                                    sqlCmd.Parameters.AddWithValue("@p" & fieldCount, paramValue)
                                End If

                            Next
                            sqlString = "INSERT INTO " & QuoteTableName(tableName(i)) & "(" & updFields & ") VALUES (" & updValue & ")"

                        End If

                    End If
                    sqlCmd.CommandText = sqlString

                    ' ExecuteNonQuery returns the number of rows affected. Zero, such as an update
                    ' or delete of a UID that does not exist, throws, so the batch rolls back
                    ' rather than partly applying.
                    bytesWritten = sqlCmd.ExecuteNonQuery()
                    If bytesWritten = 0 Then
                        Throw New System.Exception("SQL Update Error: No Rows updated - " & sqlString)
                    End If

                Next j

            Next i
            ' The posting counter moves in the same transaction, so it only advances when every
            ' record line succeeded. A BusInfo table with no rows makes the whole batch fail.
            sqlCmd.CommandText = "Update BusInfo set LastPostingUID=LastPostingUID + 1"
            bytesWritten = sqlCmd.ExecuteNonQuery()
            If bytesWritten = 0 Then
                Throw New System.Exception("SQL Update Error: No Rows updated - " & sqlString)
            End If

            transaction.Commit()
            sqlConn2.Close()
            ' Logging runs after the commit. A logging failure is only recorded through
            ' PBS.logError, and the call still returns "Success".
            Try

                Dim dtBusInfo As DataTable = PBS.getD("Select LastPostingUID from BusInfo").Tables(0)
                Dim PostingUID As Double = dtBusInfo.Rows(0).Item("LastPostingUID")
                ' The new counter is right-aligned in 10 characters and "DX" is left-aligned in
                ' 10, giving fixed-width columns. Line breaks are stripped from the raw payload so
                ' each posting stays on one log line.
                Dim sPostingUID As String = RSet(Str(PostingUID), 10)
                Dim sDOCType As String = LSet("DX", 10)


                ' FileMode.Append creates the file when it is absent. FileShare.ReadWrite lets
                ' other handles keep the file open while this line is appended.
                Using fs As FileStream = New FileStream(dbLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Dim tw As StreamWriter = New StreamWriter(fs)
                    tw.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & sPostingUID & " " & sDOCType & " " & dxs.Replace(vbCr, "").Replace(vbLf, ""))
                    tw.Flush()
                    tw.Close()
                End Using

            Catch exLog As Exception
                PBS.logError("Function:UpdatePBSDataSQLDX", exLog.Message)
            End Try

            UpdatePBSDataSQLDX = Trim("Success")
        Catch ex As Exception
            ' Rollback errors are swallowed, so the caller gets the original failure message
            ' rather than the rollback's.
            Try
                transaction.Rollback()
            Catch ex2 As Exception
                'Intentionally Left Empty
            End Try

            UpdatePBSDataSQLDX = "!" & ex.Message
        Finally
            sqlConn.Close()
            sqlConn2.Close()
        End Try
    End Function

    ''' <summary>
    ''' Brackets each dot-separated part of a table name and doubles any "]" inside it, so a part
    ''' cannot close its bracket early. A part that is already bracketed is unwrapped and unescaped
    ''' first, so quoting twice gives the same result. For example, "dbo.[My]]Tab]" becomes
    ''' "[dbo].[My]]Tab]" and " Stock" becomes "[Stock]".
    ''' </summary>
    Private Shared Function QuoteTableName(ByVal name As String) As String
        Dim parts() As String = name.Split("."c)
        For p As Integer = 0 To parts.Length - 1
            Dim part As String = Trim(parts(p))
            If part.StartsWith("[") AndAlso part.EndsWith("]") AndAlso part.Length >= 2 Then
                part = part.Substring(1, part.Length - 2).Replace("]]", "]")
            End If
            parts(p) = "[" & part.Replace("]", "]]") & "]"
        Next
        Return String.Join(".", parts)
    End Function


    ''' <summary>
    ''' Runs strSql through PBS.getD and returns the first result table as text, with record lines
    ''' joined by "~|" and fields by "~_". Before running the query, "^", "`" and "*" become
    ''' "&amp;", "&lt;" and "%". The first line holds the row count followed by the column names,
    ''' and each later line holds its 1-based row number followed by the values. A failure returns
    ''' "!" plus the message.
    ''' </summary>
    Function GetSQLPDX(ByVal strSql As String) As String

        Dim picPartExists As Boolean
        Dim picCustCodeExists As Boolean
        Dim sw As New Stopwatch
        Dim sw2 As New Stopwatch
        sw.Start()
        sw2.Start()
        strSql = strSql.Replace("^", "&")
        strSql = strSql.Replace("`", "<")
        strSql = strSql.Replace("*", "%")
        Dim myDataSet As New DataSet
        Dim myDatatable As New DataTable

        Try
            myDatatable = PBS.getD(strSql).Tables(0)
            ' row gets one slot per data row plus one for the header. fields gets a leading slot
            ' for the count or row number, one slot per column, and a trailing slot for PicYN.
            Dim row(myDatatable.Rows.Count) As String
            Dim fields(myDatatable.Columns.Count + 1) As String
            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim rows As Integer = myDatatable.Rows.Count
            Dim cols As Integer = myDatatable.Columns.Count
            fields(0) = myDatatable.Rows.Count
            For j = 0 To cols - 1
                fields(j + 1) = myDatatable.Columns(j).ColumnName
            Next
            ' When the first column is Part or CustCode, the trailing slot becomes PicYN, set to Y
            ' or N by whether pics\<value>.jpg exists under the application base directory.
            ' Otherwise that slot stays Nothing and Join writes an empty trailing field. Columns
            ' Part and Desc with 2 rows give a header "2~_Part~_Desc~_PicYN".
            If LCase(fields(1)) = "part" Then
                fields(cols + 1) = "PicYN"
                picPartExists = True
            End If
            If LCase(fields(1)) = "custcode" Then
                fields(cols + 1) = "PicYN"
                picCustCodeExists = True
            End If
            row(i) = Join(fields, "~_")
            For i = 0 To rows - 1
                fields(0) = Trim(Str(i + 1))
                For j = 0 To cols - 1
                    ' "~" in values becomes "-" so a value cannot form one of the delimiters.
                    ' DBNull becomes "" through the & concatenation.
                    fields(j + 1) = (myDatatable.Rows(i).Item(j) & "").Replace("~", "-")
                Next
                If picPartExists Then
                    If (System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(myDatatable.Rows(i).Item("Part")) & ".jpg")) Then
                        fields(cols + 1) = "Y"
                    Else
                        fields(cols + 1) = "N"
                    End If
                End If
                If picCustCodeExists Then
                    If (System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(myDatatable.Rows(i).Item("CustCode")) & ".jpg")) Then
                        fields(cols + 1) = "Y"
                    Else
                        fields(cols + 1) = "N"
                    End If
                End If
                row(i + 1) = Join(fields, "~_")
            Next
            picCustCodeExists = False
            picPartExists = False
            sw2.Stop()
            GetSQLPDX = Join(row, "~|")
        Catch ex As Exception
            myDataSet.DataSetName = "!" & ex.Message
            GetSQLPDX = "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns one transaction ID as a header block and a lines block joined by "~~". The header is
    ''' the Pbstrans row read through GetPDX, and the lines are its Stktrans rows in Lne order.
    ''' Errors are logged with the ID and returned as "!" plus the message.
    ''' </summary>
    Function GetIDX(ByVal ID As String, ByVal DBLocation As String, ByVal db As String) As String

        Try
            Dim dt As DataTable = GetPBSData("Select PackConversion,ROUnitQty from PBSInfo", "PBSInfo", DBLocation).Tables(0)
            Dim sSQL = "Select UID,ID,PackSlip,InvNo,OrderNo,DueDate,Reference,Salesman,"
            sSQL &= "CustCode,BillTo,Name,Address1,Address2,Address3,DelNme,DelAd1,DelAd2,DelAd3,"
            sSQL &= "Courier,ConNote,Cartons,Weight,Message,Area,Freight,SubTotal,GST,Total,Status "
            sSQL &= "from Pbstrans  where ID = '" & Replace(ID, "'", "''") & "'"
            Dim sHeader As String
            sHeader = GetPDX(sSQL, DBLocation, db)
            Dim pLines As String
            ' Pack conversion applies only when PBSInfo.PackConversion is set and the ID starts
            ' with "SO" in any case. The pack size then comes from Product.PackSize, or from
            ' Product.UnitQty when ROUnitQty is set.
            If (dt.Rows(0).Item("PackConversion") = True) And (UCase(Mid(ID, 1, 2)) = "SO") Then


                If dt.Rows(0).Item("ROUnitQty") = False Then
                    sSQL = "Select Stktrans.Part,AltPart,SuppPart, [Desc],Stktrans.InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,Stktrans.UID,Stktrans.Status,Cost,Stktrans.TaxCode, Product.PackSize as PKSize "
                Else
                    sSQL = "Select Stktrans.Part,AltPart,SuppPart, [Desc],Stktrans.InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,Stktrans.UID,Stktrans.Status,Cost,Stktrans.TaxCode, Product.UnitQty as PKSize "
                End If

                sSQL &= "from PBO.Stktrans Left Join PBS.Product on Product.Part = Stktrans.Part "
                sSQL &= "where Stktrans.ID = '" & Replace(ID, "'", "''") & "' Order By Stktrans.Lne"

                Dim dt1 As DataTable = GetPBSData(sSQL, "Stktrans", DBLocation).Tables(0)
                Dim i As Integer = 0
                For i = 0 To dt1.Rows.Count - 1
                    ' Lines with a pack size above 1 are restated per pack. With Price 2, Ord 24
                    ' and PkSize 12, Price becomes 24, Ord becomes 2, and Nett becomes 2 × 24 =
                    ' 48, replacing whatever Nett was stored.
                    If Val(dt1.Rows(i).Item("PkSize") & "") > 1 Then
                        dt1.Rows(i).Item("Price") = Val(dt1.Rows(i).Item("Price") & "") * Val(dt1.Rows(i).Item("PkSize") & "")
                        dt1.Rows(i).Item("Ord") = Val(dt1.Rows(i).Item("Ord") & "") / Val(dt1.Rows(i).Item("PkSize") & "")
                        dt1.Rows(i).Item("Nett") = Val(dt1.Rows(i).Item("Ord") & "") * Val(dt1.Rows(i).Item("Price") & "")
                    End If
                Next i
                ' The converted rows exist only in memory, so they are serialized from dt1 rather
                ' than re-read with GetPDX.
                pLines = CreateDXFromDataTable(dt1, 0)
            Else

                sSQL = "Select  Part,AltPart,SuppPart, [Desc],InStkQty, Ord,Supp,RefPrice,Disc,Price,Nett,UID,Status,Cost,TaxCode "
                sSQL &= "from Stktrans  where ID = '" & Replace(ID, "'", "''") & "' Order By Stktrans.Lne"
                pLines = GetPDX(sSQL, DBLocation, db)
            End If

            Return sHeader & "~~" & pLines

        Catch ex As Exception
            PBS.logError("Function:GetIDX ID=" & ID, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

End Class
