' Recomputes each product's sales, usage, purchase and profit totals for the current month, the
' July-to-June year to date and the year before it, plus rolling usage averages, and writes them
' back to PRODUCT from the monthly PRODGRPH history. Work runs in batches of part codes: with no
' toItem, a query picks up to maxRecords parts after fromItem, and the function returns the last
' part handled so the caller can pass it back as the next fromItem, or an empty string once the
' final batch is done. Helper generators run around the main update: the month-end step before it,
' and the 24-period and area-quantity steps after it. Each helper's "!"-prefixed result is
' rethrown, so every failure comes back as "!" plus a message. The working directory and drive are
' switched to the database folder while pbs.mdb is open and are restored on the normal path.
Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Generates the statistics for the PRODUCT table
    ''' </summary>
    Public Function GenerateProductStatistics(ByVal dbLocation As String, NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String

        ' The DAO engine is used only for the write pass; the settings and part-list reads go
        ' through DataAccess.GetPBSData instead.
        Dim dbEngine As New DAO.DBEngine
        Dim pbsDatabase As DAO.Database
        Dim prod As DAO.Recordset, prodGrph As DAO.Recordset
        Dim PbsDate As Date
        ' results holds each helper generator's reply, which is checked for a leading "!" before
        ' going on.
        Dim results As String = "", rtnMsg As String
        ' currLoc keeps the working directory in effect before the ChDir to dbLocation, so it can
        ' be put back afterwards.
        Dim currLoc As String = "", counter As Integer = 0
        Dim lastPart As String = ""
        Dim strSQL As String = ""
        Dim selFields As String = ""
        Dim fromPart As String = "", toPart As String = ""
        ' Set True when the part query returns no extra row, which makes the function return an
        ' empty string meaning no batches remain.
        Dim lastBatch As Boolean = False

        ' In the caller's part codes, "^" becomes "&" and "`" becomes "<" before they are used in
        ' any SQL.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try
            Dim sw As New Stopwatch
            sw.Start()

            Dim row As DataRow

            ' This is the class field Me.strSQL, separate from the local strSQL used by the later
            ' queries; only Rows(0) of the joined settings tables is read.
            Me.strSQL = "Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,LastGenerated from info,pbsinfo,businfo"
            row = DataAccess.GetPBSData(Me.strSQL, "Info", dbLocation).Tables(0).Rows(0)

            PbsDate = CDate(row("PbsDate"))
            ' A new period moves to the first day of the following month; for example, 15 Mar 2024
            ' is formatted as "01/Apr/2024" and becomes 1 Apr 2024.
            If NewPeriodYN Then PbsDate = CDate(DateAdd(DateInterval.Month, 1, PbsDate).ToString("01/MMM/yyyy"))

            ' If the date is sent through, use that - can generate statistics for a period other than pbs.date (for historical purposes; indended for testing purposes only)
            If currDate > "" Then
                ' A non-empty currDate replaces even the new-period date, and an unparseable one
                ' returns before anything is written.
                If IsDate(currDate) Then   ' change PBS date
                    PbsDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim monVar As Integer = DateAndTime.Month(PbsDate)
            Dim yearVar As Integer = Year(PbsDate)

            Dim acty999 As Boolean = CBool(row("Activated999"))
            ' Decides whether GenerateProductAreaQty runs after the PRODUCT update.
            Dim CsgnYN As Boolean = CBool(row("CsgnYN"))
            Dim ConsolidateMM As Boolean = CBool(row("ConsolidateMinMax"))
            Dim SalIncUse As Boolean = CBool(row("SalesIncludeUsage"))

            ' Months become one integer, year*12+month, so periods compare across year ends; March
            ' 2024 gives 2024*12+3 = 24291.
            Dim dateThisMonth As Integer = Year(PbsDate) * 12 + DateAndTime.Month(PbsDate)

            Dim dateThisYear As Integer = dateThisMonth
            Dim dateThisYearFrom As Integer
            Dim dateThisYearTo As Integer
            Dim dateLastYearFrom As Integer
            Dim dateLastYearTo As Integer

            ' The year runs July to June; for March 2024 this year spans 24283 (July 2023) to
            ' 24291, and last year spans 24271 (July 2022) to 24282 (June 2023); for August 2024
            ' this year starts at 24295.
            If Month(PbsDate) > 6 Then
                dateThisYearFrom = Year(PbsDate) * 12 + 7
                dateThisYearTo = dateThisYear
                dateLastYearFrom = dateThisYearFrom - 12
                dateLastYearTo = dateThisYearFrom - 1
            Else
                dateThisYearFrom = (Year(PbsDate) - 1) * 12 + 7
                dateThisYearTo = dateThisYear
                dateLastYearFrom = dateThisYearFrom - 12
                dateLastYearTo = dateThisYearFrom - 1
            End If

            If toItem = "" Then
                Dim swPN As New Stopwatch
                ' Asking for maxRecords+1 rows lets the extra row show whether more parts remain;
                ' with maxRecords 0 every part after fromItem is read, and quotes are doubled so
                ' part codes cannot break the SQL string.
                strSQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & fromItem.Replace("'", "''") & "' order by part"
                Dim pdt As DataTable = DataAccess.GetPBSData(strSQL, "Product", dbLocation).Tables(0)
                fromPart = fromItem

                ' Last part is second last record...!
                If maxRecords > 0 AndAlso pdt.Rows.Count > maxRecords Then
                    ' For example, maxRecords 100 and 101 rows gives toPart from index 99, the
                    ' 100th part; the 101st only proves another batch is needed.
                    toPart = pdt.Rows(pdt.Rows.Count - 2)("Part")
                    lastBatch = False
                Else
                    ' When no extra row comes back this is the final batch, and the True flag
                    ' makes the function return an empty string rather than a start point. With no
                    ' parts after fromItem the range is empty.
                    If pdt.Rows.Count > 0 Then toPart = pdt.Rows(pdt.Rows.Count - 1)("Part")
                    lastBatch = True
                End If
            Else
                ' With an explicit range, lastBatch stays False, so toItem itself is returned.
                fromPart = fromItem
                toPart = toItem
            End If

            sw.Stop()

            ' prodGrphArr receives the DAO GetRows result, a two-dimensional array indexed (field,
            ' row).
            Dim prodGrphArr As Object, prodGrphCount As Integer = 0
            Dim prodGrphRow As Integer = 0
            Dim prodGrphPart As String = "", currPart As String = ""
            Dim ctr As Integer = 0
            Dim grphMonth As Integer, grphYear As Integer
            Dim salQtyTM As Double = 0
            Dim salQtyTY As Double = 0
            Dim salQtyLY As Double = 0
            Dim salValTM As Double = 0
            Dim salValTY As Double = 0
            Dim salValLY As Double = 0

            Dim useQtyTM As Double = 0
            Dim useQtyTY As Double = 0
            Dim useQtyLY As Double = 0

            Dim purQtyTM As Double = 0
            Dim purQtyTY As Double = 0
            Dim purQtyLY As Double = 0
            Dim purValTM As Double = 0
            Dim purValTY As Double = 0
            Dim purValLY As Double = 0
            Dim profValTM As Double = 0
            Dim profValTY As Double = 0
            Dim profValLY As Double = 0
            Dim profPctTM As Double = 0
            Dim profPctTY As Double = 0
            Dim profPctLY As Double = 0
            Dim ave3 As Double = 0
            Dim ave6 As Double = 0
            Dim ave9 As Double = 0
            Dim ave12 As Double = 0
            Dim prevMonth As Double = 0
            Dim prevMonth2 As Double = 0
            Dim prevMonth3 As Double = 0

            ' Ensure that the End of PBSMonth math has been done...

            If NewPeriodYN Then
                ' The month-end step runs on the same part range before PRODGRPH is read, and a
                ' "!" reply aborts through the Catch before this function changes any PRODUCT
                ' record.
                results = GenerateProductEOM(dbLocation, NewPeriodYN, fromPart, toPart, maxRecords, currDate)
                If Mid(results, 1, 1) = "!" Then Throw New Exception(results)
            End If

            currLoc = CurDir()           ' get current directory
            ChDir(dbLocation)

            ' The drive is switched only for paths such as "C:\...", so that the relative name
            ' "pbs.mdb" resolves inside dbLocation.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            pbsDatabase = dbEngine.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)


            sw.Start()

            Dim flds As String

            flds = "Part"
            flds = flds & ",SalQtyMtd,UseQtyMtd,SalValMtd,PurQtyMtd,PurValMtd,PftValMtd,PftPcMtd"
            flds = flds & ",SalQtyYtd,UseQtyYtd,SalValYtd,PurQtyYtd,PurValYtd,PftValYtd,PftPcYtd"
            flds = flds & ",SalQtyLy,UseQtyLy,SalValLy,PurQtyLy,PurValLy,PftValLy,PftPcLy"
            flds = flds & ",aveSale,Ave3Month,ave6Month,ave9Month,ave12Month"

            ' The range excludes fromPart and includes toPart, matching the "part >" of the batch
            ' query, so a part returned as the next start point is not processed twice; ordering
            ' by part is needed for the merge walk below.
            strSQL = "Select " & flds & " from Product where part >'" & fromPart.Replace("'", "''") & "' and part <= '" & toPart.Replace("'", "''") & "' order by part"
            prod = pbsDatabase.OpenRecordset(strSQL)

            strSQL = "Select ProdGrph.Part,[Month],[Year], SalesQty,UsageQty,SalesVal,PurchQty,PurchVal,ProfitVal from Prodgrph"
            strSQL = strSQL & " left join product on product.part = prodgrph.part"
            ' History is limited to years from two before PbsDate's year, which covers the
            ' earliest month any window needs: last year can begin in July two years back.
            strSQL = strSQL & " where  Prodgrph.part >'" & fromPart.Replace("'", "''") & "' and Prodgrph.part <= '" & toPart.Replace("'", "''") & "' and [year] >= " & Year(PbsDate) - 2

            strSQL = strSQL & " order by prodgrph.part"
            prodGrph = pbsDatabase.OpenRecordset(strSQL)

            ' With no history rows in the range, no PRODUCT record is touched and control goes
            ' straight to closing.
            If prodGrph.RecordCount > 0 Then
                prodGrph.MoveLast()       ' force recordcount to obtain the correct (and ALL) number of records
                prodGrph.MoveFirst()

                prodGrphCount = prodGrph.RecordCount
                ' GetRows loads every row at once; field index 0 is Part, 1 Month, 2 Year and 3 to
                ' 8 the value columns in SELECT order.
                prodGrphArr = prodGrph.GetRows(prodGrphCount)

                ' This gets the first group, i.e. the data for the FIRST part that has been read in for PRODGRPH
                prodGrphRow = 0
                ctr = 0
                ' prodGrphRow is a cursor that only moves forward through the array across all
                ' products and is never rewound.
                prodGrphPart = Trim(prodGrphArr(0, prodGrphRow))

                Dim bRead As Boolean = False

                If prod.RecordCount > 0 Then
                    prod.MoveFirst()
                    ' The loop is a merge join: products and history are both sorted by part, and
                    ' each product consumes its own history rows, leaving the cursor on the first
                    ' row with a larger part.
                    Do Until prod.EOF
                        currPart = Trim(prod.Fields("Part").Value & "")

                        bRead = True

                        If bRead Then

                            ' The totals are reset for each product, so a product's figures come
                            ' only from its own history rows.
                            salQtyTM = 0
                            salQtyTY = 0
                            salQtyLY = 0
                            useQtyTM = 0
                            useQtyTY = 0
                            useQtyLY = 0
                            salValTM = 0
                            salValTY = 0
                            salValLY = 0
                            purQtyTM = 0
                            purQtyTY = 0
                            purQtyLY = 0
                            purValTM = 0
                            purValTY = 0
                            purValLY = 0
                            profValTM = 0
                            profValTY = 0
                            profValLY = 0
                            profPctTM = 0
                            profPctTY = 0
                            profPctLY = 0
                            prevMonth = 0
                            prevMonth2 = 0
                            prevMonth3 = 0
                            ave3 = 0
                            ave6 = 0
                            ave9 = 0
                            ave12 = 0
                            ctr = 0

                            ' A product with no history rows keeps the values already stored in
                            ' PRODUCT, because no edit is made.
                            If prodGrphPart > currPart Then
                                ' Nothing in PRODGRPH for THIS part so we cannot update anything in the PRODUCT table
                            Else
                                ' For example, history parts A, A, C against products A, B, C: A
                                ' sums two rows and stops at C; B is skipped because C > B; C
                                ' takes its row and then leaves through the end-of-array exit.
                                Do Until prodGrphPart > currPart
                                    If prodGrphPart = currPart Then
                                        ' There is data in PRODGRP for this product, so read it
                                        grphMonth = Val(prodGrphArr(1, prodGrphRow) & "")
                                        grphYear = Val(prodGrphArr(2, prodGrphRow) & "")

                                        ' grphMonth and grphYear hold the Month and Year
                                        ' columns, turned into the same month index as
                                        ' dateThisMonth.
                                        If grphYear * 12 + grphMonth = dateThisMonth Then
                                            salQtyTM = salQtyTM + Val(prodGrphArr(3, prodGrphRow) & "")
                                            useQtyTM = useQtyTM + Val(prodGrphArr(4, prodGrphRow) & "")
                                            salValTM = salValTM + Val(prodGrphArr(5, prodGrphRow) & "")
                                            purQtyTM = purQtyTM + Val(prodGrphArr(6, prodGrphRow) & "")
                                            purValTM = purValTM + Val(prodGrphArr(7, prodGrphRow) & "")
                                            profValTM = profValTM + Val(prodGrphArr(8, prodGrphRow) & "")
                                            ' The percentage is recomputed after each addition, so
                                            ' it ends as total profit over total sales value;
                                            ' profit 25 on sales 200 gives 12.5, and zero sales
                                            ' gives 0 rather than a division error.
                                            If salValTM <> 0 Then profPctTM = profValTM * 100 / salValTM Else profPctTM = 0
                                        End If


                                        ' This window includes the current month, so the
                                        ' month-to-date figures are also counted in the
                                        ' year-to-date ones.
                                        If grphYear * 12 + grphMonth >= dateThisYearFrom And grphYear * 12 + grphMonth <= dateThisYearTo Then
                                            salQtyTY = salQtyTY + Val(prodGrphArr(3, prodGrphRow) & "")
                                            useQtyTY = useQtyTY + Val(prodGrphArr(4, prodGrphRow) & "")
                                            salValTY = salValTY + Val(prodGrphArr(5, prodGrphRow) & "")
                                            purQtyTY = purQtyTY + Val(prodGrphArr(6, prodGrphRow) & "")
                                            purValTY = purValTY + Val(prodGrphArr(7, prodGrphRow) & "")
                                            profValTY = profValTY + Val(prodGrphArr(8, prodGrphRow) & "")
                                            If salValTY <> 0 Then profPctTY = profValTY * 100 / salValTY Else profPctTY = 0
                                        End If

                                        If grphYear * 12 + grphMonth >= dateLastYearFrom And grphYear * 12 + grphMonth <= dateLastYearTo Then
                                            salQtyLY = salQtyLY + Val(prodGrphArr(3, prodGrphRow) & "")
                                            useQtyLY = useQtyLY + Val(prodGrphArr(4, prodGrphRow) & "")
                                            salValLY = salValLY + Val(prodGrphArr(5, prodGrphRow) & "")
                                            purQtyLY = purQtyLY + Val(prodGrphArr(6, prodGrphRow) & "")
                                            purValLY = purValLY + Val(prodGrphArr(7, prodGrphRow) & "")
                                            profValLY = profValLY + Val(prodGrphArr(8, prodGrphRow) & "")
                                            If salValLY <> 0 Then profPctLY = profValLY * 100 / salValLY Else profPctLY = 0
                                        End If

                                        ' If there is more that one record for the same part, make sure special fields are still available...
                                        If grphYear * 12 + grphMonth = dateThisMonth - 1 Then prevMonth = Val(prodGrphArr(4, prodGrphRow) & "")
                                        If grphYear * 12 + grphMonth = dateThisMonth - 2 Then prevMonth2 = Val(prodGrphArr(4, prodGrphRow) & "")
                                        If grphYear * 12 + grphMonth = dateThisMonth - 3 Then prevMonth3 = Val(prodGrphArr(4, prodGrphRow) & "")
                                        ' The rolling windows stop before the current month; for
                                        ' March 2024 (24291), ave3 sums usage for 24288 to 24290,
                                        ' which is December 2023 to February 2024.
                                        If grphYear * 12 + grphMonth >= dateThisMonth - 3 And grphYear * 12 + grphMonth < dateThisMonth Then ave3 = ave3 + Val(prodGrphArr(4, prodGrphRow) & "")
                                        If grphYear * 12 + grphMonth >= dateThisMonth - 6 And grphYear * 12 + grphMonth < dateThisMonth Then ave6 = ave6 + Val(prodGrphArr(4, prodGrphRow) & "")
                                        If grphYear * 12 + grphMonth >= dateThisMonth - 9 And grphYear * 12 + grphMonth < dateThisMonth Then ave9 = ave9 + Val(prodGrphArr(4, prodGrphRow) & "")
                                        If grphYear * 12 + grphMonth >= dateThisMonth - 12 And grphYear * 12 + grphMonth < dateThisMonth Then ave12 = ave12 + Val(prodGrphArr(4, prodGrphRow) & "")

                                        ' ctr counts the matched history rows; zero means nothing
                                        ' is written for this product.
                                        ctr = ctr + 1
                                    End If
                                    ' At the last array row the loop exits with the cursor left on
                                    ' that row, so any later product finds no further matches.
                                    If prodGrphRow < prodGrphCount - 1 Then
                                        ' There is more than 1 group of PRODGRPH for a product, so need to read the next record...
                                        prodGrphRow = prodGrphRow + 1
                                        prodGrphPart = Trim(prodGrphArr(0, prodGrphRow))
                                    Else
                                        ' Exit if at end of PRODGRPH entries
                                        Exit Do
                                    End If
                                Loop

                                If ctr > 0 Then
                                ' All field writes for the current prod row are made between
                                ' PBS.EditRec and PBS.UpdateRec.
                                PBS.EditRec(prod)
                                prod.Fields("SalQtyMTD").Value = salQtyTM
                                prod.Fields("UseQtyMTD").Value = useQtyTM
                                prod.Fields("SalValMTD").Value = salValTM
                                prod.Fields("PurQtyMTD").Value = purQtyTM
                                prod.Fields("PurValMTD").Value = purValTM
                                prod.Fields("PftValMTD").Value = profValTM
                                prod.Fields("PftPcMTD").Value = profPctTM

                                prod.Fields("SalQtyYTD").Value = salQtyTY
                                prod.Fields("UseQtyYTD").Value = useQtyTY
                                prod.Fields("SalValYTD").Value = salValTY
                                prod.Fields("PurQtyYTD").Value = purQtyTY
                                prod.Fields("PurValYTD").Value = purValTY
                                prod.Fields("PftValYTD").Value = profValTY
                                prod.Fields("PftPcYTD").Value = profPctTY

                                prod.Fields("SalQtyLY").Value = salQtyLY
                                prod.Fields("UseQtyLY").Value = useQtyLY
                                prod.Fields("SalValLY").Value = salValLY
                                prod.Fields("PurQtyLY").Value = purQtyLY
                                prod.Fields("PurValLY").Value = purValLY
                                prod.Fields("PftValLY").Value = profValLY
                                prod.Fields("PftPcLY").Value = profPctLY

                                ' Each sum is divided by a fixed month count, so missing months
                                ' count as zero; 30 units over three months gives Ave3Month 10,
                                ' and AveSale always equals Ave12Month.
                                prod.Fields("AveSale").Value = ave12 / 12
                                prod.Fields("Ave3Month").Value = ave3 / 3
                                prod.Fields("Ave6Month").Value = ave6 / 6
                                prod.Fields("Ave9Month").Value = ave9 / 9
                                prod.Fields("Ave12Month").Value = ave12 / 12

                                PBS.UpdateRec(prod)
                                End If

                            End If

                        End If

                        ' MoveNext runs for every product, whether or not it had history.
                        prod.MoveNext()

                        counter = counter + 1
                        If counter Mod 100 = 0 Then counter = counter

                    Loop

                End If
            End If

            ' The recordsets and database are closed before the working directory is restored.
            prod.Close()
            prodGrph.Close()
            pbsDatabase.Close()

            sw.Stop()
            ChDir(currLoc)

            If Mid(currLoc, 2, 1) = ":" Then
                ChDrive(Mid(currLoc, 1, 1))
            End If

            If NewPeriodYN Then
                ' The 24-period step runs only when a new period starts, after the PRODUCT totals
                ' are written.
                results = GenerateProdStat24(dbLocation, NewPeriodYN, fromPart, toPart, maxRecords, currDate)
                If Mid(results, 1, 1) = "!" Then Throw New Exception(results)
            End If


            If CsgnYN Then
                ' The area-quantity step runs on every call while the CsgnYN setting is on,
                ' whether or not a new period starts.
                results = GenerateProductAreaQty(dbLocation, NewPeriodYN, fromPart, toPart, maxRecords, currDate)
                If Mid(results, 1, 1) = "!" Then Throw New Exception(results)
            End If

            If lastBatch Then toPart = ""

            ' A caller loops by passing each returned part back as fromItem until an empty string
            ' comes back; any string starting with "!" is an error instead.
            Return toPart   ' return the PART that will be the next start point (if this is NOT for ALL products

        Catch ex As Exception
            ' Handles still unset when an early step fails, such as the settings read, reach
            ' releaseQuietly as Nothing, along with the saved directory.
            releaseQuietly(pbsDatabase, currLoc, prod, prodGrph)
            Return "!" & ex.Message
        End Try

    End Function


End Class
