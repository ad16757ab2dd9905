' Rebuilds the month-to-date, year-to-date and last-year sales, profit, purchase and usage totals
' in prodcsgn for one alphabetical range of parts, one row per part and area. It copies a scratch
' database, resolves the period date, and picks the part range either from the caller or by paging
' through product. It then runs GenerateProdCsgnEOMSQL, zeroes the range's totals, and sums
' csgngrph history into tmpProduct in the scratch database. Those sums are joined back into
' prodcsgn, and GenerateCsgnStat24SQL runs afterwards when a new period is being opened.
Imports System.IO
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Partial Public Class GenerateStatistics
    ''' <summary>
    ''' Returns "" when the paged range reached the last product, otherwise the last part handled,
    ''' so the caller can pass it back as fromItem for the next batch; any result starting with "!"
    ''' is an error.
    ''' </summary>
    Public Function GenerateProductAreaStatisticsSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, _
                                                     Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, _
                                                     Optional currDate As String = "") As String
        Try
            Dim ssql As String = ""
            Dim ssqlProd As String = ""
            Dim fromProd As String = ""
            Dim toProd As String = ""
            Dim allWasRead As Boolean = False
            Dim SalesIncludeUsage As Boolean = False

            Dim watch As New Stopwatch()
            watch.Start()

            ' copy the temp sql file to be used
            While copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success"
                ' The loop body returns at once, so the While acts as a single check: a failed
                ' copy of pbzsql.mdb to pbssql.mdb ends the run and returns errorMessage
                ' unchanged.
                Return errorMessage
            End While

            Dim periodDate As Date
            Dim active999 As Boolean
            'get pbs date and whether the 999 is activated
            With DataAccess.GetPBSData("Select pbsdate, activated999,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
                ' Reads row 0 of the info/businfo query for the current period date and the
                ' SalesIncludeUsage switch that decides how sales quantities are summed below.
                periodDate = .Item("PbsDate")
                ' Moves on one month and snaps to the first of that month, e.g. 15/Mar/2024
                ' becomes 01/Apr/2024.
                If NewPeriodYN = True Then periodDate = DateAdd(DateInterval.Month, 1, periodDate).ToString("01/MMM/yyyy")
                ' A non-empty currDate overrides both the stored and the advanced date, but only
                ' if IsDate accepts it; otherwise the run stops before anything is written.
                If currDate > "" Then
                    If IsDate(currDate) Then
                        periodDate = currDate
                    Else
                        Return "! Incorrect date format: " & currDate
                    End If
                End If
                active999 = .Item("Activated999")
                SalesIncludeUsage = .Item("SalesIncludeUsage")
            End With

            ' With no toItem the batch is at most maxRecords parts after fromItem. One extra row
            ' is fetched so that a full page can be told apart from the last page.
            If toItem = "" Then
                ' Part is compared with a strict greater-than here, so fromItem itself is left out
                ' of this lookup; quotes in fromItem are doubled to keep the literal intact.
                ssqlProd = "select top " & Str(maxRecords + 1) & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim tblProduct As DataTable = DataAccess.GetPBSData(ssqlProd, "Product", dbLocation).Tables(0)
                fromProd = fromItem
                ' E.g. maxRecords 100 returning 101 rows: toProd is row 99, the 100th part, and
                ' more remain. Returning 100 or fewer rows means this page reaches the end.
                If tblProduct.Rows.Count > maxRecords Then
                    toProd = tblProduct.Rows(tblProduct.Rows.Count - 2).Item("Part")
                    allWasRead = False
                Else
                    ' If no part follows fromItem, the index is -1 and the exception is caught
                    ' below and returned as a "!" message.
                    toProd = tblProduct.Rows(tblProduct.Rows.Count - 1).Item("Part")
                    allWasRead = True
                End If
            Else
                fromProd = fromItem
                toProd = toItem
            End If

            ' Escaped copies are used only inside SQL text; the raw values are still passed to the
            ' helper routines.
            Dim sqlFromProd As String = Replace(fromProd, "'", "''")
            Dim sqlToProd As String = Replace(toProd, "'", "''")

            Dim sMsg As String
            ' This runs before the totals here are rebuilt, over the same range; a "!" reply is
            ' rethrown so the catch returns it.
            sMsg = GenerateProdCsgnEOMSQL(dbLocation, NewPeriodYN, fromProd, toProd, maxRecords, currDate)
            If Mid(sMsg, 1, 1) = "!" Then Throw New Exception(sMsg)

            ' All eighteen totals in the range are cleared first, because the later join only
            ' updates part/area rows that have csgngrph history in the window; all other rows
            ' would keep old figures.
            ssql = "update prodcsgn set salvalmtd=0,salvalytd=0,salvally=0,pftvalmtd=0,pftvalytd=0,pftvally=0,purvalmtd=0,purvalytd=0,purvally=0"
            ssql += ",salqtymtd=0,salqtyytd=0,salqtyly=0,useqtymtd=0,useqtyytd=0,useqtyly=0,purqtymtd=0,purqtyytd=0,purqtyly=0"
            ssql = ssql & " where part >='" & sqlFromProd & "' and part <='" & sqlToProd & "'"
            While DataAccess.UpdateSQL(ssql, dbLocation, "pbs.mdb", "", True) <> "Success"
                Return errorMessage
            End While

            ' Months are counted as year*12+month, so the period month and each csgngrph row
            ' become one comparable integer.
            Dim oneYearBefore As Integer = Year(periodDate) * 12 + Month(periodDate)
            Dim currentYear As Integer = oneYearBefore

            Dim currentMonth As Integer
            Dim startYear, endYear, lastYearEnd As Integer
            ' The year runs from July. For March 2024 the period index is 24291 and the YTD span
            ' is 24283 to 24291 (Jul 2023 to Mar 2024). Last year covers 24271 to 24282 (Jul 2022
            ' to Jun 2023).
            If Month(periodDate) > 6 Then
                currentMonth = Year(periodDate) * 12 + 7
                startYear = currentYear
                endYear = currentMonth - 12
                lastYearEnd = currentMonth - 1
            Else
                currentMonth = (Year(periodDate) - 1) * 12 + 7
                startYear = currentYear
                endYear = currentMonth - 12
                lastYearEnd = currentMonth - 1
            End If

            ' Each column is a conditional SUM over csgngrph rows grouped by part and area. Nulls
            ' count as 0, and the result is appended to tmpProduct in the scratch database.
            ssql = " INSERT INTO [pbssql].tmpProduct SELECT part AS part, area"
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & oneYearBefore & " and isnull(csgngrph.salesval)=false,csgngrph.salesval,0)) AS [salvalmtd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth & " and csgngrph.[month]+csgngrph.[year]*12<= " & startYear & " and isnull(csgngrph.salesval)=false,csgngrph.salesval,0)) AS [salvalytd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & endYear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastYearEnd & " and isnull(csgngrph.salesval)=false,csgngrph.salesval,0)) AS [salvally] "
            If SalesIncludeUsage = False Then
                ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & oneYearBefore & " and isnull(csgngrph.salesqty)=false,csgngrph.salesqty,0)) AS [salqtymtd] "
                ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth & " and csgngrph.[month]+csgngrph.[year]*12<= " & startYear & " and isnull(csgngrph.salesqty)=false,csgngrph.salesqty,0)) AS [salqtyytd] "
                ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & endYear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastYearEnd & " and isnull(csgngrph.salesqty)=false,csgngrph.salesqty,0)) AS [salqtyly] "
            Else
                ' With usage counted as sales, each sales quantity adds usageqty. Appending '' and
                ' applying val turns a null into 0, so one missing value does not void the sum.
                ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & oneYearBefore & " ,val(csgngrph.salesqty &'') +val(csgngrph.usageqty &''),0)) AS [salqtymtd] "
                ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth & " and csgngrph.[month]+csgngrph.[year]*12<= " & startYear & " ,val(csgngrph.salesqty &'') +val(csgngrph.usageqty &''),0)) AS [salqtyytd] "
                ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & endYear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastYearEnd & " ,val(csgngrph.salesqty &'') +val(csgngrph.usageqty &''),0)) AS [salqtyly] "
            End If
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & oneYearBefore & " and isnull(csgngrph.usageqty)=false,csgngrph.usageqty,0)) AS [useqtymtd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth & " and csgngrph.[month]+csgngrph.[year]*12<= " & startYear & " and isnull(csgngrph.usageqty)=false,csgngrph.usageqty,0)) AS [useqtyytd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & endYear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastYearEnd & " and isnull(csgngrph.usageqty)=false,csgngrph.usageqty,0)) AS [useqtyly] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & oneYearBefore & " and isnull(csgngrph.profitval)=false,csgngrph.profitval,0)) AS [pftvalmtd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth & " and csgngrph.[month]+csgngrph.[year]*12<= " & startYear & " and isnull(csgngrph.profitval)=false,csgngrph.profitval,0)) AS [pftvalytd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & endYear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastYearEnd & " and isnull(csgngrph.profitval)=false,csgngrph.profitval,0)) AS [pftvally] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & oneYearBefore & " and isnull(csgngrph.purchval)=false,csgngrph.purchval,0)) AS [purvalmtd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth & " and csgngrph.[month]+csgngrph.[year]*12<= " & startYear & " and isnull(csgngrph.purchval)=false,csgngrph.purchval,0)) AS [purvalytd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & endYear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastYearEnd & " and isnull(csgngrph.purchval)=false,csgngrph.purchval,0)) AS [purvally] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & oneYearBefore & " and isnull(csgngrph.purchqty)=false,csgngrph.purchqty,0)) AS [purqtymtd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth & " and csgngrph.[month]+csgngrph.[year]*12<= " & startYear & " and isnull(csgngrph.purchqty)=false,csgngrph.purchqty,0)) AS [purqtyytd] "
            ssql = ssql & ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & endYear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastYearEnd & " and isnull(csgngrph.purchqty)=false,csgngrph.purchqty,0)) AS [purqtyly] "
            ' Only the last 24 months are read. The earliest window needed, last year's July, is
            ' never more than 23 months before the period month, so nothing is cut off.
            ssql = ssql & " from pbs.csgngrph where [year]*12+[month] >= " & oneYearBefore - 24
            ssql = ssql & " and csgngrph.part >='" & sqlFromProd & "' and csgngrph.part <='" & sqlToProd & "'"
            ssql = ssql & " GROUP BY csgngrph.part, csgngrph.area"
            While DataAccess.UpdateSQL(ssql, dbLocation, "pbs.mdb", "", True) <> "Success"
                Return errorMessage
            End While

            ' Matches on both part and area, so each consignment area gets its own totals; null
            ' sums are written as 0.
            ssql = "UPDATE prodcsgn INNER JOIN [pbssql].tmpProduct ON prodcsgn.part=tmpProduct.part and prodcsgn.area= tmpProduct.area set"
            ssql = ssql & "  prodcsgn.[salvalmtd]=iif(isnull(tmpProduct.[salvalmtd]),0,tmpProduct.[salvalmtd])"
            ssql = ssql & ", prodcsgn.[salvalytd]=iif(isnull(tmpProduct.[salvalytd]),0,tmpProduct.[salvalytd])"
            ssql = ssql & ", prodcsgn.[salvally]=iif(isnull(tmpProduct.[salvally]),0,tmpProduct.[salvally])"
            ssql = ssql & ", prodcsgn.[pftvalmtd]=iif(isnull(tmpProduct.[pftvalmtd]),0,tmpProduct.[pftvalmtd])"
            ssql = ssql & ", prodcsgn.[pftvalytd]=iif(isnull(tmpProduct.[pftvalytd]),0,tmpProduct.[pftvalytd])"
            ssql = ssql & ", prodcsgn.[pftvally]=iif(isnull(tmpProduct.[pftvally]),0,tmpProduct.[pftvally])"
            ssql = ssql & ", prodcsgn.[purvalmtd]=iif(isnull(tmpProduct.[purvalmtd]),0,tmpProduct.[purvalmtd])"
            ssql = ssql & ", prodcsgn.[purvalytd]=iif(isnull(tmpProduct.[purvalytd]),0,tmpProduct.[purvalytd])"
            ssql = ssql & ", prodcsgn.[purvally]=iif(isnull(tmpProduct.[purvally]),0,tmpProduct.[purvally])"
            ssql = ssql & ", prodcsgn.[salqtymtd]=iif(isnull(tmpProduct.[salqtymtd]),0,tmpProduct.[salqtymtd])"
            ssql = ssql & ", prodcsgn.[salqtyytd]=iif(isnull(tmpProduct.[salqtyytd]),0,tmpProduct.[salqtyytd])"
            ssql = ssql & ", prodcsgn.[salqtyly]=iif(isnull(tmpProduct.[salqtyly]),0,tmpProduct.[salqtyly])"
            ssql = ssql & ", prodcsgn.[purqtymtd]=iif(isnull(tmpProduct.[purqtymtd]),0,tmpProduct.[purqtymtd])"
            ssql = ssql & ", prodcsgn.[purqtyytd]=iif(isnull(tmpProduct.[purqtyytd]),0,tmpProduct.[purqtyytd])"
            ssql = ssql & ", prodcsgn.[purqtyly]=iif(isnull(tmpProduct.[purqtyly]),0,tmpProduct.[purqtyly])"
            ssql = ssql & ", prodcsgn.[useqtymtd]=iif(isnull(tmpProduct.[useqtymtd]),0,tmpProduct.[useqtymtd])"
            ssql = ssql & ", prodcsgn.[useqtyytd]=iif(isnull(tmpProduct.[useqtyytd]),0,tmpProduct.[useqtyytd])"
            ssql = ssql & ", prodcsgn.[useqtyly]=iif(isnull(tmpProduct.[useqtyly]),0,tmpProduct.[useqtyly])"
            ssql = ssql & " where prodcsgn.part >='" & sqlFromProd & "' and prodcsgn.part <='" & sqlToProd & "'"
            While DataAccess.UpdateSQL(ssql, dbLocation, "pbs.mdb", "", True) <> "Success"
                Return errorMessage
            End While

            watch.Stop()

            ' Only when a new period is opened, this runs last, after the totals for the range
            ' have been rebuilt.
            If NewPeriodYN = True Then
                sMsg = GenerateCsgnStat24SQL(dbLocation, NewPeriodYN, fromProd, toProd, maxRecords, currDate)
                If Mid(sMsg, 1, 1) = "!" Then Throw New Exception(sMsg)
            End If

            ' When toItem was supplied, allWasRead stays False and toItem itself is returned.
            If allWasRead Then toProd = ""
            Return toProd

        Catch ex As Exception
            ' Every failure comes back as text prefixed with "!" and is not thrown; a message
            ' rethrown from a helper already begins with "!", so it ends up with two.
            Return "!" & ex.Message
        End Try
    End Function

End Class
