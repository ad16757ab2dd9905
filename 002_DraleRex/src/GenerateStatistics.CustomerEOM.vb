' Builds month-end statistics in the Access database at dbLocation, one key range at a time: 24
' monthly consignment figures per part and area, and closing balances per customer. Each public
' method starts after or at fromItem, works out the batch end from toItem or from maxRecords, and
' returns that end key so the caller can pass it back as fromItem. An empty string means the final
' batch is done, while a string starting with "!" or the errorMessage field signals failure. The
' two SQL methods send a fixed sequence of statements through UpdateSQL and stop at the first that
' does not report "Success". GenerateCustomerEOM walks customers with DAO recordsets instead, and
' buildstatsql supplies the per-slot SET expressions for the consignment update.
Imports System.IO
Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.HttpServerUtility
Imports Microsoft.Office.Interop
Imports GemBox.Spreadsheet

Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Rebuilds the 24 monthly slots (u, s, p, x per month) of csgnstat for a range of parts from
    ''' the monthly rows in csgngrph. When toItem is empty, the range is the next maxRecords parts
    ''' after fromItem; otherwise fromItem through toItem is used as given.
    ''' </summary>
    Public Function GenerateCsgnStat24SQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try

            'read PBS.MDB file and generate all statistics after processing
            Dim UpdtSQL As String = ""
            Dim SQL_Command As String = ""
            Dim fromPart As String = ""
            Dim toPart As String = ""
            Dim lastRec As Boolean = False
            Dim CSGN_YN As Boolean = False
            Dim ConsolidateMinMax As Boolean = False
            Dim SalesIncludeUsage As Boolean = False

            Dim sw As New Stopwatch
            sw.Start()
            ' The copy of pbzsql.mdb to pbssql.mdb inside dbLocation must succeed before any
            ' statement runs. On any other result the shared errorMessage is returned instead of
            ' retVal.
            Dim retVal As String = copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb")
            If retVal <> "Success" Then
                Return errorMessage
            End If

            Dim currentPBSDate As Date
            Dim actflg As Boolean
            Dim currentperiod, csgnstartperiod, csgnendperiod As Integer
            Dim currentYearMonth As Integer, startMonth As Integer, endMonth As Integer
            Dim dt As System.Data.DataTable
            Dim requiredRow As DataRow

            ' Settings come from the first row of the cross join of info and businfo, so at least
            ' one row must come back.
            dt = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0)
            requiredRow = dt.Rows(0)

            currentPBSDate = requiredRow("PbsDate")
            If NewPeriodYN = True Then
                ' With NewPeriodYN the date moves to the first day of the following month, and the
                ' formatted string is converted back to a Date. Because currentYearMonth is built
                ' from this date, the month just closed then lands in slot 24 instead of falling
                ' outside the slots.
                currentPBSDate = DateAdd(DateInterval.Month, 1, currentPBSDate).ToString("01/MMM/yyyy")
            End If

            'force to date if reqd.
            If currDate > "" Then
                If IsDate(currDate) Then
                    currentPBSDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            actflg = requiredRow("Activated999")
            CSGN_YN = requiredRow("CsgnYN")
            ConsolidateMinMax = requiredRow("ConsolidateMinMax")
            SalesIncludeUsage = requiredRow("SalesIncludeUsage")

            If toItem = "" Then
                ' One row more than the batch size is requested, and the extra row only shows
                ' whether parts remain. Example: with maxRecords 100, 101 rows make the 100th part
                ' toPart with lastRec False. With 60 rows, the 60th part is toPart and this is the
                ' last batch.
                SQL_Command = "select top " + Str(maxRecords + 1) + " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim dt2 As DataTable = GetPBSData(SQL_Command, "Product", dbLocation).Tables(0)
                'Product is based on primary key; thus
                fromPart = fromItem
                If dt2.Rows.Count > maxRecords Then
                    toPart = dt2.Rows(dt2.Rows.Count - 2)("Part")
                    lastRec = False
                Else
                    toPart = dt2.Rows(dt2.Rows.Count - 1)("Part")
                    lastRec = True
                End If
            Else
                fromPart = fromItem
                toPart = toItem
            End If

            Dim setClauses As String
            Dim i As Integer
            setClauses = ""
            For i = 1 To 24
                If setClauses > "" Then
                    setClauses = setClauses + ","
                End If

                ' For i = 3 this appends "u3=0,s3=0,p3=0,x3=0", so the finished list clears all 96
                ' slot columns.
                setClauses = setClauses + "u" + Trim(Str(i)) + "=0"
                setClauses = setClauses + ",s" + Trim(Str(i)) + "=0"
                setClauses = setClauses + ",p" + Trim(Str(i)) + "=0"
                setClauses = setClauses + ",x" + Trim(Str(i)) + "=0"

            Next i

            UpdtSQL = "update csgnstat set "
            UpdtSQL = UpdtSQL + setClauses
            ' Clearing first means a slot with no matching csgngrph row ends as 0 rather than
            ' keeping an old figure. Both bounds are inclusive, and quotes are doubled so a part
            ' name containing an apostrophe stays inside the literal.
            UpdtSQL = UpdtSQL + " where part >='" & Replace(fromPart, "'", "''") & "' and part <='" & Replace(toPart, "'", "''") & "'"
            Dim updateResult As String
            updateResult = UpdateSQL(UpdtSQL, dbLocation, "pbs.mdb", "", True)
            If updateResult <> "Success" Then
                Return errorMessage  'If update unsuccessful then stop execution
            End If

            currentYearMonth = (Year(currentPBSDate) * 12) + DateAndTime.Month(currentPBSDate)
            currentperiod = currentYearMonth
            If Month(currentPBSDate) > 6 Then
                csgnendperiod = (Year(currentPBSDate) * 12) + 7
                endMonth = currentperiod
                startMonth = csgnendperiod - 12
                currentperiod = csgnendperiod - 1
            Else
                csgnendperiod = ((Year(currentPBSDate) - 1) * 12) + 7
                endMonth = currentperiod
                startMonth = csgnendperiod - 12
                currentperiod = csgnendperiod - 1
            End If

            ' Removes csgngrph rows whose part is no longer in product, detected by the left join
            ' leaving product.part null. The next statement does the same for csgnstat, limited to
            ' the same range.
            UpdtSQL = "delete csgngrph.* from csgngrph left join product on product.part = csgngrph.part where isnull(product.part) "
            UpdtSQL = UpdtSQL + " and csgngrph.part >='" & Replace(fromPart, "'", "''") & "' and csgngrph.part <='" & Replace(toPart, "'", "''") & "'"
            updateResult = UpdateSQL(UpdtSQL, dbLocation, "pbs.mdb", "", True)
            If updateResult <> "Success" Then
                Return errorMessage  'If update unsuccessful then stop execution
            End If

            UpdtSQL = "delete csgnstat.* from csgnstat left join product on product.part = csgnstat.part where isnull(product.part) "
            UpdtSQL = UpdtSQL + " and csgnstat.part >='" & Replace(fromPart, "'", "''") & "' and csgnstat.part <='" & Replace(toPart, "'", "''") & "'"
            updateResult = UpdateSQL(UpdtSQL, dbLocation, "pbs.mdb", "", True)
            If updateResult <> "Success" Then
                Return errorMessage  'If update unsuccessful then stop execution
            End If

            ' Adds a csgnstat row for each part and area pair in csgngrph that lacks one, so the
            ' join update below has a target row for every history row.
            UpdtSQL = "insert into csgnstat select distinct csgngrph.part, csgngrph.area from csgngrph left join csgnstat on csgnstat.part = csgngrph.part and csgnstat.area=csgngrph.area where isnull(csgnstat.part) "
            UpdtSQL = UpdtSQL + " and csgngrph.part >='" & Replace(fromPart, "'", "''") & "' and csgngrph.part <='" & Replace(toPart, "'", "''") & "'"
            updateResult = UpdateSQL(UpdtSQL, dbLocation, "pbs.mdb", "", True)
            If updateResult <> "Success" Then
                Return errorMessage  'If update unsuccessful then stop execution
            End If

            setClauses = ""
            For i = 1 To 24
                If setClauses > "" Then
                    setClauses = setClauses + ","
                End If

                ' Each pass adds four expressions tied to the same slot number i, each read from
                ' its own csgngrph column.
                setClauses = setClauses + buildstatsql(currentYearMonth, i, "csgnstat", "u", "csgngrph", "salesqty", SalesIncludeUsage)
                setClauses = setClauses + "," + buildstatsql(currentYearMonth, i, "csgnstat", "s", "csgngrph", "salesval", SalesIncludeUsage)
                setClauses = setClauses + "," + buildstatsql(currentYearMonth, i, "csgnstat", "p", "csgngrph", "profitval", SalesIncludeUsage)
                setClauses = setClauses + "," + buildstatsql(currentYearMonth, i, "csgnstat", "x", "csgngrph", "usageqty", SalesIncludeUsage)

            Next i

            UpdtSQL = "update csgnstat inner join csgngrph on csgnstat.part=csgngrph.part and csgngrph.area=csgnstat.area SET "
            UpdtSQL = UpdtSQL + setClauses
            ' The lower bound currentYearMonth-24 is exactly the month of slot 1, so older rows
            ' are never joined. Rows for the current month still join, but they match no slot and
            ' change nothing.
            UpdtSQL = UpdtSQL + " where( csgngrph.[month]+csgngrph.[year]*12)  >=" & (currentYearMonth - 24)
            UpdtSQL = UpdtSQL + " and csgngrph.part >='" & Replace(fromPart, "'", "''") & "' and csgngrph.part <='" & Replace(toPart, "'", "''") & "'"
            updateResult = UpdateSQL(UpdtSQL, dbLocation, "pbs.mdb", "", True)
            If updateResult <> "Success" Then
                Return errorMessage  'If update unsuccessful then stop execution
            End If

            sw.Stop()

            ' After the last batch an empty string is returned so the caller knows to stop;
            ' otherwise toPart becomes the next fromItem.
            If lastRec Then
                toPart = ""
            End If
            Return toPart
        Catch ex As Exception
            ' Errors are returned as text prefixed with "!" rather than thrown, the same form as
            ' the date-format message.
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns one SET clause for column statfld+monthno. Slot monthno holds the month
    ''' startmtd-25+monthno. With startmtd 24291, slot 1 is 24267 (March 2022) and slot 24 is 24290
    ''' (February 2024), so the current month is in no slot. A joined row from any other month keeps
    ''' the slot's value, so each month's row fills its own slot.
    ''' </summary>
    Public Function buildstatsql(ByVal startmtd As Integer, ByVal monthno As Integer, ByVal stattbl As String, ByVal statfld As String, ByVal grphtbl As String, _
                             ByVal grphfld As String, ByVal SalesIncludeUsage As Boolean) As String

        Dim resstr As String

        ' Example: startmtd N, monthno 3, statfld "u", grphfld "salesqty" yields " csgnstat.u3=
        ' IIF (csgngrph.[month] + csgngrph.[year]*12 = N-22 and isnull(csgngrph.[salesqty]) =
        ' false,csgngrph.[salesqty],csgnstat.u3)".
        resstr = " " + stattbl + "." + statfld + Trim(Str(monthno)) + "="
        ' Only the usage column x changes when SalesIncludeUsage is set; u, s and p always copy
        ' their own source column.
        If statfld = "x" And SalesIncludeUsage = True Then
            resstr = resstr + " IIF (" + grphtbl + ".[month] + " + grphtbl + ".[year]*12 = " + Trim(Str(startmtd - 24 - 1 + monthno))
            ' The x slot then holds sales quantity plus usage quantity. Appending '' to salesqty
            ' turns a null into an empty string, which Val reads as 0.
            resstr = resstr + ",val(" + grphtbl + ".[salesqty] & '') + val(" + grphtbl + ".[usageqty])," + stattbl + "." + statfld + Trim(Str(monthno)) + ") "
        Else
            ' A null source value keeps the slot instead of writing null into it.
            resstr = resstr + " IIF (" + grphtbl + ".[month] + " + grphtbl + ".[year]*12 = " + Trim(Str(startmtd - 24 - 1 + monthno)) + " and isnull(" + grphtbl + ".[" + grphfld + "]) = false"
            resstr = resstr + "," + grphtbl + ".[" + grphfld + "]," + stattbl + "." + statfld + Trim(Str(monthno)) + ")"
        End If

        Return resstr

    End Function

    ''' <summary>
    ''' Record-by-record counterpart of GenerateCustomerEOMSQL. For each customer in the batch it
    ''' stores the total as this month's custgrph balance and copies the total into openbal.
    ''' </summary>
    Public Function GenerateCustomerEOM(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String

        Dim DBE As DAO.DBEngine = New DAO.DBEngine
        Dim DB As DAO.Database
        Dim RST As DAO.Recordset, RST2 As DAO.Recordset

        Dim UpdtSQL As String = "", SQL_Command As String = ""
        Dim fromCust As String = "", toCust As String = ""
        Dim lastRec As Boolean = False
        Dim CSGN_YN As Boolean = False
        Dim ConsolidateMinMax As Boolean = False
        Dim SalesIncludeUsage As Boolean = False

        Dim recCount As Integer = 0
        Dim curDirectory As String = ""

        Dim curMonth As Integer
        Dim curYear As Integer
        Dim sw As New Stopwatch
        sw.Start()
        Try

            Dim dt As System.Data.DataTable
            Dim requiredRow As DataRow
            Dim currentPBSDate As Date
            Dim actflg As Boolean

            dt = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0)
            requiredRow = dt.Rows(0)

            currentPBSDate = requiredRow("PbsDate")
            'force to date if reqd.
            If currDate > "" Then
                If IsDate(currDate) Then
                    currentPBSDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            curMonth = Month(currentPBSDate)
            curYear = Year(currentPBSDate)
            actflg = requiredRow("Activated999")
            CSGN_YN = requiredRow("CsgnYN")
            ConsolidateMinMax = requiredRow("ConsolidateMinMax")
            SalesIncludeUsage = requiredRow("SalesIncludeUsage")

            'Based on from and to customers given, a new customer list is put together
            'with the primary key CustCode. 

            SQL_Command = "select " + If(maxRecords > 0, "top " + Str(maxRecords + 1), "") + " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            Dim dt2 As DataTable = GetPBSData(SQL_Command, "customer", dbLocation).Tables(0)
            'Customer is based on primary key; thus
            fromCust = fromItem
            If maxRecords > 0 AndAlso dt2.Rows.Count > maxRecords Then
                toCust = dt2.Rows(dt2.Rows.Count - 2)("custcode")
                lastRec = False
            Else
                ' With no customers after fromItem, toCust stays empty. The recordset range below
                ' then selects nothing, and an empty string is returned.
                If dt2.Rows.Count > 0 Then toCust = dt2.Rows(dt2.Rows.Count - 1)("custcode")
                lastRec = True
            End If

            Dim currentYearMonth As Integer, startMonth As Integer, endMonth As Integer
            Dim currentPeriod As Integer, csgnstartperiod As Integer, csgnendperiod As Integer
            currentYearMonth = (Year(currentPBSDate) * 12) + DateAndTime.Month(currentPBSDate)
            currentPeriod = currentYearMonth
            If Month(currentPBSDate) > 6 Then
                csgnendperiod = (Year(currentPBSDate) * 12) + 7
                endMonth = currentPeriod
                startMonth = csgnendperiod - 12
                currentPeriod = csgnendperiod - 1
            Else
                csgnendperiod = ((Year(currentPBSDate) - 1) * 12) + 7
                endMonth = currentPeriod
                startMonth = csgnendperiod - 12
                currentPeriod = csgnendperiod - 1
            End If

            curDirectory = CurDir()
            ' The process-wide working directory, and the drive for a path with a drive letter,
            ' are switched to dbLocation so the relative name "pbs.mdb" opens there. Both are
            ' restored after the database is closed.
            ChDir(dbLocation)

            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If

            DB = DBE.OpenDatabase("pbs.mdb", False, False, ";pwd=" + dbPwd)

            ' Unlike the SQL version, the lower bound here is exclusive, so fromCust, the previous
            ' batch's last key, is not processed twice.
            SQL_Command = "Select custcode,openbal,total from customer where custcode >'" & Replace(fromCust, "'", "''") & "' and custcode <= '" & Replace(toCust, "'", "''") & "' order by custcode"

            RST = DB.OpenRecordset(SQL_Command)
            ' The recordset is opened by table name so an index can be set and Seek used. Seek
            ' passes custcode, year and month, so the custcode index must cover those three keys
            ' in that order.
            RST2 = DB.OpenRecordset("CustGrph")
            RST2.Index = "custcode"

            recCount = 0

            ' DAO reports a RecordCount of at least 1 whenever a set has rows, even before it is
            ' fully traversed, so this only tests for emptiness.
            If RST.RecordCount > 0 Then
                RST.MoveFirst()
                Do While Not RST.EOF
                    ' Customers whose total is zero or null (Val of "" is 0) get no custgrph row,
                    ' but their openbal is still set below.
                    If Val(RST.Fields("total").Value & "") <> 0 Then
                        ' Looks up this customer's row for the current month. NoMatch means none
                        ' exists yet, so a new row is added and its key fields are filled before
                        ' the balance is written.
                        RST2.Seek("=", Trim(RST.Fields("custcode").Value & ""), curYear, curMonth)
                        If RST2.NoMatch Then
                            Call AddNewRec(RST2)
                            RST2.Fields("custcode").Value = Trim(RST.Fields("custcode").Value & "")
                            RST2.Fields("month").Value = curMonth
                            RST2.Fields("year").Value = curYear
                        Else
                            Call EditRec(RST2)
                        End If
                        RST2.Fields("balance").Value = Val(RST.Fields("total").Value & "")
                        Call UpdateRec(RST2)
                    End If

                    Call EditRec(RST)
                    ' This runs for every customer in the range, so the closing total becomes the
                    ' next opening balance; a null total is written as 0.
                    RST.Fields("OpenBal").Value = Val(RST.Fields("Total").Value & "")
                    Call UpdateRec(RST)

                    RST.MoveNext()
                    recCount = recCount + 1

                    If recCount Mod 100 = 0 Then
                        recCount = recCount
                    End If
                Loop
            End If

            RST.Close()
            RST2.Close()
            DB.Close()

            ChDir(curDirectory)

            If Mid(curDirectory, 2, 1) = ":" Then
                ChDrive(Mid(curDirectory, 1, 1))
            End If

            sw.Stop()

            ' As in the other methods, an empty string after the final batch tells the caller to
            ' stop.
            If lastRec Then
                toCust = ""
            End If
            Return toCust
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Set-based version of GenerateCustomerEOM. Three statements copy total into openbal and store
    ''' each non-zero total as the current month's balance in custgrph, for customers from fromItem
    ''' through the batch end.
    ''' </summary>
    Public Function GenerateCustomerEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String

        Dim UpdtSQL As String = "", SQL_Command As String = ""
        Dim fromCust As String = "", toCust As String = ""
        Dim lastRec As Boolean = False
        Dim CSGN_YN As Boolean = False
        Dim ConsolidateMinMax As Boolean = False
        Dim SalesIncludeUsage As Boolean = False
        Dim sw As New Stopwatch
        sw.Start()
        Try

            'read PBS.MDB file and generate all statistics after processing

            Dim retVal As String = copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb")
            If retVal <> "Success" Then
                Return errorMessage
            End If

            Dim currentPBSDate As Date
            Dim actflg As Boolean
            Dim currentperiod, csgnstartperiod, csgnendperiod As Integer
            Dim currentYearMonth As Integer, startMonth As Integer, endMonth As Integer
            Dim dt As System.Data.DataTable
            Dim requiredRow As DataRow

            dt = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0)
            requiredRow = dt.Rows(0)

            currentPBSDate = requiredRow("PbsDate")
            'force to date if reqd.
            If currDate > "" Then
                If IsDate(currDate) Then
                    currentPBSDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            actflg = requiredRow("Activated999")
            CSGN_YN = requiredRow("CsgnYN")
            ConsolidateMinMax = requiredRow("ConsolidateMinMax")
            SalesIncludeUsage = requiredRow("SalesIncludeUsage")

            'Based on from and to customers given, a new customer list is put together
            'with the primary key CustCode. 
            Dim sw1 As New Stopwatch
            sw1.Start()
            ' Batching works as for parts: one extra customer is requested only to tell whether
            ' more remain after this batch.
            SQL_Command = "select top " + Str(maxRecords + 1) + " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            Dim dt2 As DataTable = GetPBSData(SQL_Command, "customer", dbLocation).Tables(0)
            'Customer is based on primary key; thus
            fromCust = fromItem
            If dt2.Rows.Count > maxRecords Then
                toCust = dt2.Rows(dt2.Rows.Count - 2)("custcode")
                lastRec = False
            Else
                toCust = dt2.Rows(dt2.Rows.Count - 1)("custcode")
                lastRec = True
            End If
            sw1.Stop()

            currentYearMonth = (Year(currentPBSDate) * 12) + DateAndTime.Month(currentPBSDate)
            currentperiod = currentYearMonth
            If Month(currentPBSDate) > 6 Then
                csgnendperiod = (Year(currentPBSDate) * 12) + 7
                endMonth = currentperiod
                startMonth = csgnendperiod - 12
                currentperiod = csgnendperiod - 1
            Else
                csgnendperiod = ((Year(currentPBSDate) - 1) * 12) + 7
                endMonth = currentperiod
                startMonth = csgnendperiod - 12
                currentperiod = csgnendperiod - 1
            End If


            ' Null totals become 0, so openbal never ends up null. This covers every customer in
            ' the range, including those with a zero total.
            UpdtSQL = "update customer set openbal= iif(isnull(total),0,total)"
            UpdtSQL = UpdtSQL + " where custcode >='" & Replace(fromCust, "'", "''") & "' and custcode <='" & Replace(toCust, "'", "''") & "'"
            Dim updateResult As String
            updateResult = UpdateSQL(UpdtSQL, dbLocation, "pbs.mdb", "", True)
            If updateResult <> "Success" Then
                Return errorMessage  'If update unsuccessful then stop execution
            End If

            ' Creates only the missing custgrph rows for this month and year, found where the left
            ' join leaves custgrph.custcode null, so rerunning a batch adds no duplicates. The
            ' balance is filled by the next statement.
            UpdtSQL = "insert into custgrph select customer.custcode as custcode," & Month(currentPBSDate) & " as [month], " & Year(currentPBSDate) & " as [year]"
            UpdtSQL = UpdtSQL & " from customer left join custgrph on (customer.custcode = custgrph.custcode"
            UpdtSQL = UpdtSQL & " and custgrph.[month]=" & Month(currentPBSDate) & " and custgrph.[year] = " & Year(currentPBSDate) & " )"
            UpdtSQL = UpdtSQL + " where isnull(custgrph.custcode) "
            UpdtSQL = UpdtSQL + " and customer.custcode >='" & Replace(fromCust, "'", "''") & "' and customer.custcode <='" & Replace(toCust, "'", "''") & "'"
            UpdtSQL = UpdtSQL + " and customer.total<>0 and not isnull(customer.total)"
            updateResult = UpdateSQL(UpdtSQL, dbLocation, "pbs.mdb", "", True)
            If updateResult <> "Success" Then
                Return errorMessage  'If update unsuccessful then stop execution
            End If

            ' This must run after the insert so the inner join reaches both new and existing rows
            ' for the month. Customers with a null or zero total are skipped, which leaves any
            ' earlier balance for that month unchanged.
            UpdtSQL = "Update custgrph inner join customer on  (customer.custcode=custgrph.custcode"
            UpdtSQL = UpdtSQL + " and custgrph.[month]=" & Month(currentPBSDate) & " and custgrph.[year] = " & Year(currentPBSDate) & ")"
            UpdtSQL = UpdtSQL & " set custgrph.balance = customer.total where (not isnull(customer.total) and customer.total <>0)"
            UpdtSQL = UpdtSQL + " and customer.custcode >='" & Replace(fromCust, "'", "''") & "' and customer.custcode <='" & Replace(toCust, "'", "''") & "'"
            updateResult = UpdateSQL(UpdtSQL, dbLocation, "pbs.mdb", "", True)
            If updateResult <> "Success" Then
                Return errorMessage  'If update unsuccessful then stop execution
            End If

            sw.Stop()

            If lastRec Then
                toCust = ""
            End If
            Return toCust
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
End Class
