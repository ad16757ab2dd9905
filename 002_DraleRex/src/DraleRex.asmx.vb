Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.IO
Imports System.Xml.Serialization
Imports Peach.VBComponents
Imports Peach.SecurityComponents
Imports Peach.BusinessComponents
Imports Peach.DatabaseComponents
Imports Peach.SystemComponents

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posts one transaction through UpdateSupplierBI and logs it. The result is the component's
    ''' TransactionID on success, or a string starting with "!" on any failure. Callers such as
    ''' UpdateTransactionDX test for that prefix with Mid(...,1,1) = "!". The dxUpdate functions
    ''' below follow the same sequence and differ only in the component they drive.
    ''' </summary>
    Private Function dxUpdateSI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim sut As New UpdateSupplierBI
        Dim postingID, transactionID As String
        Try
            ' The default folder is applied before the empty-payload check, so the component and
            ' the log path always get a folder, even when the caller passes "".
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            ' An empty payload is rejected before the component is configured or run, so nothing
            ' is processed or logged.
            If dx = "" Then Return ("! dxTransaction empty ...")

            ' All three properties must be set before ProcessTransaction, which reads them.
            sut.dbLocation = DBLocation
            sut.dxTransaction = dx
            sut.PostingUID = PostingUID
            sut.ProcessTransaction()
            ' A Status starting with "!" is passed back unchanged and nothing is logged, so the
            ' log only holds postings the component accepted.
            If Mid(sut.Status, 1, 1) = "!" Then Return (sut.Status)

            ' Str puts a leading space before a non-negative number, and RSet right-aligns it to
            ' 10 characters. A PostingUID of 0 becomes eight spaces followed by " 0". Longer
            ' values are cut to their leftmost 10 characters.
            postingID = RSet(Str(sut.PostingUID), 10)
            ' LSet left-aligns and pads with spaces to 10 characters, so "A123" gains six trailing
            ' spaces; together with the RSet above, this keeps the log columns a fixed width.
            transactionID = LSet(sut.TransactionID, 10)

            ' FileMode.Append creates PBSPost.LOG when it is absent and writes at its end.
            ' FileShare.ReadWrite lets other requests hold the same log open at the same time.
            ' ProcessTransaction has already run by now, so an error here still returns a "!"
            ' message for a posting the component handled.
            Using FileToAppend As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim Writer As New StreamWriter(FileToAppend)
                ' CR and LF are stripped from the payload so each posting takes exactly one log
                ' line: timestamp, padded posting ID, padded transaction ID, then the payload.
                Writer.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & postingID & " " & transactionID & " " & sut.dxTransaction.Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, ""))
                Writer.Flush()
                ' Closing the writer also closes the FileStream it wraps.
                Writer.Close()
            End Using
            Return (sut.TransactionID)
        Catch ex As Exception
            ' Any exception, including I/O errors on the log, becomes "!" plus its message instead
            ' of propagating to the web service caller.
            Return ("!" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same posting and logging sequence as dxUpdateSI, driving UpdateCustomerCI;
    ''' UpdateTransactionDX reaches it with TrnType "CI".
    ''' </summary>
    Private Function dxUpdateCI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim cit As New UpdateCustomerCI
        Dim postingID, transactionID As String
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return ("! dxTransaction empty ...")

            cit.dbLocation = DBLocation
            cit.dxTransaction = dx
            cit.PostingUID = PostingUID
            cit.ProcessTransaction()
            ' A rejected transaction returns the component's "!" status and leaves no log line.
            If Mid(cit.Status, 1, 1) = "!" Then Return (cit.Status)

            postingID = RSet(Str(cit.PostingUID), 10)
            transactionID = LSet(cit.TransactionID, 10)

            ' Every dxUpdate function appends to the same PBSPost.LOG in the chosen folder, so
            ' entries of all transaction types interleave in one file.
            Using FileToAppend As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim Writer As New StreamWriter(FileToAppend)
                Writer.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & postingID & " " & transactionID & " " & cit.dxTransaction.Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, ""))
                Writer.Flush()
                Writer.Close()
            End Using
            Return (cit.TransactionID)
        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same sequence, driving UpdateStocktake; UpdateTransactionDX reaches it with TrnType "ST".
    ''' </summary>
    Private Function dxUpdateST(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim sut As New UpdateStocktake
        Dim postingID, transactionID As String
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return ("! dxTransaction empty ...")

            sut.dbLocation = DBLocation
            sut.dxTransaction = dx
            sut.PostingUID = PostingUID
            sut.ProcessTransaction()
            If Mid(sut.Status, 1, 1) = "!" Then Return (sut.Status)

            postingID = RSet(Str(sut.PostingUID), 10)
            transactionID = LSet(sut.TransactionID, 10)

            Using FileToAppend As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim Writer As New StreamWriter(FileToAppend)
                Writer.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & postingID & " " & transactionID & " " & sut.dxTransaction.Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, ""))
                Writer.Flush()
                Writer.Close()
            End Using
            Return (sut.TransactionID)
        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same sequence, driving UpdateKitMfg; UpdateTransactionDX sends both "KM" and "JC" here.
    ''' </summary>
    Private Function dxUpdateKM(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim sut As New UpdateKitMfg
        Dim postingID, transactionID As String
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return ("! dxTransaction empty ...")

            sut.dbLocation = DBLocation
            sut.dxTransaction = dx
            sut.PostingUID = PostingUID
            sut.ProcessTransaction()
            If Mid(sut.Status, 1, 1) = "!" Then Return (sut.Status)

            postingID = RSet(Str(sut.PostingUID), 10)
            transactionID = LSet(sut.TransactionID, 10)

            Using FileToAppend As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim Writer As New StreamWriter(FileToAppend)
                Writer.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & postingID & " " & transactionID & " " & sut.dxTransaction.Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, ""))
                Writer.Flush()
                Writer.Close()
            End Using
            Return (sut.TransactionID)
        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same sequence, driving UpdateGoodsImport; UpdateTransactionDX reaches it with TrnType "GIM".
    ''' </summary>
    Private Function dxUpdateGIM(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim gim As New UpdateGoodsImport
        Dim postingID, transactionID As String
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return ("! dxTransaction empty ...")

            gim.dbLocation = DBLocation
            gim.dxTransaction = dx
            gim.PostingUID = PostingUID
            gim.ProcessTransaction()
            If Mid(gim.Status, 1, 1) = "!" Then Return (gim.Status)

            postingID = RSet(Str(gim.PostingUID), 10)
            transactionID = LSet(gim.TransactionID, 10)

            Using FileToAppend As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim Writer As New StreamWriter(FileToAppend)
                Writer.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & postingID & " " & transactionID & " " & gim.dxTransaction.Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, ""))
                Writer.Flush()
                Writer.Close()
            End Using
            Return (gim.TransactionID)
        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same sequence, driving UpdateDiscount, with the same "!" convention and log format.
    ''' </summary>
    Private Function dxUpdateDIS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim dis As New UpdateDiscount
        Dim postingID, transactionID As String
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return ("! dxTransaction empty ...")

            dis.dbLocation = DBLocation
            dis.dxTransaction = dx
            dis.PostingUID = PostingUID
            dis.ProcessTransaction()
            If Mid(dis.Status, 1, 1) = "!" Then Return (dis.Status)

            postingID = RSet(Str(dis.PostingUID), 10)
            transactionID = LSet(dis.TransactionID, 10)

            Using FileToAppend As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim Writer As New StreamWriter(FileToAppend)
                Writer.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & postingID & " " & transactionID & " " & dis.dxTransaction.Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, ""))
                Writer.Flush()
                Writer.Close()
            End Using
            Return (dis.TransactionID)
        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
    End Function

