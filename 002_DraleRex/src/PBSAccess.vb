Imports DAO
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web
''' <summary>
''' Shared helpers: SQL Server reads and writes that report failure through return values instead of
''' exceptions, retrying DAO recordset operations, separator-delimited string tables, and value
''' parsing and quoting. Failures land in errorMessage or in a DataSet name beginning with "!", plus
''' a line in the error log.
''' </summary>
Module PBS
    'Global PBS functions

    Public splitTables As String = Chr(149)
    Public splitColumns As String = Chr(151)
    Public splitRows As String = Chr(155)
    ''' <summary>
    ''' Starts empty; getSLQConnectionString fills it, and getD, getParamD and UpdateD open every
    ''' connection with it, so it must be set before any of them runs.
    ''' </summary>
    Public SQLConnectionString As String = ""
    ''' <summary>
    ''' Last failure message, shared by UpdateD, the recordset retry helpers and CloseAll; the retry
    ''' helpers clear it on entry, while UpdateD only writes it on failure.
    ''' </summary>
    Public errorMessage As String
    Public da As SqlDataAdapter

    ''' <summary>
    ''' Runs a SELECT after rewriting its text into SQL Server syntax and returns the rows as table
    ''' "Items". Errors are not thrown: the DataSet comes back with no tables and a name of "!" plus
    ''' up to 250 characters of the message, so callers test the name's first character.
    ''' </summary>
    Public Function getD(ByVal sql As String) As DataSet

        ' Each Replace acts on every occurrence of the text anywhere in the statement, quoted
        ' values included.
        sql = sql.Replace("true", "1").Replace("false", "0")
        sql = sql.Replace("True", "1").Replace("False", "0")
        sql = sql.Replace("current,", "[current],") 'If field is included at the front of a subset of fields remove comma ! sql does not allow ! ie not "SELECT ,Current Desc From.., must be  SELECT Current Desc From..NOT, POP because current is a reseverd word
        sql = sql.Replace("Current,", "[Current],") 'If field is included at the front of a subset of fields remove comma ! sql does not allow ! ie not "SELECT ,Current Desc From.., must be  SELECT Current Desc From..NOT, POP because current is a reseverd word
        ' Undoes the bracketing above where "current," was the tail of a GLCurrent column, so
        ' "gl[current]," goes back to "glcurrent,".
        sql = sql.Replace("gl[current],", "glcurrent,")  'but allow it when used in the correct way (large cost fix) 
        sql = sql.Replace("GL[Current],", "GLCurrent,") 'but allow it when used in the correct way (large cost fix) 
        'remove WILD Cards from begining of a search argument
        sql = sql.Replace("*'", "%'")
        ' Asterisk wildcards beside a quote become LIKE's percent sign, so LIKE '*bolt*' is sent
        ' as LIKE '%bolt%'.
        sql = sql.Replace("'*", "'%")
        sql = sql.Replace("#", "'")
        ' Prefixes "pbo." and "pbs." are dropped in either case, so "pbs.Product" is sent as
        ' "Product".
        sql = sql.Replace("pbo.", "")
        sql = sql.Replace("PBO.", "")
        sql = sql.Replace("pbs.", "")
        sql = sql.Replace("PBS.", "")
        ' Brackets desc only where it is a column, between commas or after a dot, as "p.desc "
        ' becoming "p.[desc] "; a DESC sort keyword has neither and is left alone.
        sql = sql.Replace(", desc,", ", [desc],")
        sql = sql.Replace(",desc,", ",[desc],")
        sql = sql.Replace(".desc,", ".[desc],")
        sql = sql.Replace(".desc ", ".[desc] ")
        Dim ds As New DataSet
        Try
            Using thisConnection As New SqlConnection(SQLConnectionString)
                Using thisCommand As New SqlCommand(sql, thisConnection)
                    Using Dadt As New SqlDataAdapter(thisCommand)
                        ' Fill opens and closes the connection itself, so no Open call is needed
                        ' here, unlike in UpdateD.
                        Dadt.Fill(ds, "Items")
                        ds.DataSetName = "PBSData"
                    End Using
                End Using
            End Using
            Return ds
        Catch exc As Exception
            ' The "!" prefix is the same failure marker that PBSEventArgs reads from returned
            ' data.
            ds.DataSetName = "!" & Mid(exc.Message, 1, 250)
            logError("function getD: sql= " & sql, exc.Message)
            Return ds
        End Try
    End Function
    Public Function getParamD(ByVal sql As String, ByVal ParamArray values() As String) As DataSet
        Dim ds As New DataSet
        Try
            Using thisConnection As New SqlConnection(SQLConnectionString)
                Using thisCommand As New SqlCommand(sql, thisConnection)
                    For i As Integer = 0 To values.Length - 1
                        thisCommand.Parameters.AddWithValue("@p" & i, values(i))
                    Next
                    Using Dadt As New SqlDataAdapter(thisCommand)
                        Dadt.Fill(ds, "Items")
                        ds.DataSetName = "PBSData"
                    End Using
                End Using
            End Using
            Return ds
        Catch exc As Exception
            ds.DataSetName = "!" & Mid(exc.Message, 1, 250)
            logError("function getParamD: sql= " & sql, exc.Message)
            Return ds
        End Try
    End Function
    ''' <summary>
    ''' Runs a non-query and returns the affected row count, 0 when the statement reports none, or
    ''' -1 on failure with the message left in errorMessage.
    ''' </summary>
    Public Function UpdateD(ByVal sql As String) As Integer
        Try
            Dim Nrecords As Integer
            Using thisConnection As New SqlConnection(SQLConnectionString)
                Using thisCommand As New SqlCommand(sql, thisConnection)
                    ' ExecuteNonQuery needs an open connection; the Using blocks close it on every
                    ' exit, including the exception path.
                    thisConnection.Open()
                    Nrecords = thisCommand.ExecuteNonQuery()
                    ' ExecuteNonQuery gives -1 when no row count is reported, as under SET NOCOUNT
                    ' ON; mapping that to 0 keeps -1 meaning failure only.
                    If Nrecords = -1 Then
                        Nrecords = 0
                    End If
                End Using
            End Using
            Return Nrecords
        Catch exc As Exception
            errorMessage = exc.Message
            logError("Function UpdateD: sql=" & sql, exc.Message)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Appends one line, "time : message : caller", to POLError.log in the application's base
    ''' folder and returns True; FileShare.ReadWrite lets the file open while other handles hold it.
    ''' </summary>
    Public Function logError(ByVal callerFunction As String, ByVal errMsg As String)
        Dim FS As IO.FileStream = New IO.FileStream(AppDomain.CurrentDomain.BaseDirectory & "POLError.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        Dim SW As IO.StreamWriter = New IO.StreamWriter(FS)
        SW.WriteLine(Now.ToString("dd/MMM/yyyy:HH:mm") & " : " & errMsg & " : " & callerFunction)
        SW.Close()
        FS.Close()
        Return True
    End Function
    ''' <summary>
    ''' Same line format as logError, written to POLTrack.log for tracing.
    ''' </summary>
    Public Function logTrack(ByVal callerFunction As String, ByVal errMsg As String)
        Dim FS As IO.FileStream = New IO.FileStream(AppDomain.CurrentDomain.BaseDirectory & "POLTrack.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        Dim SW As IO.StreamWriter = New IO.StreamWriter(FS)
        SW.WriteLine(Now.ToString("dd/MMM/yyyy:HH:mm") & " : " & errMsg & " : " & callerFunction)
        SW.Close()
        FS.Close()
        Return True
    End Function

    ''' <summary>
    ''' Adds qty to a numeric field of the current record; appending "" before Val turns a Null or
    ''' empty field into 0, so a field holding 5 with qty 2.5 becomes 7.5.
    ''' </summary>
    Public Sub Qrec(ByVal tbl As DAO.Recordset, ByVal fld As String, Optional ByVal SrchFor As String = "", Optional ByVal qty As Double = 0)
        tbl.Fields(fld).Value = Val(tbl.Fields(fld).Value & "") + qty
    End Sub
    ''' <summary>
    ''' Saves the pending edit, retrying on error. Trace: attempts run with trys 0 to 4 and each
    ''' failure before the fifth waits about two seconds, so up to five tries and about eight
    ''' seconds of waiting before False is returned with the last message in errorMessage.
    ''' </summary>
    Public Function UpdateRec(ByRef tbl As DAO.Recordset) As Object
        Dim trys As Integer = 0
        ' Cleared first so a message left by an earlier call is not read as this call's failure.
        errorMessage = ""
        While True
            Try
                tbl.Update()
                Return True
            Catch exc As Exception
                If trys > 3 Then
                    errorMessage = exc.Message
                    Return False
                End If
                Delay()
            End Try
            trys = trys + 1
        End While
    End Function
    ''' <summary>
    ''' Same five-try retry as UpdateRec around AddNew; True means the recordset is in add mode and
    ''' fields may be assigned before UpdateRec.
    ''' </summary>
    Public Function AddNewRec(ByRef tbl As DAO.Recordset) As Object
        Dim trys As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.AddNew()
                Return True
            Catch exc As Exception
                If trys > 3 Then
                    errorMessage = exc.Message
                    Return False
                End If
                Delay()
            End Try
            trys = trys + 1
        End While
    End Function
    ''' <summary>
    ''' Same five-try retry around Edit; True means fields of the current record may be assigned
    ''' before UpdateRec.
    ''' </summary>
    Public Function EditRec(ByRef tbl As DAO.Recordset) As Object
        Dim trys As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Edit()
                Return True
            Catch exc As Exception
                If trys > 3 Then
                    errorMessage = exc.Message
                    Return False
                End If
                Delay()
            End Try
            trys = trys + 1
        End While
    End Function
    ''' <summary>
    ''' Same five-try retry around Delete, which removes the current record without a following
    ''' Update.
    ''' </summary>
    Public Function DeleteRec(ByRef tbl As DAO.Recordset) As Object
        Dim trys As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Delete()
                Return True
            Catch exc As Exception
                If trys > 3 Then
                    errorMessage = exc.Message
                    Return False
                End If
                Delay()
            End Try
            trys = trys + 1
        End While
    End Function
    ''' <summary>
    ''' Closes each recordset or database given, going on past one that is Nothing or fails to
    ''' close. The last failure's message goes to errorMessage and the result is then False.
    ''' </summary>
    Public Function CloseAll(ByVal ParamArray items() As Object) As Boolean
        Dim ok As Boolean = True
        For Each item As Object In items
            Try
                ' Close is called late bound on Object, so any item with a Close method works; one
                ' without it throws and counts as a failure.
                If item IsNot Nothing Then item.Close()
            Catch exc As Exception
                errorMessage = exc.Message
                ok = False
            End Try
        Next
        Return ok
    End Function
    ''' <summary>
    ''' Goes back to the folder (and drive) given, for the error paths: an empty folder does
    ''' nothing and a failure is let pass.
    ''' </summary>
    Public Sub RestoreDirQuiet(ByVal dirPath As String)
        ' A Nothing path compares equal to "" in VB, so it also returns here.
        If Not dirPath > "" Then Return
        Try
            ChDir(dirPath)
            ' A second character of ":" marks a drive letter, so "D:\data" also switches the
            ' current drive to D, which ChDir alone does not do.
            If Mid(dirPath, 2, 1) = ":" Then ChDrive(Mid(dirPath, 1, 1))
        Catch
        End Try
    End Sub
    Private Sub Delay()
        Call wait(2)
    End Sub
    ''' <summary>
    ''' Blocks the calling thread in 10 ms sleeps, seconds*100 plus one because the loop bounds are
    ''' inclusive: wait(2) sleeps 201 times, about 2.01 s.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer) ' Freeze box for period of tiem, in seconds
        Dim cnt As Integer
        cnt = seconds * 100
        For i = 0 To cnt
            System.Threading.Thread.Sleep(10)
        Next i
    End Sub
    ''' <summary>
    ''' Reads one cell of a delimited string table whose element 0 holds column names and each later
    ''' element one row, split by splitColumns. The column is found by case-insensitive name; an
    ''' unknown column or a row with too few fields gives "". Example: header Part, Qty and row X1,
    ''' 4 give "4" for "QTY".
    ''' </summary>
    Public Function getO(ByVal tbl As String(), ByVal rw As Integer, ByVal fld As String) As String
        Dim coll As String()
        Dim Row As String()
        Dim ColN As Integer = 0
        Dim watch As System.Diagnostics.Stopwatch
        watch = New System.Diagnostics.Stopwatch()
        fld = LCase(fld)
        coll = LCase(tbl(0)).Split(splitColumns)
        ColN = Array.IndexOf(coll, fld)
        If ColN > -1 Then
            ' rw must be a valid index into tbl.
            Row = tbl(rw).Split(splitColumns)
            If ColN < Row.Length Then
                Return Row(ColN)
            Else
                Return ""
            End If
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Writes one cell of the same table and rejoins the row in place; tbl is an array reference,
    ''' so the caller's array sees the change although passed ByVal. Returns False only for an
    ''' unknown column name.
    ''' </summary>
    Public Function putO(ByVal tbl As String(), ByVal rw As Integer, ByVal fld As String, ByVal Value As String) As Boolean
        Dim coll As String()
        Dim Row As String()
        Dim ColN As Integer = 0

        fld = LCase(fld)
        coll = LCase(tbl(0)).Split(splitColumns)
        ColN = Array.IndexOf(coll, fld)
        If ColN > -1 Then
            Row = tbl(rw).Split(splitColumns)
            ' The row must already hold at least ColN+1 fields; short rows are not extended here.
            Row(ColN) = Value
            tbl(rw) = String.Join(splitColumns, Row)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Assigns a string to a DAO field. Text is cut to the field's Size before trimming, so with
    ''' Size 5, "  abcdefg" becomes "  abc" and then "abc"; a blank value stores Null. Other field
    ''' types receive the string for DAO to convert.
    ''' </summary>
    Public Sub Qtrn(ByRef tbl As DAO.Recordset, ByVal fld As String, ByVal Tvalue As String)
        If tbl.Fields(fld).Type = DAO.DataTypeEnum.dbText Then
            If Trim(Tvalue) > "" Then
                tbl.Fields(fld).Value = Trim(Left(Tvalue, tbl.Fields(fld).Size))
            Else
                tbl.Fields(fld).Value = DBNull.Value
            End If
        Else
            tbl.Fields(fld).Value = Tvalue
        End If
    End Sub

    ''' <summary>
    ''' Rounds an amount by the step chosen in RoundTo. The magnitude is rounded and the sign put
    ''' back, so with 0.05, 12.33 gives (12.33+0.025)*20 = 247.1, truncated to 247, divided by 20 =
    ''' 12.35, and -12.32 gives -12.3.
    ''' </summary>
    Public Function Rounding(ByVal temp As Double, ByVal RoundTo As Single) As Double
        '========================================================================================
        ' Description:  Round numbers to nearest 5 cent OR nearest 10 cents
        '========================================================================================
        ' Called by:    Draw_ExcelView
        '========================================================================================
        If temp > 9999999 Or temp < -9999999 Then Return temp
        Dim sign As Integer
        Rounding = temp
        sign = 1
        If temp < 0 Then sign = -1
        temp = Math.Abs(temp)
        ' RoundTo is truncated to two decimals before each test, so 0.059 also selects the 5-cent
        ' step.
        If (Int(RoundTo * 100) / 100) = 0.01 Then
            temp = Int(((temp + 0.005) * 100)) / 100 * sign
        End If 'round to nearest cent
        If (Int(RoundTo * 100) / 100) = 0.05 Then
            temp = Int(((temp + 0.025) * 20)) / 20 * sign
        End If 'round to nearest 5 cents
        If (Int(RoundTo * 1000) / 1000) = 0.055 Then
            temp = Int(((temp * 20) + 0.99)) / 20 * sign
        End If '20 cents round
        If (Int(RoundTo * 100) / 100) = 0.1 Then
            ' Example: 12.36 gives (12.36+0.05)*10 = 124.1, truncated to 124, so 12.4.
            temp = Int(((temp + 0.05) * 10)) / 10 * sign
        End If 'round to nearest 10 cents
        Rounding = temp

    End Function
    ''' <summary>
    ''' Loads the connection string from SQLConnection.txt in the pbsvb folder at the root of the
    ''' current drive. Only the first line is examined: if it contains "data source" in any case it
    ''' is stored in SQLConnectionString and returned; otherwise, or on a read error, "" is returned
    ''' and the global keeps its value.
    ''' </summary>
    Public Function getSLQConnectionString() As String
        Dim path As String = AppDomain.CurrentDomain.BaseDirectory
        Try
            Dim myFile As IO.StreamReader
            Dim myLine As String
            myFile = IO.File.OpenText("\pbsvb\SQLConnection.txt")

            While myFile.Peek() >= 0
                myLine = myFile.ReadLine()
                If InStr(LCase(myLine), "data source") > 0 Then
                    SQLConnectionString = myLine
                    Return myLine

                End If
                Return ""
            End While

            myFile.Close()
            Return ""
        Catch ex As Exception

            Return ""
        End Try


    End Function
    ''' <summary>
    ''' Stock on hand for a part. Without consignments it is Product.InStkQty; with them, "ALL" sums
    ''' the ProdCsgn rows whose Area has no "#", a named Area returns that area's first row, and an
    ''' empty Area gives 0. No matching row also gives 0. Example: areas A=5, B#=3, C=2 with "ALL"
    ''' give 7.
    ''' </summary>
    Public Function getInStkQtySQL(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single

        Dim ds As New DataSet
        Dim CsgnsInstk As Single = 0

        If CsgnYN = False Then
            'return ProdInstk
            ds = getParamD("Select InStkQty from Product  where Part=@p0", CGPart)
            If ds.Tables(0).Rows.Count > 0 Then
                CsgnsInstk = ds.Tables(0).Rows(0)("InStkQty")
            End If
            Return CsgnsInstk
        End If

        'return all Area instk (not wipp) ie sum of consgns 
        ' or return only specified Instk

        If Area = "ALL" Then
            'return all Area instk (not wipp) ie sum of consgns 
            ' or return only specified Instk
            ds = getParamD("Select InStkQty,Area from ProdCsgn  where Part=@p0", CGPart)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim cntr As Integer
                For cntr = 0 To ds.Tables(0).Rows.Count - 1
                    'ie only include areas not measured by wip qty (we do not sell wip qty)

                    If InStr(ds.Tables(0).Rows(cntr)("Area"), "#") = 0 Then
                        CsgnsInstk += ds.Tables(0).Rows(cntr)("InStkQty")
                    End If
                Next
            End If
            Return CsgnsInstk
        ElseIf Area > "" Then
            'Rhis is called when CbxCsgnID entered from prodEnquiry, we should then return InQty for Csgn
            'bu, MPIWizard has no csgns and stock qty sits in area field, ensure first that MPIWizard IS not being used via GUI or empty csgn
            'At this point we will only use MPIWizard, BUT we should in future be able to use MPIWizard in any companion with csgns.
            ds = getParamD("Select InStkQty,Area from ProdCsgn  where Part=@p0 and Area = @p1", CGPart, Area)
            If ds.Tables(0).Rows.Count > 0 Then

                CsgnsInstk = ds.Tables(0).Rows(0)("InStkQty")
            End If
            Return CsgnsInstk
        Else     'return NOTHING!
            Return CsgnsInstk
        End If
    End Function
    ''' <summary>
    ''' Parses a money-style string: "$" and "," are removed and Val reads the leading number, so
    ''' "$1,234.50" gives 1234.5 and "12 units" gives 12; an empty string gives 0.
    ''' </summary>
    Public Function fnVal(ByVal v As String) As Double

        If IsDBNull(v) Then Return 0
        If v = "" Then Return 0
        v = v.Replace("$", "").Replace(",", "")
        Return Val(v)

    End Function
    ''' <summary>
    ''' Booleans pass through; anything else is true only for VB's numeric true value -1 or the
    ''' words "true", "t", "y" or "yes" in any case, so "Yes" is True but "1" is False.
    ''' </summary>
    Public Function fnTrue(value As Object) As Boolean
        If TypeOf (value) Is Boolean Then
            Return value
        End If

        Return Val(value) = -1 Or _
               LCase(value) = "true" Or _
               LCase(value) = "t" Or _
               LCase(value) = "y" Or _
               LCase(value) = "yes"
    End Function
    ''' <summary>
    ''' Wraps a value in single quotes without escaping; Trim runs after the closing quote is
    ''' appended, so only leading spaces go: " ab " becomes 'ab '.
    ''' </summary>
    Public Function fnDlm(ByVal v As String) As String
        Return "'" & Trim(v & "'")
    End Function
    ''' <summary>
    ''' Like fnDlm but doubles embedded single quotes first, so it's becomes 'it''s' and stays one
    ''' SQL string literal.
    ''' </summary>
    Public Function sqlDlm(ByVal v As String) As String
        Return "'" & Trim(v.Replace("'", "''") & "'")
    End Function
    Public Function fnQ(ByVal v As String) As String
        Return Chr(34) & Trim(v) & Chr(34)
    End Function

End Module
''' <summary>
''' Fetches a function's result from a remote server by HTTP POST or from DraleRex in process, and
''' hands it to callers only through DataCall_Completed, with timing and a success flag. On the
''' remote path the event is raised by the upload-completion handler after getData has returned.
''' </summary>
Public Class PbsData
    Public Event DataCall_Completed As EventHandler
    ''' <summary>
    ''' Started by getData and stopped when the result is reported; DataDuration is read from it.
    ''' </summary>
    Private sw As Stopwatch

    Public Sub New()
        Me.sw = New Stopwatch
    End Sub

    'Asynch Client side version
    Public Sub getData(ByVal serverIP As String, ByVal functionParams As String, functionID As String)
        sw.Start()
        Try
            If serverIP > "" Then
                'Get Data from Server
                Dim SvrAddress As String = "http://" & serverIP & "/peltalia/dralerex.aspx"
                Using client As New Net.WebClient
                    client.Proxy = Nothing

                    client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                    Dim postData As Byte() = Text.Encoding.UTF8.GetBytes(functionParams)
                    AddHandler client.UploadProgressChanged, New System.Net.UploadProgressChangedEventHandler(AddressOf UploadProgressChanged)
                    AddHandler client.UploadDataCompleted, New System.Net.UploadDataCompletedEventHandler(AddressOf UploadDataCompleted)
                    ' Returns at once; functionID travels as the user state that
                    ' UploadDataCompleted reads back from e.UserState.
                    client.UploadDataAsync(New Uri(SvrAddress), "POST", postData, functionID)
                End Using
            Else
                'Access Data Locally
                Dim sResult As String
                Dim params() As String
                ' Only the values are kept, in order, so "fn=getStock&part=X1" becomes
                ' {"getStock", "X1"}; every pair must contain "=" or the (1) index throws.
                params = functionParams.Split("&")
                For i = 0 To params.Length - 1
                    params(i) = params(i).Split("=")(1) 'get param value
                Next

                Dim pbs As New Global.DraleRex.DraleRex
                sResult = pbs.getFunction(params) 'get Data from Function as a string

                Dim myArgs As New PBSEventArgs("", "", 0)
                Me.sw.Stop()
                myArgs.Data = sResult
                myArgs.DataFunction = functionID
                myArgs.DataDuration = sw.ElapsedMilliseconds
                myArgs.DataSuccess = True
                ' On this path the event is raised synchronously, before getData returns.
                RaiseEvent DataCall_Completed("DraleRex", myArgs)

            End If
        Catch ex As Net.WebException

        Finally
        End Try
    End Sub
    Private Sub UploadProgressChanged(ByVal sender As Object, ByVal e As System.Net.UploadProgressChangedEventArgs)
    End Sub
    ''' <summary>
    ''' Builds the event from the HTTP outcome: on error Data is "!" plus the message and
    ''' DataSuccess is False, following the "!" failure convention; otherwise Data is the response
    ''' body decoded as UTF-8.
    ''' </summary>
    Private Sub UploadDataCompleted(ByVal sender As Object, ByVal e As System.Net.UploadDataCompletedEventArgs)

        Dim myArgs As New PBSEventArgs("", "", 0)
        sw.Stop()
        If Not IsNothing(e.Error) Then
            myArgs.Data = "!" & e.Error.Message
            myArgs.DataFunction = e.UserState
            myArgs.DataDuration = sw.ElapsedMilliseconds
            myArgs.DataSuccess = False
        Else
            Dim byteData As Byte() = e.Result
            Dim Response As String = New Text.UTF8Encoding().GetString(byteData)
            myArgs.Data = Response
            myArgs.DataFunction = e.UserState
            myArgs.DataDuration = sw.ElapsedMilliseconds
            myArgs.DataSuccess = True
        End If
        RaiseEvent DataCall_Completed("DraleRex", myArgs)
    End Sub

    ''' <summary>
    ''' Rebuilds a DataTable from the delimited text format. Row 0 holds column names, and column 0
    ''' of every row is skipped, so field f fills table column f-1. If row 1 starts with "datatype",
    ''' its fields give each column's type code and data begins at row 2; otherwise every column is
    ''' String and data begins at row 1.
    ''' </summary>
    Public Function CreateDataTablefromDX(ByVal dxO As String, ByVal dxName As String) As DataTable
        ' Turn PBso into DataTable
        Dim dxData As String = dxO
        Dim fldX() As String
        Dim vals() As String = Nothing
        Dim rows() As String
        Dim splitTables As String = Chr(149)
        Dim splitColumns As String = Chr(151)
        Dim splitRows As String = Chr(155)
        Dim r As Integer
        Dim f As Integer
        Dim numFlds As Integer = 0
        Dim numRows As Integer = 0
        Dim fldsSet As Boolean
        Dim dRow As DataRow
        'Step 1 Create Table
        Dim dt As New DataTable(dxName) ' Data Table
        ' Escapes are expanded first: "^" back to "&", and "~~", "~_" and "~|" to the table,
        ' column and row separators. Only rows are split, so a table separator stays inside
        ' whatever row holds it.
        dxData = dxData.Replace("^", "&")
        dxData = dxData.Replace("~~", splitTables)
        dxData = dxData.Replace("~_", splitColumns)
        dxData = dxData.Replace("~|", splitRows)
        rows = dxData.Split(splitRows)
        If rows.Length > 0 Then
            'format of array =1 :Name, 2: DataType in first 1 dataRows
            fldsSet = False
            If rows.Length > 1 Then
                vals = rows(1).Split(splitColumns)
                If LCase(vals(0)) = "datatype" Then
                    fldsSet = True
                    'vals set to datatypes
                End If
            End If
            fldX = rows(0).Split(splitColumns)
            numFlds = fldX.Length
            Dim NextFldName As String
            For f = 1 To numFlds - 1
                NextFldName = fldX(f)
                Dim col As New DataColumn(NextFldName)
                If fldsSet Then
                    ' Codes 4 to 7 give Double, 1 gives Boolean, 8 gives DateTime, anything else
                    ' String. Example: header x, Part, Qty with types datatype, 10, 5 makes Part a
                    ' String and Qty a Double.
                    If Val(vals(f)) > 3 And Val(vals(f)) < 8 Then
                        col.DataType = System.Type.GetType("System.Double")
                    Else
                        If Val(vals(f)) = 1 Then
                            col.DataType = System.Type.GetType("System.Boolean")
                        Else
                            If Val(vals(f)) = 8 Then
                                col.DataType = System.Type.GetType("System.DateTime")
                            Else
                                col.DataType = System.Type.GetType("System.String")
                            End If
                        End If
                    End If
                Else
                    col.DataType = System.Type.GetType("System.String")
                End If

                col.ColumnName = NextFldName
                dt.Columns.Add(col)
            Next
            ' Fields are set, Populate rows
            Dim dataStartRow As Integer
            If fldsSet Then
                dataStartRow = 2
            Else
                dataStartRow = 1
            End If
            numRows = rows.Length
            For r = dataStartRow To numRows - 1
                ' Each data row needs at least as many fields as the header, or vals(f) is out of
                ' range.
                vals = rows(r).Split(splitColumns)
                dRow = dt.NewRow()
                For f = 1 To numFlds - 1

                    If dt.Columns(f - 1).DataType = System.Type.GetType("System.Double") Then
                        dRow(f - 1) = Val(vals(f))
                    Else
                        If dt.Columns(f - 1).DataType = System.Type.GetType("System.Boolean") Then
                            ' "true" in any case or -1 stores True; anything else, "1" and empty
                            ' included, stores False.
                            If LCase(vals(f)) = "true" Or Val(vals(f)) = -1 Then
                                'True
                                dRow(f - 1) = True
                            Else
                                dRow(f - 1) = False
                            End If
                        Else
                            If dt.Columns(f - 1).DataType = System.Type.GetType("System.DateTime") Then
                                ' Text that is not a date leaves the cell as DBNull.
                                If IsDate(vals(f)) Then
                                    dRow(f - 1) = vals(f)
                                End If

                            Else
                                dRow(f - 1) = vals(f)
                            End If
                        End If
                    End If

                Next
                dt.Rows.Add(dRow)
            Next
        End If
        'Return new DataTable (first table only)
        Return dt
    End Function
    ''' <summary>
    ''' Formats raw text by a format name: "n0" and "n1" give zero or one decimal, so "n1" turns
    ''' "3.14159" into "3.1"; numeric formats and "dd/mm/yy" give "" when Val of the text is 0. A
    ''' parsable date becomes day/month/two-digit year; an unknown format returns the text
    ''' unchanged.
    ''' </summary>
    Private Function formatValue(ByVal vRaw As String, ByVal vFormat As String) As Object

        Dim vChanged As Object = vRaw
        vFormat = LCase(vFormat)
        If vFormat = "n0" Then
            If Val(vRaw) = 0 Then
                vChanged = ""
            Else
                vChanged = Format(Val(vRaw), "#########0")
            End If
        End If
        If vFormat = "n1" Then
            If Val(vRaw) = 0 Then
                vChanged = ""
            Else
                vChanged = Format(Val(vRaw), "#########0.0")
            End If
        End If
        If vFormat = "n2" Then
            If Val(vRaw) = 0 Then
                vChanged = ""
            Else
                vChanged = Format(Val(vRaw), "#########0.#0")
            End If
        End If
        If vFormat = "dd/mm/yy" Then
            If Val(vRaw) = 0 Then
                vChanged = ""
            Else
                If IsDate(vRaw) Then
                    Dim vDate As Date
                    vDate = vRaw

                    vChanged = Format(vDate, "dd/MM/yy")
                End If
            End If
        End If
        Return vChanged

    End Function
    ''' <summary>
    ''' True when fldName is found by substring search within the fixed price and cost list, or
    ''' itself contains "mtd", "ytd" or "ly".
    ''' </summary>
    Private Function getDouble(ByVal fldName As String) As Boolean
        Dim fldList As String = ""
        Dim Result As Boolean = False

        fldList = "price1,price2,price3,price4,price5,price6,currcost,avecost,lastcost"
        fldList = fldList & ",suppcost,suppfob"
        'instk qty ?
        If InStr(fldList, fldName) > 0 Then Result = True
        If InStr(fldName, "mtd") Or InStr(fldName, "ytd") Or InStr(fldName, "ly") > 0 Then Result = True
        Return Result
    End Function
    ''' <summary>
    ''' Turns digit pairs into characters: each pair is prefixed with "1", read as a number and
    ''' reduced by 70, so "35" gives 135 - 70 = 65 and then Chr(65), "A".
    ''' </summary>
    Public Function alphaX(ByVal s As String) As String
        Dim a As Integer
        Dim c As String = ""
        Dim n As Integer

        For n = 1 To Len(s) Step 2
            a = (Val("1" & Mid(s, n, 2)) - 70)
            c = c & Chr(a)
        Next n
        alphaX = c
    End Function
    ''' <summary>
    ''' Inverse of alphaX: each character code plus 70 is written as digits and the two after the
    ''' first are kept, so "A" gives 135 and then "35"; this round-trips for codes 30 to 129, whose
    ''' sums have three digits starting with 1.
    ''' </summary>
    Private Function numericX(ByVal s As String) As String
        Dim c As String = ""
        Dim t As String = "" 'temp
        Dim n As Integer

        For n = 1 To Len(s) Step 1
            t = Trim(Str(Asc(Mid(s, n, 1)) + 70))
            c = c + Mid(t, 2, 2)
        Next n
        numericX = c
    End Function

End Class

Public Class PBSEventArgs
    Inherits System.EventArgs

    '"All Other XML files following are structured as follows and deal with System 
    '"Rates and definitions ie DataType SO far can only be varChar or Double8 .. eventually add multi types text currency etc


    '" Sales people and their commission rates etc ie DataType Currecny or other

    '"Ability to generate name, numeric, Last Date and later DateRange Queries
    '"Ability to set MultiCurrency rates - base popups on Transaction dates ie Contract Invoice Dates,Transaction Date ect


    Public DataSuccess As Boolean
    Public Data As String
    Public DataFunction As String
    Public DataLength As Double
    Public DataDuration As Double

    ''' <summary>
    ''' Success is inferred from the data: text starting with "!" is a failure, any other text, ""
    ''' included, a success. DataLength is computed once here from strData.
    ''' </summary>
    Public Sub New(ByVal strData As String, ByVal strFunctionName As String, ByVal callDuration As Double)

        MyBase.New()

        If Mid(strData, 1, 1) <> "!" Then
            DataSuccess = True
        Else
            DataSuccess = False
        End If

        Data = strData
        DataFunction = strFunctionName
        DataLength = Data.Length
        DataDuration = callDuration
    End Sub

End Class
