' Recomputes per-customer figures in the Customer table one page of customer codes at a time: aged
' open balances from unpaid transactions, and month, year-to-date and last-year sales, profit,
' receipt and transaction totals from custgrph. Each public function reads the period date and
' flags from info and businfo, picks the page by fetching maxRecords+1 codes above fromItem,
' zeroes the target columns for that page, then writes fresh values. GenerateCustomerBalances
' walks DAO recordsets in code order, while the two SQL functions aggregate into
' [pbssql].tmpCustomer and join it back. On success each returns the last code of the page, which
' a caller can pass back as fromItem, or an empty string once the last page is done; a bad date or
' a caught exception gives text starting with "!".
Option Strict Off
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class GenerateStatistics
    ''' <summary>
    ''' Aged-balance pass using DAO directly on pbs.mdb. For the page after fromItem it zeroes the
    ''' bucket columns, then merges customers with their open IE and TI transactions by bill-to code
    ''' and writes current, 30, 60, 90+, 120+, future and total. With maxRecords 0 no top is
    ''' applied, so every customer above fromItem forms one page.
    ''' </summary>
    Public Function GenerateCustomerBalances(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, _
        Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, _
        Optional ByVal currDate As String = "") As String
        Dim dbEngine As New DAO.DBEngine
        Dim db As DAO.Database
        Dim rs1 As DAO.Recordset
        Dim rs2 As DAO.Recordset
        Dim SQL As String = ""
        Dim currentDB As String = ""
        Dim fromCode As String = ""
        Dim toCode As String = ""
        Dim EOR As Boolean = False				'set to true if the end of records is achived
        Dim IsCsgnCust As Boolean = False
        Dim ConsolidateMinMaxYN As Boolean = False
        Dim SalesIncludeUsageYN As Boolean = False
        Dim startDir As String = ""
        Dim recNo As Integer = 0
        Dim dr As DataRow
        Dim dt As DataTable
        Dim sw As Stopwatch = New Stopwatch
        Dim msg As String = ""
        sw.Start()
        ' Turns ^ back into & and ` back into <, so codes passed in that form compare against the
        ' real characters stored in the tables.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Dim activated999YN As Boolean
        Dim pbsDate As Date
        Dim matchMth As Integer
        Dim matchYr As Integer
        Try
            ' Only the first row of the cross join of info and businfo is read.
            dr = DataAccess.GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            pbsDate = dr("PbsDate")
            ' Opening a new period moves the date to the first of the next month, for example 20
            ' Jun 2024 becomes 01 Jul 2024; a valid currDate then overrides either value.
            If NewPeriodYN = True Then
                pbsDate = CDate(DateAdd(DateInterval.Month, 1, pbsDate).ToString("01/MMM/yyyy"))
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    ' A leading ! marks failure to the caller; nothing has been written to the
                    ' database at this point.
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            matchMth = Month(pbsDate)
            matchYr = Year(pbsDate)
            activated999YN = dr("Activated999")
            IsCsgnCust = dr("CsgnYN")
            ConsolidateMinMaxYN = dr("ConsolidateMinMax")
            SalesIncludeUsageYN = dr("SalesIncludeUsage")
            ' Doubling single quotes keeps a code containing ' from ending the SQL literal. Str
            ' puts a leading space before a positive number, which sits harmlessly after top.
            SQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"

            dt = DataAccess.GetPBSData(SQL, "customer", dbLocation).Tables(0)
            fromCode = fromItem
            ' The page query asks for maxRecords+1 codes; an extra row means more customers
            ' follow, so the page ends at the second-last row and EOR stays False. For example,
            ' with maxRecords=100 and 101 rows back, toCode is the 100th code. With no rows at
            ' all, the page is empty.
            If maxRecords > 0 AndAlso dt.Rows.Count > maxRecords Then
                toCode = (dt.Rows(dt.Rows.Count - 2)("custcode"))
                EOR = False
            Else
                If dt.Rows.Count > 0 Then toCode = (dt.Rows(dt.Rows.Count - 1)("custcode"))
                EOR = True
            End If
            ' Months are counted as year*12+month so each bucket is a plain integer comparison
            ' that crosses year ends: March 2024 gives 24291, February 24290, January 24289 and
            ' December 2023 gives 24288.
            Dim last1MStart As Integer = Year(pbsDate) * 12 + Month(pbsDate)

            Dim last3MStart As Integer = (last1MStart)
            Dim lastQStart As Integer
            If Month(pbsDate) > 6 Then
                lastQStart = Year(pbsDate) * 12 + 7
            Else
                lastQStart = (Year(pbsDate) - 1) * 12 + 7
            End If
            Dim lastQEnd As Integer = (last3MStart)
            Dim lastYStart As Integer = (lastQStart - 12)
            Dim lastYEnd As Integer = (lastQStart - 1)
            ' For a new period the end-of-month step runs first, on this same page range; its !
            ' message is rethrown, so the catch returns it with a second ! in front.
            If NewPeriodYN = True Then
                msg = GenerateCustomerEOM(dbLocation, NewPeriodYN, fromCode, toCode, maxRecords, currDate)
                If Mid(msg, 1, 1) = "!" Then
                    Throw New Exception(msg)
                End If
            End If
            ' OpenDatabase below names pbs.mdb without a path, so the current directory must be
            ' dbLocation; on a path such as C:\data the drive is switched too. startDir is kept so
            ' both can be restored, including from the catch.
            startDir = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If
            db = dbEngine.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)
            Dim result = New Object
            Dim resultMax As Integer = 0
            Dim rsRow As Integer = 0
            Dim lastResult As String = ""
            Dim lastCustcode As String = ""
            Dim lastCount As Integer = 0
            Dim currentVal As Double = 0
            Dim thirtyDaysVal As Double = 0
            Dim sixtyDaysVal As Double = 0
            Dim ninetyDaysVal As Double = 0
            Dim futureVal As Double = 0
            Dim days120Val As Double = 0
            Dim dueDate As Date
            Dim firstMth As Integer = 0
            Dim lastMth As Integer = 0
            Dim prevMth As Integer = 0
            sw.Start()
            ' Zeroing first means a customer in the page with no open items, or one the merge
            ' skips, ends with every bucket and the total at 0. The range excludes fromCode
            ' itself, matching the page query.
            db.Execute("update customer set [current]=0,thirtydays=0,sixtydays=0,ninetydays=0,[120days]=0,total=0,future=0 where custcode >'" & Replace(fromCode, "'", "''") & "' and custcode <= '" & Replace(toCode, "'", "''") & "'")
            SQL = "Select custcode,billto,openbal,current,thirtydays,sixtydays,ninetydays,[120days],future,total from customer"
            SQL = SQL & " where custcode >'" & Replace(fromCode, "'", "''") & "' and custcode <= '" & Replace(toCode, "'", "''") & "'"
            SQL = SQL & " order by custcode"
            ' Customer rows come back in code order; the merge below relies on this order agreeing
            ' with the bill-to order of the transaction query.
            rs1 = db.OpenRecordset(SQL)
            ' Activated999 chooses the pbo or pbs owner of pbstrans; both queries list the same
            ' columns, so the array positions used below hold either way.
            If activated999YN = True Then
                SQL = "Select custcode,billto,duedate,total,unpaid from pbo.pbstrans "
            Else
                SQL = "Select custcode,billto,duedate,total,unpaid from pbs.pbstrans "
            End If
            SQL = SQL & " where billto >'" & Replace(fromCode, "'", "''") & "' and billto <= '" & Replace(toCode, "'", "''") & "'"
            ' Only rows with a nonzero unpaid amount and an ID starting IE or TI count toward
            ' balances; Jet uses * as the like wildcard.
            SQL = SQL & " and unpaid <>0 and (ID like 'IE*' or id like 'TI*')"
            SQL = SQL & " order by billto"
            rs2 = db.OpenRecordset(SQL)
            ' DAO RecordCount counts only rows visited so far, so MoveLast is needed before it
            ' sizes GetRows, and MoveFirst returns to the start so GetRows reads every row.
            If rs2.RecordCount > 0 Then
                rs2.MoveLast()
                rs2.MoveFirst()
                resultMax = rs2.RecordCount
                ' GetRows gives a two-dimensional array indexed (field, row): field 1 is billto, 2
                ' duedate and 4 unpaid.
                result = rs2.GetRows(resultMax)
                rsRow = 0
                lastCount = 0
                ' lastCustcode holds the bill-to code at the current array row, so transactions
                ' are credited to billto rather than to their own custcode.
                lastCustcode = Trim(result(1, rsRow))
                If rs1.RecordCount > 0 Then
                    rs1.MoveFirst()
                    Do While rs1.EOF <> True
                        lastResult = Trim(rs1.Fields("custcode").Value & "")
                        currentVal = 0
                        thirtyDaysVal = 0
                        sixtyDaysVal = 0
                        ninetyDaysVal = 0
                        days120Val = 0
                        futureVal = 0
                        ' Both lists are ordered by code and walked together. A customer with no
                        ' open items, or one beyond the last transaction code once the array is
                        ' used up, is skipped and keeps the zero buckets set before the walk.
                        If lastCustcode <= lastResult Then
                            ' Steps through the array until it passes this customer; rows with a
                            ' lower code match no customer on the page and are stepped over
                            ' without being added.
                            Do Until lastCustcode > lastResult
                                If lastCustcode = lastResult Then
                                    dueDate = (result(2, rsRow))
                                    ' Each unpaid amount lands by due month relative to the
                                    ' period. With the period at March 2024 (24291): due March is
                                    ' current, February thirty days, January sixty days, December
                                    ' 2023 or earlier ninety days, November 2023 or earlier also
                                    ' 120 days, and April 2024 or later future. Val of a null
                                    ' joined with "" gives 0.
                                    If (Year(dueDate) * 12 + Month(dueDate)) = last1MStart Then
                                        currentVal += Val(result(4, rsRow) & "")
                                    End If
                                    If (Year(dueDate) * 12 + Month(dueDate) = last1MStart - 1) Then
                                        thirtyDaysVal += Val(result(4, rsRow) & "")
                                    End If
                                    If (Year(dueDate) * 12 + Month(dueDate) = last1MStart - 2) Then
                                        sixtyDaysVal += Val(result(4, rsRow) & "")
                                    End If
                                    If (Year(dueDate) * 12 + Month(dueDate) <= last1MStart - 3) Then
                                        ninetyDaysVal += Val(result(4, rsRow) & "")
                                    End If
                                    ' The 120-day bucket overlaps the ninety-day one: an item due
                                    ' four or more months back is added to both.
                                    If (Year(dueDate) * 12 + Month(dueDate) <= last1MStart - 4) Then
                                        days120Val += Val(result(4, rsRow) & "")
                                    End If

                                    If (Year(dueDate) * 12 + Month(dueDate)) > last1MStart Then
                                        futureVal += Val(result(4, rsRow) & "")
                                    End If
                                    lastCount += 1
                                End If
                                ' At the final row the loop ends without moving, leaving
                                ' lastCustcode at the last bill-to code; later customers above it
                                ' fail the check before the loop and keep their zeros.
                                If rsRow < resultMax - 1 Then
                                    rsRow += 1
                                    lastCustcode = Trim(result(1, rsRow))
                                Else
                                    Exit Do
                                End If
                            Loop
                            PBS.EditRec(rs1)
                            rs1.Fields("Current").Value = currentVal
                            rs1.Fields("ThirtyDays").Value = thirtyDaysVal
                            rs1.Fields("SixtyDays").Value = sixtyDaysVal
                            rs1.Fields("NinetyDays").Value = ninetyDaysVal
                            rs1.Fields("120Days").Value = days120Val
                            rs1.Fields("Future").Value = futureVal
                            ' Total is current+30+60+90 only, since 120-day items already sit
                            ' inside ninety and future items are left out. Example: 10, 20, 0 and
                            ' 50, with 30 of the 50 in 120 days and 5 future, gives 80.
                            rs1.Fields("Total").Value = currentVal + thirtyDaysVal + sixtyDaysVal + ninetyDaysVal
                            PBS.UpdateRec(rs1)
                        End If
                        rs1.MoveNext()
                        firstMth += 1
                        If firstMth Mod 100 = 0 Then
                            firstMth = firstMth
                        End If
                    Loop
                End If
            End If

            ' Closes the recordsets before the database, then restores the starting directory and
            ' drive, undoing the setup above on the success path.
            rs1.Close()
            rs2.Close()
            db.Close()
            sw.Stop()
            ChDir(startDir)
            If Mid(startDir, 2, 1) = ":" Then
                ChDrive(Mid(startDir, 1, 1))

            End If
            sw.Stop()
            ' At the end of the data the empty string tells the caller that no page follows;
            ' otherwise toCode is the next fromItem.
            If EOR = True Then
                toCode = ""
            End If
            Return toCode
        Catch ex As Exception
            ' db and the recordsets are still Nothing if the failure came before they were opened,
            ' and startDir is empty if it came before CurDir was read.
            releaseQuietly(db, startDir, rs1, rs2)
            Return ("!" & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Set-based version of the aged-balance pass. It runs GenerateCustomerEOMSQL first for a new
    ''' period, then zeroes the page and fills the buckets through one grouped insert into
    ''' [pbssql].tmpCustomer and one joined update. Its transaction filter takes only IE rows and
    ''' leaves out suspended ones.
    ''' </summary>
    Public Function GenerateCustomerBalancesSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, _
        Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, _
        Optional ByVal currDate As String = "") As String
        Try
            Dim SQL As String = ""
            Dim sw As Stopwatch
            sw = New Stopwatch
            Dim currentDB As String = ""
            Dim fromCode As String = ""
            Dim toCode As String = ""
            Dim EOR As Boolean = False				'set to true if the end of records is achived
            If NewPeriodYN = True Then
                Dim msg As String
                ' The end-of-month step receives the caller's fromItem and toItem, before the page
                ' below is chosen.
                msg = GenerateCustomerEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
                If Mid(msg, 1, 1) = "!" Then
                    Throw New Exception(msg)
                End If
            End If
            Dim dr As DataRow
            Dim dt As DataTable
            dr = DataAccess.GetPBSData("Select pbsdate, activated999 from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            Dim pbsDate As Date = dr("PbsDate")
            If NewPeriodYN = True Then
                pbsDate = CDate(DateAdd(DateInterval.Month, 1, pbsDate).ToString("01/MMM/yyyy"))
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim activated999YN As Boolean = dr("Activated999")
            Dim dtr As Stopwatch = New Stopwatch
            dtr.Start()
            ' Top is always applied here; with maxRecords 100 and 101 rows back, toCode is the
            ' 100th code and EOR stays False.
            SQL = "select top " & Str(maxRecords + 1) & " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            dt = DataAccess.GetPBSData(SQL, "Customer", dbLocation).Tables(0)
            fromCode = fromItem
            If dt.Rows.Count > maxRecords Then
                toCode = (dt.Rows(dt.Rows.Count - 2)("CustCode"))
                EOR = False
            Else
                toCode = (dt.Rows(dt.Rows.Count - 1)("CustCode"))
                EOR = True
            End If
            dtr.Stop()
            sw.Start()
            ' copytmpFile must report Success before any write; tmpCustomer, filled below, lives
            ' in the pbssql database it names. Failures here and below return PBS.errorMessage
            ' directly rather than through the catch.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If
            ' This range uses >= fromCode, so the fromItem code itself is included in the zeroing
            ' and in both statements below.
            SQL = "update customer set current =0,thirtydays=0, sixtydays=0,ninetydays=0,[120days]=0,total=0,future=0"
            SQL = SQL & " where custcode >='" & Replace(fromCode, "'", "''") & "' and custcode <='" & Replace(toCode, "'", "''") & "'"
            If DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If
            ' Same month arithmetic as the DAO pass; each bucket bound is spliced into the SQL as
            ' a plain integer.
            Dim last1MStart As Integer = Year(pbsDate) * 12 + Month(pbsDate)

            Dim last3MStart As Integer = (last1MStart)
            Dim lastQStart As Integer
            If Month(pbsDate) > 6 Then
                lastQStart = Year(pbsDate) * 12 + 7
            Else
                lastQStart = (Year(pbsDate) - 1) * 12 + 7
            End If
            Dim lastQEnd As Integer = (last3MStart)
            Dim lastYStart As Integer = (lastQStart - 12)
            Dim lastYEnd As Integer = (lastQStart - 1)
            SQL = " INSERT INTO [pbssql].tmpCustomer SELECT  billto AS custcode,"
            ' Each column sums unpaid through iif, so one grouped pass over the transactions
            ' yields every bucket per bill-to code. Total takes due months up to the period, the
            ' same range that current, 30, 60 and 90 cover together.
            SQL = SQL & " sum( iif(month(duedate)+year(duedate)*12= " & last1MStart & ",unpaid,0)) AS [current] "
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12= " & last1MStart - 1 & ",unpaid,0)) AS thirtydays "
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12= " & last1MStart - 2 & ",unpaid,0)) AS sixtydays "
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12<= " & last1MStart - 3 & ",unpaid,0)) AS ninetydays "
            ' 120days overlaps ninetydays here as in the DAO pass.
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12<= " & (last1MStart - 4) & ",unpaid,0)) AS [120days] "
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12<= " & last1MStart & ",unpaid,0)) AS total "
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12> " & last1MStart & ",unpaid,0)) AS future "
            If activated999YN = True Then
                ' The isnull test keeps null amounts out; suspended transactions and any ID not
                ' starting IE are excluded.
                SQL = SQL & " from pbo.pbstrans where id like 'IE*' and Suspended = false and (unpaid<>0 and not isnull(unpaid)) "
            Else
                SQL = SQL & " from pbs.pbstrans where id like 'IE*' and Suspended = false and (unpaid<>0 and not isnull(unpaid)) "
            End If
            SQL = SQL & " and pbstrans.BillTo >='" & Replace(fromCode, "'", "''") & "' and pbstrans.BillTo <='" & Replace(toCode, "'", "''") & "'"
            ' Grouping by billto credits each customer with the items billed to it, whatever
            ' custcode the transaction carries.
            SQL = SQL & "GROUP BY pbstrans.billto"
            If DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If
            ' The inner join updates only customers that have a tmpCustomer row; the others keep
            ' the zeros written above.
            SQL = "UPDATE customer INNER JOIN [pbssql].tmpCustomer ON customer.custcode=tmpcustomer.custcode "
            SQL = SQL & " set customer.[current]=tmpcustomer.[current]"
            SQL = SQL & ", customer.thirtydays=tmpcustomer.thirtydays"
            SQL = SQL & ", customer.sixtydays=tmpcustomer.sixtydays"
            SQL = SQL & ", customer.ninetydays=tmpcustomer.ninetydays"
            SQL = SQL & ", customer.[120days]=tmpcustomer.[120days]"
            SQL = SQL & ", customer.total=tmpcustomer.total"
            SQL = SQL & ", customer.future=tmpcustomer.future"
            SQL = SQL & " where customer.custcode >='" & Replace(fromCode, "'", "''") & "' and customer.custcode <='" & Replace(toCode, "'", "''") & "'"
            If DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If
            sw.Stop()
            If EOR = True Then
                toCode = ""
            End If
            Return toCode
        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Period statistics pass: for the page it zeroes twelve sales, profit, receipt and transaction
    ''' columns, sums custgrph rows into [pbssql].tmpCustomer per customer, and joins the sums back.
    ''' Unlike the balance passes it calls no end-of-month step, even for a new period.
    ''' </summary>
    Public Function GenerateCustomerStatisticsSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, _
        Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, _
        Optional ByVal currDate As String = "") As String
        Try
            Dim SQL As String = ""
            Dim currentDB As String = ""
            Dim fromCode As String = ""
            Dim toCode As String = ""
            Dim EOR As Boolean = False				'set to true if the end of records is achived
            Dim sw1 As Stopwatch
            sw1 = New Stopwatch
            sw1.Start()
            ' The temp database copy comes before the settings are read, so a failure here stops
            ' the pass before anything is written.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If

            Dim dr As DataRow
            Dim dt As DataTable
            dr = DataAccess.GetPBSData("Select pbsdate, activated999 from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            Dim pbsDate As Date = dr("PbsDate")
            If NewPeriodYN = True Then
                pbsDate = CDate(DateAdd(DateInterval.Month, 1, pbsDate).ToString("01/MMM/yyyy"))
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            Dim activated999YN As Boolean = dr("Activated999")
            Dim dtr As Stopwatch = New Stopwatch
            dtr.Start()
            ' Same paging as the SQL balance pass; the ranges below include fromCode because they
            ' use >=.
            SQL = "select top " & Str(maxRecords + 1) & " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            dt = DataAccess.GetPBSData(SQL, "Customer", dbLocation).Tables(0)
            fromCode = fromItem
            If dt.Rows.Count > maxRecords Then
                toCode = (dt.Rows(dt.Rows.Count - 2)("CustCode"))
                EOR = False
            Else
                toCode = (dt.Rows(dt.Rows.Count - 1)("CustCode"))
                EOR = True
            End If
            dtr.Stop()
            SQL = "update customer set salvalmtd=0,salvalytd=0,salvally=0,pftvalmtd=0,pftvalytd=0,pftvally=0"
            SQL = SQL & ",recmtd=0,recytd=0,recly=0,transmtd=0,transytd=0,transly=0"
            SQL = SQL & " where custcode >='" & Replace(fromCode, "'", "''") & "' and custcode <='" & Replace(toCode, "'", "''") & "'"
            If DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If

            ' lastQStart is July of this year when the month is after June, else July of last
            ' year; ytd runs from it to the period month and ly covers the twelve months before
            ' it. For September 2024: period 24297, ytd 24295 to 24297, ly 24283 to 24294.
            Dim last1MStart As Integer = Year(pbsDate) * 12 + Month(pbsDate)

            Dim last3MStart As Integer = (last1MStart)
            Dim lastQStart As Integer
            If Month(pbsDate) > 6 Then
                lastQStart = Year(pbsDate) * 12 + 7
            Else
                lastQStart = (Year(pbsDate) - 1) * 12 + 7
            End If
            Dim lastQEnd As Integer = (last3MStart)
            Dim lastYStart As Integer = (lastQStart - 12)
            Dim lastYEnd As Integer = (lastQStart - 1)

            SQL = " INSERT INTO [pbssql].tmpCustomer SELECT custcode AS custcode,"
            ' mtd columns take the period month only; the isnull guard adds 0 for a null value.
            SQL = SQL & "  sum(iif(custgrph.[month]+custgrph.[year]*12= " & last1MStart & " and isnull(custgrph.salesval)=false,custgrph.salesval,0)) AS [salvalmtd] "
            ' ytd and ly columns use inclusive month ranges from the bounds computed above.
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lastQStart & " and custgrph.[month]+custgrph.[year]*12<= " & lastQEnd & " and isnull(custgrph.salesval)=false,custgrph.salesval,0)) AS [salvalytd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lastYStart & " and custgrph.[month]+custgrph.[year]*12<= " & lastYEnd & " and isnull(custgrph.salesval)=false,custgrph.salesval,0)) AS [salvally] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12= " & last1MStart & " and isnull(custgrph.profitval)=false,custgrph.profitval,0)) AS [pftvalmtd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lastQStart & " and custgrph.[month]+custgrph.[year]*12<= " & lastQEnd & " and isnull(custgrph.profitval)=false,custgrph.profitval,0)) AS [pftvalytd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lastYStart & " and custgrph.[month]+custgrph.[year]*12<= " & lastYEnd & " and isnull(custgrph.profitval)=false,custgrph.profitval,0)) AS [pftvally] "
            SQL = SQL & ",  sum(iif(custgrph.[month]+custgrph.[year]*12= " & last1MStart & " and isnull(custgrph.rcptval)=false,custgrph.rcptval,0)) AS [recmtd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lastQStart & " and custgrph.[month]+custgrph.[year]*12<= " & lastQEnd & " and isnull(custgrph.rcptval)=false,custgrph.rcptval,0)) AS [recytd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lastYStart & " and custgrph.[month]+custgrph.[year]*12<= " & lastYEnd & " and isnull(custgrph.rcptval)=false,custgrph.rcptval,0)) AS [recly] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12= " & last1MStart & " and isnull(custgrph.trans)=false,custgrph.trans,0)) AS [transmtd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lastQStart & " and custgrph.[month]+custgrph.[year]*12<= " & lastQEnd & " and isnull(custgrph.trans)=false,custgrph.trans,0)) AS [transytd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lastYStart & " and custgrph.[month]+custgrph.[year]*12<= " & lastYEnd & " and isnull(custgrph.trans)=false,custgrph.trans,0)) AS [transly] "

            ' Rows older than 24 months are dropped before grouping; the earliest bound needed,
            ' lastYStart, is at most 23 months back (a June period gives period-23), so no window
            ' loses rows.
            SQL = SQL & " from pbs.custgrph where [year]*12+[month] >= " & last1MStart - 24
            SQL = SQL & " and custgrph.custcode >='" & Replace(fromCode, "'", "''") & "' and custgrph.custcode <='" & Replace(toCode, "'", "''") & "'"
            ' Grouping here is by custgrph.custcode, not by a bill-to code as in the balance
            ' passes.
            SQL = SQL & " GROUP BY custgrph.custcode"
            If DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If

            ' Copies the sums back and turns any null into 0; customers with no recent custgrph
            ' rows keep the zeros from the reset above.
            SQL = "UPDATE Customer INNER JOIN [pbssql].tmpCustomer ON customer.custcode=tmpcustomer.custcode set"
            SQL = SQL & "  customer.[salvalmtd]=iif(isnull(tmpCustomer.[salvalmtd]),0,tmpCustomer.[salvalmtd])"
            SQL = SQL & ", Customer.[salvalytd]=iif(isnull(tmpCustomer.[salvalytd]),0,tmpCustomer.[salvalytd])"
            SQL = SQL & ", Customer.[salvally]=iif(isnull(tmpCustomer.[salvally]),0,tmpCustomer.[salvally])"
            SQL = SQL & ", Customer.[pftvalmtd]=iif(isnull(tmpCustomer.[pftvalmtd]),0,tmpCustomer.[pftvalmtd])"
            SQL = SQL & ", Customer.[pftvalytd]=iif(isnull(tmpCustomer.[pftvalytd]),0,tmpCustomer.[pftvalytd])"
            SQL = SQL & ", Customer.[pftvally]=iif(isnull(tmpCustomer.[pftvally]),0,tmpCustomer.[pftvally])"
            SQL = SQL & ", Customer.[recmtd]=iif(isnull(tmpCustomer.[recmtd]),0,tmpCustomer.[recmtd])"
            SQL = SQL & ", Customer.[recytd]=iif(isnull(tmpCustomer.[recytd]),0,tmpCustomer.[recytd])"
            SQL = SQL & ", Customer.[recly]=iif(isnull(tmpCustomer.[recly]),0,tmpCustomer.[recly])"
            SQL = SQL & ", Customer.[transmtd]=iif(isnull(tmpCustomer.[transmtd]),0,tmpCustomer.[transmtd])"
            SQL = SQL & ", Customer.[transytd]=iif(isnull(tmpCustomer.[transytd]),0,tmpCustomer.[transytd])"
            SQL = SQL & ", Customer.[transly]=iif(isnull(tmpCustomer.[transly]),0,tmpCustomer.[transly])"
            SQL = SQL & " where customer.custcode >='" & Replace(fromCode, "'", "''") & "' and customer.custcode <='" & Replace(toCode, "'", "''") & "'"
            If DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If
            sw1.Stop()
            If EOR = True Then
                toCode = ""
            End If
            Return toCode
        Catch exp As Exception
            Return ("!" & exp.Message)
        End Try

    End Function

End Class
