' Rolls consignment stock into a new period, one batch of parts per call, in two forms: one walks
' records through DAO, the other runs set-based SQL. Both read the period date and flags from info
' and businfo and let a valid currDate replace that date. Both take as the batch up to maxRecords
' parts after fromItem. For each ProdCsgn row in the batch they copy the in-stock figures into the
' opening figures, and they write nonzero in-stock quantity to CsgnGrph under part, area, month
' and year. Each returns the batch's last part, an empty string after the final batch, or a
' message starting with "!", so a caller loops by passing the returned part back as fromItem.
Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Works row by row through DAO recordsets on pbs.mdb, writing both CsgnGrph and ProdCsgn for
    ''' each row in the batch.
    ''' </summary>
    Public Function GenerateProdCsgnEOM(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "",
               Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim db As New DAO.DBEngine
        Dim dbase As DAO.Database
        Dim rsProd, rsGraph As DAO.Recordset
        Dim errorMessage, sqlStr, fromPart, toPart, lastPart As String
        Dim endOfFile As Boolean = False
        Dim activatedYN As Boolean = False
        Dim pbsDate As Date
        Dim ConsignYN As Boolean = False
        Dim ConsolidateMinMax As Boolean = False
        Dim SalesIncludeUsage As Boolean = False
        Dim recYYMM, startYYMM, cnt, curMonth, curYear As Integer
        Dim originalPath As String = ""
        Dim sw As New Stopwatch

        ' start stopwatch
        sw.Start()

        ' Any ^ or ` in the bounds is turned back into & or < before fromItem goes into the part
        ' queries below.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try

            ' get datecbsdate, activated999
            Dim drV As DataRow = DataAccess.GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            pbsDate = drV("PbsDate")

            ' A nonblank currDate that parses replaces the stored period date; one that does not
            ' parse ends the run with a "!" message before anything is written.
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    Return ("! Incorrect date format: " & currDate)
                End If
            End If

            curMonth = Month(pbsDate)
            curYear = Year(pbsDate)
            activatedYN = drV("Activated999")
            ConsignYN = drV("CsgnYN")
            ConsolidateMinMax = drV("ConsolidateMinMax")
            SalesIncludeUsage = drV("SalesIncludeUsage")


            Dim dt As DataTable
            'Get the next maxRecords part in product following fromItem
            Dim swGetPart As New Stopwatch
            swGetPart.Start()
            ' Fetching one row more than maxRecords shows whether parts remain. With maxRecords
            ' 100 and 101 rows back, row 100 ends the batch. With 100 rows or fewer, the last row
            ' ends it and this is the final batch. With maxRecords 0 every remaining part is one
            ' batch, and if no part follows fromItem the range is empty.
            sqlStr = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
            dt = DataAccess.GetPBSData(sqlStr, "Product", dbLocation).Tables(0)
            fromPart = fromItem
            If maxRecords > 0 AndAlso dt.Rows.Count > maxRecords Then
                ' With 101 rows for maxRecords 100, index 99 is the hundredth part; the extra row
                ' only shows that more parts exist.
                toPart = dt.Rows(dt.Rows.Count - 2)("Part")
                endOfFile = False
            Else
                If dt.Rows.Count > 0 Then toPart = dt.Rows(dt.Rows.Count - 1)("Part")
                endOfFile = True
            End If
            swGetPart.Stop()

            Dim yr, mo, firstYYMM, lastYYMM As Integer
            ' Months are counted as year*12+month, so August 2020 gives 24248.
            recYYMM = (Year(pbsDate) * 12) + Month(pbsDate)
            startYYMM = recYYMM
            ' This picks the last full July-to-June year. For August 2020 yr is 24247, firstYYMM
            ' is 24235 (July 2019) and lastYYMM is 24246 (June 2020). March 2021 takes the else
            ' branch and gives the same window.
            If Month(pbsDate) > 6 Then
                yr = (Year(pbsDate) * 12) + 7
                mo = startYYMM
                firstYYMM = yr - 12
                lastYYMM = yr - 1
            Else
                yr = ((Year(pbsDate) - 1) * 12) + 7
                mo = startYYMM
                firstYYMM = yr - 12
                lastYYMM = yr - 1
            End If
            ' pbs.mdb is opened by a relative name, so the working directory, and the drive when
            ' dbLocation starts with a drive letter, is switched to dbLocation and restored after
            ' the recordsets close.
            originalPath = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            dbase = db.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)

            'ENH052614
            sqlStr = "Select Part, area,instkqty,instkval,openqty,openval from ProdCsgn where part >'" & Replace(fromPart, "'", "''") & "' and part <= '" & Replace(toPart, "'", "''") & "' order by part,area"

            ' This selects parts after fromPart up to and including toPart, ordered by part and
            ' area; fromPart is the previous batch's last part, so it is not handled twice.
            rsProd = dbase.OpenRecordset(sqlStr)
            ' CsgnGrph is opened by table name so that Seek can be used on it; the Part index set
            ' below must exist with the key order part, area, year, month that the Seek call
            ' supplies.
            rsGraph = dbase.OpenRecordset("CsgnGrph")

            'ENH052614 END

            rsGraph.Index = "Part"

            cnt = 0

            ' The RecordCount check keeps MoveFirst from running on an empty batch.
            If rsProd.RecordCount > 0 Then
                rsProd.MoveFirst()
                Do While rsProd.EOF = False
                    ' Only a nonzero in-stock quantity reaches the graph; a null or zero quantity
                    ' skips it.
                    If Val(rsProd.Fields("InStkQty").Value & "") Then
                        rsGraph.Seek("=", Trim(rsProd.Fields("Part").Value & ""), Trim(rsProd.Fields("Area").Value & ""), curYear, curMonth)
                        ' A missing part, area and period row is added with trimmed keys that
                        ' match the Seek keys. An existing one is overwritten, so rerunning a
                        ' period updates it and does not duplicate it.
                        If rsGraph.NoMatch Then
                            PBS.AddNewRec(rsGraph)
                            rsGraph.Fields("Part").Value = Trim(rsProd.Fields("Part").Value & "")
                            rsGraph.Fields("Area").Value = Trim(rsProd.Fields("Area").Value & "")
                            rsGraph.Fields("month").Value = curMonth
                            rsGraph.Fields("year").Value = curYear
                        Else
                            PBS.EditRec(rsGraph)
                        End If
                        rsGraph.Fields("InStkQty").Value = Val(rsProd.Fields("InStkQty").Value & "")
                        PBS.UpdateRec(rsGraph)
                    End If
                    ' Every row in the batch, zero-stock ones included, gets its opening quantity
                    ' and value set from the in-stock ones.
                    PBS.EditRec(rsProd)
                    rsProd.Fields("OpenQty").Value = Val(rsProd.Fields("InStkQty").Value & "")    ' set open = instock
                    rsProd.Fields("OpenVal").Value = Val(rsProd.Fields("InStkVal").Value & "")

                    PBS.UpdateRec(rsProd)
                    rsProd.MoveNext()
                    cnt += 1
                    If cnt Mod 100 = 0 Then cnt = cnt
                Loop
            End If

            rsProd.Close()
            rsGraph.Close()
            dbase.Close()
            ChDir(originalPath)
            If Mid(originalPath, 2, 1) = ":" Then ChDrive(Mid(originalPath, 1, 1))


            sw.Stop()
            ' An empty return tells the caller the final batch is done; otherwise the returned
            ' part becomes the next fromItem.
            If endOfFile Then toPart = ""

            Return (toPart)

        Catch ex As Exception
            ' Writes already made before the failure are not undone, since they run outside any
            ' transaction.
            Return ("!" & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Does the same roll as three SQL statements run through DataAccess.UpdateSQL. It returns
    ''' PBS.errorMessage when copytmpFile for pbzsql.mdb and pbssql.mdb, or any statement, does not
    ''' report Success.
    ''' </summary>
    Public Function GenerateProdCsgnEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "",
              Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim dt As DataTable
        Dim sqlStr, fromPart, toPart, lastPart As String
        Dim endOfFile As Boolean = False
        Dim activatedYN As Boolean = False
        Dim pbsDate As Date
        Dim ConsignYN As Boolean = False
        Dim ConsolidateMinMax As Boolean = False
        Dim SalesIncludeUsage As Boolean = False
        Dim recYYMM, startYYMM As Integer
        Dim sw As New Stopwatch

        Try
            ' start stopwatch
            sw.Start()

            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return (PBS.errorMessage)
            End If


            ' get datecbsdate, activated999
            Dim drV As DataRow = DataAccess.GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            pbsDate = drV("PbsDate")

            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    Return ("! Incorrect date format: " & currDate)
                End If
            End If

            activatedYN = drV("Activated999")
            ConsignYN = drV("CsgnYN")
            ConsolidateMinMax = drV("ConsolidateMinMax")
            SalesIncludeUsage = drV("SalesIncludeUsage")

            'Get the next maxRecords part in product following fromItem
            Dim swGetPart As New Stopwatch
            swGetPart.Start()
            sqlStr = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
            dt = DataAccess.GetPBSData(sqlStr, "Product", dbLocation).Tables(0)
            fromPart = fromItem
            If maxRecords > 0 AndAlso dt.Rows.Count > maxRecords Then
                toPart = dt.Rows(dt.Rows.Count - 2)("Part")
                endOfFile = False
            Else
                If dt.Rows.Count > 0 Then toPart = dt.Rows(dt.Rows.Count - 1)("Part")
                endOfFile = True
            End If
            swGetPart.Stop()

            ' This uses the same month index and July-to-June window as the DAO version.
            recYYMM = (Year(pbsDate) * 12) + Month(pbsDate)
            startYYMM = recYYMM
            Dim yr, mo, firstYYMM, lastYYMM As Integer
            If Month(pbsDate) > 6 Then
                yr = (Year(pbsDate) * 12) + 7
                mo = startYYMM
                firstYYMM = yr - 12
                lastYYMM = yr - 1
            Else
                yr = ((Year(pbsDate) - 1) * 12) + 7
                mo = startYYMM
                firstYYMM = yr - 12
                lastYYMM = yr - 1
            End If

            'set the open qty and val to the instock qty and val
            sqlStr = "update prodcsgn set openqty= iif(isnull(instkqty),0,instkqty), openval = openqty * iif(isnull(avecost),0,avecost)"
            ' Here the range includes fromPart itself, and the opening value is the opening
            ' quantity times average cost, with nulls counted as zero, not the in-stock value.
            sqlStr &= " where part >='" & Replace(fromPart, "'", "''") & "' and part <='" & Replace(toPart, "'", "''") & "'"

            If DataAccess.UpdateSQL(sqlStr, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return (PBS.errorMessage)
            End If

            ' The left join leaves csgngrph.part null only where a part and area with nonzero
            ' stock has no row for this month and year, so only those rows are added. This fills
            ' only the key columns, so it must run before the update below.
            sqlStr = "insert into csgngrph select prodcsgn.part as part, prodcsgn.area as area," & Month(pbsDate) & " as [month], " & Year(pbsDate) & " as [year]"
            sqlStr &= " from prodcsgn left join csgngrph on (csgngrph.part = prodcsgn.part and csgngrph.area = prodcsgn.area"
            sqlStr &= " and csgngrph.[month]=" & Month(pbsDate) & " and csgngrph.[year] = " & Year(pbsDate) & " )"
            sqlStr &= " where isnull(csgngrph.part) "

            sqlStr &= " and prodcsgn.part >='" & Replace(fromPart, "'", "''") & "' and prodcsgn.part <='" & Replace(toPart, "'", "''") & "'"
            sqlStr &= " and prodcsgn.instkqty<>0 and not isnull(prodcsgn.instkqty)"
            If DataAccess.UpdateSQL(sqlStr, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return (PBS.errorMessage)
            End If

            ' Copies nonzero in-stock quantity into this period's CsgnGrph rows, both those just
            ' inserted and those already present.
            sqlStr = "Update csgngrph inner join prodcsgn on  (csgngrph.part = prodcsgn.part and csgngrph.area = prodcsgn.area"
            sqlStr &= " and csgngrph.[month]=" & Month(pbsDate) & " and csgngrph.[year] = " & Year(pbsDate) & ")"
            sqlStr &= " set csgngrph.instkqty = prodcsgn.instkqty where (not isnull(prodcsgn.instkqty) and prodcsgn.instkqty <>0)"
            sqlStr &= " and prodcsgn.part >='" & Replace(fromPart, "'", "''") & "' and prodcsgn.part <='" & Replace(toPart, "'", "''") & "'"
            If DataAccess.UpdateSQL(sqlStr, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return (PBS.errorMessage)
            End If

            sw.Stop()
            ' As in the DAO version, an empty string marks the final batch.
            If endOfFile Then toPart = ""

            Return (toPart)

        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try


    End Function

End Class
