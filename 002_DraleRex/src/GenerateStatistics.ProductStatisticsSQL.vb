' Recomputes month-to-date, year-to-date and last-year sales, profit, purchase and usage totals on
' the product table for one range of part numbers, so a caller can walk the catalogue in batches.
' Settings and the current period come from the info tables and decide the range, the July-based
' year windows and the optional steps. The statistic columns for the range are zeroed, prodgrph
' history is summed per part into tmpProduct in the pbssql database, and those sums are then
' written back onto product. At a new period the end-of-month step runs before the totals and the
' 24-month step after them. The result is the next starting part, an empty string when no products
' remain, or text starting with "!" on error.
Option Strict Off
Imports System.Drawing.Printing
Imports System.Data
Imports System.Data.OleDb

Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports System.Web.HttpServerUtility
Imports GemBox.Spreadsheet
Imports System.Security.Cryptography
Imports System.Web.Mail
Imports M4USMS
Imports System.Math
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class GenerateStatistics
    ''' <summary>
    ''' With toItem empty, the batch starts after fromItem and holds up to maxRecords parts. With
    ''' toItem given, that range is used as is. All later statements use inclusive bounds, so the
    ''' starting part itself is also recalculated.
    ''' </summary>
    Public Function GenerateProductStatisticsSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim errmsg As String = ""
        Dim tmpSQL As String = ""
        Dim lastProductSQL As String = ""
        Dim fFromProduct As String = ""
        Dim fToProduct As String = ""
        Dim lastProduct As String = ""
        Dim endOfFile As Boolean = False
        Dim csgn As Boolean = False
        Dim consolidateMinMax As Boolean = False
        Dim activate999 As Boolean = False
        Dim monthYear As Integer
        Dim monthYearFrom As Integer
        Dim yearFirstDay As Integer
        Dim yearLastDay As Integer
        Dim fMonthYear As Integer
        Dim fMonthLast6 As Integer
        Dim sw As New Stopwatch
        sw.Start()

        Try
            ' The INSERT below writes into [pbssql].tmpProduct, so this copy must succeed first;
            ' on failure PBS.errorMessage is returned instead of a "!" text.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If
            '
            Dim CurrDtDr As DataRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            Dim PrdDt As Date = CurrDtDr("PbsDate")
            If NewPeriodYN Then
                'At EOM need to use next period (some updates are performed before info.pbsdate is incremented)
                PrdDt = DateAdd(DateInterval.Month, 1, PrdDt).ToString("01/MMM/yyyy")
            End If
            ' A non-empty currDate replaces the period completely, including the month shift
            ' above. Text that IsDate rejects ends the call with a message that starts with "!".
            If currDate > "" Then
                If IsDate(currDate) Then
                    PrdDt = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            activate999 = CurrDtDr("Activated999")
            csgn = CurrDtDr("CsgnYN")
            consolidateMinMax = CurrDtDr("ConsolidateMinMax")

            Dim SalesIncludeUsage As Boolean = CurrDtDr("SalesIncludeUsage")

            If (toItem = "") Then
                Dim DtTable As DataTable
                Dim sw3 As New Stopwatch
                ' One extra row is fetched to show whether more products remain. For example, with
                ' maxRecords 100 the query asks for 101 rows.
                ' A maxRecords of zero or less takes every remaining product in one batch.
                lastProductSQL = "select " & IIf(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                DtTable = GetPBSData(lastProductSQL, "Product", dbLocation).Tables(0)
                fFromProduct = fromItem
                ' With maxRecords 100 and 101 rows back, the 100th part (index 99) ends the batch
                ' and becomes the return value. A shorter result means this is the final batch. If
                ' no part follows fromItem, Rows(-1) raises an exception, and the Catch turns it
                ' into a "!" message.
                If maxRecords > 0 AndAlso DtTable.Rows.Count > maxRecords Then
                    fToProduct = DtTable.Rows(DtTable.Rows.Count - 2).Item("Part")
                    endOfFile = False
                Else
                    fToProduct = DtTable.Rows(DtTable.Rows.Count - 1).Item("Part")
                    endOfFile = True
                End If
            Else
                ' endOfFile stays False here, so the function returns toItem.
                fFromProduct = fromItem
                fToProduct = toItem
            End If

            If NewPeriodYN Then
                ' The end-of-month work runs before any totals are rebuilt. A "!" result is
                ' rethrown so the Catch below reports it.
                errmsg = GenerateProductEOMSQL(dbLocation, NewPeriodYN, fFromProduct, fToProduct, maxRecords, currDate)
                If Mid(errmsg, 1, 1) = "!" Then
                    Throw New System.Exception(errmsg)
                End If
            End If

            'Set all 36 months back to Zero
            tmpSQL = "update product set salvalmtd=0,salvalytd=0,salvally=0,pftvalmtd=0,pftvalytd=0,pftvally=0,purvalmtd=0,purvalytd=0,purvally=0"
            tmpSQL &= ",salqtymtd=0,salqtyytd=0,salqtyly=0,useqtymtd=0,useqtyytd=0,useqtyly=0,purqtymtd=0,purqtyytd=0,purqtyly=0"
            tmpSQL &= " where part >='" & Replace(fFromProduct, "'", "''") & "' and part <='" & Replace(fToProduct, "'", "''") & "'"
            If UpdateSQL(tmpSQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If

            ' Months are counted as year*12+month, so ranges across a year end compare as plain
            ' integers. Month 3 of year Y gives Y*12+3.
            monthYear = DateAndTime.Year(PrdDt) * 12 + DateAndTime.Month(PrdDt)
            monthYearFrom = monthYear

            ' The year runs July to June. In month 9 of Y, year-to-date covers Y*12+7 to Y*12+9
            ' and last year covers (Y-1)*12+7 to Y*12+6. In month 3 of Y, the year starts at
            ' (Y-1)*12+7 and last year covers July of Y-2 to June of Y-1.
            If DateAndTime.Month(PrdDt) > 6 Then
                yearFirstDay = DateAndTime.Year(PrdDt) * 12 + 7
                yearLastDay = monthYearFrom
                fMonthYear = yearFirstDay - 12
                fMonthLast6 = yearFirstDay - 1
            Else
                yearFirstDay = (DateAndTime.Year(PrdDt) - 1) * 12 + 7
                yearLastDay = monthYearFrom
                fMonthYear = yearFirstDay - 12
                fMonthLast6 = yearFirstDay - 1
            End If

            ' Each column adds a prodgrph value only when that row's month index lies in the
            ' column's window. Null values count as 0, so every part in the range gets one
            ' complete row of sums.
            tmpSQL = " INSERT INTO [pbssql].tmpProduct SELECT part AS part,"
            tmpSQL &= " sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & monthYear & " and isnull(prodgrph.salesval)=false,prodgrph.salesval,0)) AS [salvalmtd] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & yearFirstDay & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                yearLastDay & " and isnull(prodgrph.salesval)=false,prodgrph.salesval,0)) AS [salvalytd] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & fMonthYear & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                fMonthLast6 & " and isnull(prodgrph.salesval)=false,prodgrph.salesval,0)) AS [salvally] "

            '"NB Deduct cr sales (when invois.qty <0). Included in slsproqty columns 
            If SalesIncludeUsage = False Then
                tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & monthYear & " and isnull(prodgrph.salesqty)=false,prodgrph.salesqty,0)) AS [salqtymtd] "
                tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & yearFirstDay &
                        " and prodgrph.[month]+prodgrph.[year]*12<= " &
                        yearLastDay & " and isnull(prodgrph.salesqty)=false,prodgrph.salesqty,0)) AS [salqtyytd] "
                tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & fMonthYear & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                        fMonthLast6 & " and isnull(prodgrph.salesqty)=false,prodgrph.salesqty,0)) AS [salqtyly] "
            Else
                ' Here sales quantity is sales plus usage. Concatenating with '' and applying val
                ' turns a null in either field into 0, so a missing usage figure does not blank
                ' out the sales figure.
                tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & monthYear & " ,val(prodgrph.salesqty &'') +val(prodgrph.usageqty &''),0)) AS [salqtymtd] "
                tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & yearFirstDay &
                        " and prodgrph.[month]+prodgrph.[year]*12<= " &
                        yearLastDay & " ,val(prodgrph.salesqty &'') +val(prodgrph.usageqty &''),0)) AS [salqtyytd] "
                tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & fMonthYear & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                        fMonthLast6 & " ,val(prodgrph.salesqty &'') +val(prodgrph.usageqty &''),0)) AS [salqtyly] "
            End If
            'today's usage qty  stored user iif(tstcod.Usage-tstcod.UsageOld<>0,tstcod.Usage-tstcod.UsageOld,null)
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & monthYear & " and isnull(prodgrph.usageqty)=false,prodgrph.usageqty,0)) AS [useqtymtd] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & yearFirstDay & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                yearLastDay & " and isnull(prodgrph.usageqty)=false,prodgrph.usageqty,0)) AS [useqtyytd] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & fMonthYear & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                fMonthLast6 & " and isnull(prodgrph.usageqty)=false,prodgrph.usageqty,0)) AS [useqtyly] "
            'NB stored as cost value
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & monthYear & " and isnull(prodgrph.profitval)=false,prodgrph.profitval,0)) AS [pftvalmtd] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & yearFirstDay & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                yearLastDay & " and isnull(prodgrph.profitval)=false,prodgrph.profitval,0)) AS [pftvalytd] "
            'NB Deduct cr sales (when invois.qty <0). Included in slsproqty
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & fMonthYear & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                fMonthLast6 & " and isnull(prodgrph.profitval)=false,prodgrph.profitval,0)) AS [pftvally] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & monthYear & " and isnull(prodgrph.purchval)=false,prodgrph.purchval,0)) AS [purvalmtd] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & yearFirstDay & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                yearLastDay & " and isnull(prodgrph.purchval)=false,prodgrph.purchval,0)) AS [purvalytd] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & fMonthYear & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                fMonthLast6 & " and isnull(prodgrph.purchval)=false,prodgrph.purchval,0)) AS [purvally] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & monthYear & " and isnull(prodgrph.purchqty)=false,prodgrph.purchqty,0)) AS [purqtymtd] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & yearFirstDay & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                yearLastDay & " and isnull(prodgrph.purchqty)=false,prodgrph.purchqty,0)) AS [purqtyytd] "
            tmpSQL &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & fMonthYear & " and prodgrph.[month]+prodgrph.[year]*12<= " &
                fMonthLast6 & " and isnull(prodgrph.purchqty)=false,prodgrph.purchqty,0)) AS [purqtyly] "
            ' The oldest month any window needs is fMonthYear, which is at most 23 months before
            ' monthYear (month 6 of Y: Y*12+6 against (Y-2)*12+7). The 24-month filter therefore
            ' keeps every needed row. Rows after monthYear pass this filter but fall outside every
            ' window.
            tmpSQL &= " from pbs.prodgrph where [year]*12+[month] >= " & monthYear - 24
            tmpSQL &= " and prodgrph.part >='" & Replace(fFromProduct, "'", "''") & "' and prodgrph.part <='" & Replace(fToProduct, "'", "''") & "'"
            ' Grouping by part gives one tmpProduct row per part with history in the window.
            tmpSQL &= " GROUP BY prodgrph.part"
            If UpdateSQL(tmpSQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If

            ' The inner join writes only to parts that have a tmpProduct row; the others keep the
            ' zeros set earlier. The isnull guards store 0 instead of a null sum.
            tmpSQL = "UPDATE product INNER JOIN [pbssql].tmpProduct ON product.part=tmpProduct.part set"
            tmpSQL &= "  product.[salvalmtd]=iif(isnull(tmpProduct.[salvalmtd]),0,tmpProduct.[salvalmtd])"
            tmpSQL &= ", product.[salvalytd]=iif(isnull(tmpProduct.[salvalytd]),0,tmpProduct.[salvalytd])"
            tmpSQL &= ", product.[salvally]=iif(isnull(tmpProduct.[salvally]),0,tmpProduct.[salvally])"
            tmpSQL &= ", product.[pftvalmtd]=iif(isnull(tmpProduct.[pftvalmtd]),0,tmpProduct.[pftvalmtd])"
            tmpSQL &= ", product.[pftvalytd]=iif(isnull(tmpProduct.[pftvalytd]),0,tmpProduct.[pftvalytd])"
            tmpSQL &= ", product.[pftvally]=iif(isnull(tmpProduct.[pftvally]),0,tmpProduct.[pftvally])"
            tmpSQL &= ", product.[purvalmtd]=iif(isnull(tmpProduct.[purvalmtd]),0,tmpProduct.[purvalmtd])"
            tmpSQL &= ", product.[purvalytd]=iif(isnull(tmpProduct.[purvalytd]),0,tmpProduct.[purvalytd])"
            tmpSQL &= ", product.[purvally]=iif(isnull(tmpProduct.[purvally]),0,tmpProduct.[purvally])"
            tmpSQL &= ", product.[salqtymtd]=iif(isnull(tmpProduct.[salqtymtd]),0,tmpProduct.[salqtymtd])"
            tmpSQL &= ", product.[salqtyytd]=iif(isnull(tmpProduct.[salqtyytd]),0,tmpProduct.[salqtyytd])"
            tmpSQL &= ", product.[salqtyly]=iif(isnull(tmpProduct.[salqtyly]),0,tmpProduct.[salqtyly])"
            tmpSQL &= ", product.[purqtymtd]=iif(isnull(tmpProduct.[purqtymtd]),0,tmpProduct.[purqtymtd])"
            tmpSQL &= ", product.[purqtyytd]=iif(isnull(tmpProduct.[purqtyytd]),0,tmpProduct.[purqtyytd])"
            tmpSQL &= ", product.[purqtyly]=iif(isnull(tmpProduct.[purqtyly]),0,tmpProduct.[purqtyly])"
            tmpSQL &= ", product.[useqtymtd]=iif(isnull(tmpProduct.[useqtymtd]),0,tmpProduct.[useqtymtd])"
            tmpSQL &= ", product.[useqtyytd]=iif(isnull(tmpProduct.[useqtyytd]),0,tmpProduct.[useqtyytd])"
            tmpSQL &= ", product.[useqtyly]=iif(isnull(tmpProduct.[useqtyly]),0,tmpProduct.[useqtyly])"
            tmpSQL &= " where product.part >='" & Replace(fFromProduct, "'", "''") & "' and product.part <='" & Replace(fToProduct, "'", "''") & "'"

            If UpdateSQL(tmpSQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If
            sw.Stop()

            If NewPeriodYN Then
                ' This step runs only after the new totals are on product, so it works from the
                ' refreshed figures.
                errmsg = GenerateProdStat24SQL(dbLocation, NewPeriodYN, fFromProduct, fToProduct, maxRecords, currDate)
                If Mid(errmsg, 1, 1) = "!" Then
                    Throw New System.Exception(errmsg)
                End If
            End If

            ' When CsgnYN is set, area quantities are rebuilt for the same part range and period
            ' flag.
            If csgn Then
                errmsg = GenerateProductAreaQtySQL(dbLocation, NewPeriodYN, fFromProduct, fToProduct, maxRecords, currDate)
                If Mid(errmsg, 1, 1) = "!" Then
                    Throw New System.Exception(errmsg)
                End If
            End If

            ' The caller passes this value back as fromItem to continue. Because the next batch
            ' starts strictly after it, no part is skipped.
            GenerateProductStatisticsSQL = IIf(endOfFile, "", fToProduct)

        Catch ex As Exception
            ' Every failure comes back as text starting with "!". Rethrown step errors already
            ' start with "!", so they come back with two.
            Return "!" & ex.Message
        End Try

    End Function
End Class
