Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Net
Imports System.Web
Imports System.Net.Mail
Imports System.Web.HttpUtility
Imports GemBox.Spreadsheet
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Printing
Imports M4USMS
Imports System.Threading

Partial Public Module DataAccess

    ''' <summary>
    ''' Applies a single-table DX string to a report database. The first "~|" row holds field names,
    ''' and each later row holds values in the same order, with the first value taken as the record
    ''' UID. The result is "Success" or "!" followed by the error text. All rows are written inside
    ''' one transaction, so a failure on any row leaves the table as it was.
    ''' </summary>
    Function UpdateReportDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        Dim tmpUpdateReportDX As String
        Dim wksEng As DAO.DBEngine = New DAO.DBEngine
        Dim wks As DAO.Database
        Dim useTransactions As Integer = 0
        Dim rs As DAO.Recordset
        Dim dxArray As String()
        Dim arValue As String
        Dim arHeaderData As String()
        Dim arHeaderNames As String()
        Dim numRows As Integer
        Dim i As Integer
        Dim j As Integer
        Dim fieldName As String
        Dim Chr149 As String
        Dim Chr151 As String
        Dim Chr155 As String

        ' Restores & from ^ and < from ` before any splitting, so those characters reach the
        ' stored values.
        dx = dx.Replace("^", "&").Replace("`", "<")

        Chr149 = Chr(149)
        Chr151 = Chr(151)
        Chr155 = Chr(155)

        ' Turns the two-character tokens into single characters so Split can use them. "~~" is
        ' replaced first, so a run such as "~~_" becomes a record break followed by "_" rather
        ' than "~" followed by a field break.
        dx = dx.Replace("~~", Chr149)
        dx = dx.Replace("~_", Chr151)
        dx = dx.Replace("~|", Chr155)

        ' Example: "UID~_Name~|5~_Bob" gives dxArray(0) with the names UID and Name and dxArray(1)
        ' with the values 5 and Bob, so numRows below is 1.
        dxArray = dx.Split(Chr155)
        j = 0

        'Field Names
        arValue = dxArray(0)
        arHeaderData = arValue.Split(Chr151)
        j = arHeaderData.GetUpperBound(0)

        ' Copies the header into its own array because arHeaderData is reused for every data row
        ' below.
        ReDim arHeaderNames(j)
        For i = 0 To j
            arHeaderNames(i) = arHeaderData(i)
        Next

        ' The upper bound equals the number of data rows because index 0 is the header.
        numRows = dxArray.GetUpperBound(0)

        ' Normalises the folder. "." becomes the application base directory, and "./sub/dir"
        ' becomes the base directory plus "sub\dir". A bare name such as "pbs" becomes "\pbs", a
        ' dotted name such as "c.pbs" becomes "c\pbs", and empty becomes "c:\pbsvb". A trailing
        ' backslash is then added so the file name can be appended directly.
        If dbLocation = "." Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If

        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If

        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If

        ' The database, table and index are opened before the Try, so a failure here reaches the
        ' caller as an exception instead of a "!" result.
        wks = wksEng.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
        rs = wks.OpenRecordset(dxTable)
        ' Seek below only works against the current index, so UID must be selected first.
        rs.Index = "UID"

        Try

            wksEng.BeginTrans()
            ' Marks that a transaction is open, so the Catch rolls back only when BeginTrans
            ' actually ran.
            useTransactions = -1

            For i = 1 To numRows
                arValue = dxArray(i)
                arHeaderData = arValue.Split(Chr151)
                j = arHeaderData.GetUpperBound(0)
                ' Rows with fewer than two values are skipped, such as the empty string left by a
                ' trailing separator.
                If arHeaderData.Length < 2 Then Continue For
                ' Val turns the first value into the UID. A UID that is not found, including 0 or
                ' text Val reads as 0, adds a new record instead of editing one.
                rs.Seek("=", Val(arHeaderData(0)))

                If rs.NoMatch = False Then
                    If PBS.EditRec(rs) = False Then
                        Throw New System.Exception("Error-Edit " & rs.Name & "-" & PBS.errorMessage)
                    End If
                Else
                    If PBS.AddNewRec(rs) = False Then
                        Throw New System.Exception("Error-AddNew " & rs.Name & "-" & PBS.errorMessage)
                    End If
                End If

                ' The upper bound is read once when the loop starts, so j works as the counter
                ' while the limit stays at this row's last index. Each value is paired with the
                ' header name at the same position.
                For j = 0 To j
                    fieldName = LCase(arHeaderNames(j))
                    ' UID is the key already used by Seek, and recordcount is not a table column,
                    ' so both are left untouched.
                    If fieldName <> "uid" And fieldName <> "recordcount" Then
                        If rs.Fields(fieldName).Type = DAO.DataTypeEnum.dbText Then
                            If arHeaderData(j) > "" Then
                                ' Text is cut to the field's defined size and then trimmed. For
                                ' example, size 5 and " abcdef" gives " abcd" and then "abcd".
                                ' Empty input stores Null.
                                rs.Fields(fieldName).Value = Trim(Left((arHeaderData(j)), rs.Fields(fieldName).Size))
                            Else
                                rs.Fields(fieldName).Value = DBNull.Value
                            End If
                        ElseIf rs.Fields(fieldName).Type = DAO.DataTypeEnum.dbMemo Then
                            If arHeaderData(j) > "" Then
                                rs.Fields(fieldName).Value = arHeaderData(j)
                            Else
                                rs.Fields(fieldName).Value = DBNull.Value
                            End If
                        ElseIf rs.Fields(fieldName).Type = DAO.DataTypeEnum.dbInteger Or rs.Fields(fieldName).Type = DAO.DataTypeEnum.dbLong Or rs.Fields(fieldName).Type = DAO.DataTypeEnum.dbCurrency Or rs.Fields(fieldName).Type = DAO.DataTypeEnum.dbSingle Or rs.Fields(fieldName).Type = DAO.DataTypeEnum.dbDouble Then
                            ' Val reads a leading number and ignores the rest, so "12abc" stores
                            ' 12, and empty or non-numeric text stores 0 rather than Null.
                            rs.Fields(fieldName).Value = Val(arHeaderData(j) & "")
                        ElseIf rs.Fields(fieldName).Type = DAO.DataTypeEnum.dbDate Then
                            ' Text that is not a valid date, including empty text, leaves the
                            ' field as it was, so an edited record keeps its old date.
                            If IsDate(arHeaderData(j)) Then
                                rs.Fields(fieldName).Value = arHeaderData(j)
                            End If
                        ElseIf rs.Fields(fieldName).Type = DAO.DataTypeEnum.dbBoolean Then
                            ' Only "true" (in any case) or a value Val reads as -1 counts as true;
                            ' "1" or "yes" store 0.
                            If LCase(arHeaderData(j)) = "true" Or Val(arHeaderData(j)) = -1 Then
                                rs.Fields(fieldName).Value = -1
                            Else
                                rs.Fields(fieldName).Value = 0
                            End If
                        Else
                            If arHeaderData(j) > "" Then
                                rs.Fields(fieldName).Value = arHeaderData(j)
                            Else
                                rs.Fields(fieldName).Value = DBNull.Value
                            End If
                        End If
                    End If
                Next
                If PBS.UpdateRec(rs) = False Then
                    Throw New System.Exception("Error-Update " & rs.Name & "-" & PBS.errorMessage)
                End If
            Next

            ' Committing once after the loop makes the whole batch of rows succeed or fail
            ' together.
            wksEng.CommitTrans()
            useTransactions = 0
            rs.Close()
            wks.Close()

            tmpUpdateReportDX = Trim("Success")

        Catch ex As System.Exception
            If useTransactions = -1 Then
                wksEng.Rollback()
            End If
            ' Closes whichever of the recordset and database were opened before the failure.
            PBS.CloseAll(rs, wks)
            tmpUpdateReportDX = "!" & ex.Message
        End Try

        Return tmpUpdateReportDX

    End Function

    ''' <summary>
    ''' Sends the same DX arguments as a form-encoded POST to a fixed page on the given server, with
    ''' f=updatepbsdatadx selecting the operation. It returns the response body as received, or "!"
    ''' plus the message when the request throws.
    ''' </summary>
    Public Function updateRemotePbsDataDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, ByVal serverIP As String, Optional ByVal ownerLock As Boolean = False) As String
        Dim tmpUpdateRemotePbsDataDX As String

        Try
            Dim url As String = "http://" & serverIP & "/peltalia/dralerex.aspx"
            Dim postData As String
            Dim response As String = ""

            ' ownerLock is appended as its Boolean text, "True" or "False".
            postData = "f=updatepbsdatadx&dx=" & formValue(dx) & "&dxTable=" & formValue(dxTable) & "&dbLocation=" & formValue(dbLocation) & "&db=" & formValue(db) & "&serverip=" & "&ownerLock=" & ownerLock

            Using client As New WebClient
                ' Setting Proxy to Nothing sends the request straight to the server rather than
                ' through a configured proxy.
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim postBytes As Byte() = Encoding.UTF8.GetBytes(postData)
                Dim responseBytes As Byte() = client.UploadData(New Uri(url), "POST", postBytes)
                response = Encoding.UTF8.GetString(responseBytes)
                tmpUpdateRemotePbsDataDX = response
            End Using

        Catch ex As System.Exception
            tmpUpdateRemotePbsDataDX = "!" & ex.Message
        End Try

        Return tmpUpdateRemotePbsDataDX
    End Function

    ''' <summary>
    ''' Returns the byte length as text. A missing file returns a message without the leading "!",
    ''' so callers that only test for "!" treat it as a result.
    ''' </summary>
    Function getFileSize(ByVal dblocation As String, ByVal fle As String) As String
        Dim fs As FileInfo
        Dim tmpGetFileSize As String

        Try
            fs = New FileInfo(dblocation & "\" & fle)
            If fs.Exists Then
                tmpGetFileSize = fs.Length.ToString()
            Else
                tmpGetFileSize = dblocation & "\" & fle & " nor found."
            End If

        Catch ex As System.Exception
            tmpGetFileSize = "!" & ex.Message
        End Try
        Return tmpGetFileSize
    End Function

    ''' <summary>
    ''' Reads PbsDate from the first Info row through a read-only open, and reopens the database for
    ''' writing only when the date has to change. The date ends up returned as dd/MM/yyyy, or "!"
    ''' plus the message on failure.
    ''' </summary>
    Public Function refreshPbsDate(ByVal dbLocation As String) As String
        'Purpose: Refresh the PBS date to today's date

        Dim tmpRefreshPBSDate As String
        Dim wksEng As DAO.DBEngine
        Dim wks As DAO.Database
        Dim rs As DAO.Recordset
        Dim pbsDate As Date
        Dim todayDate As Date
        Dim CurPath As String

        Try
            wksEng = New DAO.DBEngine
            todayDate = Now.Date

            ' The working directory and drive are switched to the data folder and restored
            ' afterwards, both on success and in the Catch.
            CurPath = CurDir()
            ChDir(dbLocation)
            ' ChDir does not change the current drive, so a path such as "d:\data" also needs
            ' ChDrive("d").
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If

            ' The third argument opens the file read-only, which is enough for the first check.
            wks = wksEng.OpenDatabase(dbLocation & "\pbs.mdb", False, True, ";pwd=" & dbPwd)
            rs = wks.OpenRecordset("Info")
            rs.MoveFirst()

            pbsDate = rs.Fields("PbsDate").Value
            rs.Close()
            wks.Close()

            'PBS date is now today??
            If pbsDate <> todayDate Then
                'Same month and year?
                If Month(pbsDate) = Month(todayDate) And Year(pbsDate) = Year(todayDate) Then
                    ' The date moves forward only within the same month and year. A stored day
                    ' earlier in the current month becomes today, while a date from an earlier
                    ' month is returned unchanged.
                    wks = wksEng.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
                    rs = wks.OpenRecordset("Info")
                    rs.MoveFirst()

                    pbsDate = rs.Fields("PbsDate").Value

                    If PBS.EditRec(rs) = False Then
                        Throw New System.Exception("Error-Edit " & rs.Name & "-" & PBS.errorMessage)
                    End If
                    rs.Fields("PbsDate").Value = todayDate
                    pbsDate = todayDate

                    If PBS.UpdateRec(rs) = False Then
                        Throw New System.Exception("Error-Update " & rs.Name & "-" & PBS.errorMessage)
                    End If

                    rs.Close()
                    wks.Close()
                End If
            End If
            ChDir(CurPath)
            If Mid(CurPath, 2, 1) = ":" Then
                ChDrive(Mid(CurPath, 1, 1))
            End If

            ' When no update happened, this is the stored date rather than today.
            tmpRefreshPBSDate = pbsDate.ToString("dd/MM/yyyy")

        Catch ex As System.Exception
            tmpRefreshPBSDate = "!" & ex.Message
            PBS.CloseAll(rs, wks)
            ' CurPath is still empty when the failure came before CurDir ran, and then the
            ' directory is left alone.
            If CurPath > "" Then
                ChDir(CurPath)
                If Mid(CurPath, 2, 1) = ":" Then
                    ChDrive(Mid(CurPath, 1, 1))
                End If
            End If
        End Try

        Return tmpRefreshPBSDate
    End Function

    ''' <summary>
    ''' Runs the DAO engine's repair on dbLocation\db and reports "Success" or "!" plus the message.
    ''' </summary>
    Function RepairDatabase(ByVal dbLocation As String, ByVal db As String) As String
        Dim tmpRepairDatabase As String
        Dim wksEng As DAO.DBEngine
        Try
            wksEng = New DAO.DBEngine
            wksEng.RepairDatabase(dbLocation & "\" & db)
            tmpRepairDatabase = "Success"
        Catch ex As Exception
            tmpRepairDatabase = "!" & ex.Message
        End Try
        Return tmpRepairDatabase

    End Function

    ''' <summary>
    ''' Serialises a DAO recordset into DX text: a header row of count and field names, then one row
    ''' per record numbered from 0. Fields are joined by "~_" and rows by "~|". When paging is
    ''' requested, "~%" and the page-start values follow. recordCount overrides the header count,
    ''' and maxRecords caps the rows returned. Errors return "!" plus the message, also stored in
    ''' PBS.errorMessage.
    ''' </summary>
    Public Function CreateDXFromRecordset(ByVal rs As DAO.Recordset, ByVal recordCount As Integer, ByVal headerString As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal pageField As String = "") As String
        Dim pagingCounter As String
        Dim resultNumRecords As Integer
        Dim numRecords As Integer
        Dim maxNumColumns As Integer
        Dim resultColumns As String()
        Dim resultHeader As String()
        Dim i As Integer
        Dim j As Integer
        Dim reccount As Integer
        Dim newData As String
        Dim columns As String()
        Dim elapsed As Stopwatch

        Try
            ' Setting the thread culture to en-AU with dd/MM/yyyy makes dates convert to text
            ' day-first. The change stays on the thread after this call returns.
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"

            pagingCounter = ""

            elapsed = New Stopwatch
            If rs.RecordCount > 0 Then 'populates true RecordCount
                rs.MoveLast()
                rs.MoveFirst()
            End If
            numRecords = rs.RecordCount   'Use this to get Response recordCount 
            resultNumRecords = numRecords
            ' Example: 250 records with maxRecords 100 gives 100 data rows, while the header still
            ' reports 250.
            If maxRecords > 0 And maxRecords < numRecords Then resultNumRecords = maxRecords
            maxNumColumns = rs.Fields.Count

            'Get Column Data "Field Names"
            newData = ""
            ' ReDim takes an upper bound, so each array has one extra slot. In columns, slot 0
            ' holds the count or row number and slots 1 to maxNumColumns hold the fields. In
            ' resultColumns, slot 0 holds the header row.
            ReDim columns(maxNumColumns)
            ReDim resultColumns(resultNumRecords)
            ReDim resultHeader(maxNumColumns)

            i = 0
            elapsed.Start()

            If headerString = "" Then
                For Each fld In rs.Fields
                    i += 1
                    columns(i) = fld.Name
                Next
            Else
                'User passed field list
                headerString = headerString.Replace(" ", "")
                ' Names from a caller's list, with spaces removed, land in slots 1 onward. Slots
                ' past the end of the list stay Nothing and join as empty text.
                resultHeader = headerString.Split(",")
                For i = 0 To resultHeader.Length - 1
                    columns(i + 1) = resultHeader(i)
                Next
            End If

            If recordCount > 0 Then
                columns(0) = Trim(Str(recordCount))
            Else
                columns(0) = Trim(Str(numRecords))
            End If

            'Find Col for Part and PictureFile
            Dim partCode As Integer = -1
            Dim picFile As Integer = -1

            ' Finds a picturefile column and then the first part, custcode or suppcode column.
            ' Both indexes use the same slot numbering as the data rows, so they address row
            ' values directly.
            For j = 0 To columns.Length - 1
                If LCase(columns(j)) = "picturefile" Then
                    picFile = j
                    For i = 0 To columns.Length - 1
                        If LCase(columns(i)) = "part" Or LCase(columns(i)) = "custcode" Or LCase(columns(i)) = "suppcode" Then
                            'If jpg or png file exist set picFile record to complete file name
                            partCode = i
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next

            resultColumns(0) = String.Join("~_", columns)

            'Get Data
            If numRecords > 0 Then
                j = 0
                ' GetRows returns a two-dimensional array indexed by field first, then by row.
                Dim rowData As Object = rs.GetRows(resultNumRecords)
                For reccount = 0 To resultNumRecords - 1
                    i = 0
                    columns(i) = Trim(Str(reccount))
                    For j = 0 To maxNumColumns - 1
                        i = i + 1
                        columns(i) = rowData(j, reccount) & ""

                        ' Removing "~" and the two separator characters from values stops a value
                        ' from being read as a field or row break when the text is split again.
                        columns(i) = columns(i).Replace("~", "-").Replace(Chr(151), "_").Replace(Chr(155), "_") 'Replace ~ with -

                    Next

                    'Find Col for Part and PictureFile
                    If picFile > -1 And partCode > -1 Then
                        ' When both columns exist, pics\<code>.jpg under the application directory
                        ' is preferred over .png. If neither file exists, the stored value is
                        ' kept.
                        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(columns(partCode)) & ".jpg") Then
                            columns(picFile) = Trim(columns(partCode)) & ".jpg"
                        ElseIf File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(columns(partCode)) & ".png") Then
                            columns(picFile) = Trim(columns(partCode)) & ".png"
                        End If
                    End If

                    resultColumns(reccount + 1) = String.Join("~_", columns)
                Next 'reccount
                ' pageField added to get global page population
                If pageField > "" And maxRecords > 0 And rs.RecordCount > 0 Then
                    ' Page-start values come from walking every record from the first, not only
                    ' the rows returned above.
                    rs.MoveFirst()

                    Dim j1 As Integer = 0
                    Dim k As Integer = 0

                    Do While Not rs.EOF
                        ' Takes the pageField value of records 0, maxRecords, 2×maxRecords and so
                        ' on. For example, 25 records with maxRecords 10 give three values, from
                        ' records 0, 10 and 20.
                        If j1 Mod maxRecords = 0 Then
                            If k > 0 Then pagingCounter += "~_"
                            pagingCounter &= rs.Fields(pageField).Value
                            k += 1
                        End If
                        ' Checking the records
                        j1 += 1
                        rs.MoveNext()
                    Loop
                End If

            End If  'reccount > 0

            newData = String.Join("~|", resultColumns)
            If pagingCounter > "" Then
                ' "~%" is a separate marker, so a reader can split the page list off before
                ' splitting rows on "~|".
                newData = newData & "~%" & pagingCounter
            End If
            elapsed.Stop()
            CreateDXFromRecordset = newData

        Catch ex As System.Exception
            PBS.errorMessage = ex.Message
            CreateDXFromRecordset = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Uses the same layout as CreateDXFromRecordset, except that row 1 is a type row and data rows
    ''' start at index 2. No paging text is appended here.
    ''' </summary>
    Public Function CreateTypedDXFromRecordset(ByVal rs As DAO.Recordset, ByVal recordCount As Integer, Optional ByVal headerString As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal pageField As String = "") As String
        Dim resultNumRecords As Integer
        Dim numRecords As Integer
        Dim maxNumColumns As Integer
        Dim resultColumns As String()
        Dim resultHeader As String()
        Dim i As Integer
        Dim j As Integer
        Dim reccount As Integer
        Dim newData As String
        Dim columns As String()
        Dim elapsed As Stopwatch

        Try
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"

            elapsed = New Stopwatch
            If rs.RecordCount > 0 Then 'populates true RecordCount
                rs.MoveLast()
                rs.MoveFirst()
            End If
            numRecords = rs.RecordCount   'Use this to get Response recordCount 
            resultNumRecords = numRecords
            If maxRecords > 0 And maxRecords < numRecords Then resultNumRecords = maxRecords
            maxNumColumns = rs.Fields.Count

            'Get Column Data "Field Names"
            newData = ""
            ReDim columns(maxNumColumns)
            ' Slot 0 holds the header, slot 1 the type row, and records run from slot 2.
            ReDim resultColumns(resultNumRecords + 1) 'add 1 to result for data type row
            ReDim resultHeader(maxNumColumns)

            reccount = 0
            If recordCount > 0 Then
                columns(0) = Trim(Str(recordCount))
            Else
                columns(0) = Trim(Str(numRecords))
            End If

            If headerString = "" Then
                For Each fld In rs.Fields
                    reccount += 1
                    columns(reccount) = fld.Name
                Next
            Else
                'User passed field list
                headerString = headerString.Replace(" ", "")
                resultHeader = headerString.Split(",")
                For i = 0 To resultHeader.Length - 1
                    columns(i + 1) = resultHeader(i)
                Next
            End If

            Dim partCode As Integer = -1
            Dim picFile As Integer = -1

            For j = 0 To columns.Length - 1
                If LCase(columns(j)) = "picturefile" Then
                    picFile = j
                    For i = 0 To columns.Length - 1
                        If LCase(columns(i)) = "part" Or LCase(columns(i)) = "custcode" Or LCase(columns(i)) = "suppcode" Then
                            'If jpg or png file exist set picFile record to complete file name
                            partCode = i
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
            resultColumns(0) = String.Join("~_", columns)

            'Reset Data Row with Data type
            reccount = 0
            ' The type row starts with the word DataType and lists the DAO type code of every
            ' recordset field in order, whatever header list was passed.
            columns(reccount) = "DataType"

            For Each fld In rs.Fields
                reccount += 1 'Next index for next row
                columns(reccount) = Trim(fld.Type)

            Next fld
            resultColumns(1) = String.Join("~_", columns)

            'Get Data
            If numRecords > 0 Then
                j = 0
                Dim rowData As Object = rs.GetRows(resultNumRecords)
                For reccount = 0 To resultNumRecords - 1
                    i = 0
                    columns(i) = Trim(Str(reccount))
                    For j = 0 To maxNumColumns - 1
                        i = i + 1
                        columns(i) = rowData(j, reccount) & ""
                        columns(i) = columns(i).Replace("~", "-").Replace(Chr(151), "_").Replace(Chr(155), "_") 'Replace ~ with -
                    Next
                    'Find Col for Part and PictureFile
                    If picFile > -1 And partCode > -1 Then
                        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(columns(partCode)) & ".jpg") Then
                            columns(picFile) = Trim(columns(partCode)) & ".jpg"
                        ElseIf File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(columns(partCode)) & ".png") Then
                            columns(picFile) = Trim(columns(partCode)) & ".png"
                        End If
                    End If
                    ' The offset is two because slots 0 and 1 hold the header and type rows.
                    resultColumns(reccount + 2) = String.Join("~_", columns)
                Next 'reccount
            End If  'reccount > 0

            newData = String.Join("~|", resultColumns)
            CreateTypedDXFromRecordset = newData

        Catch ex As System.Exception
            PBS.errorMessage = ex.Message
            CreateTypedDXFromRecordset = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Serialises a DataTable in the same DX layout: a header of count and column names, then the
    ''' rows. A non-zero rowDataCount replaces the row count shown in the header. Only "~" is
    ''' replaced inside values.
    ''' </summary>
    Public Function CreateDXFromDataTable(ByVal dt As DataTable, Optional ByVal rowDataCount As Double = 0) As String
        Try
            Dim newData As String
            ' Sized Rows.Count+1 and Columns.Count+1 to hold the header row and the leading number
            ' in each row.
            Dim resultColumns As String() = New String(dt.Rows.Count) {}
            Dim resultHeader As String() = New String(dt.Columns.Count) {}
            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim numRows As Integer = dt.Rows.Count
            Dim numCols As Integer = dt.Columns.Count

            If rowDataCount = 0 Then
                resultHeader(0) = Trim(Str(dt.Rows.Count))
            Else
                resultHeader(0) = rowDataCount
            End If

            For j = 0 To numCols - 1
                resultHeader(j + 1) = dt.Columns(j).ColumnName
            Next
            resultColumns(i) = String.Join("~_", resultHeader)

            For i = 0 To numRows - 1
                ' Rows here are numbered from 1, unlike the recordset versions, which start at 0.
                resultHeader(0) = Trim(Str(i + 1))
                For j = 0 To numCols - 1
                    resultHeader(j + 1) = ((dt.Rows(i))(j) & "").Replace("~", "-")
                Next
                resultColumns(i + 1) = String.Join("~_", resultHeader)
            Next

            newData = String.Join("~|", resultColumns)
            CreateDXFromDataTable = newData
        Catch ex As System.Exception
            PBS.errorMessage = ex.Message
            CreateDXFromDataTable = "!" & ex.Message
        End Try
    End Function

End Module
