Imports System.Data.SqlClient
Imports DAO
Imports System.IO
Imports System.Web.Mail
Imports System.Data.OleDb
Imports System.Text
Imports System.Net

Partial Public Module DataAccess
#Region "Update, Insert data"

    ''' <summary>
    ''' Reads one query into a DataSet. DBLocation is split into a folder and one of a fixed set of
    ''' database file names, the database is opened read-only through DAO, SrchSQL is run, and every
    ''' row is copied into one DataTable named SrchTbl. Failures do not throw: the returned
    ''' DataSet's name is "!" followed by up to 250 characters of the error message, so callers
    ''' check DataSetName.
    ''' </summary>
    Public Function GetPBSData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String) As DataSet
        Dim dsPBS As New DataSet
        Dim DBase As DAO.DBEngine = New DAO.DBEngine
        Dim rs As DAO.Recordset
        Dim row, col, cnt As Integer
        Dim values As New Object
        Dim datasetName As String
        Dim password As String = "YOUR_DB_PASSWORD"
        Dim db As String
        Dim dbCur As DAO.Database
        Dim path As String
        Dim arow As DataRow
        Dim table As DataTable
        Dim field As DAO.Field
        Dim fieldName As String
        Dim [type] As Integer
        Dim fldCnt As Integer
        Dim recCnt As Integer
        Dim i As Integer
        Dim lenLocation As Integer
        Dim rs2 As DAO.Recordset
        Dim activated As Boolean
        Dim ex As Exception
        Try
            db = "pbs.mdb"
            ' Lower-casing lets the file-name checks below match any casing, and db then gets its
            ' own fixed casing. For example, "C:\Data\PBO.MDB" becomes "c:\data\pbo.mdb", the
            ' "\pbo.mdb" check matches, and the result is folder "c:\data" with db "PBO.mdb".
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' Each recognised file name found in the path is removed from it and recorded in db.
            ' If several match, the last check wins. If none matches, db stays "pbs.mdb" and the
            ' whole string is used as the folder.
            If InStr(DBLocation, "\pbs.mdb") > 0 Then
                db = "PBS.mdb"
                DBLocation = DBLocation.Replace("\pbs.mdb", "")
            End If
            If InStr(DBLocation, "\pbo.mdb") > 0 Then
                db = "PBO.mdb"
                DBLocation = DBLocation.Replace("\pbo.mdb", "")
            End If
            If InStr(DBLocation, "\pbsref.mdb") > 0 Then
                db = "PBSRef.mdb"
                DBLocation = DBLocation.Replace("\pbsref.mdb", "")
            End If
            If InStr(DBLocation, "\pbsprint.mdb") > 0 Then
                db = "PBSPrint.mdb"
                DBLocation = DBLocation.Replace("\pbsprint.mdb", "")
            End If
            If InStr(DBLocation, "\peachrpt.mdb") > 0 Then
                db = "peachrpt.mdb"
                DBLocation = DBLocation.Replace("\peachrpt.mdb", "")
            End If
            If InStr(DBLocation, "\pbz.mdb") > 0 Then
                db = "pbz.mdb"
                DBLocation = DBLocation.Replace("\pbz.mdb", "")
            End If
            ' A value with no backslash and no leading "/" is read as dotted notation, where every
            ' "." becomes "\". A name with no dots first gets a leading "\" so it points at a
            ' folder under the root of the current drive. So "data.pbs" becomes "data\pbs" and
            ' "pbsvb" becomes "\pbsvb".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 And Left(DBLocation, 1) <> "/" Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                lenLocation = Len(DBLocation)
                For i = 1 To lenLocation
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            ' The process-wide current directory is switched to the database folder, and path
            ' keeps the previous one so it can be restored both after success and in the Catch.
            ' ChDir alone does not change the drive, hence the separate ChDrive when the folder
            ' has a drive letter.
            path = CurDir()
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then
                ChDrive(Mid(DBLocation, 1, 1))
            End If
            ' The database is opened non-exclusive and read-only, by folder plus db, with the
            ' password in the DAO connect string.
            dbCur = DBase.OpenDatabase(DBLocation & "\" & db, False, True, ";pwd=" & password)

            ' This applies only to pbs.mdb queries whose text mentions pbstrans or stktrans. For
            ' those, the Activated999 flag in BusInfo decides whether the SQL is first rewritten
            ' through sql999. Any error reading the flag is swallowed and the query runs as given.
            If LCase(db) = "pbs.mdb" And (InStr(LCase(SrchSQL), "pbstrans") > 0 Or InStr(LCase(SrchSQL), "stktrans") > 0) Then
                Try
                    rs2 = dbCur.OpenRecordset("Select Activated999 from Pbs.BusInfo")
                    activated = rs2.Fields("Activated999").Value
                    rs2.Close()
                    If activated Then SrchSQL = sql999(SrchSQL)
                Catch ex
                End Try
            End If

            rs = dbCur.OpenRecordset(SrchSQL)

            ' A freshly opened DAO recordset counts only the records visited so far. Moving to the
            ' last record and back makes RecordCount the full count, which the DataSet name and
            ' GetRows rely on. An empty result skips the moves, since MoveLast with no records
            ' raises an error.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If
            ' The DataSet name carries the row count, so 42 rows give "dsPBS42".
            datasetName = "dsPBS" & rs.RecordCount.ToString
            dsPBS = New DataSet(datasetName)
            table = New DataTable(SrchTbl)

            ' Column types follow the DAO field types: dbDate becomes DateTime; dbLong,
            ' dbCurrency, dbSingle and dbDouble become Double; dbBoolean becomes Boolean. Every
            ' other type, including short integers and text, stays String.
            For Each field In rs.Fields
                [type] = field.Type
                fieldName = field.Name
                Dim col0 As New DataColumn(fieldName)
                col0.DataType = System.Type.GetType("System.String")
                If rs.Fields(fieldName).Type = dao.dataTypeEnum.dbDate Then
                    col0.DataType = System.Type.GetType("System.DateTime")
                ElseIf rs.Fields(fieldName).Type = dao.dataTypeEnum.dbLong Or rs.Fields(fieldName).Type = dao.dataTypeEnum.dbCurrency Or rs.Fields(fieldName).Type = dao.dataTypeEnum.dbSingle Or rs.Fields(fieldName).Type = dao.dataTypeEnum.dbDouble Then
                    col0.DataType = System.Type.GetType("System.Double")
                ElseIf rs.Fields(fieldName).Type = dao.dataTypeEnum.dbBoolean Then
                    col0.DataType = System.Type.GetType("System.Boolean")
                End If
                col0.ColumnName = fieldName
                table.Columns.Add(col0)
            Next

            dsPBS.Tables.Add(table)
            recCnt = rs.RecordCount
            fldCnt = rs.Fields.Count
            cnt = 0
            If recCnt > 0 Then
                ' GetRows returns a two-dimensional array indexed by field first and record
                ' second, hence values(col, row). It starts at the current record, which is the
                ' first one after the MoveFirst above.
                values = rs.GetRows(recCnt)
                For row = 0 To recCnt - 1
                    arow = table.NewRow()
                    For col = 0 To fldCnt - 1
                        arow(col) = values(col, row)
                    Next col
                    table.Rows.Add(arow)
                Next row
            End If

            rs.Close()
            dbCur.Close()
            ChDir(path)
            If Mid(path, 2, 1) = ":" Then
                ChDrive(Mid(path, 1, 1))
            End If
            Return dsPBS
        Catch ex1 As Exception
            Dim msg As String
            msg = ex1.Message
            logError("Function:GetPBSData sql=" & SrchSQL, ex1.Message)
            PBS.CloseAll(rs, dbCur)
            PBS.RestoreDirQuiet(path)
            dsPBS.DataSetName = "!" & Mid(msg, 1, 250)
            Return dsPBS
        End Try
    End Function
    ''' <summary>
    ''' Runs updSQL as an action statement, then runs getSQL and returns the UID field of its last
    ''' record as a string, or "" when getSQL returns no rows. Errors come back as "!" plus the
    ''' message. Any non-empty RemoteServerIP, localhost included, hands the whole call to
    ''' insertRemoteDataSQL.
    ''' </summary>
    Public Function InsertDataSQL(ByVal updSQL As String, ByVal getSQL As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "") As String
        Dim password As String
        Dim dbCur As DAO.Database
        Dim DBase As DAO.DBEngine

        Dim path As String
        Dim trxId As String
        Dim sTime As Stopwatch
        Dim rs As DAO.Recordset
        Dim ex As Exception
        If RemoteServerIP > "" Then
            Return insertRemoteDataSQL(updSQL, getSQL, dbLocation, db, RemoteServerIP)
        End If
        DBase = New DAO.DBEngine
        ' Location rules: "." is the application base directory, and "./x/y" becomes the base
        ' directory plus "x\y". A value without a backslash is dotted notation where "." becomes
        ' "\", and a dotless name gets a leading "\". Empty means c:\pbsvb. A trailing "\" is then
        ' added, so "data.files" ends as "data\files\".
        If dbLocation = "." Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If

        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" + dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If
        ' This directory switch runs before the Try, so a folder that cannot be entered raises to
        ' the caller instead of coming back as a "!" string.
        path = CurDir()
        ChDir(dbLocation)
        If Mid(dbLocation, 2, 1) = ":" Then
            ChDrive(Mid(dbLocation, 1, 1))
        End If

        trxId = ""


        Try
            sTime = New System.Diagnostics.Stopwatch()
            sTime.Start()
            dbCur = DBase.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
            dbCur.Execute(updSQL)

            rs = dbCur.OpenRecordset(getSQL)
            ' MoveLast means the UID returned is that of the final row in getSQL's own ordering.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                trxId = rs.Fields("UID").Value

            End If

            rs.Close()
            dbCur.Close()
            sTime.Stop()
            ChDir(path)
            If Mid(path, 2, 1) = ":" Then
                ChDrive(Mid(path, 1, 1))
            End If
            Return (trxId)
        Catch ex
            logError("Function:InsertDataSQL updsql=" & updSQL & " getSQL=" & getSQL, ex.Message)
            PBS.CloseAll(dbCur)
            errorMessage = "!" & ex.Message
            PBS.RestoreDirQuiet(path)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Executes one action statement and returns "Success" or "!" plus the message. A
    ''' RemoteServerIP that does not contain "localhost" forwards the call to updateRemoteSQL.
    ''' Otherwise, unless ownerLock is True, getLockStatus is first asked for WRITE on the
    ''' not-yet-normalised dbLocation. A reply starting with "!" is stored in errorMessage and
    ''' returned without touching the database.
    ''' </summary>
    Public Function UpdateSQL(ByVal SQL As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False) As String
        Dim DBase As DAO.DBEngine
        Dim dbCur As DAO.Database
        Dim path As String
        Dim sTime As Stopwatch
        Dim ex As Exception
        Dim rv As String
        Dim lockResult As String

        If RemoteServerIP > "" And InStr(LCase(RemoteServerIP), "localhost") = 0 Then
            UpdateSQL = updateRemoteSQL(SQL, dbLocation, db, RemoteServerIP, ownerLock)
        Else
            If Not ownerLock Then
                lockResult = getLockStatus(dbLocation, "WRITE")
                If Mid(lockResult, 1, 1) = "!" Then
                    errorMessage = lockResult
                    Return lockResult
                End If
            End If
            DBase = New DAO.DBEngine
            If dbLocation = "." Then
                dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(dbLocation, 2) = "./" Then
                dbLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If

            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then
                    dbLocation = "\" + dbLocation
                End If
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then
                dbLocation = "c:\pbsvb"
            End If
            If Right(dbLocation, 1) <> "\" Then
                dbLocation = dbLocation & "\"
            End If
            path = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If
            Try
                sTime = New System.Diagnostics.Stopwatch()
                sTime.Start()
                ' The database is opened writable and non-exclusive, by name relative to the
                ' folder just made current.
                dbCur = DBase.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
                dbCur.Execute(SQL)

                dbCur.Close()
                sTime.Stop()
                ChDir(path)
                If Mid(path, 2, 1) = ":" Then
                    ChDrive(Mid(path, 1, 1))
                End If
                UpdateSQL = Trim("Success")
            Catch ex
                logError("Function:UpdateSQL sql=" & SQL, ex.Message)
                PBS.CloseAll(dbCur)
                errorMessage = "!" & ex.Message
                PBS.RestoreDirQuiet(path)
                UpdateSQL = "!" & ex.Message
            End Try
        End If

    End Function
    ''' <summary>
    ''' Posts the statement form-encoded to the remote page on ServerIP and returns the reply text
    ''' unchanged, so the other side's "Success" or "!" result passes straight through. A local
    ''' network error sets errorMessage and returns "!" plus the message. ownerLock is written as
    ''' "True" or "False", and a Nothing proxy sends the request directly.
    ''' </summary>
    Public Function updateRemoteSQL(ByVal updSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal ServerIP As String, Optional ByVal ownerLock As Boolean = False) As String
        Try
            Dim URI As String = "http://" & ServerIP & "/peltalia/dralerex.aspx"
            Dim arg As String
            Dim response As String = ""
            arg = "f=updatesql&sql=" & formValue(updSQL) & "&lcn=" & formValue(DBLocation) & "&db=" & formValue(db) & "&serverip="
            arg = arg & "&ownerLock=" & ownerLock
            Using wClient As WebClient = New WebClient()
                wClient.Proxy = Nothing
                wClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim PB As Byte() = System.Text.Encoding.UTF8.GetBytes(arg)
                Dim nbData As Byte() = wClient.UploadData(New Uri(URI), "POST", PB)
                response = System.Text.Encoding.UTF8.GetString(nbData)
                Return response
            End Using
        Catch ex As Exception
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Remote counterpart of InsertDataSQL: both statements, the location and db are posted with
    ''' f=insertdatasql, and the reply text is returned as is. A local failure sets errorMessage and
    ''' returns "!" plus the message.
    ''' </summary>
    Public Function insertRemoteDataSQL(ByVal updSQL As String, ByVal getSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal ServerIP As String) As String
        Try
            Dim URI As String = "http://" & ServerIP & "/peltalia/dralerex.aspx"
            Dim arg As String
            Dim response As String = ""
            arg = "f=insertdatasql&updsql=" & formValue(updSQL) & "&getsql=" & formValue(getSQL) & "&lcn=" & formValue(DBLocation) & "&db=" & formValue(db)
            Using wClient As WebClient = New WebClient()
                wClient.Proxy = Nothing
                wClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim PB As Byte() = System.Text.Encoding.UTF8.GetBytes(arg)
                Dim nbData As Byte() = wClient.UploadData(New Uri(URI), "POST", PB)
                response = System.Text.Encoding.UTF8.GetString(nbData)
                Return response
            End Using
        Catch ex As Exception
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' A value encoded for a form posted to dralerex.aspx, which keeps a literal "+": spaces go as %20.
    ''' </summary>
    Friend Function formValue(ByVal value As String) As String
        ' Appending "" turns Nothing into "" before encoding. UrlEncode writes a literal plus as
        ' %2B and a space as "+", so the Replace touches only spaces: "a+b c" becomes "a%2Bb+c"
        ' and then "a%2Bb%20c".
        Return WebUtility.UrlEncode(value & "").Replace("+", "%20")
    End Function
