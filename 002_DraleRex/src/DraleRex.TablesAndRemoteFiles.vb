Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.Reporting.WebForms
Imports System.Xml.XPath
Imports System.Net
Imports System.Web
Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Deletes the MyRpt row whose RptName and rptType equal the arguments and returns "Success",
    ''' or "!" followed by the error text. A missing row is reported as "!Error-Not found: " plus
    ''' the name rather than thrown to the caller. Only the record that is current after the query
    ''' opens, the first match, is deleted.
    ''' </summary>
    <WebMethod()> _
    Public Function DeleteMyRpt(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal rptType As String) As String
        Dim dbe As New DAO.DBEngine
        Dim DB1 As DAO.Database
        Dim rs1 As DAO.Recordset
        Dim oldDir As String

        ' The location rules below, repeated in each DAO method here, turn the argument into a
        ' folder ending in a backslash. "." becomes the application base folder, and "./data/sub"
        ' becomes the base folder plus "data\sub". A bare name like "pbs" becomes "\pbs\", a
        ' dotted name like "c.pbs" becomes "c\pbs\", and an empty value becomes "c:\pbsvb\".
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = (AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2))
            dbLocation = dbLocation.Replace("/", "\")
        End If
        ' Only values without any backslash reach this branch, so locations already built from the
        ' base folder, which holds backslashes, are left alone.
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Try

            ' The working directory and drive are process-wide, so the old directory is saved. It
            ' is restored on success here, and by CloseDaoQuietly on failure.
            oldDir = CurDir()
            ChDir(dbLocation)
            ' ChDir does not switch drives, so for a path like "d:\data\" the drive letter is
            ' changed separately.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))


            ' The database file name is joined to the normalized folder, and dbPwd is passed as
            ' the Access password in the connect string.
            DB1 = dbe.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)

            Dim xx As String
            ' Single quotes in both values are doubled, so a name such as O'Brien stays inside the
            ' SQL string literal.
            xx = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            rs1 = DB1.OpenRecordset(xx)
            If Not rs1.EOF Then
                ' DeleteRec reports failure by returning False rather than throwing. The result is
                ' turned into an exception so it reaches the single error return below.
                If DeleteRec(rs1) = False Then
                    Throw New Exception("Error-Deleting: Not Found:- " & rptName)
                End If
            Else
                Throw New Exception("Error-Not found: " & rptName)
            End If
            rs1.Close()

            DB1.Close()

            ChDir(oldDir)
            If Mid(oldDir, 2, 1) = ":" Then ChDrive(Mid(oldDir, 1, 1))
            Return Trim("Success")

        Catch ex As Exception
            ' Whatever was opened before the failure is closed and the directory restored. The
            ' message goes back with a leading "!", the convention these methods use to tell
            ' errors from data.
            CloseDaoQuietly(rs1, DB1, oldDir)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Looks up one record by seeking an index for an exact key and returns the requested fields'
    ''' values joined with the Chr(149) delimiter. "~~" in dxField separates field names, so
    ''' "Name~~Phone" returns the Name value, the delimiter, then the Phone value. No match returns
    ''' an empty string, and errors return "!" plus the message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPBSField(ByVal dbLocation As String, ByVal db As String, ByVal dxTable As String, ByVal dxIndex As String, ByVal dxKey As String, ByVal dxField As String) As String
        Dim dbe As New DAO.DBEngine
        Dim DB1 As DAO.Database
        Dim rs1 As DAO.Recordset
        Dim oldDir As String

        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = (AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2))
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Try

            oldDir = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))


            DB1 = dbe.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)


            ' Seek needs a table-type recordset with its Index set. So dxTable must name a table,
            ' not a query, and dxIndex must name an index on it whose first field matches dxKey.
            rs1 = DB1.OpenRecordset(dxTable)
            rs1.Index = dxIndex
            rs1.Seek("=", dxKey)
            Dim answerDX = ""
            If Not rs1.NoMatch Then
                Dim strFieldDelim As String = Chr(149)
                dxField = dxField.Replace("~~", strFieldDelim)
                Dim i As Integer, fields = dxField.Split(strFieldDelim)
                For i = 0 To fields.Length - 1
                    If i > 0 Then answerDX = answerDX & strFieldDelim
                    ' A Null value concatenates as empty text, so a Null field yields nothing
                    ' between its delimiters.
                    answerDX = answerDX & rs1.Fields(fields(i)).Value
                Next
            End If
            rs1.Close()

            DB1.Close()

            ChDir(oldDir)
            If Mid(oldDir, 2, 1) = ":" Then ChDrive(Mid(oldDir, 1, 1))
            Return answerDX

        Catch ex As Exception
            CloseDaoQuietly(rs1, DB1, oldDir)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Applies a batch of row changes to one or more tables inside a single DAO transaction, then
    ''' raises BusInfo.LastPostingUID and appends a line to PBSPost.LOG. dxTable and dxIndex list
    ''' table and index names separated by "~~". dx holds one block per table in the same order:
    ''' "~|" separates rows, "~_" separates columns, and the first row of each block lists the
    ''' column names.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateTablesDX(ByVal dx As String, ByVal dxTable As String, ByVal dxIndex As String, ByVal dbLocation As String, ByVal db As String) As String
        Dim dbe As New DAO.DBEngine
        Dim ferror As Integer = 0
        ' The request is captured before any decoding, so the log records it as received.
        Dim xx As String = dxTable & "||" & dx

        ' "^" and "`" stand in for "&" and "<" in the request and are restored before parsing.
        dx = dx.Replace("^", "&").Replace("`", "<")

        Dim beginTables() As String
        Dim beginIndexs() As String
        Dim entries() As String
        Dim entryList() As String
        Dim Values() As String
        Dim valueList() As String

        Dim strFieldDelim As String = Chr(149)
        Dim strEntryDelim As String = Chr(151)
        Dim strValueDelim As String = Chr(155)

        ' "~~" is replaced before "~_" and "~|", so the table separator is taken first wherever
        ' tildes run together.
        dxTable = dxTable.Replace("~~", strFieldDelim)
        dxIndex = dxIndex.Replace("~~", strFieldDelim)
        dx = dx.Replace("~~", strFieldDelim)
        dx = dx.Replace("~_", strEntryDelim)
        dx = dx.Replace("~|", strValueDelim)

        beginTables = dxTable.Split(strFieldDelim)
        entries = dx.Split(strFieldDelim)
        beginIndexs = dxIndex.Split(strFieldDelim)

        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = (AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2))
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Dim db1 As DAO.Database = Nothing
        Dim rs1 As DAO.Recordset = Nothing
        Dim oldDir As String = ""
        Try
            With dbe

                Dim i As Integer
                Dim NFLD As Integer, NumVal As Integer
                Dim aa As Integer, nm As String
                oldDir = CurDir()

                ChDir(dbLocation)
                If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

                db1 = .OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)

                .BeginTrans()
                ' ferror marks that BeginTrans has run, so the handler rolls back only a
                ' transaction that was actually begun.
                ferror = -1

                For i = 0 To entries.Length - 1
                    ' Blocks, table names and index names are matched by position. Fewer table or
                    ' index names than blocks raises an out-of-range error, which rolls everything
                    ' back.
                    rs1 = db1.OpenRecordset(beginTables(i))

                    rs1.Index = beginIndexs(i)
                    Dim width As Integer = rs1.Indexes(beginIndexs(i)).Fields.count - 1
                    Dim iSeek(width) As Integer
                    ' uidField stays -1 when the header has no "uid" column, which switches off
                    ' the delete path below.
                    Dim uidField = -1
                    entryList = entries(i).Split(strValueDelim)
                    'make list of entry names
                    Dim NumEntries As Integer = 0
                    Values = entryList(0).Split(strEntryDelim)
                    NumEntries = Values.GetUpperBound(0)
                    valueList = New String(NumEntries) {}
                    For x2 = 0 To NumEntries
                        valueList(x2) = LCase(Values(x2))
                        If LCase(valueList(x2)) = "uid" Then uidField = x2
                    Next

                    'make list of index entryorder
                    Dim fld As String = ""
                    ' iSeek maps each index field to its column in the header. For example, an
                    ' index on (custcode, part) with the header "uid~_part~_custcode" gives iSeek
                    ' = {2, 1}. An index field missing from the header leaves its slot at 0, the
                    ' first column.
                    For x3 = 0 To rs1.Indexes(beginIndexs(i)).Fields.count - 1
                        fld = LCase(rs1.Indexes(beginIndexs(i)).Fields(x3).name)
                        For x4 = 0 To NumEntries
                            If fld = valueList(x4) Then iSeek(x3) = x4
                        Next
                    Next

                    ' Rows from 1 on are data rows, because row 0 was the header.
                    NumVal = entryList.GetUpperBound(0)
                    For aa = 1 To NumVal
                        Values = entryList(aa).Split(strEntryDelim)

                        NumEntries = Values.GetUpperBound(0)

                        If Values.Length < 1 Then Exit For
                        ' A negative uid marks a delete: "-42" is turned into "42", and that
                        ' record is sought and deleted if present. When it is absent, nothing
                        ' happens. Deleted rows skip the field writes and UpdateRec.
                        Dim deleting As Boolean = uidField > -1 AndAlso Val(Values(uidField)) < 0
                        If deleting Then Values(uidField) = CStr(-Val(Values(uidField)))

                        ' DAO Seek takes the key values as separate arguments, so each index width
                        ' needs its own call. Indexes of more than three fields are rejected,
                        ' which rolls back the batch.
                        If iSeek.Length = 1 Then
                            rs1.Seek("=", Values(iSeek(0)))
                        ElseIf iSeek.Length = 2 Then
                            rs1.Seek("=", Values(iSeek(0)), Values(iSeek(1)))
                        ElseIf iSeek.Length = 3 Then
                            rs1.Seek("=", Values(iSeek(0)), Values(iSeek(1)), Values(iSeek(2)))
                        Else
                            Throw New Exception("Only 3 fields in each index are supported for this search...")
                        End If

                        ' Whether or not a uid column exists, a found row is edited and a missing
                        ' row is added. The uid column only adds the delete case.
                        If uidField > -1 Then
                            If deleting Then
                                If Not rs1.NoMatch Then
                                    If DeleteRec(rs1) = False Then Throw New Exception("Error-Deleting " & rs1.Name & "-" & errorMessage)
                                End If
                            ElseIf Not rs1.NoMatch Then
                                If EditRec(rs1) = False Then Throw New Exception("Error-Edit " & rs1.Name & "-" & errorMessage)
                            Else
                                If AddNewRec(rs1) = False Then Throw New Exception("Error-AddNew " & rs1.Name & "-" & errorMessage)
                            End If
                        ElseIf Not rs1.NoMatch Then
                            If EditRec(rs1) = False Then Throw New Exception("Error-Edit " & rs1.Name & "-" & errorMessage)
                        Else
                            If AddNewRec(rs1) = False Then Throw New Exception("Error-AddNew " & rs1.Name & "-" & errorMessage)
                        End If

                        If deleting Then Continue For
                        ' Columns are walked by the current row's count but named from the header,
                        ' so a row must not have more columns than the header. The uid and
                        ' recordcount columns are never written.
                        For nFld = 0 To NumEntries
                            nm = LCase(valueList(nFld))
                            If nm <> "uid" And nm <> "recordcount" Then
                                If rs1.Fields(nm).Type = DAO.DataTypeEnum.dbText Then
                                    'treat this as a text field and trim as necessary
                                    If Values(nFld) > "" Then
                                        ' Text is cut to the field's Size and then trimmed, so
                                        ' "Smithson" in a 5-character field stores "Smith". An
                                        ' empty value stores Null.
                                        rs1.Fields(nm).Value = Trim(Left(Values(nFld), rs1.Fields(nm).Size) & "")
                                    Else
                                        rs1.Fields(nm).Value = System.DBNull.Value         'needed to make sure blank fields are Null in recordset
                                    End If
                                ElseIf rs1.Fields(nm).Type = DAO.DataTypeEnum.dbLong Or rs1.Fields(nm).Type = DAO.DataTypeEnum.dbCurrency Or rs1.Fields(nm).Type = DAO.DataTypeEnum.dbSingle Or rs1.Fields(nm).Type = DAO.DataTypeEnum.dbDouble Then
                                    ' Val reads the leading number, so "12.5kg" stores 12.5 and an
                                    ' empty value stores 0.
                                    rs1.Fields(nm).Value = Val(Values(nFld) & "")
                                ElseIf rs1.Fields(nm).Type = DAO.DataTypeEnum.dbDate Then
                                    ' A value that is not a date leaves the field unchanged
                                    ' instead of clearing it.
                                    If IsDate(Values(nFld)) Then rs1.Fields(nm).Value = Values(nFld)
                                ElseIf rs1.Fields(nm).Type = DAO.DataTypeEnum.dbBoolean Then     'handle boolean field
                                    ' Only "true" (in any case) or a value of -1 stores True (-1).
                                    ' Anything else, including "1", stores False.
                                    If LCase(Values(nFld)) = "true" Or Val(Values(nFld)) = -1 Then rs1.Fields(nm).Value = -1 Else rs1.Fields(nm).Value = 0
                                Else
                                    ' Types not handled above, including other numeric types, get
                                    ' the raw string, or Null when the value is empty.
                                    If Values(nFld) > "" Then rs1.Fields(nm).Value = Values(nFld) Else rs1.Fields(nm).Value = System.DBNull.Value              'needed to make sure blank fields are Null in recordset
                                End If
                            End If
                        Next

                        If UpdateRec(rs1) = False Then Throw New Exception("Error-Update " & rs1.Name & "-" & errorMessage)

                    Next

                    rs1.Close()
                Next

                ' The posting counter is raised inside the same transaction, so a batch that fails
                ' does not consume a number.
                rs1 = db1.OpenRecordset("Select LastPostingUID from Pbs.BusInfo")
                If EditRec(rs1) = False Then Throw New Exception("Error-Edit " & rs1.Name & "-" & errorMessage)
                rs1.Fields("LastPostingUID").Value = Val(rs1.Fields("LastPostingUID").Value & "") + 1
                Dim lastUid As Double = rs1.Fields("LastPostingUID").Value
                If UpdateRec(rs1) = False Then Throw New Exception("Error-Update " & rs1.Name & "-" & errorMessage)
                rs1.Close()
                ' The log is appended only after CommitTrans. Each line holds the time, the
                ' posting number right-aligned in 10 characters, "DX" padded to 10, and the raw
                ' request with line breaks removed.
                .CommitTrans()
                db1.Close()

                'log the action        
                Dim uid As String = RSet(Str(lastUid), 10)
                Dim dbType As String = LSet("DX", 10)
                Using reader As New FileStream(dbLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Dim writer As StreamWriter = New StreamWriter(reader)
                    writer.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & uid & " " & dbType & " " & xx.Replace(vbCr, "").Replace(vbLf, ""))
                    writer.Flush()
                    writer.Close()
                End Using

                ChDir(oldDir)
                If Mid(oldDir, 2, 1) = ":" Then ChDrive(Mid(oldDir, 1, 1))
            End With
            Return Trim("Success")
        Catch ex As Exception
            If ferror = -1 Then dbe.Rollback()
            CloseDaoQuietly(rs1, db1, oldDir)
            Return "!" & ex.Message

        End Try
    End Function
    ''' <summary>
    ''' Downloads serverURL to the local path fileName, deleting any file already there first.
    ''' Returns "Success", or "!" plus the error message.
    ''' </summary>
    <WebMethod()> _
    Public Function copyFileFromServer(ByVal serverURL As String, ByVal fileName As String) As String
        Dim result As String
        Try
            Dim webClient As New System.Net.WebClient

            If Not System.IO.File.Exists(fileName) Then
                webClient.DownloadFile(serverURL, fileName)
            Else
                File.Delete(fileName)
                webClient.DownloadFile(serverURL, fileName)
            End If

            result = "Success"
        Catch ex As System.Net.HttpListenerException
            result = "!" & ex.Message
        Catch ex As Exception
            result = "!" & ex.Message
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns the body fetched from an http or https address as a string, and refuses anything
    ''' else. Errors return "!" plus at most 250 characters of the message.
    ''' </summary>
    <WebMethod()> _
    Public Function getWebData(ByVal sURL As String) As String
        Dim SourceCode As String
        Try
            If Not IsWebAddress(sURL) Then Return "!Not a web address: " & sURL
            Using wClient As New WebClient
                SourceCode = wClient.DownloadString(sURL)
            End Using
            Return SourceCode
        Catch ex As Exception
            Return ("!" & Mid(ex.Message & "", 1, 250))
        End Try
    End Function
    ''' <summary>
    ''' Fetches dxLogin and then dxRequests with the same client instance, so any state the client
    ''' keeps from the first request applies to the second. The login response is discarded and only
    ''' the second body is returned. Both addresses must be http or https after "^" and "`" are
    ''' restored to "&amp;" and "&lt;".
    ''' </summary>
    <WebMethod()> _
    Public Function getPartsCatalogData(ByVal dxLogin As String, ByVal dxRequests As String) As Object
        Dim SourceCode As String
        dxLogin = dxLogin.Replace("^", "&")
        dxLogin = dxLogin.Replace("`", "<")
        dxRequests = dxRequests.Replace("^", "&")
        dxRequests = dxRequests.Replace("`", "<")
        Try
            If Not IsWebAddress(dxLogin) Or Not IsWebAddress(dxRequests) Then Return "!Not a web address"
            Dim _CookieAwareWebClient As New CookieAwareWebClient()
            Using (_CookieAwareWebClient)
                Dim loginPage As String = _CookieAwareWebClient.DownloadString(dxLogin)
                SourceCode = _CookieAwareWebClient.DownloadString(dxRequests)
            End Using

            Return SourceCode
        Catch ex As Exception
            Return ("!" & Mid(ex.Message & "", 1, 250))
        End Try

    End Function
    ''' <summary>
    ''' True only for an absolute URI whose scheme is http or https. Relative paths, file addresses
    ''' and ftp addresses return False.
    ''' </summary>
    Private Function IsWebAddress(ByVal url As String) As Boolean
        Dim address As Uri = Nothing
        Return Uri.TryCreate(url, UriKind.Absolute, address) AndAlso (address.Scheme = Uri.UriSchemeHttp Or address.Scheme = Uri.UriSchemeHttps)
    End Function
End Class
