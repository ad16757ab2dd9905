Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.OleDb
Imports DAO

Partial Public Module DataAccess

#Region "DX Upload Functions"
    ''' <summary>
    ''' Looks a name up case-insensitively in an OLE DB schema rowset. It returns the name in the
    ''' spelling the provider reports, or "" when the name is absent or no rowset comes back.
    ''' </summary>
    Private Function findDxSchemaName(ByVal conn As OleDbConnection, ByVal schema As Guid, ByVal restrictions As Object(), ByVal nameColumn As String, ByVal name As String) As String
        Dim schemaTable As DataTable = conn.GetOleDbSchemaTable(schema, restrictions)
        If schemaTable Is Nothing Then Return ""
        For Each row As DataRow In schemaTable.Rows
            Dim schemaName As String = row(nameColumn).ToString()
            If String.Equals(schemaName, name, StringComparison.OrdinalIgnoreCase) Then Return schemaName
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Applies multi-table DX text through DAO. dxTable lists table names separated by "~~", and dx
    ''' holds one block per table in the same order. Each block has a header row of field names
    ''' followed by value rows. The result is "Success" or "!" plus the message. A remote IP
    ''' forwards the whole call, and database names containing "rpt" go to the single-table report
    ''' routine.
    ''' </summary>
    Public Function UpdatePBSDataDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal remoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False) As String
        If remoteServerIP > "" Then Return updateRemotePbsDataDX(dx, dxTable, dbLocation, db, remoteServerIP, ownerLock)

        ' The lock check is skipped when the caller already holds the lock. A "!" result from
        ' getLockStatus is returned as the failure.
        If Not ownerLock Then
            Dim LockStatus As String = getLockStatus(dbLocation, "WRITE")
            If Mid(LockStatus, 1, 1) = "!" Then Return LockStatus
        End If

        If InStr(LCase(db), "rpt") > 0 Then
            Return UpdateReportDX(dx, dxTable, dbLocation, db)
        End If


        Dim dbEngine As DAO.DBEngine, useTransactions As Integer = 0
        dbEngine = New DAO.DBEngine
        Dim field As DAO.Field
        Dim rs As Recordset, RsBusinfo As Recordset
        Dim fld As Integer, rec As Integer, item As Integer, pos As Integer
        Dim tables As String() = {}, records As String() = {}, recs As String() = {}, DXFieldNames As String() = {}
        ' The log entry keeps the text as received, before any token replacement.
        Dim dxLogEntry As String = dxTable & "||" & dx

        'initialize private variables
        Dim ASCI149 As String = Chr(149) 'asci 149
        Dim ASCI151 As String = Chr(151) 'asci 151
        Dim ASCI155 As String = Chr(155) 'asci 155
        dx = dx.Replace("^", "&").Replace("`", "<") 'Make sure any ` and ^ characters are put back
        ' Table names only use the "~~" separator, so records(n) pairs with tables(n) by position.
        dxTable = dxTable.Replace("~~", ASCI149)
        dx = dx.Replace("~~", ASCI149)
        dx = dx.Replace("~_", ASCI151)
        dx = dx.Replace("~|", ASCI155)
        tables = dxTable.Split(CType(ASCI149, Char))
        records = dx.Split(CType(ASCI149, Char))

        Dim UpdateSIRecord As Boolean = False

        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Dim CurPath As String = CurDir()
        Dim PbsDb As DAO.Database = Nothing
        Dim Pbo As DAO.Database = Nothing
        Try
            Dim HasPBO As Boolean = False
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            PbsDb = dbEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            ' For pbs.mdb the companion "pbo" database is also opened. Activated999 in BusInfo
            ' decides whether pbstrans and stktrans rows are written there instead.
            If LCase(db) = "pbs.mdb" Then
                Pbo = dbEngine.OpenDatabase(dbLocation & "pbo", False, False, ";pwd=" & dbPwd)
                RsBusinfo = PbsDb.OpenRecordset("Select Activated999 from Pbs.BusInfo")
                HasPBO = RsBusinfo.Fields("Activated999").Value
                RsBusinfo.Close()
            Else
                Pbo = Nothing
            End If

            ' Both databases were opened from the same engine's default workspace, so this one
            ' transaction covers writes to either.
            dbEngine.BeginTrans()
            useTransactions = -1  'indicates we've began a transaction - if anyone knows a better 
            '               'way to find this couldn't find anything in the Engine to check
            For rec = 0 To records.Length - 1
                recs = records(rec).Split(CType(ASCI155, Char))
                fld = 0
                DXFieldNames = recs(0).Split(CType(ASCI151, Char))
                fld = DXFieldNames.Length
                ' Copies the header because DXFieldNames is reused for each value row.
                Dim DXFieldNamesRect(fld) As String
                For pos = 0 To fld - 1
                    DXFieldNamesRect(pos) = DXFieldNames(pos)
                Next
                ' fld first holds the number of value rows. The For below reads its limit once, so
                ' reassigning fld inside the loop to the row's field count does not change how
                ' many rows are read.
                fld = recs.GetUpperBound(0)
                If (LCase(tables(rec)) = "pbstrans" Or LCase(tables(rec)) = "stktrans") And HasPBO And LCase(db) = "pbs.mdb" Then
                    rs = Pbo.OpenRecordset(tables(rec))
                Else
                    rs = PbsDb.OpenRecordset(tables(rec))
                End If

                ' Info tables are edited by position, so only other tables need the UID index for
                ' Seek.
                If Not InStr(LCase(tables(rec)), "info") > 0 Then rs.Index = "UID"
                Dim UIDPos As Integer = 0 'Check if first field is numeric (assumed to be the uid, otherwise search for the uid field name)
                ' A header starting with a positive number, like the count that
                ' CreateDXFromRecordset writes first, moves the UID to position 1. For example,
                ' "12~_UID~_Name" gives UIDPos 1, while "UID~_Name" gives 0.
                If Val(DXFieldNamesRect(0)) > 0 Then UIDPos = 1

                For item = 1 To fld
                    UpdateSIRecord = False
                    DXFieldNames = recs(item).Split(CType(ASCI151, Char))
                    fld = DXFieldNames.GetUpperBound(0) + 1
                    If DXFieldNames.Length < 1 Then Exit For
                    ' The UID's sign picks the action. Negative deletes the record whose UID is
                    ' that value made positive, and a missing record is ignored. Positive edits
                    ' the record and fails if it is not found. Zero adds a new record. Info tables
                    ' are always edited at their first record.
                    If Val(DXFieldNames(UIDPos)) < 0 Then
                        If Not InStr(LCase(tables(rec)), "info") > 0 Then
                            rs.Seek("=", Val(DXFieldNames(UIDPos)) * -1)
                            If Not rs.NoMatch Then
                                If PBS.DeleteRec(rs) = False Then
                                    Throw New Exception("Error-Deleting " & rs.Name & "-" & PBS.errorMessage)
                                End If
                            End If
                        End If
                    Else
                        If InStr(LCase(tables(rec)), "info") > 0 Then
                            'Always edit the first record in the table
                            rs.MoveFirst()
                            If PBS.EditRec(rs) = False Then
                                Throw New Exception("Error-Edit " & rs.Name & "-" & PBS.errorMessage)
                            End If
                        Else
                            If Val(DXFieldNames(UIDPos)) > 0 Then
                                rs.Seek("=", Val(DXFieldNames(UIDPos)))
                                If Not rs.NoMatch Then
                                    If PBS.EditRec(rs) = False Then
                                        Throw New Exception("Error-Edit " & rs.Name & "-" & PBS.errorMessage)
                                    End If
                                Else
                                    Throw New Exception("Error Updating: " & rs.Name & "-UID:" & Trim(Str(DXFieldNames(UIDPos))) & " not found...")
                                End If
                            Else
                                If PBS.AddNewRec(rs) = False Then
                                    Throw New Exception("Error-AddNew " & rs.Name & "-" & PBS.errorMessage)
                                End If
                            End If
                        End If
                        'find Field Names
                        For f As Integer = UIDPos To fld - 1 'f is the field position in the record
                            ' Fields are matched by header name, so any column may be left out.
                            ' Starting at UIDPos skips the leading count cell when present.
                            Dim fieldVar As String = LCase(DXFieldNamesRect(f))
                            If Not fieldVar = "uid" And Not fieldVar = "recordcount" Then
                                field = rs.Fields(fieldVar)
                                If field.Type = DataTypeEnum.dbText Then
                                    If DXFieldNames(f) > "" Then
                                        field.Value = Trim(Left(DXFieldNames(f), field.Size) & "")
                                    Else
                                        field.Value = DBNull.Value
                                    End If
                                ElseIf field.Type = DataTypeEnum.dbInteger Or field.Type = DataTypeEnum.dbLong Or field.Type = DataTypeEnum.dbCurrency Or field.Type = DataTypeEnum.dbSingle Or field.Type = DataTypeEnum.dbDouble Then
                                    field.Value = Val(DXFieldNames(f) & "")
                                ElseIf field.Type = DataTypeEnum.dbDate Then
                                    ' An empty date stores Null, while non-empty text that is not
                                    ' a date leaves the field unchanged.
                                    If DXFieldNames(f) > "" Then
                                        If IsDate(DXFieldNames(f)) Then field.Value = DXFieldNames(f)
                                    Else
                                        field.Value = DBNull.Value
                                    End If
                                ElseIf field.Type = DataTypeEnum.dbBoolean Then
                                    ' Only "true" or a value Val reads as -1 is true; anything
                                    ' else, including "1", stores 0.
                                    If LCase(DXFieldNames(f)) = "true" Or Val(DXFieldNames(f)) = -1 Then
                                        field.Value = -1
                                    Else
                                        field.Value = 0
                                    End If
                                Else
                                    If DXFieldNames(f) > "" Then
                                        field.Value = DXFieldNames(f)
                                    Else
                                        field.Value = DBNull.Value
                                    End If
                                End If
                                ' Changing any of the four price fields flags the row, so a
                                ' product record also gets PriceUpdated set to today.
                                If fieldVar = "price1" Or fieldVar = "price2" Or fieldVar = "price3" Or fieldVar = "pricefretail" Then UpdateSIRecord = True
                            End If
                        Next
                        If LCase(tables(rec)) = "product" Then
                            If UpdateSIRecord Then rs.Fields("PriceUpdated").Value = Now.Date
                        End If
                        If PBS.UpdateRec(rs) = False Then
                            Throw New Exception("Error-Update " & rs.Name & "-" & PBS.errorMessage)
                        End If
                    End If
                Next
                rs.Close()
            Next

            Dim LogUID As Double = 0
            ' LastPostingUID is incremented inside the same transaction, so it rises only when the
            ' whole DX commits. The new value numbers the log entry.
            If LCase(db) = "pbs.mdb" Then
                'increase Last Posting
                RsBusinfo = PbsDb.OpenRecordset("Select LastPostingUID from Pbs.BusInfo")
                PBS.EditRec(RsBusinfo)
                RsBusinfo.Fields("LastPostingUID").Value = Val(RsBusinfo.Fields("LastPostingUID").Value & "") + 1
                LogUID = RsBusinfo.Fields("LastPostingUID").Value
                PBS.UpdateRec(RsBusinfo)
                RsBusinfo.Close()
            End If
            dbEngine.CommitTrans()
            PbsDb.Close()
            If LCase(db) = "pbs.mdb" Then
                Pbo.Close()

                ' Str(42) is " 42", which RSet right-aligns into 10 characters. LSet left-aligns
                ' "DX" into 10, giving fixed-width log columns.
                Dim UID As String = RSet(Str(LogUID), 10)
                Dim PostType As String = LSet("DX", 10)
                ' The log is appended only after the commit, with CR and LF removed so each
                ' posting stays on one line. FileShare.ReadWrite lets other processes keep the log
                ' open meanwhile.
                Using logFile = New FileStream(dbLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Using logWriter = New StreamWriter(logFile)
                        logWriter.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UID & " " & PostType & " " & dxLogEntry.Replace(vbCr, "").Replace(vbLf, ""))
                    End Using
                End Using
            End If
            ChDir(CurPath)
            If Mid(CurPath, 2, 1) = ":" Then ChDrive(Mid(CurPath, 1, 1))
            Return Trim("Success")
        Catch ex As Exception
            ' Rolls back only if BeginTrans was reached. The working directory is restored on this
            ' path as on success.
            If useTransactions = -1 Then dbEngine.Rollback()
            PBS.CloseAll(Pbo, PbsDb)
            ChDir(CurPath)
            If Mid(CurPath, 2, 1) = ":" Then ChDrive(Mid(CurPath, 1, 1))
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Does the same job as UpdatePBSDataDX through an OLE DB connection and generated SQL. Each
    ''' table and header column is checked against the schema, and values are formatted as SQL
    ''' literals by the column's .NET type. Each row becomes one INSERT, UPDATE or DELETE, and all
    ''' of them run in a single transaction.
    ''' </summary>
    Public Function UpdatePBSDataCDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal remoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False) As String
        If remoteServerIP > "" Then Return updateRemotePbsDataDX(dx, dxTable, dbLocation, db, remoteServerIP, ownerLock)

        If Not ownerLock Then
            Dim LockStatus As String = getLockStatus(dbLocation, "WRITE")
            If Mid(LockStatus, 1, 1) = "!" Then Return LockStatus
        End If

        Dim item As Integer, fld As Integer, rec As Integer
        Dim dxLogEntry As String = dxTable & "||" & dx

        'initialize private variables
        Dim ASCI149 As String = Chr(149) 'asci 149
        Dim ASCI151 As String = Chr(151) 'asci 151
        Dim ASCI155 As String = Chr(155) 'asci 155
        dx = dx.Replace("^", "&").Replace("`", "<") 'Make sure any ` and ^ characters are put back
        dxTable = dxTable.Replace("~~", ASCI149)
        dx = dx.Replace("~~", ASCI149)
        dx = dx.Replace("~_", ASCI151)
        dx = dx.Replace("~|", ASCI155)
        Dim tables As String() = dxTable.Split(CType(ASCI149, Char))
        Dim records As String() = dx.Split(CType(ASCI149, Char))

        Dim recs As String(), FldNamesLimit As Integer, DXFieldNames As String(), pos As Integer
        Dim sSql As String = ""
        Dim sUpdate As String = "", sValues As String = "", sColumns As String = ""
        Dim dbValue As String = ""
        Dim fldName As String = ""

        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Dim CurPath As String = CurDir()
        Dim cmd As New OleDbCommand
        Dim DBConnection As OleDbConnection = Nothing
        Dim dbTrans As OleDbTransaction = Nothing
        Try
            Dim HasPBO As Boolean = False
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            Dim cs As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & dbLocation & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"
            DBConnection = New OleDbConnection(cs)
            DBConnection.Open()
            If LCase(db) = "pbs.mdb" Then
                cmd.Connection = DBConnection
                cmd.CommandText = "Select Activated999 from Pbs.BusInfo"
                ' With Option Strict Off, the scalar Activated999 value converts straight to
                ' Boolean.
                HasPBO = cmd.ExecuteScalar()
            End If
            dbTrans = DBConnection.BeginTransaction()
            cmd.Transaction = dbTrans
            For rec = 0 To records.Length - 1
                recs = records(rec).Split(CType(ASCI155, Char))
                ' An unknown table or field fails before any statement for that block runs, and
                ' the rollback then undoes earlier blocks too.
                Dim tableName As String = findDxSchemaName(DBConnection, OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, Nothing}, "TABLE_NAME", tables(rec))
                If tableName = "" Then Throw New Exception("Error-Table " & tables(rec) & " not found...")
                FldNamesLimit = 0
                DXFieldNames = recs(0).Split(CType(ASCI151, Char))
                FldNamesLimit = DXFieldNames.Length
                Dim DXFieldNamesRect(FldNamesLimit) As String
                sColumns = ""
                For pos = 0 To FldNamesLimit - 1
                    DXFieldNamesRect(pos) = DXFieldNames(pos)
                    ' A numeric first header cell is the count, not a field, so it is not checked.
                    ' It is still kept in the select list, so dataset column positions keep
                    ' matching header positions.
                    If Not (pos = 0 AndAlso Double.TryParse(DXFieldNamesRect(pos), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Nothing)) Then
                        If findDxSchemaName(DBConnection, OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, tableName, Nothing}, "COLUMN_NAME", DXFieldNamesRect(pos)) = "" Then
                            Throw New Exception("Error-Field " & tables(rec) & "." & DXFieldNamesRect(pos) & " not found...")
                        End If
                    End If
                    If sColumns > "" Then sColumns += ","
                    sColumns += DXFieldNamesRect(pos)
                Next
                fld = recs.GetUpperBound(0)
                Dim dataAdapter As OleDbDataAdapter
                ' Fetching a single row is enough to fill the DataSet with the column types used
                ' below to format each value.
                sSql = "Select top 1 " & sColumns & " from " & tables(rec)
                dataAdapter = New OleDbDataAdapter(sSql, DBConnection)
                ' An OleDb command on a connection with a pending transaction must carry that
                ' transaction, so the adapter's select command is enlisted.
                dataAdapter.SelectCommand.Transaction = dbTrans
                Dim dbDataSet As New DataSet()
                dataAdapter.Fill(dbDataSet, tables(rec))
                dataAdapter.Dispose()

                Dim UIDPos As Integer = 0 'Check if first field is numeric (assumed to be the uid, otherwise search for the uid field name)
                If Val(DXFieldNamesRect(0)) > 0 Then UIDPos = 1

                For item = 1 To fld
                    DXFieldNames = recs(item).Split(CType(ASCI151, Char))
                    fld = DXFieldNames.GetUpperBound(0) + 1
                    If DXFieldNames.Length < 1 Then Exit For

                    'find Field Names
                    sUpdate = ""
                    sValues = ""
                    sColumns = ""
                    For f As Integer = UIDPos To fld - 1 'f is the field position in the record
                        fldName = LCase(DXFieldNamesRect(f))
                        dbValue = ""
                        If Not fldName = "uid" And Not fldName = "recordcount" Then
                            ' Column f of the fetched row matches header position f because the
                            ' select list was built from the same header in the same order.
                            Dim fldType As Type = dbDataSet.Tables(0).Columns(f).DataType
                            If fldType Is GetType(System.String) Then
                                If DXFieldNames(f) > "" Then
                                    ' Single quotes are doubled, so O'Brien becomes 'O''Brien'.
                                    dbValue = DXFieldNames(f).Replace("'", "''")
                                    If dbDataSet.Tables(0).Columns(f).MaxLength > 0 Then
                                        dbValue = "'" & Trim(Left(dbValue, dbDataSet.Tables(0).Columns(f).MaxLength)) & "'"
                                    Else
                                        dbValue = "'" & Trim(dbValue) & "'"
                                    End If
                                Else
                                    dbValue = "NULL"
                                End If
                            ElseIf fldType Is GetType(System.Double) OrElse fldType Is GetType(System.Int16) OrElse fldType Is GetType(System.Int32) OrElse fldType Is GetType(System.Int64) OrElse fldType Is GetType(System.Single) OrElse fldType Is GetType(System.Decimal) OrElse fldType Is GetType(System.Byte) Then
                                ' Str always writes a period as the decimal separator, so the
                                ' literal does not depend on the thread culture. Empty or
                                ' non-numeric text becomes 0.
                                dbValue = Trim(Str(Val(DXFieldNames(f) & "")))
                            ElseIf fldType Is GetType(System.DateTime) Then
                                If DXFieldNames(f) > "" Then
                                    ' Dates are written month-first with invariant culture inside
                                    ' # marks, the literal form Jet reads. Invalid text becomes
                                    ' NULL, whereas the DAO version leaves the field as it was.
                                    If IsDate(DXFieldNames(f)) Then dbValue = "#" & CDate(DXFieldNames(f)).ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#" Else dbValue = "NULL"
                                Else
                                    dbValue = "NULL"
                                End If
                            ElseIf fldType Is GetType(System.Boolean) Then
                                ' Booleans follow the same rule as the DAO version: only "true" or
                                ' -1 gives true.
                                If LCase(DXFieldNames(f)) = "true" Or Val(DXFieldNames(f)) = -1 Then
                                    dbValue = "true"
                                Else
                                    dbValue = "false"
                                End If
                            Else
                                If DXFieldNames(f) > "" Then
                                    dbValue = "'" & DXFieldNames(f).Replace("'", "''") & "'"
                                Else
                                    dbValue = "NULL"
                                End If
                            End If
                            ' A zero UID collects column and value lists for an INSERT, and a
                            ' positive UID collects a SET list. A negative UID collects neither,
                            ' since it only deletes.
                            If Val(DXFieldNames(UIDPos)) = 0 Then
                                If sColumns > "" Then
                                    sColumns += ","
                                    sValues += ","
                                End If
                                sColumns += "[" & fldName & "]"
                                sValues += dbValue
                            End If
                            If Val(DXFieldNames(UIDPos)) > 0 Then
                                If sUpdate > "" Then sUpdate += ","
                                sUpdate += "[" & fldName & "]=" & dbValue
                            End If
                        End If
                    Next
                    Dim pboPrefix As String = ""
                    ' In pbs.mdb with Activated999 set, transaction tables are addressed with the
                    ' pbo. prefix, matching the DAO version's routing of those rows.
                    If (LCase(tables(rec)) = "pbstrans" Or LCase(tables(rec)) = "stktrans") And LCase(db) = "pbs.mdb" And HasPBO Then pboPrefix = "pbo."
                    If Val(DXFieldNames(UIDPos)) < 0 Then
                        If Not InStr(LCase(tables(rec)), "info") > 0 Then
                            ' The sign is negated back, so a UID of -17 deletes the row whose uid
                            ' is 17.
                            sSql = "Delete from " & pboPrefix & tables(rec) & " where uid = " & -Val(DXFieldNames(UIDPos))
                        End If
                    Else
                        If InStr(LCase(tables(rec)), "info") > 0 Then
                            'Always edit the first record in the table
                            sSql = "Update " & tables(rec) & " set  " & sUpdate
                        Else
                            If Val(DXFieldNames(UIDPos)) > 0 Then
                                sSql = "Update " & pboPrefix & tables(rec) & " set  " & sUpdate & " where uid = " & Val(DXFieldNames(UIDPos))
                            Else
                                sSql = "Insert Into " & pboPrefix & tables(rec) & "(" & sColumns & ") VALUES (" & sValues & ")"
                            End If
                        End If
                    End If
                    cmd.Connection = DBConnection
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                Next
            Next
            ' Nothing is visible to other connections until this commit, so a failure on any row
            ' of any table undoes every statement.
            dbTrans.Commit()
            cmd.Dispose()
            DBConnection.Close()
            ChDir(CurPath)
            If Mid(CurPath, 2, 1) = ":" Then ChDrive(Mid(CurPath, 1, 1))
            Return Trim("Success")
        Catch ex As Exception
            Try
                ' A failing rollback is swallowed, so the caller receives the original error
                ' message.
                If dbTrans IsNot Nothing Then dbTrans.Rollback()
            Catch
            End Try
            cmd.Dispose()
            If DBConnection IsNot Nothing Then DBConnection.Close()
            ChDir(CurPath)
            If Mid(CurPath, 2, 1) = ":" Then ChDrive(Mid(CurPath, 1, 1))
            Return "!" & ex.Message
        End Try

    End Function

#End Region

End Module