#End Region 'Update, Insert data

    ''' <summary>
    ''' Returns query results as a DataSet with one table named "Data". With no remoteServerIP it
    ''' calls GetPBSData on DBLocation &amp; "\" &amp; db, and only the recognised file names are
    ''' split back off that path. In that local case maxRecords, TypedData, pageField and ownerLock
    ''' are not used.
    ''' </summary>
    Public Function GetPBSDataDS(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False) As DataSet
        Dim ds As New DataSet
        Try
            If remoteServerIP = "" Then
                ds = GetPBSData(sqlCmd, "Data", DBLocation & "\" & db)
            Else
                ' A remoteServerIP containing "localhost" also comes here, and GetPBSDataDX then
                ' reads locally. A "!" reply is thrown so the Catch reports it through
                ' DataSetName.
                Dim dx As String = GetPBSDataDX(sqlCmd, DBLocation, db, maxRecords, TypedData, remoteServerIP, pageField, ownerLock)
                If Mid(dx, 1, 1) = "!" Then
                    Throw New Exception(dx)
                End If
                Dim table As New DataTable
                ' The typed parser is chosen when "|datatype" appears anywhere in the text.
                If InStr(LCase(dx), "|datatype") = 0 Then
                    table = CreateDataTableFromDX(dx)
                Else
                    table = CreateTypedDataTableFromDX(dx)
                End If
                table.TableName = "Data"
                ds.Tables.Add(table)
            End If
            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & Mid(ex.Message, 1, 250)
            logError("Function:GetPbsDataDS remoteServerIP=" & remoteServerIP & " sql = " & sqlCmd, ex.Message)
            Return ds
        End Try
    End Function
End Module
