' Month-end rollover for suppliers and products, run in batches of codes so that a caller can
' process a large table over several calls. Each of the four functions reads the current period
' date from the info and businfo tables and picks the next block of codes above fromItem. It then
' copies the closing figure into the opening field and records it in a monthly graph table keyed
' by code, year and month. The plain versions walk DAO recordsets row by row. The SQL versions do
' the same work with three set-based statements. Every function returns the next fromItem, "" when
' no codes remain, or a message beginning with "!" on failure.
Imports System.IO
Imports DAO

Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Runs the supplier rollover row by row through DAO for one batch of codes above fromItem.
    ''' With maxRecords = 0 all remaining suppliers are handled in one call. The result is the last
    ''' code handled, "" once the final batch is done, or "!" followed by the error text. The toItem
    ''' argument is only cleaned; the upper bound of the batch comes from the lookup query instead.
    ''' </summary>
    Public Function GenerateSupplierEOM(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim db As DBEngine = New DAO.DBEngine
        Dim pbsDb As Database = Nothing
        Dim suppRs As Recordset = Nothing, grphRs As Recordset = Nothing

        Dim dumpStr As String = ""
        Dim selectSql As String = ""
        Dim fromItemUsed As String = ""
        Dim toItemUsed As String = ""
        Dim LastRec As Boolean = False
        Dim CsgnYN As Boolean = False
        Dim ConsolidatedMinmax As Boolean = False
        Dim SalesIncludeUsage As Boolean = False
        Dim activated999 As Boolean
        Dim pbsCurrDate As DateTime
        Dim iMonth As Integer
        Dim iYear As Integer
        Dim cDir As String = ""
        Dim suppcount As Integer = 0
        Dim OrigDir As String = ""

        ' The stopwatches are started and stopped, but their readings never reach the return
        ' value.
        Dim timespent As New Stopwatch
        timespent.Start()
        ' Codes arrive with ^ in place of & and ` in place of <. They are mapped back here so that
        ' the comparisons in the queries below use the real characters.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try
            ' Only the first row of the info and businfo join is read, so these tables are
            ' expected to yield at least one row. If they yield none, Rows(0) throws and the Catch
            ' returns "!" with the message.
            Dim InfoDtr As DataRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            pbsCurrDate = InfoDtr("PbsDate")
            ' Any non-empty currDate overrides the stored period date. A string that IsDate
            ' rejects ends the call at once, before any data is touched.
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsCurrDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            ' The period month and year become part of the graph key in the Seek and in the new
            ' graph rows. For example, a date in March 2024 gives iMonth = 3 and iYear = 2024.
            iMonth = Month(pbsCurrDate)
            iYear = Year(pbsCurrDate)
            activated999 = InfoDtr("Activated999")
            CsgnYN = InfoDtr("CsgnYN")
            ConsolidatedMinmax = InfoDtr("ConsolidateMinMax")
            SalesIncludeUsage = InfoDtr("SalesIncludeUsage")

            Dim SearchSupplier As New Stopwatch
            SearchSupplier.Start()
            ' Fetches one row more than the batch size. That extra row shows whether further codes
            ' exist beyond this batch. The comparison is strict, so the code passed in as fromItem
            ' is not part of the batch.
            selectSql = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " suppcode from supplier where suppcode > '" & Replace(fromItem, "'", "''") & "'" & " order by suppcode"
            Dim SuppDt As DataTable = GetPBSData(selectSql, "supplier", dbLocation).Tables(0)
            fromItemUsed = fromItem
            ' Example with maxRecords = 100: if 101 codes come back, the batch ends at the 100th
            ' code (index 99), and LastRec stays False so that code is returned. If only 40 come
            ' back, the 40th code ends the batch and LastRec becomes True.
            If maxRecords > 0 AndAlso SuppDt.Rows.Count > maxRecords Then
                ' Rows.Count - 2 skips the extra look-ahead row, so the batch holds exactly
                ' maxRecords codes.
                toItemUsed = SuppDt.Rows(SuppDt.Rows.Count - 2)("suppcode")
                LastRec = False
            Else
                ' When no codes lie above fromItem, toItemUsed stays empty. The range query below
                ' then gets an empty upper bound, and the call returns "".
                If SuppDt.Rows.Count > 0 Then toItemUsed = SuppDt.Rows(SuppDt.Rows.Count - 1)("suppcode")
                LastRec = True
            End If
            SearchSupplier.Stop()

            Dim thisMonth, currYear12, currMonth12, monthcount, LastMonthFirst12, LastMonthLast12 As Integer
            thisMonth = Year(pbsCurrDate) * 12 + Month(pbsCurrDate)
            monthcount = thisMonth
            If Month(pbsCurrDate) > 6 Then
                currYear12 = Year(pbsCurrDate) * 12 + 7
                currMonth12 = monthcount
                LastMonthFirst12 = currYear12 - 12
                LastMonthLast12 = currYear12 - 1
            Else
                currYear12 = (Year(pbsCurrDate) - 1) * 12 + 7
                currMonth12 = monthcount
                LastMonthFirst12 = currYear12 - 12
                LastMonthLast12 = currYear12 - 1
            End If

            ' The current directory is saved so that it can be restored at the end, or by
            ' releaseQuietly if something fails.
            OrigDir = CurDir()
            ChDir(dbLocation)
            ' ChDir does not switch the drive, so a path such as D:\data needs ChDrive as well.
            ' Without it, the relative name "pbs.mdb" below would not resolve to the file in
            ' dbLocation.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            ' Opens the database by relative name, so this must come after the directory change
            ' above. It is opened shared and writable, with the password held in dbPwd.
            pbsDb = db.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)

            ' ************************************************************************
            ' SUPPLIER FILE   SUPPLIER FILE    SUPPLIER FILE    SUPPLIER FILE    SUPPLIER FILE    
            selectSql = "Select suppcode,openbal,total from supplier where suppcode >'" & Replace(fromItemUsed, "'", "''") & "' and suppcode <= '" & Replace(toItemUsed, "'", "''") & "'" & " order by suppcode"
            ' The batch covers codes strictly above fromItemUsed up to and including toItemUsed,
            ' which is the same set that the lookup query selected.
            suppRs = pbsDb.OpenRecordset(selectSql)

            ' Seek only works on a table-type recordset with a current index. The table is
            ' therefore opened by name and its suppcode index is selected before any Seek.
            grphRs = pbsDb.OpenRecordset("SuppGrph")
            grphRs.Index = "suppcode"

            suppcount = 0
            ' RecordCount > 0 means at least one row exists. MoveFirst then positions the cursor
            ' before the loop starts.
            If suppRs.RecordCount > 0 Then
                suppRs.MoveFirst()
                Do While Not suppRs.EOF
                    ' Val of the value joined with "" turns a Null total into 0. Suppliers with a
                    ' zero or Null total get no graph row for the month, but their OpenBal is
                    ' still set below.
                    If Val(suppRs.Fields("total").Value & "") <> 0.0 Then
                        ' The Seek arguments follow the index key order: code, then year, then
                        ' month. The code is trimmed so it matches the trimmed value that gets
                        ' stored on insert.
                        grphRs.Seek("=", Trim(suppRs.Fields("suppcode").Value & ""), iYear, iMonth)
                        ' If no graph row exists for this supplier and period, a new one is
                        ' created. Otherwise the existing row is edited, so running the same
                        ' period twice overwrites the balance and adds no duplicate row.
                        If grphRs.NoMatch Then
                            AddNewRec(grphRs)
                            grphRs.Fields("suppcode").Value = Trim(suppRs.Fields("suppcode").Value & "")
                            grphRs.Fields("month").Value = iMonth
                            grphRs.Fields("year").Value = iYear

                        Else
                            EditRec(grphRs)
                        End If
                        ' The balance is written in both branches, then the new or edited row is
                        ' saved.
                        grphRs.Fields("balance").Value = Val(suppRs.Fields("total").Value & "")
                        UpdateRec(grphRs)
                    End If
                    ' Every supplier in the batch rolls over: the closing total becomes the
                    ' opening balance, and a Null total is stored as 0.
                    EditRec(suppRs)
                    suppRs.Fields("OpenBal").Value = Val(suppRs.Fields("Total").Value & "")
                    UpdateRec(suppRs)
                    suppRs.MoveNext()
                    suppcount = suppcount + 1
                    If suppcount Mod 100 = 0 Then suppcount = suppcount
                Loop
            End If
            ' The recordsets are closed before the database, then the saved directory and drive
            ' are restored. This leaves the process working directory as it was before the call.
            suppRs.Close()
            grphRs.Close()

            pbsDb.Close()
            ChDir(OrigDir)
            If Mid(OrigDir, 2, 1) = ":" Then ChDrive(Mid(OrigDir, 1, 1))

            timespent.Stop()
            ' "" tells the caller that no codes remain. Otherwise the last code handled is
            ' returned, ready to be passed back as fromItem for the next batch.
            If LastRec Then
                toItemUsed = ""
            End If
            Return toItemUsed

        Catch ex As Exception
            ' releaseQuietly receives whatever has been opened so far and the saved directory. If
            ' the failure happened before the directory change, OrigDir is still "".
            releaseQuietly(pbsDb, OrigDir, suppRs, grphRs)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Set-based form of the supplier rollover. It uses the same batching and return convention as
    ''' GenerateSupplierEOM, but runs three SQL statements through UpdateSQL instead of walking
    ''' recordsets. The codes are not mapped from ^ and ` here.
    ''' </summary>
    Public Function GenerateSupplierEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try

            Dim sqlStr As String = ""
            Dim selectSql As String = ""
            Dim fromItemUsed As String = ""
            Dim toItemUsed As String = ""
            Dim LastRec As Boolean = False
            Dim CsgnYN As Boolean = False
            Dim ConsolidatedMinmax As Boolean = False
            Dim SalesIncludeUsage As Boolean = False
            Dim activated999 As Boolean
            Dim pbsCurrDate As DateTime

            Dim timespent As New Stopwatch
            timespent.Start()
            ' create temporary pbs file from pbsmaster

            Dim ret As String = copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb")
            ' Each helper reports success with the exact string "Success". Any other result
            ' returns the text held in errorMessage instead of a next code.
            If ret <> "Success" Then Return errorMessage

            Dim InfoDtr As DataRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            pbsCurrDate = InfoDtr("PbsDate")
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsCurrDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            activated999 = InfoDtr("Activated999")
            CsgnYN = InfoDtr("CsgnYN")
            ConsolidatedMinmax = InfoDtr("ConsolidateMinMax")
            SalesIncludeUsage = InfoDtr("SalesIncludeUsage")

            Dim SearchSupplier As New Stopwatch
            SearchSupplier.Start()
            ' Same look-ahead selection as the DAO version: fetch maxRecords + 1 codes so that the
            ' extra row shows whether more remain.
            selectSql = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " suppcode from supplier where suppcode > '" & Replace(fromItem, "'", "''") & "'" & " order by suppcode"
            Dim SuppDt As DataTable = GetPBSData(selectSql, "supplier", dbLocation).Tables(0)
            fromItemUsed = fromItem
            If maxRecords > 0 AndAlso SuppDt.Rows.Count > maxRecords Then
                toItemUsed = SuppDt.Rows(SuppDt.Rows.Count - 2)("suppcode")
                LastRec = False
            Else
                If SuppDt.Rows.Count > 0 Then toItemUsed = SuppDt.Rows(SuppDt.Rows.Count - 1)("suppcode")
                LastRec = True
            End If
            SearchSupplier.Stop()

            Dim thisMonth, currYear12, currMonth12, monthcount, LastMonthFirst12, LastMonthLast12 As Integer
            thisMonth = Year(pbsCurrDate) * 12 + Month(pbsCurrDate)
            monthcount = thisMonth
            If Month(pbsCurrDate) > 6 Then
                currYear12 = Year(pbsCurrDate) * 12 + 7
                currMonth12 = monthcount
                LastMonthFirst12 = currYear12 - 12
                LastMonthLast12 = currYear12 - 1
            Else
                currYear12 = (Year(pbsCurrDate) - 1) * 12 + 7
                currMonth12 = monthcount
                LastMonthFirst12 = currYear12 - 12
                LastMonthLast12 = currYear12 - 1
            End If
            ' ************************************************************************
            ' SUPPLIER FILE   SUPPLIER FILE    SUPPLIER FILE    SUPPLIER FILE    SUPPLIER FILE  
            sqlStr = "update supplier set openbal= iif(isnull(total),0,total)"
            ' Both ends of the range are inclusive, so the code passed in as fromItem is covered
            ' again. Repeating these statements for it gives the same values.
            sqlStr = sqlStr & " where suppcode >='" & Replace(fromItemUsed, "'", "''") & "' and suppcode <='" & Replace(toItemUsed, "'", "''") & "'"
            ' Step 1 of 3: opening balance takes the total, and a Null total becomes 0. Every
            ' supplier in range is updated, whatever its total.
            ret = UpdateSQL(sqlStr, dbLocation, "pbs.mdb", "", True)
            If ret <> "Success" Then Return errorMessage
            ' Step 2 of 3 adds the missing graph rows for the period. Month and year go into the
            ' SQL as numeric literals, for example 3 and 2024.
            sqlStr = "insert into suppgrph select supplier.suppcode as suppcode," & Month(pbsCurrDate) & " as [month], " & Year(pbsCurrDate) & " as [year]"
            sqlStr = sqlStr & " from supplier left join suppgrph on (supplier.suppcode = suppgrph.suppcode"
            sqlStr = sqlStr & " and suppgrph.[month]=" & Month(pbsCurrDate) & " and suppgrph.[year] = " & Year(pbsCurrDate) & " )"
            ' The left join leaves suppgrph.suppcode Null only where no row exists for this
            ' supplier, month and year. So this inserts just the missing keys and never duplicates
            ' an existing one.
            sqlStr = sqlStr & " where isnull(suppgrph.suppcode) "
            sqlStr = sqlStr & " and supplier.suppcode >='" & Replace(fromItemUsed, "'", "''") & "' and supplier.suppcode <='" & Replace(toItemUsed, "'", "''") & "'"
            sqlStr = sqlStr & " and supplier.total<>0 and not isnull(supplier.total)"
            ret = UpdateSQL(sqlStr, dbLocation, "pbs.mdb", "", True)
            If ret <> "Success" Then Return errorMessage
            ' Step 3 fills the balance through an inner join. It must run after the insert, or
            ' rows created in step 2 would keep an empty balance. Zero and Null totals are
            ' excluded here, just as they were from the insert.
            sqlStr = "Update suppgrph inner join supplier on  (supplier.suppcode=suppgrph.suppcode"
            sqlStr = sqlStr & " and suppgrph.[month]=" & Month(pbsCurrDate) & " and suppgrph.[year] = " & Year(pbsCurrDate) & ")"
            sqlStr = sqlStr & " set suppgrph.balance = supplier.total where (not isnull(supplier.total) and supplier.total <>0)"
            sqlStr = sqlStr & " and supplier.suppcode >='" & Replace(fromItemUsed, "'", "''") & "' and supplier.suppcode <='" & Replace(toItemUsed, "'", "''") & "'"
            ret = UpdateSQL(sqlStr, dbLocation, "pbs.mdb", "", True)
            If ret <> "Success" Then Return errorMessage

            timespent.Stop()
            ' "" signals that the final batch is done; otherwise the last code handled becomes the
            ' next fromItem.
            If LastRec Then
                toItemUsed = ""
            End If
            Return toItemUsed

        Catch ex As Exception
            ' The exception text is returned with a "!" prefix. No DAO objects or directory
            ' changes exist here to undo.
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Row-by-row DAO product rollover. Opening quantity takes the in-stock quantity, and opening
    ''' value is that quantity times the average cost. Products with stock on hand also get a
    ''' monthly graph row. Batching, the date override and the return values work as in
    ''' GenerateSupplierEOM, except that fromItem and toItem are not mapped from ^ and `.
    ''' </summary>
    Public Function GenerateProductEOM(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim db As DBEngine = New DAO.DBEngine
        Dim pbsDb As Database = Nothing
        Dim prodRs As Recordset = Nothing, grphRs As Recordset = Nothing

        Dim dumpStr As String = ""
        Dim selectSql As String = ""
        Dim fromItemUsed As String = ""
        Dim toItemUsed As String = ""
        Dim LastRec As Boolean = False
        Dim CsgnYN As Boolean = False
        Dim ConsolidatedMinmax As Boolean = False
        Dim SalesIncludeUsage As Boolean = False
        Dim activated999 As Boolean
        Dim pbsCurrDate As DateTime
        Dim iMonth As Integer
        Dim iYear As Integer
        Dim cDir As String = ""
        Dim prodcount As Integer = 0
        Dim OrigDir As String = ""

        Dim timespent As New Stopwatch
        timespent.Start()

        Try
            Dim InfoDtr As DataRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            pbsCurrDate = InfoDtr("PbsDate")
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsCurrDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            iMonth = Month(pbsCurrDate)
            iYear = Year(pbsCurrDate)
            activated999 = InfoDtr("Activated999")
            CsgnYN = InfoDtr("CsgnYN")
            ConsolidatedMinmax = InfoDtr("ConsolidateMinMax")
            SalesIncludeUsage = InfoDtr("SalesIncludeUsage")

            Dim SearchProduct As New Stopwatch
            SearchProduct.Start()
            ' Look-ahead query on part: maxRecords + 1 parts strictly above fromItem, in part
            ' order.
            selectSql = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "'" & " order by part"
            Dim ProdDt As DataTable = GetPBSData(selectSql, "Product", dbLocation).Tables(0)
            fromItemUsed = fromItem
            If maxRecords > 0 AndAlso ProdDt.Rows.Count > maxRecords Then
                ' Rows.Count - 2 drops the look-ahead row. With maxRecords = 50 and 51 parts
                ' returned, the batch ends at the 50th part.
                toItemUsed = ProdDt.Rows(ProdDt.Rows.Count - 2)("Part")
                LastRec = False
            Else
                If ProdDt.Rows.Count > 0 Then toItemUsed = ProdDt.Rows(ProdDt.Rows.Count - 1)("Part")
                LastRec = True
            End If
            SearchProduct.Stop()

            Dim thisMonth, currYear12, currMonth12, monthcount, LastMonthFirst12, LastMonthLast12 As Integer
            thisMonth = Year(pbsCurrDate) * 12 + Month(pbsCurrDate)
            monthcount = thisMonth
            If Month(pbsCurrDate) > 6 Then
                currYear12 = Year(pbsCurrDate) * 12 + 7
                currMonth12 = monthcount
                LastMonthFirst12 = currYear12 - 12
                LastMonthLast12 = currYear12 - 1
            Else
                currYear12 = (Year(pbsCurrDate) - 1) * 12 + 7
                currMonth12 = monthcount
                LastMonthFirst12 = currYear12 - 12
                LastMonthLast12 = currYear12 - 1
            End If

            OrigDir = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            pbsDb = db.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)


            ' PROD FILE     PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE
            selectSql = "Select Part,instkqty,instkval,openqty,openval,avecost from Product where part >'" & Replace(fromItemUsed, "'", "''") & "' and part <= '" & Replace(toItemUsed, "'", "''") & "'" & " order by part"
            ' Reads the stock, opening and cost fields for the same part range that the look-ahead
            ' query chose.
            prodRs = pbsDb.OpenRecordset(selectSql)

            ' A table-type recordset with the Part index selected is needed for the Seek on part,
            ' year and month.
            grphRs = pbsDb.OpenRecordset("ProdGrph")
            grphRs.Index = "Part"

            prodcount = 0
            If prodRs.RecordCount > 0 Then
                prodRs.MoveFirst()
                Do While Not prodRs.EOF
                    ' Only parts with a non-zero quantity on hand are recorded in the graph; a
                    ' Null quantity counts as 0 through Val.
                    If Val(prodRs.Fields("InStkQty").Value & "") <> 0.0 Then
                        ' The part is trimmed both for the Seek and when stored, so lookups keep
                        ' matching stored keys.
                        grphRs.Seek("=", Trim(prodRs.Fields("Part").Value & ""), iYear, iMonth)
                        If grphRs.NoMatch Then
                            AddNewRec(grphRs)
                            grphRs.Fields("Part").Value = Trim(prodRs.Fields("Part").Value & "")
                            grphRs.Fields("month").Value = iMonth
                            grphRs.Fields("year").Value = iYear
                        Else
                            EditRec(grphRs)
                        End If
                        ' The graph keeps the month's closing stock quantity, not its value.
                        grphRs.Fields("InStkQty").Value = Val(prodRs.Fields("InStkQty").Value & "")
                        UpdateRec(grphRs)
                    End If
                    EditRec(prodRs)
                    ' **************** Copy InstkQty into OPENQTY.
                    prodRs.Fields("OpenQty").Value = Val(prodRs.Fields("InStkQty").Value & "")
                    ' Opening value is quantity times average cost, with Null read as 0. For
                    ' example, InStkQty 12 and AveCost 2.5 give OpenVal 30; a Null AveCost gives
                    ' 0.
                    prodRs.Fields("OpenVal").Value = Val(prodRs.Fields("InStkQty").Value & "") * Val(prodRs.Fields("AveCost").Value & "")
                    UpdateRec(prodRs)

                    prodRs.MoveNext()
                    prodcount = prodcount + 1
                    If prodcount Mod 100 = 0 Then prodcount = prodcount
                Loop
            End If
            prodRs.Close()
            grphRs.Close()

            pbsDb.Close()
            ChDir(OrigDir)
            If Mid(OrigDir, 2, 1) = ":" Then ChDrive(Mid(OrigDir, 1, 1))

            timespent.Stop()
            If LastRec Then
                toItemUsed = ""
            End If
            Return toItemUsed

        Catch ex As Exception
            ' The open objects and the saved directory are handed to releaseQuietly before the
            ' error text is returned with a "!" prefix.
            releaseQuietly(pbsDb, OrigDir, prodRs, grphRs)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Set-based form of the product rollover. It checks out a temporary copy first, then runs
    ''' three statements through UpdateSQL. It returns the next fromItem, "" at the end, or an error
    ''' text.
    ''' </summary>
    Public Function GenerateProductEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try

            Dim sqlStr As String = ""
            Dim selectSql As String = ""
            Dim fromItemUsed As String = ""
            Dim toItemUsed As String = ""
            Dim LastRec As Boolean = False
            Dim CsgnYN As Boolean = False
            Dim ConsolidatedMinmax As Boolean = False
            Dim SalesIncludeUsage As Boolean = False
            Dim activated999 As Boolean
            Dim pbsCurrDate As DateTime

            Dim timespent As New Stopwatch
            timespent.Start()
            ' create temporary pbs file from pbsmaster

            Dim ret As String = copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb")
            ' When the copy does not report "Success", nothing is updated and the text in
            ' errorMessage is returned.
            If ret <> "Success" Then Return errorMessage

            Dim InfoDtr As DataRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            pbsCurrDate = InfoDtr("PbsDate")
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsCurrDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            activated999 = InfoDtr("Activated999")
            CsgnYN = InfoDtr("CsgnYN")
            ConsolidatedMinmax = InfoDtr("ConsolidateMinMax")
            SalesIncludeUsage = InfoDtr("SalesIncludeUsage")

            Dim SearchProduct As New Stopwatch
            SearchProduct.Start()
            selectSql = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "'" & " order by part"
            Dim ProdDt As DataTable = GetPBSData(selectSql, "Product", dbLocation).Tables(0)
            fromItemUsed = fromItem
            If maxRecords > 0 AndAlso ProdDt.Rows.Count > maxRecords Then
                toItemUsed = ProdDt.Rows(ProdDt.Rows.Count - 2)("Part")
                LastRec = False
            Else
                If ProdDt.Rows.Count > 0 Then toItemUsed = ProdDt.Rows(ProdDt.Rows.Count - 1)("Part")
                LastRec = True
            End If
            SearchProduct.Stop()

            Dim thisMonth, currYear12, currMonth12, monthcount, LastMonthFirst12, LastMonthLast12 As Integer
            thisMonth = Year(pbsCurrDate) * 12 + Month(pbsCurrDate)
            monthcount = thisMonth
            If Month(pbsCurrDate) > 6 Then
                currYear12 = Year(pbsCurrDate) * 12 + 7
                currMonth12 = monthcount
                LastMonthFirst12 = currYear12 - 12
                LastMonthLast12 = currYear12 - 1
            Else
                currYear12 = (Year(pbsCurrDate) - 1) * 12 + 7
                currMonth12 = monthcount
                LastMonthFirst12 = currYear12 - 12
                LastMonthLast12 = currYear12 - 1
            End If
            ' PROD FILE     PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE   PROD FILE
            sqlStr = "update product set openqty= iif(isnull(instkqty),0,instkqty), openval = openqty * iif(isnull(avecost),0,avecost)"
            ' The range is inclusive at both ends, unlike the strict lower bound in the DAO
            ' version.
            sqlStr = sqlStr & " where part >='" & Replace(fromItemUsed, "'", "''") & "' and part <='" & Replace(toItemUsed, "'", "''") & "'"
            ' Step 1 of 3: opening quantity takes the stock quantity, with Null read as 0. Opening
            ' value is computed from openqty and avecost, with a Null avecost counted as 0.
            ret = UpdateSQL(sqlStr, dbLocation, "pbs.mdb", "", True)
            If ret <> "Success" Then Return errorMessage
            ' Step 2 of 3: inserts a prodgrph row only where the left join finds none for this
            ' part, month and year. Re-running the same period therefore adds nothing new.
            sqlStr = "insert into prodgrph select product.part as part," & Month(pbsCurrDate) & " as [month], " & Year(pbsCurrDate) & " as [year]"
            sqlStr = sqlStr & " from product left join prodgrph on (product.part = prodgrph.part"
            sqlStr = sqlStr & " and prodgrph.[month]=" & Month(pbsCurrDate) & " and prodgrph.[year] = " & Year(pbsCurrDate) & " )"
            sqlStr = sqlStr & " where isnull(prodgrph.part) "
            sqlStr = sqlStr & " and product.part >='" & Replace(fromItemUsed, "'", "''") & "' and product.part <='" & Replace(toItemUsed, "'", "''") & "'"
            ' Parts with zero or Null stock get no graph row, matching the check in the row-by-row
            ' version.
            sqlStr = sqlStr & " and product.instkqty<>0 and not isnull(product.instkqty)"
            ret = UpdateSQL(sqlStr, dbLocation, "pbs.mdb", "", True)
            If ret <> "Success" Then Return errorMessage
            ' Step 3 writes the stock quantity into each matching graph row for the period. It
            ' relies on step 2 having created any missing rows first.
            sqlStr = "Update prodgrph inner join product on  (product.part=prodgrph.part"
            sqlStr = sqlStr & " and prodgrph.[month]=" & Month(pbsCurrDate) & " and prodgrph.[year] = " & Year(pbsCurrDate) & ")"
            sqlStr = sqlStr & " set prodgrph.instkqty = product.instkqty where (not isnull(product.instkqty) and product.instkqty <>0)"
            sqlStr = sqlStr & " and product.part >='" & Replace(fromItemUsed, "'", "''") & "' and product.part <='" & Replace(toItemUsed, "'", "''") & "'"
            ret = UpdateSQL(sqlStr, dbLocation, "pbs.mdb", "", True)
            If ret <> "Success" Then Return errorMessage

            timespent.Stop()
            If LastRec Then
                toItemUsed = ""
            End If
            ' The last part of this batch is returned so that the caller can continue from it, or
            ' "" once the look-ahead found no further parts.
            Return toItemUsed

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function
End Class
