Imports DAO
Imports System.Web
Imports System.Drawing

Partial Public Module DataAccess

#Region "pbs"
    ''' <summary>
    ''' Guards the process-wide current directory and drive. GetPBSDataDX holds it from capturing
    ''' the original directory until that directory is restored, so two local reads through this
    ''' method cannot interleave their ChDir calls.
    ''' </summary>
    Private ReadOnly dbDirLock As New Object
    ''' <summary>
    ''' Runs one or more queries against a local Access database and returns their results as DX
    ''' text, one block per query joined by "~~", or "!" plus the message on failure. A
    ''' remoteServerIP without "localhost" sends the whole request to getRemotePbsDataDX. Otherwise,
    ''' unless ownerLock is True, a READ lock status starting with "!" is returned before anything
    ''' is opened.
    ''' </summary>
    Public Function GetPBSDataDX(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False) As String
        If remoteServerIP > "" And InStr(LCase(remoteServerIP), "localhost") = 0 Then
            Return getRemotePbsDataDX(sqlCmd, DBLocation, db, remoteServerIP, maxRecords, TypedData, pageField, ownerLock)
        End If

        If ownerLock = False Then
            Dim lockStatus As String = getLockStatus(DBLocation, "READ")
            If Mid(lockStatus, 1, 1) = "!" Then
                Return lockStatus
            End If
        End If

        Dim dbEngine = New DAO.DBEngine
        Dim i As Integer
        Dim recordsetPbs As DAO.Recordset = Nothing
        Dim SrchData As String = ""
        Dim DXData As String = ""
        Dim sqlCmds() As String
        Dim pageFields() As String
        Dim SQLCmdTest As String = ""
        Dim pageDic As String = ""
        Dim sortCmd As String = ""
        Dim substitute As String = ""

        ' "~~" separates statements. "~_" and "~|" are turned into single characters first so they
        ' neither split the text nor later become "=". For example, "select a from t where
        ' x~1~~select b from u" splits into two statements, and the first later runs with "x=1".
        Dim chr149 As String = Chr(149)
        Dim chr151 As String = Chr(151)
        Dim chr155 As String = Chr(155)

        sqlCmd = sqlCmd.Replace("~~", chr149)
        sqlCmd = sqlCmd.Replace("~_", chr151)
        sqlCmd = sqlCmd.Replace("~|", chr155)
        pageField = pageField.Replace("~~", chr149)

        ' pageField uses the same separator, and its entries are matched to statements by
        ' position. Statements beyond its length get an empty pageDic.
        sqlCmds = sqlCmd.Split(CChar(chr149))
        pageFields = pageField.Split(CChar(chr149))

        SyncLock dbDirLock
            ' The directory is captured inside the lock, so the one restored at the end is the one
            ' this call replaced.
            Dim dbOriginalDir As String = CurDir()
            Dim dbPbs As DAO.Database = Nothing
            Try
                '-------set the location and switch
                If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory

                'if locaiton starts with a ./ assume it is a direct to current from root
                If Left(DBLocation, 2) = "./" Then
                    DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                    DBLocation = DBLocation.Replace("/", "\")
                End If

                If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                    If InStr(DBLocation, ".") = 0 Then
                        'assume a sub direct to the current
                        DBLocation = "\" & DBLocation
                    End If
                    DBLocation = DBLocation.Replace(".", "\")
                End If
                If DBLocation = "" Then DBLocation = "c:\pbsvb" 'default
                If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

                'DBLocation already contains drive letter e.g c:\pbsvb
                ChDir(DBLocation)
                If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))

                ' pbs.mdb is first opened by bare name against the directory just made current,
                ' with one retry by full path after another ChDir. Every other file is opened by
                ' full path. All opens are read-only with default options and dbPwd.
                If LCase(db) = "pbs.mdb" Then
                    Try
                        dbPbs = dbEngine.OpenDatabase(db, , True, ";pwd=" & dbPwd)
                    Catch ex As Exception
                        ChDir(DBLocation) 'try again if errored
                        dbPbs = dbEngine.OpenDatabase(DBLocation & db, , True, ";pwd=" & dbPwd)
                    End Try
                Else
                    dbPbs = dbEngine.OpenDatabase(DBLocation & db, , True, ";pwd=" & dbPwd)
                End If

                ' Same Activated999 check as GetPBSData: when the flag is set for a pbs.mdb query
                ' on pbstrans or stktrans, the count and data statements below are rewritten
                ' through sql999. An error reading the flag leaves it False.
                Dim gt999Data As Boolean = False
                'get flag for 999
                If LCase(db) = "pbs.mdb" And (InStr(LCase(sqlCmd), "pbstrans") > 0 Or InStr(LCase(sqlCmd), "stktrans") > 0) Then
                    Try
                        recordsetPbs = dbPbs.OpenRecordset("Select Activated999 from Pbs.BusInfo")
                        gt999Data = recordsetPbs.Fields("Activated999").Value
                        recordsetPbs.Close()
                    Catch ex As Exception
                        'ignore
                    End Try
                End If

                Dim sqlCmdCount As String
                Dim recordCountPage As Integer = 0
                Dim sW As New Stopwatch
                sW.Start()

                For i = 0 To sqlCmds.Length - 1
                    Dim sW2 As New Stopwatch
                    sqlCmdCount = ""
                    sortCmd = ""
                    sW2.Start()
                    ' Each statement arrives with "^" for "&", "`" for "<" and "~" for "=";
                    ' getRemotePbsDataDX produces the first two. All three are restored just
                    ' below.
                    SQLCmdTest = sqlCmds(i)
                    'translate the & and < to alternatives
                    SQLCmdTest = SQLCmdTest.Replace("^", "&").Replace("`", "<").Replace("~", "=")

                    '------------ Run the count first for pagination
                    If maxRecords = 0 Then
                        'so lets gather fields a strip off.
                        'Select fields from pbstrans, aaa, bbb order by kkk, mmm -------> Select fields from pbstrans
                        If InStr(SQLCmdTest, ",") > 0 And InStr(SQLCmdTest, ".") = 0 And InStr(LCase(SQLCmdTest), "sum") = 0 _
                            And InStr(LCase(SQLCmdTest), "count") = 0 _
                            And InStr(LCase(SQLCmdTest), " as ") = 0 Then
                            ' sortCmd is built only when maxRecords is 0 and the statement has a
                            ' comma but no ".", "sum", "count" or " as ". The text up to the "f"
                            ' of "from" is split on commas. The first piece keeps what follows its
                            ' last space, the last piece keeps what precedes its first space, and
                            ' then spaces are dropped. "Select a, b, c from t" gives pieces
                            ' "Select a", " b", " c f" and sortCmd "a,b,c".
                            Dim fromPosX = InStr(LCase(SQLCmdTest), " from ") + 1
                            Dim fromString = Mid(SQLCmdTest, 1, fromPosX)
                            fromString = fromString.Replace(" ,", ",")
                            Dim flds = fromString.Split(","c)
                            'first fld
                            Dim v = flds(0)
                            Dim pos = 0
                            For v2 = 1 To Len(v)
                                If Mid(v, v2, 1) = " " Then pos = v2
                            Next
                            flds(0) = Mid(v, pos, Len(v) - pos + 1)

                            v = Trim(flds(flds.Length - 1))
                            Dim pos2 = 0 'get the last flds its space will be 0
                            For v2 = 1 To Len(v)
                                If Mid(v, v2, 1) = " " Then
                                    pos2 = v2
                                    Exit For
                                End If
                            Next

                            flds(flds.Length - 1) = Mid(v, 1, pos2)
                            sortCmd = String.Join(",", flds)
                            sortCmd = sortCmd.Replace(" ", "") 'one other
                        End If

                        ' The count statement keeps everything from "from" onward, cut just before
                        ' "order by". For "Select a from t order by a", fromPos is 10 and orderPos
                        ' is 17, so Mid takes 6 characters, giving "Select Count (*) from t".
                        ' Without " from ", fromPos is 1 and the whole statement follows "Count
                        ' (*)".
                        Dim fromPos = InStr(LCase(SQLCmdTest), " from ") + 1
                        Dim orderPos As Integer = InStr(LCase(SQLCmdTest), "order by")
                        'If there is a sort field we constuct this sql
                        'select count(fields) from pbstrans order by kkk, mmm 
                        'and strip out the sort
                        'will strip out all before from and is sort by
                        If orderPos > 0 Then
                            sqlCmdCount = "Select Count (*) " & Mid(SQLCmdTest, fromPos, orderPos - fromPos - 1)
                        Else
                            sqlCmdCount = "Select Count (*) " & Mid(SQLCmdTest, fromPos, Len(SQLCmdTest) - fromPos + 1)
                        End If

                        ' The count goes through the same sql999 rewrite as the data statement, so
                        ' both read the same tables.
                        If gt999Data Then sqlCmdCount = sql999(sqlCmdCount)

                        recordsetPbs = dbPbs.OpenRecordset(sqlCmdCount)
                        'set the page record count
                        recordCountPage = 0
                        ' The count query returns one row whose first field is the total;
                        ' recordCountPage stays 0 if it returns none.
                        If recordsetPbs.RecordCount > 0 Then recordCountPage = recordsetPbs.Fields(0).Value
                        recordsetPbs.Close()
                    Else
                        ' With maxRecords set, the full statement itself is opened and walked to
                        ' its end so RecordCount is the complete total, and sortCmd stays empty.
                        sqlCmdCount = SQLCmdTest
                        recordsetPbs = dbPbs.OpenRecordset(sqlCmdCount)
                        If recordsetPbs.RecordCount > 0 Then recordsetPbs.MoveLast()
                        recordCountPage = recordsetPbs.RecordCount
                        recordsetPbs.Close()
                    End If
                    '-------------------- End of pagination record count information gathering

                    '------OK bring back the datasets
                    If gt999Data Then SQLCmdTest = sql999(SQLCmdTest) 'Transform the sql.
                    ' The statement is opened again for the data itself, and recordCountPage,
                    ' sortCmd, maxRecords and pageDic are passed with it to the DX builder.
                    recordsetPbs = dbPbs.OpenRecordset(SQLCmdTest)
                    pageDic = ""
                    If pageField > "" Then
                        If pageFields.Length > i Then pageDic = pageFields(i)
                    End If
                    ' TypedData selects the builder; readers in this module pick their parser by
                    ' looking for "|datatype" in the text.
                    If Not TypedData Then
                        SrchData = CreateDXFromRecordset(recordsetPbs, recordCountPage, sortCmd, maxRecords, pageDic)
                    Else
                        SrchData = CreateTypedDXFromRecordset(recordsetPbs, recordCountPage, sortCmd, maxRecords, pageDic)
                    End If

                    'we return as many typed tables as requested (separated by ~~)
                    If i = 0 Then
                        ' Blocks are joined with "~~" in statement order, so the n-th block
                        ' answers the n-th statement.
                        DXData = DXData & SrchData
                    Else
                        DXData = DXData & "~~" & SrchData
                    End If
                    recordsetPbs.Close()
                    sW2.Stop()
                Next

                dbPbs.Close()
                sW.Stop()

                ChDir(dbOriginalDir)
                If Mid(dbOriginalDir, 2, 1) = ":" Then ChDrive(Mid(dbOriginalDir, 1, 1))
                Return DXData

            Catch ex As Exception
                ' Closes whatever is still open, restores the original directory without raising,
                ' logs the full command and returns "!" plus the message. The lock is released
                ' only after the directory is back.
                PBS.CloseAll(recordsetPbs, dbPbs)
                PBS.RestoreDirQuiet(dbOriginalDir)
                Dim errmsg = "!" & ex.Message
                PBS.logError("Function:GetPBSDataDX sql=" & sqlCmd, ex.Message)
                Return errmsg
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Posts postdata exactly as given, so it must already be form-encoded, and turns the reply
    ''' into a DataSet with one table. A reply starting with "!" is reported as "!" plus up to 250
    ''' characters in DataSetName. A reply containing "~" is parsed as DX into a table named "Data".
    ''' Any other reply goes into a single "Result" column and row, and its first 250 characters
    ''' also name the table and DataSet, so "Success" gives DataSetName "Success".
    ''' </summary>
    Public Function getServerData(ByVal ServerURL As String, ByVal postdata As String) As DataSet
        '----------extracted from the server and the service calls it now
        Dim result As String = ""
        Dim DS As New DataSet
        Try
            Dim url As String = "http://" & ServerURL & "/peltalia/dralerex.aspx"
            '--------webclientObject for http request
            Using webclientObject As New Net.WebClient
                webclientObject.Proxy = Nothing
                webclientObject.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim datatosend As Byte() = System.Text.Encoding.UTF8.GetBytes(postdata)
                Dim dataReceived As Byte() = webclientObject.UploadData(New Uri(url), "POST", datatosend)
                result = System.Text.Encoding.UTF8.GetString(dataReceived)
            End Using
            '---------convert the string to a dataset
            If Mid(result, 1, 1) = "!" Then Throw New Exception(result)

            Dim DT As New DataTable
            If InStr(result, "~") > 0 Then
                If InStr(LCase(result), "|datatype") = 0 Then
                    DT = CreateDataTableFromDX(result)
                Else
                    DT = CreateTypedDataTableFromDX(result)
                End If
                DT.TableName = "Data"
            Else
                DT.Columns.Add("Result")
                DT.Rows.Add(result)
                DT.TableName = Mid(result, 1, 250)
                DS.DataSetName = Mid(result, 1, 250)
            End If
            DS.Tables.Add(DT)
            Return DS
        Catch ex As Exception
            DS.DataSetName = "!" & Mid(ex.Message, 1, 250)
            PBS.logError("Function:getServerData serverURL=" & ServerURL & " PostData = " & postdata, ex.Message)
            Return DS
        End Try
    End Function
    ''' <summary>
    ''' Same request as getServerData, but returns the raw reply text. A reply starting with "!" is
    ''' thrown, logged and returned with another "!" in front, so "!Locked" comes back as
    ''' "!!Locked". Other failures return "!" plus up to 250 characters of the message.
    ''' </summary>
    Public Function getServerDataDX(ByVal ServerURL As String, ByVal postdata As String) As String
        Dim result As String = ""
        Try
            Dim url As String = "http://" & ServerURL & "/peltalia/dralerex.aspx"
            Using webclientObject As New Net.WebClient
                webclientObject.Proxy = Nothing
                webclientObject.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim datatosend As Byte() = System.Text.Encoding.UTF8.GetBytes(postdata)
                Dim dataReceived As Byte() = webclientObject.UploadData(New Uri(url), "POST", datatosend)
                result = System.Text.Encoding.UTF8.GetString(dataReceived)
            End Using

            If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
            Return result
        Catch ex As Exception
            PBS.logError("Function:getServerDataDX serverURL=" & ServerURL & " PostData = " & postdata, ex.Message)
            Return "!" & Mid(ex.Message, 1, 250)
        End Try
    End Function

    Public Function getRemotePbsDataDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal ServerIP As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal typedData As Boolean = False, Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False) As String
        Try
            Dim url As String = "http://" & ServerIP & "/peltalia/dralerex.aspx"
            Dim postData As String = ""
            Dim result As String = ""

            ' Only the SQL passes through formValue, after "&" becomes "^" and "<" becomes "`",
            ' which GetPBSDataDX turns back. lcn, db and pageField are placed raw, so they must
            ' not contain "&" or "=". Str puts a leading space before positive numbers, so Trim
            ' turns 50 into "50". The Booleans are written as "True" or "False".
            postData = "f=getpbsdatadx&sql=" & formValue(SrchSQL.Replace("&", "^").Replace("<", "`")) & "&lcn=" & DBLocation & "&db=" & db & "&maxrecs=" _
                & Trim(Str(maxRecords)) & "&typeData=" & typedData & "&serverip=" & "&pageField=" & pageField & "&ownerlock=" & ownerLock.ToString
            Using webclientObject As New Net.WebClient
                webclientObject.Proxy = Nothing
                webclientObject.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim datatosend As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
                Dim dataReceived As Byte() = webclientObject.UploadData(New Uri(url), "POST", datatosend)
                result = System.Text.Encoding.UTF8.GetString(dataReceived)
                ' The reply text is returned unchanged, including any "!" result from the other
                ' side; a local failure returns "!" plus its message.
                getRemotePbsDataDX = result
                Exit Function
            End Using
        Catch ex As Exception
            getRemotePbsDataDX = "!" & ex.Message
        End Try
    End Function

#End Region

End Module