#Region "web service listing"

    '-----[ Update Transactions (DX) ]------------------------------
    <WebMethod()> _
    Public Function UpdateTransactionDX(ByVal dx As String, ByVal TrnType As String, ByVal dbLocation As String) As String
        ' status stays "" when TrnType matches none of the codes below, so an unknown type returns
        ' an empty string rather than a "!" error.
        Dim status As String = ""
        Dim msg As String

        ' The write-lock check runs before any dispatch. A "!" reply from getLockStatus is
        ' returned at once, and no handler runs.
        msg = getLockStatus(dbLocation, "WRITE")
        If Mid(msg, 1, 1) = "!" Then Return (msg)

        ' Each test is a separate If, but the codes are distinct, so at most one handler runs per
        ' call. Every handler gets PostingUID 0 from here.
        If TrnType = "GI" Then status = dxUpdateGI(dx, dbLocation, 0)
        If TrnType = "RFC" Then status = dxUpdateRFC(dx, dbLocation, 0)
        If TrnType = "IE" Then status = dxUpdateIE(dx, dbLocation, 0)

        If TrnType = "SO" Then status = dxUpdateSO(dx, dbLocation, 0)
        ' The codes ending in "X" (SOX, COX, BTX) route to delete functions rather than update
        ' functions.
        If TrnType = "SOX" Then status = dxDeleteSO(dx, dbLocation, 0)

        If TrnType = "CO" Then status = dxUpdateCO(dx, dbLocation, 0)
        If TrnType = "COX" Then status = dxDeleteCO(dx, dbLocation, 0)

        If TrnType = "POS" Then status = dxUpdatePOS(dx, dbLocation, 0)
        If TrnType = "CR" Then status = dxUpdateCR(dx, dbLocation, 0)
        If TrnType = "SP" Then status = dxUpdateSP(dx, dbLocation, 0)

        If TrnType = "CI" Then status = dxUpdateCI(dx, dbLocation, 0)
        If TrnType = "SI" Then status = dxUpdateSI(dx, dbLocation, 0)

        If TrnType = "ST" Then status = dxUpdateST(dx, dbLocation, 0)

        If TrnType = "KM" Or TrnType = "JC" Then status = dxUpdateKM(dx, dbLocation, 0)

        If TrnType = "GIM" Then status = dxUpdateGIM(dx, dbLocation, 0)

        If TrnType = "BT" Then status = dxUpdateBT(dx, dbLocation, 0)
        If TrnType = "BTX" Then status = dxDeleteBT(dx, dbLocation, 0)
        ' The caller receives whatever the chosen handler returned: a transaction ID, a "!"
        ' message, or "" for no match.
        UpdateTransactionDX = status
    End Function

    '-----[ Generate EOM Summary ]----------------------------------
    <WebMethod()> _
    Public Function generateEOMSummary(ByVal dbLocation As String) As String
        ' Delegates entirely to GenerateStatistics and passes its returned string through
        ' unchanged.
        Dim gbl As New GenerateStatistics
        Return (gbl.generateEOMSummary(dbLocation))
    End Function

    '-----[ Set Master DB Period ]----------------------------------
    <WebMethod()> _
    Public Function setNewPeriod(ByVal dbLocation As String) As String
        Dim gbl As New GenerateStatistics
        Return (gbl.SetNewPeriod(dbLocation))
    End Function

    '-----[ Open List of Table Names ]------------------------------
    <WebMethod()> _
    Public Function getTableNames(ByVal dbLocation As String, ByVal db As String) As String
        Dim index As Integer
        Try
            Dim dbe As New DAO.DBEngine
            ' Opening with only a file name uses the DAO defaults for exclusive and read-only
            ' access.
            Dim odb As DAO.Database = dbe.OpenDatabase(dbLocation & "\" & db)
            Dim max As Integer = odb.TableDefs.Count
            Dim list As String = ""

            ' Builds a comma-separated list: tables A, B and C give "A,B,C". The test list > "" is
            ' true only once a name has been added, so there is no leading comma. A database with
            ' no TableDefs returns "". TableDefs also includes the Access system tables.
            For index = 0 To max - 1
                If list > "" Then list += ","
                list += odb.TableDefs(index).Name
            Next
            odb.Close()
            Return (list)
        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
    End Function

    '-----[ Refresh PBS Database ]----------------------------------
    <WebMethod()> _
    Public Function RefreshPBS(ByVal fromLcn As String, ByVal toLcn As String) As String
        ' fromLcn is normalised to a folder path ending in "\". A "./" prefix is resolved against
        ' the application's base directory, so "./data/sub" becomes the base directory plus
        ' "data\sub", with every "/" turned into "\".
        If Left(fromLcn, 2) = "./" Then
            fromLcn = AppDomain.CurrentDomain.BaseDirectory & Mid(fromLcn, 3, Len(fromLcn) - 2)
            fromLcn = fromLcn.Replace("/", "\")
        End If
        ' An empty source means the application's base directory itself.
        If fromLcn = "" Then
            fromLcn = AppDomain.CurrentDomain.BaseDirectory()
        End If
        ' A value with no backslash is read as dotted notation, so "c:.pbsvb" becomes "c:\pbsvb".
        ' A value with no dot, such as "pbsvb", first gets a leading "\" and becomes "\pbsvb", a
        ' folder at the root of the current drive.
        If InStr(fromLcn, "\") = 0 Then
            If InStr(fromLcn, ".") = 0 Then fromLcn = "\" & fromLcn
            fromLcn = fromLcn.Replace(".", "\")
        End If
        ' The trailing separator lets file names be appended directly below.
        If Right(fromLcn, 1) <> "\" Then fromLcn += "\"

        Dim status As String
        ' pbz.mdb is the source for both targets. pbo.mdb is refreshed first, and a "!" result
        ' stops before pbs.mdb is touched.
        status = RefreshDB(fromLcn & "pbz.mdb", toLcn & "\pbo.mdb")
        If Mid(status, 1, 1) = "!" Then Return (status)

        status = RefreshDB(fromLcn & "pbz.mdb", toLcn & "\pbs.mdb")
        If Mid(status, 1, 1) = "!" Then Return (status)

        ' A copy of pbz.mdb is then placed at \pbsvb\pbz.mdb on the current drive, overwriting any
        ' existing file. The source is the application's database folder if it has one; otherwise
        ' the source folder, but only if that destination already exists; otherwise the target
        ' folder. When none applies, no copy is made.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "\database\pbz.mdb") Then
            Try
                File.Copy(AppDomain.CurrentDomain.BaseDirectory() & "\database\pbz.mdb", "\pbsvb\pbz.mdb", True)
            Catch ex As Exception
                Return ("!" & ex.Message)
            End Try
        Else
            If File.Exists("\pbsvb\pbz.mdb") = True Then
                Try
                    File.Copy(fromLcn & "pbz.mdb", "\pbsvb\pbz.mdb", True)
                Catch ex As Exception
                    Return ("!" & ex.Message)
                End Try
            Else
                If File.Exists(toLcn & "\pbz.mdb") = True Then
                    Try
                        File.Copy(toLcn & "\pbz.mdb", "\pbsvb\pbz.mdb", True)
                    Catch ex As Exception
                        Return ("!" & ex.Message)
                    End Try
                End If
            End If
        End If
        ' Returns the status of the pbs.mdb refresh when every copy step succeeds or is skipped.
        Return (status)
    End Function
    '-----[ Check if Refresh is Required ]--------------------------
    <WebMethod()> _
    Public Function CheckPBS(ByVal fromLcn As String, ByVal toLcn As String) As String

        ' Compares the LastDate value in the Info tables of pbz.mdb and pbs.mdb to report whether
        ' RefreshPBS should run. Any difference, earlier or later, counts as "RefreshDB Required".
        Dim dbe As New DAO.DBEngine
        Dim ozdb As DAO.Database = Nothing
        Dim osdb As DAO.Database = Nothing
        Dim isopen As Boolean = False
        Dim rs As DAO.Recordset
        Dim rz As DAO.Recordset

        Try
            ' Same normalisation as RefreshPBS. Keeping the two in step makes both resolve fromLcn
            ' to the same folder.
            If Left(fromLcn, 2) = "./" Then
                fromLcn = AppDomain.CurrentDomain.BaseDirectory & Mid(fromLcn, 3, Len(fromLcn) - 2)
                fromLcn = fromLcn.Replace("/", "\")
            End If
            If fromLcn = "" Then
                fromLcn = AppDomain.CurrentDomain.BaseDirectory()
            End If
            If InStr(fromLcn, "\") = 0 Then
                If InStr(fromLcn, ".") = 0 Then fromLcn = "\" & fromLcn
                fromLcn = fromLcn.Replace(".", "\")
            End If
            If Right(fromLcn, 1) <> "\" Then fromLcn += "\"

            ' Missing files are reported before DAO opens anything.
            If File.Exists(fromLcn & "pbz.mdb") = False Then Return ("!" & fromLcn & "\pbz.mdb not found.")
            If File.Exists(toLcn & "\PBS.MDB") = False Then Return ("!" & toLcn & "\PBS.MDB not found.")

            ' pbz.mdb is opened shared and read-only; pbs.mdb is opened shared and writable.
            ozdb = dbe.OpenDatabase(fromLcn & "pbz.mdb", False, True, "")
            osdb = dbe.OpenDatabase(toLcn & "\pbs.mdb", False, False, "")
            ' isopen tells the error handler that both databases are open and need closing.
            isopen = True

            rs = osdb.OpenTable("Info")
            ' The value is read from the record current when the table opens. CType throws if
            ' LastDate is Null, which lands in the Catch block.
            Dim sdate As Date = CType(rs.Fields("LastDate").Value, Date)

            rz = ozdb.OpenTable("Info")
            Dim zdate As Date = CType(rz.Fields("LastDate").Value, Date)
            rz.Close()
            rs.Close()
            osdb.Close()
            ozdb.Close()

            If sdate <> zdate Then
                Return ("RefreshDB Required")
            Else
                Return ("No RefreshDB Required")
            End If
        Catch ex As Exception
            ' Errors while closing are swallowed, so the message returned is that of the original
            ' exception.
            If isopen = True Then
                Try
                    osdb.Close()
                    ozdb.Close()
                Catch ex2 As Exception
                End Try
            End If
            Return ("!" & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Writes one string value into a named field of a named table in pbs.mdb and returns "Success"
    ''' or a "!" message.
    ''' </summary>
    <WebMethod()> _
    Public Function updateInfoField(ByVal dbLocation As String, ByVal infoTable As String, ByVal fieldName As String, ByVal value As String) As String
        Dim dbe As New DAO.DBEngine
        Dim odb As DAO.Database = Nothing
        Dim rs As DAO.Recordset = Nothing
        Dim isopen As Boolean = False
        Try
            ' setDBLocation supplies the folder in which pbs.mdb is opened.
            dbLocation = setDBLocation(dbLocation)

            odb = dbe.OpenDatabase(dbLocation & "\pbs.mdb", False, False, "")

            rs = odb.OpenTable(infoTable)
            ' isopen is set only after the recordset exists, so the cleanup can close both
            ' objects.
            isopen = True

            ' The edit applies to whichever record is current when the table opens, the first
            ' record of a non-empty table. An empty table or an unknown field name raises an error
            ' that is returned as "!".
            EditRec(rs)
            ' The value arrives as a string, and DAO converts it to the field's type; a value it
            ' cannot convert fails and is reported with "!".
            rs.Fields(fieldName).Value = value
            UpdateRec(rs)
            rs.Close()
            odb.Close()

            Return ("Success")
        Catch ex As Exception
            If isopen = True Then
                Try
                    rs.Close()
                    odb.Close()
                Catch ex2 As Exception
                End Try
            End If
            Return ("!" & ex.Message)
        End Try
    End Function

#End Region
End Class
