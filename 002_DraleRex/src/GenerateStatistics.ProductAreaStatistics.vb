' Recalculates per-product, per-area consignment statistics for one batch of parts and writes them
' back to ProdCsgn. The batch covers parts above fromItem up to an end part: either toItem, or a
' part found by reading at most maxRecords parts. When NewPeriodYN is set, GenerateProdCsgnEOM
' runs for the same range before the main pass and GenerateCsgnStat24 runs after it. The main pass
' opens pbs.mdb through DAO and reads ProdCsgn rows and monthly CsgnGrph history rows, both sorted
' by part then area. It walks the two lists side by side, adds up month, financial-year, last-year
' and rolling figures, and stores them in each ProdCsgn row. It returns the end part to continue
' from, an empty string when no parts remain, or a message that starts with "!" when it fails.
Partial Public Class GenerateStatistics

    Public Function GenerateProductAreaStatistics(ByVal dbLocation As String, _
                              ByVal NewPeriodYN As Boolean, _
                              Optional ByVal fromItem As String = "", _
                              Optional ByVal toItem As String = "", _
                              Optional maxRecords As Integer = 0, _
                              Optional ByVal currDate As String = "") As String
        Dim db As DAO.DBEngine = New DAO.DBEngine()
        Dim pbsDb As DAO.Database
        Dim rs, rs2 As DAO.Recordset
        Dim SQL, LastPart, CurrPart As String
        Dim RecordsRead As Integer = 0
        Dim prevDBLocation As String
        Dim pbsdate As Date
        Dim tempEndPart As String = ""
        Dim ConsolidateMinMax, SalesIncludeUsage As Boolean
        Dim Sales24m, FYSal2, FYPur, FYPur2 As Integer
        Dim salMonthDate, thisMonth As Integer
        Dim RunCsgnStat24 As Boolean
        Dim finishedYN As Boolean = False
        Dim results As String

        Try
            Dim sw As New Stopwatch()
            sw.Start()

            ' Takes the first row of the info/businfo query, so only one company setting row is
            ' used for the period date and flags.
            Dim currPeriods As DataRow = DataAccess.GetPBSData _
                        ("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            pbsdate = currPeriods("PbsDate")
            ' For a new period the date moves to the first of the next month, for example
            ' 15/Jun/2024 becomes 01/Jul/2024.
            If NewPeriodYN = True Then
                pbsdate = DateAdd(DateInterval.Month, 1, pbsdate).ToString("01/MMM/yyyy")
            End If
            ' An explicit currDate replaces the derived date, even after the new-period step; an
            ' invalid one returns a "!" message before any database work.
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsdate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            Dim activated999 As Boolean = currPeriods("Activated999")
            RunCsgnStat24 = currPeriods("CsgnYN")
            ConsolidateMinMax = currPeriods("ConsolidateMinMax")
            SalesIncludeUsage = currPeriods("SalesIncludeUsage")

            ' Months are numbered as year*12+month, so consecutive months differ by one across
            ' year ends: Dec 2023 is 24288 and Jan 2024 is 24289.
            salMonthDate = Year(pbsdate) * 12 + Month(pbsdate)
            thisMonth = salMonthDate

            ' The financial year starts in July. For March 2024: Sales24m = 2023*12+7 = 24283 (Jul
            ' 2023), FYSal2 = 24291 (Mar 2024), FYPur2 = 24271 (Jul 2022), FYPur = 24282 (Jun
            ' 2023). For September 2024 the year starts at 2024*12+7 instead.
            If Month(pbsdate) > 6 Then
                Sales24m = Year(pbsdate) * 12 + 7
                FYSal2 = thisMonth
                FYPur2 = Sales24m - 12
                FYPur = Sales24m - 1
            Else
                Sales24m = (Year(pbsdate) - 1) * 12 + 7
                FYSal2 = thisMonth
                FYPur2 = Sales24m - 12
                FYPur = Sales24m - 1
            End If

            If toItem = "" Then
                Dim dsProduct As DataTable
                Dim sw1 As New Stopwatch()
                ' Asks for one part more than maxRecords. A full extra row shows that more parts
                ' remain beyond this batch; fromItem has its quotes doubled for the SQL literal.
                SQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                dsProduct = DataAccess.GetPBSData(SQL, "Product", dbLocation).Tables(0)
                ' No parts above fromItem means there is nothing left to do, which the caller sees
                ' as the finished result.
                If dsProduct.Rows.Count = 0 Then Return ""

                LastPart = fromItem

                ' With maxRecords 100 and 101 rows returned, the batch ends at index 99 (the 100th
                ' part) and stays unfinished; with 100 rows or fewer it ends at the last part and
                ' is finished.
                If maxRecords > 0 AndAlso dsProduct.Rows.Count > maxRecords Then
                    CurrPart = dsProduct.Rows(dsProduct.Rows.Count - 2)("Part")
                    finishedYN = False
                Else
                    CurrPart = dsProduct.Rows(dsProduct.Rows.Count - 1)("Part")
                    finishedYN = True
                End If
            Else
                ' With an explicit range finishedYN stays False, so toItem itself is returned on
                ' success.
                LastPart = fromItem
                CurrPart = toItem
            End If

            If NewPeriodYN Then
                'recalculate ProdCsgn GPs
                results = GenerateProdCsgnEOM(dbLocation, NewPeriodYN, LastPart, CurrPart, maxRecords, currDate)
                ' A "!" result from the end-of-month step is raised as an exception so the Catch
                ' below reports it and ends this batch.
                If Mid(results, 1, 1) = "!" Then
                    Throw New Exception(results)
                End If
            End If

            ' The working directory, and the drive for paths like "C:...", switch to dbLocation so
            ' the relative name pbs.mdb resolves there; both are restored after the recordsets
            ' close.
            prevDBLocation = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            'Open Peach database
            pbsDb = db.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)

            sw.Stop()

            Dim csgnrowvariant As New Object
            Dim csgnrows As Integer = 0
            Dim csgncurrrow As Integer = 0
            Dim csgncurrPart As String = ""
            Dim csgncurrArea As String = ""
            Dim csgnrecordsread As Integer = 0
            Dim csgnSalMTD, csgnUseMTD, csgnSalYTD, csgnUseYTD, csgnSalLY, csgnUseLY As Double
            Dim csgnSalMTDVal, csgnSalYTDVal, csgnSalLYVal, csgnPurQtyMTD, CsgnPurQtYTD, CsgnPurQtLY As Double
            Dim csgnPurValMTD, csgnPurValYTD, csgnPurValLY, csgnPftMTD, csgnPftYTD, csgnPftLY As Double
            Dim csgnPftValMTD, csgnPftValYTD, csgnPftValLY As Double
            Dim grphYear, grphMonth As Integer
            Dim csgnRowsSaved As Integer = 0
            Dim QtyM1, QtyM2, QtyM3, salesqty3m, salesqty6, salesqty9, salesqty12 As Double

            sw.Start()

            ' Only the first batch of a run (empty LastPart) deletes rows whose part matches the
            ' Jet LIKE pattern '\*', so later batches do not repeat it.
            If LastPart = "" Then
                ' remove stargroup records on ProdCsgn for this Product
                SQL = "Delete * from ProdCsgn where part like '\*' "
                DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True)

                ' remove stargroup records on ProdGrph for this Product
                SQL = "Delete * from ProdGrph where part like '\*' "
                DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True)

                sw.Stop()
            End If

            sw.Start()

            Dim strSelect As String
            ' get all areas for this Product
            strSelect = "prodcsgn.Part, prodcsgn.area"
            strSelect += ",SalQtyMtd,UseQtyMtd,SalValMtd,PurQtyMtd,PurValMtd,PftValMtd,PftPcMtd"
            strSelect += ",SalQtyYtd,UseQtyYtd,SalValYtd,PurQtyYtd,PurValYtd,PftValYtd,PftPcYtd"
            strSelect += ",SalQtyLy,UseQtyLy,SalValLy,PurQtyLy,PurValLy,PftValLy,PftPcLy"
            strSelect += ",aveSale,Ave3Month,ave6Month,ave9Month,ave12Month,salQtyM1,salQtyM2,salQtyM3"
            SQL = "Select " & strSelect & " from prodcsgn"
            ' The range excludes LastPart and includes CurrPart, so consecutive batches meet
            ' without overlap when each returned part becomes the next fromItem.
            SQL = SQL & " where prodcsgn.part >'" & Replace(LastPart, "'", "''") & "' and prodcsgn.part <= '" & Replace(CurrPart, "'", "''") & "' "
            SQL = SQL & " order by prodcsgn.part,prodcsgn.area"

            'Get Months Sales Prod table records
            rs = pbsDb.OpenRecordset(SQL)

            sw.Stop()


            sw.Start()
            ' get prodcsgn grph
            SQL = "Select csgngrph.Part, csgngrph.area, [Month],[Year], SalesQty,UsageQty,SalesVal,PurchQty,PurchVal,ProfitVal"
            ' The inner join keeps only history rows that have a ProdCsgn row. Sorting by part
            ' then area matches the ProdCsgn recordset, which the side-by-side walk below depends
            ' on.
            SQL += " from csgngrph inner join prodcsgn on (prodcsgn.part= csgngrph.part and prodcsgn.area = csgngrph.area) "
            ' Keeping years from two before the period year is enough for the earliest window
            ' used: last year's financial year starts at FYPur2, never before July of that year.
            SQL = SQL & " where csgngrph.part >'" & Replace(LastPart, "'", "''") & "' and csgngrph.part <= '" & Replace(CurrPart, "'", "''") & "' and [year] >= " & Year(pbsdate) - 2
            SQL = SQL & " order by csgngrph.part, csgngrph.area"
            rs2 = pbsDb.OpenRecordset(SQL)
            sw.Stop()

            sw.Start()

            ' Without any history rows, no ProdCsgn row is rewritten and their stored figures stay
            ' as they were.
            If rs2.RecordCount > 0 Then
                ' Moving to the last row fills the DAO record count, so GetRows can fetch every
                ' history row into an array indexed (column, row).
                rs2.MoveLast(0)
                rs2.MoveFirst()

                'total rows in table of dataset
                csgnrows = rs2.RecordCount()

                'set DAO recordset to array
                csgnrowvariant = rs2.GetRows(csgnrows)
                'start at first db line
                csgncurrrow = 0
                ' The key pads the part to 20 characters before adding the area, so a string
                ' comparison orders by part and then area. A part over 20 characters gives Space a
                ' negative count and raises an error, which ends the batch through the Catch.
                csgnrecordsread = 0
                'Get name from array
                csgncurrArea = Trim(csgnrowvariant(0, csgncurrrow)) & Space(20 - Len(Trim(csgnrowvariant(0, csgncurrrow)))) & Trim(csgnrowvariant(1, csgncurrrow))

                'Begin Peach month & year traversal

                If rs.RecordCount > 0 Then        ' go thru the table
                    rs.MoveFirst()

                    While (rs.EOF = False)
                        ' The ProdCsgn row's key is built the same way as the history key so the
                        ' two can be compared directly.
                        csgncurrPart = Trim(rs.Fields("Part").Value & "") & Space(20 - Len(Trim(rs.Fields("Part").Value & ""))) & Trim(rs.Fields("Area").Value & "")

                        ' Every total is reset per ProdCsgn row, so a row with no matching history
                        ' in range is saved as zeros.
                        csgnSalMTD = 0
                        csgnUseMTD = 0
                        csgnSalMTDVal = 0
                        csgnPurQtyMTD = 0
                        csgnPurValMTD = 0
                        csgnPftValMTD = 0
                        csgnPftMTD = 0
                        csgnSalYTD = 0
                        csgnUseYTD = 0
                        csgnSalYTDVal = 0
                        CsgnPurQtYTD = 0
                        csgnPurValYTD = 0
                        csgnPftValYTD = 0
                        csgnPftYTD = 0
                        csgnSalLY = 0
                        csgnUseLY = 0
                        csgnSalLYVal = 0
                        CsgnPurQtLY = 0
                        csgnPurValLY = 0
                        csgnPftValLY = 0
                        csgnPftLY = 0
                        QtyM1 = 0
                        QtyM2 = 0
                        QtyM3 = 0
                        salesqty3m = 0
                        salesqty6 = 0
                        salesqty9 = 0
                        salesqty12 = 0

                        ' When the history cursor is already past this row's key, or the history
                        ' key starts with a backslash, the row is left unchanged. Rows reached
                        ' after the history has run out still enter the loop and are saved with
                        ' zero totals.
                        If csgncurrArea > csgncurrPart Or Mid(csgncurrArea, 1, 1) = "\" Then
                        Else
                            ' Advances through history while its key is at or below this row's key
                            ' and adds up only exact matches. It stops on the first later key,
                            ' which is then ready for the next ProdCsgn row, or at the last array
                            ' row.
                            While (csgncurrArea <= csgncurrPart)     'match part & area from array
                                If csgncurrArea = csgncurrPart Then


                                    ' Column 2 holds [Month] and column 3 holds [Year]. The
                                    ' expression grphYear * 12 + grphMonth is therefore
                                    ' year*12+month, on the same scale as salMonthDate.
                                    grphMonth = Val(csgnrowvariant(2, csgncurrrow) & "")
                                    grphYear = Val(csgnrowvariant(3, csgncurrrow) & "")


                                    If grphYear * 12 + grphMonth = salMonthDate Then
                                        csgnSalMTD = csgnSalMTD + Val(csgnrowvariant(4, csgncurrrow) & "") 'update running MTD totals
                                        csgnUseMTD = csgnUseMTD + Val(csgnrowvariant(5, csgncurrrow) & "")
                                        csgnSalMTDVal = csgnSalMTDVal + Val(csgnrowvariant(6, csgncurrrow) & "")
                                        csgnPurQtyMTD = csgnPurQtyMTD + Val(csgnrowvariant(7, csgncurrrow) & "")
                                        csgnPurValMTD = csgnPurValMTD + Val(csgnrowvariant(8, csgncurrrow) & "")
                                        csgnPftValMTD = csgnPftValMTD + Val(csgnrowvariant(9, csgncurrrow) & "")

                                        ' The percentage is recomputed after each addition, so the
                                        ' final value is total profit*100/total sales value, for
                                        ' example 25 on 200 gives 12.5.
                                        If csgnSalMTDVal <> 0 Then    'avoid divisn by 0
                                            csgnPftMTD = csgnPftValMTD * 100 / csgnSalMTDVal
                                        Else
                                            csgnPftMTD = 0
                                        End If
                                    End If
                                    ' Year to date runs from the July that starts the financial
                                    ' year through the period month, inclusive.
                                    If grphYear * 12 + grphMonth >= Sales24m And grphYear * 12 + grphMonth <= FYSal2 Then 'financial year to date
                                        csgnSalYTD = csgnSalYTD + Val(csgnrowvariant(4, csgncurrrow) & "")
                                        csgnUseYTD = csgnUseYTD + Val(csgnrowvariant(5, csgncurrrow) & "")
                                        csgnSalYTDVal = csgnSalYTDVal + Val(csgnrowvariant(6, csgncurrrow) & "")
                                        CsgnPurQtYTD = CsgnPurQtYTD + Val(csgnrowvariant(7, csgncurrrow) & "")
                                        csgnPurValYTD = csgnPurValYTD + Val(csgnrowvariant(8, csgncurrrow) & "")
                                        csgnPftValYTD = csgnPftValYTD + Val(csgnrowvariant(9, csgncurrrow) & "")
                                        If csgnSalYTDVal <> 0 Then    'avoid divisn by 0
                                            csgnPftYTD = csgnPftValYTD * 100 / csgnSalYTDVal
                                        Else
                                            csgnPftYTD = 0
                                        End If
                                    End If
                                    ' Last year is the whole previous financial year, July to
                                    ' June, for example 24271 to 24282 when the period is March
                                    ' 2024.
                                    If grphYear * 12 + grphMonth >= FYPur2 And grphYear * 12 + grphMonth <= FYPur Then 'FY ending last year
                                        csgnSalLY = csgnSalLY + Val(csgnrowvariant(4, csgncurrrow) & "")
                                        csgnUseLY = csgnUseLY + Val(csgnrowvariant(5, csgncurrrow) & "")
                                        csgnSalLYVal = csgnSalLYVal + Val(csgnrowvariant(6, csgncurrrow) & "")
                                        CsgnPurQtLY = CsgnPurQtLY + Val(csgnrowvariant(7, csgncurrrow) & "")
                                        csgnPurValLY = csgnPurValLY + Val(csgnrowvariant(8, csgncurrrow) & "")
                                        csgnPftValLY = csgnPftValLY + Val(csgnrowvariant(9, csgncurrrow) & "")
                                        If csgnSalLYVal <> 0 Then    'avoid divisn by 0
                                            csgnPftLY = csgnPftValLY * 100 / csgnSalLYVal
                                        Else
                                            csgnPftLY = 0
                                        End If
                                    End If

                                    ' M1 to M3 are the sales quantities of the first, second and
                                    ' third month before the period month. They are assigned, not
                                    ' added, so a second history row for the same month replaces
                                    ' the first.
                                    If grphYear * 12 + grphMonth = salMonthDate - 1 Then
                                        QtyM1 = Val(csgnrowvariant(4, csgncurrrow) & "")
                                    End If

                                    If grphYear * 12 + grphMonth = salMonthDate - 2 Then
                                        QtyM2 = Val(csgnrowvariant(4, csgncurrrow) & "")
                                    End If

                                    If grphYear * 12 + grphMonth = salMonthDate - 3 Then
                                        QtyM3 = Val(csgnrowvariant(4, csgncurrrow) & "")
                                    End If

                                    ' The rolling windows exclude the period month. For March 2024
                                    ' (24291), the 3-month window is 24288 to 24290, Dec 2023 to
                                    ' Feb 2024.
                                    If grphYear * 12 + grphMonth >= salMonthDate - 3 And grphYear * 12 + grphMonth < salMonthDate Then
                                        salesqty3m = salesqty3m + Val(csgnrowvariant(4, csgncurrrow) & "")
                                    End If

                                    If grphYear * 12 + grphMonth >= salMonthDate - 6 And grphYear * 12 + grphMonth < salMonthDate Then
                                        salesqty6 = salesqty6 + Val(csgnrowvariant(4, csgncurrrow) & "")
                                    End If

                                    If grphYear * 12 + grphMonth >= salMonthDate - 9 And grphYear * 12 + grphMonth < salMonthDate Then
                                        salesqty9 = salesqty9 + Val(csgnrowvariant(4, csgncurrrow) & "")
                                    End If

                                    If grphYear * 12 + grphMonth >= salMonthDate - 12 And grphYear * 12 + grphMonth < salMonthDate Then
                                        salesqty12 = salesqty12 + Val(csgnrowvariant(4, csgncurrrow) & "")
                                    End If

                                    csgnrecordsread = csgnrecordsread + 1
                                End If

                                If csgncurrrow < csgnrows - 1 Then
                                    csgncurrrow += 1
                                    csgncurrArea = Trim(csgnrowvariant(0, csgncurrrow)) & Space(20 - Len(Trim(csgnrowvariant(0, csgncurrrow)))) & Trim(csgnrowvariant(1, csgncurrrow))
                                Else
                                    Exit While
                                End If
                            End While
                            ' save totals to prodcsgn
                            PBS.EditRec(rs)
                            rs.Fields("SalQtyMTD").Value = csgnSalMTD
                            rs.Fields("UseQtyMTD").Value = csgnUseMTD
                            rs.Fields("SalValMTD").Value = csgnSalMTDVal
                            rs.Fields("PurQtyMTD").Value = csgnPurQtyMTD
                            rs.Fields("PurValMTD").Value = csgnPurValMTD
                            rs.Fields("PftValMTD").Value = csgnPftValMTD
                            rs.Fields("PftPcMTD").Value = csgnPftMTD
                            rs.Fields("SalQtyYTD").Value = csgnSalYTD
                            rs.Fields("UseQtyYTD").Value = csgnUseYTD
                            rs.Fields("SalValYTD").Value = csgnSalYTDVal
                            rs.Fields("PurQtyYTD").Value = CsgnPurQtYTD
                            rs.Fields("PurValYTD").Value = csgnPurValYTD
                            rs.Fields("PftValYTD").Value = csgnPftValYTD
                            rs.Fields("PftPcYTD").Value = csgnPftYTD
                            rs.Fields("SalQtyLY").Value = csgnSalLY
                            rs.Fields("UseQtyLY").Value = csgnUseLY
                            rs.Fields("SalValLY").Value = csgnSalLYVal
                            rs.Fields("PurQtyLY").Value = CsgnPurQtLY
                            rs.Fields("PurValLY").Value = csgnPurValLY
                            rs.Fields("PftValLY").Value = csgnPftValLY
                            rs.Fields("PftPcLY").Value = csgnPftLY
                            rs.Fields("SalQtyM1").Value = QtyM1
                            rs.Fields("SalQtyM2").Value = QtyM2
                            rs.Fields("SalQtyM3").Value = QtyM3
                            ' AveSale and Ave12Month both hold the 12-month sum divided by 12, and
                            ' each average divides by the full window length even when fewer
                            ' months have history.
                            rs.Fields("AveSale").Value = salesqty12 / 12
                            rs.Fields("Ave3Month").Value = salesqty3m / 3
                            rs.Fields("Ave6Month").Value = salesqty6 / 6
                            rs.Fields("Ave9Month").Value = salesqty9 / 9
                            rs.Fields("Ave12Month").Value = salesqty12 / 12


                            PBS.UpdateRec(rs)

                        End If

                        rs.MoveNext()
                        csgnRowsSaved = csgnRowsSaved + 1
                        If csgnRowsSaved Mod 100 = 0 Then
                            csgnRowsSaved = csgnRowsSaved
                        End If

                    End While
                End If

            End If
            rs.Close()
            rs2.Close()
            pbsDb.Close()
            sw.Stop()

            ' Restores the directory and drive saved before the database was opened.
            ChDir(prevDBLocation)
            If Mid(prevDBLocation, 2, 1) = ":" Then ChDrive(Mid(prevDBLocation, 1, 1))

            ' Runs the 24-month step only after this pass has closed its recordsets, so it sees
            ' the saved totals for the same part range.
            If NewPeriodYN Then
                'Update ProdCsgn SF stats
                results = GenerateCsgnStat24(dbLocation, NewPeriodYN, LastPart, CurrPart, maxRecords, currDate)
                If Mid(results, 1, 1) = "!" Then
                    Throw New Exception(results)
                End If
            End If
            ' An empty result tells the caller no parts remain; otherwise the returned part is
            ' passed back as fromItem for the next batch.
            If finishedYN Then CurrPart = ""
            Return CurrPart
        Catch ex As Exception
            ' Passes the DAO objects and the saved directory to releaseQuietly, then returns the
            ' message with a leading "!", which callers use to tell an error from a part name.
            releaseQuietly(pbsDb, prevDBLocation, rs, rs2)
            Return "!" & ex.Message
        End Try

    End Function 'GenerateProductAreaStatistics



End Class
