' Recomputes supplier aged balances and supplier purchase and payment statistics in batches of
' supplier codes, and writes the results back to the Supplier table. Each public function reads
' the period date and flags from info and businfo, and picks a batch of codes that sort after
' fromItem. It then rewrites those suppliers and returns the batch's last code, or an empty string
' when the batch reached the end of the list, or an error text. GenerateSupplierBalances walks
' open GI transactions against suppliers with DAO recordsets in a single forward merge. The two
' SQL variants instead let Jet sum by month into tmpSupplier in [pbssql] and join the sums back
' into Supplier. Months are compared as year*12+month indexes, and the statistics use a year that
' opens in July; with NewPeriodYN the balance functions first call GenerateSupplierEOM or
' GenerateSupplierEOMSQL.
Partial Public Class GenerateStatistics
    ''' <summary>
    ''' The returned code can be passed back as fromItem, because the batch query takes codes
    ''' strictly greater than fromItem. It returns "" once the batch holds the final supplier, and
    ''' "!" followed by the message when an exception is caught. A maxRecords of 0 takes every
    ''' supplier after fromItem in one pass.
    ''' </summary>
    Public Function GenerateSupplierBalances(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        '
        ' generate aged balances for Supplier
        '
        Dim DBE As New DAO.DBEngine
        Dim DB As DAO.Database
        Dim recPtr As DAO.Recordset
        Dim glnPtr As DAO.Recordset
        Dim SQLstring As String = ""
        Dim fromSupp = ""
        Dim toSupp = ""
        Dim allRecords = False
        Dim csgnYN As Boolean = False
        Dim consolidateYN As Boolean = False
        Dim includeUsage As Boolean = False
        Dim pbsFolder As String = ""
        Dim currMonth As Integer
        Dim currYear As Integer
        Dim msg As String = ""
        Dim watch As Stopwatch = New Stopwatch()
        watch.Start()
        ' Turns "^" back into "&" and "`" back into "<", so a code that arrives with those
        ' substitutes matches the stored supplier code again.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try
            Dim startDate As Date
            Dim glActivate As Boolean
            Dim thisPeriodUpperMtd As Integer
            Dim thisPeriodUpperYr As Integer
            Dim thisPeriodLowerYr As Integer
            Dim thisPeriodLowerMtd As Integer
            Dim nextPeriodLower As Integer
            Dim lastFY As Integer
            ' Only the first row of the info,businfo cross join is read; PbsDate sets the period
            ' and Activated999 later chooses the transaction table.
            Dim infoRow As DataRow = DataAccess.GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            startDate = infoRow.Item("PbsDate")
            If NewPeriodYN Then
                ' Example: PbsDate 15/Mar/2024 plus one month is 15/Apr/2024, which is formatted
                ' as "01/Apr/2024" and converted back to a Date, so the new period starts on the
                ' first of the month.
                startDate = DateAdd(DateInterval.Month, 1, startDate).ToString("01/MMM/yyyy")
            End If
            ' A non-empty currDate overrides both dates above. If it is not a valid date, the
            ' function returns "! Incorrect date format" before any data is touched.
            If currDate > "" Then
                If IsDate(currDate) Then
                    startDate = CDate(currDate)
                Else
                    GenerateSupplierBalances = "! Incorrect date format: " & currDate
                    Exit Function
                End If
            End If
            currMonth = Month(startDate)
            currYear = Year(startDate)
            glActivate = CBool(infoRow.Item("Activated999"))
            csgnYN = CBool(infoRow.Item("CsgnYN"))
            consolidateYN = CBool(infoRow.Item("ConsolidateMinMax"))
            includeUsage = CBool(infoRow.Item("SalesIncludeUsage"))


            ' Asks for one code more than maxRecords to learn whether suppliers remain after this
            ' batch; single quotes are doubled for the SQL literal.
            SQLstring = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " suppcode from supplier where suppcode > '" & Replace(fromItem, "'", "''") & "' order by suppcode"
            Dim srows = DataAccess.GetPBSData(SQLstring, "supplier", dbLocation).Tables(0)
            fromSupp = fromItem
            ' Example with maxRecords 3: rows A,B,C,D give toSupp C (Count-2) and allRecords
            ' False, while rows A,B give toSupp B and allRecords True. With no rows at all, toSupp
            ' stays "".
            If maxRecords > 0 AndAlso srows.Rows.Count > maxRecords Then
                toSupp = srows.Rows(srows.Rows.Count - 2)("suppcode")
                allRecords = False
            Else
                If srows.Rows.Count > 0 Then toSupp = srows.Rows(srows.Rows.Count - 1)("suppcode")
                allRecords = True
            End If

            ' Month index of the period, e.g. March 2024 gives 2024*12+3 = 24291. Due dates are
            ' indexed the same way, so year boundaries need no special case: Dec 2023 is 24288,
            ' three months back.
            thisPeriodUpperMtd = Year(startDate) * 12 + Month(startDate)
            thisPeriodUpperYr = thisPeriodUpperMtd
            ' July opens the year here: Sept 2024 gives a lower bound of 2024*12+7, while March
            ' 2024 gives 2023*12+7.
            If (Month(startDate) > 6) Then
                thisPeriodLowerYr = Year(startDate) * 12 + 7
                thisPeriodLowerMtd = thisPeriodUpperYr
                nextPeriodLower = thisPeriodLowerYr - 12
                lastFY = thisPeriodLowerYr - 1
            Else
                thisPeriodLowerYr = (Year(startDate) - 1) * 12 + 7
                thisPeriodLowerMtd = thisPeriodUpperYr
                nextPeriodLower = thisPeriodLowerYr - 12
                lastFY = thisPeriodLowerYr - 1
            End If
            If NewPeriodYN Then
                ' Runs on the same batch bounds before any balances are rewritten. A reply
                ' starting with "!" is rethrown and ends in the Catch below.
                msg = GenerateSupplierEOM(dbLocation, NewPeriodYN, fromSupp, toSupp, maxRecords, currDate)
                If Mid(msg, 1, 1) = "!" Then
                    Throw New Exception(msg)
                End If
            End If
            ' OpenDatabase below names "pbs.mdb" without a path, so the working folder is switched
            ' to dbLocation. The drive is switched too when dbLocation starts with a letter and a
            ' colon, and the old folder is saved in pbsFolder for restoring.
            pbsFolder = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If
            DB = DBE.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)

            ' LastRow receives the GetRows array of transactions; the Pbs* doubles are
            ' per-supplier bucket accumulators, reset for each supplier.
            Dim LastRow As Object = New Object
            Dim rowCount As Integer = 0
            Dim rowIndex As Integer = 0
            Dim IDnumber As String = ""
            Dim PbsSuppCode As String = ""
            Dim PbsRowIndex As Integer = 0
            Dim PbsCurrent As Double = 0
            Dim PbsMonth1 As Double = 0
            Dim PbsMonth2 As Double = 0
            Dim PbsMonth3 As Double = 0
            Dim Pbs120Days As Double = 0
            Dim PbsFuture As Double = 0
            Dim PbsDueDate As Date
            Dim recCt As Integer = 0
            Dim sqlFromSupp As String = Replace(fromSupp, "'", "''")
            Dim sqlToSupp As String = Replace(toSupp, "'", "''")


            '
            ' read Supp balances
            '
            ' Suppliers in the range start from zero so those without open transactions are cleared.
            DB.Execute("update supplier set [current]=0,thirtydays=0,sixtydays=0,ninetydays=0,[120days]=0,future=0,total=0 where suppcode >'" & sqlFromSupp & "' and suppcode <= '" & sqlToSupp & "'")
            watch.Start()
            ' Suppliers are read in code order to match the billto order of the transactions, so
            ' both lists are walked forward only once.
            SQLstring = "Select suppcode,billto,openbal,current,thirtydays,sixtydays,ninetydays,[120days],future,total from supplier"
            SQLstring &= " where suppcode >'" & sqlFromSupp & "' and suppcode <= '" & sqlToSupp & "'"
            SQLstring &= " order by suppcode"
            recPtr = DB.OpenRecordset(SQLstring)
            '
            ' read Trans ans amend accordingly
            '

            If glActivate Then
                SQLstring = "Select suppcode,billto,duedate,total,unpaid from pbo.pbstrans "
            Else
                SQLstring = "Select suppcode,billto,duedate,total,unpaid from pbs.pbstrans "
            End If
            SQLstring &= " where billto >'" & sqlFromSupp & "' and billto <= '" & sqlToSupp & "'"
            ' Only unpaid rows whose ID begins with GI (* is the Jet wildcard) count toward
            ' balances, and only those that are neither suspended nor dontpost.
            SQLstring &= " and unpaid <>0 and (ID like 'GI*' and suspended = false and dontpost = false)"
            SQLstring &= " order by billto"
            glnPtr = DB.OpenRecordset(SQLstring)
            ' With no matching transactions the loop is skipped, and every supplier in the range
            ' keeps the zeros written above.
            If glnPtr.RecordCount > 0 Then
                ' A DAO RecordCount reflects only the records visited so far, so MoveLast fills it
                ' before GetRows reads every row from the first.
                glnPtr.MoveLast()
                glnPtr.MoveFirst()
                rowCount = glnPtr.RecordCount
                ' GetRows returns a field-by-row array in SELECT order: index 1 is billto, 2 is
                ' duedate and 4 is unpaid.
                LastRow = glnPtr.GetRows(rowCount)
                rowIndex = 0
                PbsRowIndex = 0
                PbsSuppCode = Trim(LastRow(1, rowIndex))
                If recPtr.RecordCount > 0 Then
                    recPtr.MoveFirst()
                    While Not recPtr.EOF
                        IDnumber = Trim(recPtr.Fields("suppcode").Value & "")
                        PbsCurrent = 0
                        PbsMonth1 = 0
                        PbsMonth2 = 0
                        PbsMonth3 = 0
                        Pbs120Days = 0
                        PbsFuture = 0
                        ' Merge step: when the current transaction's billto sorts after this
                        ' supplier's code, the supplier has no transactions and is left zeroed.
                        If PbsSuppCode > IDnumber Then
                        Else
                            ' Consumes every transaction up to and including this supplier's code.
                            ' Rows whose billto sorts before it match no supplier in the batch and
                            ' add nothing.
                            While Not (PbsSuppCode > IDnumber)
                                If PbsSuppCode = IDnumber Then
                                    PbsDueDate = LastRow(2, rowIndex)
                                    ' Example for period 24291 (Mar 2024): due Feb 2024 (24290)
                                    ' goes to ThirtyDays, Nov 2023 (24287) to both NinetyDays and
                                    ' 120Days, and Apr 2024 (24292) to Future. Val of an empty
                                    ' string is 0, so a null unpaid adds nothing.
                                    If (Year(PbsDueDate) * 12 + Month(PbsDueDate) = thisPeriodUpperMtd) Then
                                        PbsCurrent = PbsCurrent + Val(LastRow(4, rowIndex) & "")
                                    End If
                                    If Year(PbsDueDate) * 12 + Month(PbsDueDate) = thisPeriodUpperMtd - 1 Then
                                        PbsMonth1 = PbsMonth1 + Val(LastRow(4, rowIndex) & "")
                                    End If
                                    ' current - 2
                                    If Year(PbsDueDate) * 12 + Month(PbsDueDate) = thisPeriodUpperMtd - 2 Then
                                        PbsMonth2 = PbsMonth2 + Val(LastRow(4, rowIndex) & "")
                                    End If
                                    If Year(PbsDueDate) * 12 + Month(PbsDueDate) <= thisPeriodUpperMtd - 3 Then
                                        PbsMonth3 = PbsMonth3 + Val(LastRow(4, rowIndex) & "")
                                    End If

                                    If Year(PbsDueDate) * 12 + Month(PbsDueDate) <= thisPeriodUpperMtd - 4 Then
                                        Pbs120Days = Pbs120Days + Val(LastRow(4, rowIndex) & "")
                                    End If
                                    'future                                               
                                    If Year(PbsDueDate) * 12 + Month(PbsDueDate) > thisPeriodUpperMtd Then
                                        PbsFuture = PbsFuture + Val(LastRow(4, rowIndex) & "")
                                    End If
                                    PbsRowIndex = PbsRowIndex + 1
                                End If
                                ' At the last transaction the loop exits with rowIndex left in
                                ' place. Later suppliers compare against that final billto, find
                                ' no match and get zeros written.
                                If rowIndex < rowCount - 1 Then
                                    rowIndex += 1
                                    PbsSuppCode = Trim(LastRow(1, rowIndex))
                                Else
                                    Exit While
                                End If
                            End While
                            ' update Supp 
                            EditRec(recPtr)
                            recPtr.Fields("Current").Value = PbsCurrent
                            recPtr.Fields("ThirtyDays").Value = PbsMonth1
                            recPtr.Fields("SixtyDays").Value = PbsMonth2
                            recPtr.Fields("NinetyDays").Value = PbsMonth3
                            recPtr.Fields("120Days").Value = Pbs120Days
                            recPtr.Fields("Future").Value = PbsFuture
                            ' Total covers the period month and every earlier month, because
                            ' 120Days already lies inside NinetyDays. Future is left out, matching
                            ' the total column in GenerateSupplierBalancesSQL.
                            recPtr.Fields("Total").Value = PbsCurrent + PbsMonth1 + PbsMonth2 + PbsMonth3
                            UpdateRec(recPtr)
                        End If
                        recPtr.MoveNext()
                        recCt += 1

                    End While
                End If
            End If
            recPtr.Close()

            '
            ' close files
            '
            glnPtr.Close()
            DB.Close()
            watch.Stop()
            ' Puts back the working folder and drive that were in effect before the database was
            ' opened.
            ChDir(pbsFolder)
            If Mid(pbsFolder, 2, 1) = ":" Then
                ChDrive(Mid(pbsFolder, 1, 1))
            End If
            watch.Stop()
            ' allRecords means this batch reached the last supplier, so returning "" tells the
            ' caller that nothing remains.
            If allRecords Then
                toSupp = ""
            End If
            GenerateSupplierBalances = toSupp
        Catch ex As Exception
            ' The "!" prefix lets callers tell an error from a supplier code. The database, the
            ' saved folder and both recordsets are handed to releaseQuietly.
            GenerateSupplierBalances = "!" & ex.Message
            releaseQuietly(DB, pbsFolder, recPtr, glnPtr)
        End Try
    End Function


    ''' <summary>
    ''' Gives the same aged buckets as GenerateSupplierBalances but lets Jet do the work. It zeroes
    ''' the batch, groups open GI transactions by billto into [pbssql].tmpSupplier, and then joins
    ''' the sums into Supplier.
    ''' </summary>
    Public Function GenerateSupplierBalancesSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        '
        ' generate aged balances for Supplier
        '
        Try
            Dim sqlstring = ""
            Dim watch As Stopwatch = New Stopwatch()
            Dim startDate As DateTime
            Dim msg As String
            Dim fromSupp = ""
            Dim toSupp = ""
            Dim glActivated As Boolean
            Dim thisPeriodUpperMtd As Integer
            Dim thisPeriodUpperYr As Integer
            Dim thisPeriodLowerYr As Integer
            Dim thisPeriodLowerMtd As Integer
            Dim nextPeriodLower As Integer
            Dim lastFY As Integer
            If NewPeriodYN Then
                ' Called before the date and batch are worked out, so it receives the caller's own
                ' fromItem and toItem rather than the batch bounds.
                msg = GenerateSupplierEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
                If Mid(msg, 1, 1) = "!" Then
                    Throw New Exception(msg)
                End If
            End If
            Dim infoRow As DataRow = DataAccess.GetPBSData("Select pbsdate, activated999 from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            startDate = infoRow.Item("PbsDate")
            If NewPeriodYN Then
                startDate = DateAdd(DateInterval.Month, 1, startDate).ToString("01/MMM/yyyy")
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    startDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            glActivated = CBool(infoRow.Item("Activated999"))
            Dim srows As DataTable
            Dim toSuppFlag As Boolean = False
            Dim watchSupp As Stopwatch = New Stopwatch()
            watchSupp.Start()
            ' The code list is always limited to maxRecords+1 rows here.
            sqlstring = "select top " & Str(maxRecords + 1) & " SuppCode from Supplier where SuppCode > '" & Replace(fromItem, "'", "''") & "' order by SuppCode"
            srows = DataAccess.GetPBSData(sqlstring, "Supplier", dbLocation).Tables(0)
            fromSupp = fromItem
            ' Example with maxRecords 2: rows A,B,C give toSupp B and toSuppFlag False, while rows
            ' A,B give toSupp B and toSuppFlag True.
            If srows.Rows.Count > maxRecords Then
                toSupp = srows.Rows(srows.Rows.Count - 2)("SuppCode")
                toSuppFlag = False
            Else
                toSupp = srows.Rows(srows.Rows.Count - 1)("SuppCode")
                toSuppFlag = True
            End If
            watchSupp.Stop()
            Dim sqlFromSupp As String = Replace(fromSupp, "'", "''")
            Dim sqlToSupp As String = Replace(toSupp, "'", "''")


            '
            ' read Supp balances
            '
            watch.Start()
            ' This must report "Success" before tmpSupplier in [pbssql] is written; any other
            ' result returns errorMessage.
            If Not copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") = "Success" Then
                Return errorMessage
            End If

            '------------------------------------------------------------------------
            ' read Trans and amend accordingly
            '------------------------------------------------------------------------
            sqlstring = "update Supplier set current =0,thirtydays=0, sixtydays=0,ninetydays=0,[120days]=0,total=0,future=0"
            ' The lower bound is inclusive here (>=), so the code passed as fromItem is reset and
            ' summed again along with the batch.
            sqlstring = sqlstring & " where SuppCode >='" & sqlFromSupp & "' and SuppCode <='" & sqlToSupp & "'"

            ' Each UpdateSQL call runs against pbs.mdb in dbLocation. Anything other than
            ' "Success" returns errorMessage at once, and steps already applied stay applied.
            If DataAccess.UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If

            thisPeriodUpperMtd = Year(startDate) * 12 + Month(startDate)
            thisPeriodUpperYr = thisPeriodUpperMtd
            If (Month(startDate) > 6) Then
                thisPeriodLowerYr = Year(startDate) * 12 + 7
                thisPeriodLowerMtd = thisPeriodUpperYr
                nextPeriodLower = thisPeriodLowerYr - 12
                lastFY = thisPeriodLowerYr - 1
            Else
                thisPeriodLowerYr = (Year(startDate) - 1) * 12 + 7
                thisPeriodLowerMtd = thisPeriodUpperYr
                nextPeriodLower = thisPeriodLowerYr - 12
                lastFY = thisPeriodLowerYr - 1
            End If

            '------------------------------------------------------------------------
            'Create a new table where from all transactios, make a sum of transaction amount 
            sqlstring = " INSERT INTO [pbssql].tmpSupplier SELECT  billto AS SuppCode,"
            ' Each bucket sums unpaid amounts by due-month index. Here 120days takes items four or
            ' more months back, and total takes everything due up to and including this month.
            ' Future is excluded from total.
            sqlstring = sqlstring & " sum( iif(month(duedate)+year(duedate)*12= " & thisPeriodUpperMtd & ",unpaid,0)) AS [current] "
            ' The month indexes are embedded as literals: for period 24291, thirtydays sums rows
            ' due in 24290 and sixtydays rows due in 24289.
            sqlstring = sqlstring & ", sum( iif(month(duedate)+year(duedate)*12= " & thisPeriodUpperMtd - 1 & ",unpaid,0)) AS thirtydays "
            sqlstring = sqlstring & ", sum( iif(month(duedate)+year(duedate)*12= " & thisPeriodUpperMtd - 2 & ",unpaid,0)) AS sixtydays "
            sqlstring = sqlstring & ", sum( iif(month(duedate)+year(duedate)*12<= " & thisPeriodUpperMtd - 3 & ",unpaid,0)) AS ninetydays "
            sqlstring = sqlstring & ", sum( iif(month(duedate)+year(duedate)*12<= " & thisPeriodUpperMtd - 4 & ",unpaid,0)) AS [120days] "
            sqlstring = sqlstring & ", sum( iif(month(duedate)+year(duedate)*12<= " & thisPeriodUpperMtd & ",unpaid,0)) AS total "
            sqlstring = sqlstring & ", sum( iif(month(duedate)+year(duedate)*12> " & thisPeriodUpperMtd & ",unpaid,0)) AS future "
            ' The table qualifier is chosen as in the DAO version. Null unpaid values are excluded
            ' explicitly, so they cannot reach the sums.
            If glActivated Then
                sqlstring &= " from pbo.pbstrans where id like 'GI*' and dontpost=false and suspended=false and (unpaid<>0 and not isnull(unpaid)) "
            Else
                sqlstring &= " from pbs.pbstrans where id like 'GI*' and dontpost=false and suspended=false and (unpaid<>0 and not isnull(unpaid)) "
            End If
            ' Both bounds are inclusive on BillTo; GROUP BY leaves one tmpSupplier row per billto
            ' in the batch.
            sqlstring = sqlstring & " and pbstrans.BillTo >='" & sqlFromSupp & "' and pbstrans.BillTo <='" & sqlToSupp & "'"
            sqlstring &= "GROUP BY pbstrans.billto"
            If DataAccess.UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If
            '-----------------------------------------------------------
            'Link suppliers with tmpSupplier and update Supplier table
            '
            sqlstring = "UPDATE Supplier INNER JOIN [pbssql].tmpSupplier ON Supplier.SuppCode=tmpSupplier.SuppCode "
            sqlstring &= " set Supplier.[current]=tmpSupplier.[current]"
            sqlstring &= ", Supplier.thirtydays=tmpSupplier.thirtydays"
            sqlstring &= ", Supplier.sixtydays=tmpSupplier.sixtydays"
            sqlstring &= ", Supplier.ninetydays=tmpSupplier.ninetydays"
            sqlstring &= ", Supplier.[120days]=tmpSupplier.[120days]"
            sqlstring &= ", Supplier.total=tmpSupplier.total"
            sqlstring &= ", Supplier.future=tmpSupplier.future"
            sqlstring = sqlstring & " where Supplier.SuppCode >='" & sqlFromSupp & "' and Supplier.SuppCode <='" & sqlToSupp & "'"
            If DataAccess.UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If
            watch.Stop()
            ' toSuppFlag means the batch reached the last supplier, so "" is returned to signal
            ' completion.
            If toSuppFlag Then
                toSupp = ""
            End If
            Return toSupp
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Fills month, year-to-date and prior-year totals of purchval, purchfob and paidval from
    ''' SuppGrph for one batch of suppliers. It uses the same batching and return convention as the
    ''' balance functions.
    ''' </summary>
    Public Function GenerateSupplierStatisticsSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        '
        ' generate monthly and year to date statistics
        '
        Try
            Dim sqlstring = ""
            Dim fromSupp = ""
            Dim toSupp = ""
            Dim watch As Stopwatch = New Stopwatch()
            watch.Start()
            '
            ' read Suppbalances and amend accordingly
            '
            If Not copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") = "Success" Then
                Return errorMessage
            End If
            Dim startDate As DateTime
            Dim infoRow As DataRow = DataAccess.GetPBSData("Select pbsdate, activated999 from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            startDate = infoRow.Item("PbsDate")
            If NewPeriodYN Then
                startDate = DateAdd(DateInterval.Month, 1, startDate).ToString("01/MMM/yyyy")
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    startDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim glActivated As Boolean = CBool(infoRow.Item("Activated999"))
            Dim srows As DataTable
            Dim toSuppFlag As Boolean = False
            Dim watchSupp As Stopwatch = New Stopwatch()
            watchSupp.Start()
            sqlstring = "select top " & Str(maxRecords + 1) & " SuppCode from Supplier where SuppCode > '" & Replace(fromItem, "'", "''") & "' order by SuppCode"
            srows = DataAccess.GetPBSData(sqlstring, "Supplier", dbLocation).Tables(0)
            fromSupp = fromItem
            If srows.Rows.Count > maxRecords Then
                toSupp = srows.Rows(srows.Rows.Count - 2)("SuppCode")
                toSuppFlag = False
            Else
                toSupp = srows.Rows(srows.Rows.Count - 1)("SuppCode")
                toSuppFlag = True
            End If
            watchSupp.Stop()
            Dim sqlFromSupp As String = Replace(fromSupp, "'", "''")
            Dim sqlToSupp As String = Replace(toSupp, "'", "''")
            ' read Supp grbalances and amend accordingly
            Dim thisPeriodUpperMtd As Integer = Year(startDate) * 12 + Month(startDate)
            Dim thisPeriodUpperYr As Integer = thisPeriodUpperMtd
            Dim thisPeriodLowerYr As Integer
            Dim thisPeriodLowerMtd As Integer
            Dim nextPeriodLower As Integer
            Dim lastFY As Integer
            ' For Sept 2024 the upper index is 24297, the year to date starts at 24295 (Jul 2024),
            ' and the prior year spans 24283 to 24294.
            If (Month(startDate) > 6) Then
                thisPeriodLowerYr = Year(startDate) * 12 + 7
                thisPeriodLowerMtd = thisPeriodUpperYr
                nextPeriodLower = thisPeriodLowerYr - 12
                lastFY = thisPeriodLowerYr - 1
            Else
                thisPeriodLowerYr = (Year(startDate) - 1) * 12 + 7
                thisPeriodLowerMtd = thisPeriodUpperYr
                nextPeriodLower = thisPeriodLowerYr - 12
                lastFY = thisPeriodLowerYr - 1
            End If

            '------------------------------------------------------------------------
            'Create a new table where from all transactios, make a sum of transaction amount 
            sqlstring = " INSERT INTO [pbssql].tmpSupplier SELECT SuppCode AS SuppCode,"
            ' The isnull guard makes a null value count as 0. The year-to-date columns use the
            ' range from thisPeriodLowerYr to thisPeriodLowerMtd, and the prior-year (ly) columns
            ' use nextPeriodLower to lastFY.
            sqlstring = sqlstring & "  sum(iif(SuppGrph.[month]+SuppGrph.[year]*12= " & thisPeriodUpperMtd & " and isnull(SuppGrph.purchval)=false,SuppGrph.purchval,0)) AS [purvalmtd] "
            sqlstring = sqlstring & ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & thisPeriodLowerYr & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & thisPeriodLowerMtd & " and isnull(SuppGrph.purchval)=false,SuppGrph.purchval,0)) AS [purvalytd] "
            sqlstring = sqlstring & ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & nextPeriodLower & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & lastFY & " and isnull(SuppGrph.purchval)=false,SuppGrph.purchval,0)) AS [purvally] "
            sqlstring = sqlstring & ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12= " & thisPeriodUpperMtd & " and isnull(SuppGrph.purchfob)=false,SuppGrph.purchfob,0)) AS [fobvalmtd] "
            sqlstring = sqlstring & ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & thisPeriodLowerYr & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & thisPeriodLowerMtd & " and isnull(SuppGrph.purchfob)=false,SuppGrph.purchfob,0)) AS [fobvalytd] "
            sqlstring = sqlstring & ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & nextPeriodLower & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & lastFY & " and isnull(SuppGrph.purchfob)=false,SuppGrph.purchfob,0)) AS [fobvally] "
            sqlstring = sqlstring & ",  sum(iif(SuppGrph.[month]+SuppGrph.[year]*12= " & thisPeriodUpperMtd & " and isnull(SuppGrph.paidval)=false,SuppGrph.paidval,0)) AS [paidmtd] "
            sqlstring = sqlstring & ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & thisPeriodLowerYr & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & thisPeriodLowerMtd & " and isnull(SuppGrph.paidval)=false,SuppGrph.paidval,0)) AS [paidytd] "
            sqlstring = sqlstring & ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & nextPeriodLower & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & lastFY & " and isnull(SuppGrph.paidval)=false,SuppGrph.paidval,0)) AS [paidly] "
            ' Reading 24 months back always covers the prior year. Its farthest start comes when
            ' the period is June: June 2024 is 24294, and nextPeriodLower is 24271, only 23 months
            ' earlier.
            sqlstring = sqlstring & " from pbs.SuppGrph where [year]*12+[month] >= " & thisPeriodUpperMtd - 24
            sqlstring = sqlstring & " and SuppGrph.SuppCode >='" & sqlFromSupp & "' and SuppGrph.SuppCode <='" & sqlToSupp & "'"
            sqlstring &= " GROUP BY SuppGrph.SuppCode"
            If DataAccess.UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If
            ' Suppliers in the range start from zero so those without monthly rows are cleared.
            sqlstring = "update Supplier set purvalmtd=0,purvalytd=0,purvally=0,fobvalmtd=0,fobvalytd=0,fobvally=0,paidmtd=0,paidytd=0,paidly=0"
            sqlstring &= " where SuppCode >='" & sqlFromSupp & "' and SuppCode <='" & sqlToSupp & "'"
            If DataAccess.UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If
            'Link suppliers with tmpSupplier and update Supplier table
            sqlstring = "UPDATE Supplier INNER JOIN [pbssql].tmpSupplier ON Supplier.SuppCode=tmpSupplier.SuppCode set"
            ' The iif(isnull) guards keep a null sum from being stored, so each column ends as a
            ' number.
            sqlstring &= "  Supplier.[purvalmtd]=iif(isnull(tmpSupplier.[purvalmtd]),0,tmpSupplier.[purvalmtd])"
            sqlstring &= ", Supplier.[purvalytd]=iif(isnull(tmpSupplier.[purvalytd]),0,tmpSupplier.[purvalytd])"
            sqlstring &= ", Supplier.[purvally]=iif(isnull(tmpSupplier.[purvally]),0,tmpSupplier.[purvally])"
            sqlstring &= ", Supplier.[fobvalmtd]=iif(isnull(tmpSupplier.[fobvalmtd]),0,tmpSupplier.[fobvalmtd])"
            sqlstring &= ", Supplier.[fobvalytd]=iif(isnull(tmpSupplier.[fobvalytd]),0,tmpSupplier.[fobvalytd])"
            sqlstring &= ", Supplier.[fobvally]=iif(isnull(tmpSupplier.[fobvally]),0,tmpSupplier.[fobvally])"
            sqlstring &= ", Supplier.[paidmtd]=iif(isnull(tmpSupplier.[paidmtd]),0,tmpSupplier.[paidmtd])"
            sqlstring &= ", Supplier.[paidytd]=iif(isnull(tmpSupplier.[paidytd]),0,tmpSupplier.[paidytd])"
            sqlstring &= ", Supplier.[paidly]=iif(isnull(tmpSupplier.[paidly]),0,tmpSupplier.[paidly])"
            sqlstring &= " where Supplier.SuppCode >='" & sqlFromSupp & "' and Supplier.SuppCode <='" & sqlToSupp & "'"
            If DataAccess.UpdateSQL(sqlstring, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If
            watch.Stop()
            ' toSuppFlag means the batch reached the last supplier, so "" tells the caller that
            ' the statistics are complete.
            If toSuppFlag Then
                toSupp = ""
            End If
            Return toSupp
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

End Class
