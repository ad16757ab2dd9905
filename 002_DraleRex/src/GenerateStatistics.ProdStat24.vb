' Rebuilds the 24 month rolling sales, usage, value and profit columns of ProdStat from the
' monthly ProdGrph history, one range of parts per call, so a large product table can be processed
' over several calls. Each call reads the period date from the Info tables and works out the month
' index that ends the window. It then settles the part range from Product, zeroes that range in
' ProdStat, and merges the two part-sorted recordsets into it. A second pass then adds or edits
' ProdStat rows for ProdGrph rows the merge did not consume. The returned string tells the caller
' where to resume.
Imports ElnetiaMobile.Functionality.Shared
Imports System.Data.OleDb
Imports DraleRex.ResponseMobile
Imports sharedFunctions
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Data.SqlClient
Imports System.Transactions
Imports System.Text
Imports STL = DraleRex.StatementLayout
Imports UC = System.Text.UnicodeEncoding
Imports Microsoft.ReportingServices.RdlExpressions.ExpressionHostObjectModel


Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Returns the last part processed when more parts remain, which the caller passes back as
    ''' fromItem. It returns "" when the range reached the end of Product, toItem when an explicit
    ''' range was given, a "!"-prefixed message on a bad date or an exception, and PBS.errorMessage
    ''' when an update statement fails.
    ''' </summary>
    Public Function GenerateProdStat24(dbLocation As String, NewPeriodYN As Boolean, _
                    Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", _
                    Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        ' fromItem is the starting item Part to load from; toItem is the last item Part to load
        ' If there is more than maxRecords then data is loaded up to maxRecord. 
        ' The next item after the last item loaded is then considered max records for the next execute (i.e the first item to be loaded in next execute) 
        Dim objdbEngine As New DAO.DBEngine
        Dim objSrcDB As DAO.Database
        Dim rsProdStat As DAO.Recordset, rsProdGrph As DAO.Recordset
        Dim wa As String, where As String, GroupSortNo As String
        Dim ri As Integer, rii As Integer, n As Integer

        Dim sd As DateTime, PSm As Integer, prevDir As String
        Dim SQL As String, CursorType As Integer, loadRowsNo As Integer, ss As Object
        Dim lastRowToProcess As Boolean, maxFromPart As String = "", ProcessedUpTo As String = "", partSQL As String
        Dim FrmTo As String = ""
        Dim TotalTransactions As Integer = 0, useLatestSalesYN As Boolean
        Dim ToAddback As String = ""
        Dim ToIncludeUsage As String = "", ToIncludePurch As String = ""
        Dim grphYM As Integer, onYM As Integer, OffYM As Integer, PastYM As Integer
        Dim Activate999 As Boolean = False, CSGNYN As Boolean = False, ConsolidateMinMax As Boolean = False, IncludeUsage As Boolean = False
        Dim SalesIncludeUsage As Boolean = False
        ' The characters ^ and ` in the bounds are mapped to & and < before the bounds are used in
        ' any SQL comparison.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<") : toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try

            Dim elapsedTimer As New Stopwatch
            elapsedTimer.Start()

            'Open PBS.mdb, get PBSDate
            Dim drpbs_Info As DataRow
            ' Only the first row of the Info and BusInfo join is read, for PbsDate and the flags.
            drpbs_Info = DataAccess.GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            sd = drpbs_Info("PbsDate")
            If NewPeriodYN = True Then
                ' A new period moves one month forward and snaps to day one, so 15/Mar/2024
                ' becomes 01/Apr/2024.
                sd = DateAdd(DateInterval.Month, 1, sd).ToString("01/MMM/yyyy")
            End If
            ' A non-empty currDate replaces both choices above. An unparsable value stops the run
            ' before any database change.
            If currDate > "" Then
                If IsDate(currDate) Then
                    sd = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Activate999 = drpbs_Info("Activated999")
            CSGNYN = drpbs_Info("CsgnYN")
            ConsolidateMinMax = drpbs_Info("ConsolidateMinMax")
            SalesIncludeUsage = drpbs_Info("SalesIncludeUsage")
            ' The month index is year*12+month, so April 2024 gives 2024*12+4 = 24292. Every month
            ' comparison below uses this scale.
            grphYM = Year(sd) * 12 + Month(sd)
            onYM = grphYM
            ' PastYM is the July index of the current year from July on, otherwise of the previous
            ' year. For September 2024, PastYM = 24295 (Jul 2024), onYM = 24283 (Jul 2023) and
            ' OffYM = 24294 (Jun 2024).
            If Month(sd) > 6 Then
                PastYM = Year(sd) * 12 + 7
                PSm = onYM
                onYM = PastYM - 12
                OffYM = PastYM - 1
            Else
                PastYM = (Year(sd) - 1) * 12 + 7
                PSm = onYM
                onYM = PastYM - 12
                OffYM = PastYM - 1
            End If
            ' The directory and drive change lets OpenDatabase find pbs.mdb by its bare name. Both
            ' are restored before the normal return.
            prevDir = CurDir() : ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            objSrcDB = objdbEngine.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd) 'Open Source Database

            ' Only the first batch, with an empty fromItem, deletes the rows matching the LIKE
            ' pattern '\*' from both tables. Later batches leave them alone.
            If fromItem = "" Then 'Start from Item = ""
                SQL = "Delete * from prodstat where part like '\*'"
                If DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                SQL = "Delete * from prodgrph where part like '\*'"
                If DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
            End If

            If toItem = "" Then
                ' One row more than maxRecords is fetched to learn whether parts remain. With
                ' maxRecords = 500 and 501 rows returned, ProcessedUpTo is the 500th part and the
                ' run is not last. With 500 or fewer rows, the last row is taken and the run is
                ' last. With no rows, ProcessedUpTo stays "", so the range below selects nothing.
                partSQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & fromItem.Replace("'", "''") & "'order by part"
                Dim dt As DataTable = DataAccess.GetPBSData(partSQL, "Product", dbLocation).Tables(0)
                maxFromPart = fromItem
                If maxRecords > 0 AndAlso dt.Rows.Count > maxRecords Then
                    ProcessedUpTo = dt.Rows(dt.Rows.Count - 2).Item("Part")
                    lastRowToProcess = False
                Else
                    If dt.Rows.Count > 0 Then ProcessedUpTo = dt.Rows(dt.Rows.Count - 1).Item("Part")
                    lastRowToProcess = True
                End If
            Else
                ' With an explicit toItem, lastRowToProcess keeps its default False, so toItem
                ' itself is returned.
                maxFromPart = fromItem : ProcessedUpTo = toItem
            End If

            'Get Prodstat records for the part range
            SQL = "Select * from ProdStat where part >'" & maxFromPart.Replace("'", "''") & "' and part <= '" & ProcessedUpTo.Replace("'", "''") & "' order by part"
            ' The range is exclusive of maxFromPart and inclusive of ProcessedUpTo. So consecutive
            ' batches neither overlap nor skip parts.
            rsProdStat = objSrcDB.OpenRecordset(SQL)
            SQL = "Select Part,[Month],[Year], SalesQty,UsageQty,SalesVal,PurchQty,PurchVal,ProfitVal, 'N' as updated from Prodgrph"
            ' Months at or after grphYM-24 are fetched. The constant 'N' column, index 9 after
            ' Part, Month, Year, SalesQty, UsageQty, SalesVal, PurchQty, PurchVal and ProfitVal,
            ' marks rows not yet written to ProdStat.
            SQL = SQL & " where part >'" & maxFromPart.Replace("'", "''") & "' and part <= '" & ProcessedUpTo.Replace("'", "''") & "' and [year]*12+[month] >= " & (grphYM - 24)
            SQL = SQL & " order by part"

            'Get Prodgrph records for the past 24 months
            rsProdGrph = objSrcDB.OpenRecordset(SQL)

            ' Zeroing the 96 columns first means a month with no ProdGrph row ends at 0. This lets
            ' the merge below write only nonzero values.
            SQL = "update prodstat set "
            SQL = SQL & " u1=0,u2=0,u3=0,u4=0,u5=0,u6=0,u7=0,u8=0,u9=0,u10=0,u11=0,u12=0"
            SQL = SQL & ",u13=0,u14=0,u15=0,u16=0,u17=0,u18=0,u19=0,u20=0,u21=0,u22=0,u23=0,u24=0"
            SQL = SQL & ",x1=0,x2=0,x3=0,x4=0,x5=0,x6=0,x7=0,x8=0,x9=0,x10=0,x11=0,x12=0"
            SQL = SQL & ",x13=0,x14=0,x15=0,x16=0,x17=0,x18=0,x19=0,x20=0,x21=0,x22=0,x23=0,x24=0"
            SQL = SQL & ",s1=0,s2=0,s3=0,s4=0,s5=0,s6=0,s7=0,s8=0,s9=0,s10=0,s11=0,s12=0"
            SQL = SQL & ",s13=0,s14=0,s15=0,s16=0,s17=0,s18=0,s19=0,s20=0,s21=0,s22=0,s23=0,s24=0"
            SQL = SQL & ",p1=0,p2=0,p3=0,p4=0,p5=0,p6=0,p7=0,p8=0,p9=0,p10=0,p11=0,p12=0"
            SQL = SQL & ",p13=0,p14=0,p15=0,p16=0,p17=0,p18=0,p19=0,p20=0,p21=0,p22=0,p23=0,p24=0"
            SQL = SQL & " where  prodstat.part >'" & maxFromPart.Replace("'", "''") & "' and prodstat.part <='" & ProcessedUpTo.Replace("'", "''") & "'"
            'Initialise Prodstat 
            If DataAccess.UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If
            Dim rsProdGrphCount As Integer = 0, jj As Integer = 0, PSprod As String = "", PGprod As String = ""
            Dim grphMonth As Integer = 0, grphYear As Integer = 0, datePosition As Integer = 0, nn As Integer

            ss = New Object
            rsProdGrphCount = 0 : jj = 0 : PSprod = "" : PGprod = "" : grphMonth = 0 : grphYear = 0 : datePosition = 0

            Dim u(), x(), s(), p() As Double

            If rsProdGrph.RecordCount > 0 Then
                ' MoveLast is done before RecordCount is read so DAO reports the full count.
                ' GetRows then gives ss(field, row) for the whole set.
                rsProdGrph.MoveLast() : rsProdGrph.MoveFirst() : rsProdGrphCount = rsProdGrph.RecordCount
                ss = rsProdGrph.GetRows(rsProdGrphCount)
                ' The arrays run from 0 to 25, but only positions 1 to 24 are used.
                jj = 0 : TotalTransactions = 0 : PGprod = Trim(ss(0, jj)) : ReDim u(25), x(25), s(25), p(25)
                ' jj to go from 0 to rsProdGrphCount-1 ; Update Prodstat with information from rsProdGrph
                If rsProdStat.RecordCount > 0 Then
                    rsProdStat.MoveFirst()
                    ' The merge relies on both sets being ordered by part. For each ProdStat part,
                    ' jj advances through ss while the ProdGrph part is not greater. Matching rows
                    ' fill the arrays. Smaller ProdGrph parts are passed over still marked 'N' and
                    ' are left for the second pass.
                    While Not rsProdStat.EOF
                        PSprod = Trim(rsProdStat.Fields("Part").Value & "")
                        For datePosition = 1 To 24
                            u(datePosition) = 0 : x(datePosition) = 0 : s(datePosition) = 0 : p(datePosition) = 0
                        Next
                        ' Prodstat.part < Prodgrph.part :n Previous records in Prodgrph
                        If PGprod > PSprod Then
                        Else
                            ' Prodstat.Part = Prodgrph.part :Store Salesqty ... by Date feld
                            While PGprod <= PSprod
                                If PGprod = PSprod Then
                                    grphMonth = Val(ss(1, jj) & "") : grphYear = Val(ss(2, jj) & "")
                                    ' With grphYM = 24292 (Apr 2024), April 2024 maps to 24 and
                                    ' March 2024 to 23. April 2022, at 24268, maps to 0 and is
                                    ' dropped by the range check, as are later months above 24.
                                    datePosition = 24 - (grphYM - ((grphYear * 12) + grphMonth)) 'Gets the dateposition for the date from ss 

                                    If datePosition >= 1 And datePosition <= 24 Then
                                        u(datePosition) = Val(ss(3, jj) & "") 'SalesQty
                                        x(datePosition) = Val(ss(4, jj) & "") 'UsageQty
                                        s(datePosition) = Val(ss(5, jj) & "") 'SalesVal
                                        p(datePosition) = Val(ss(8, jj) & "") 'ProfitVal
                                        TotalTransactions = TotalTransactions + 1
                                    End If
                                    ' The row is marked consumed even when its month fell outside
                                    ' 1 to 24, so the second pass skips it.
                                    ss(9, jj) = "Y"
                                End If
                                ' At the last ss row jj stops advancing. PGprod then keeps the
                                ' final part, and later ProdStat parts only re-enter the loop to
                                ' exit at once.
                                If jj < rsProdGrphCount - 1 Then
                                    jj = jj + 1 : PGprod = Trim(ss(0, jj))
                                Else
                                    Exit While
                                End If
                            End While
                        End If
                        ' Each ProdStat row in range is edited even when no month matched. Zero
                        ' values are not written because the earlier update already cleared them.
                        PBS.EditRec(rsProdStat)
                        For datePosition = 1 To 24
                            If u(datePosition) <> 0 Then rsProdStat.Fields("u" & Trim(Str(datePosition))).Value = u(datePosition)
                            If x(datePosition) <> 0 Then rsProdStat.Fields("x" & Trim(Str(datePosition))).Value = x(datePosition)
                            If s(datePosition) <> 0 Then rsProdStat.Fields("s" & Trim(Str(datePosition))).Value = s(datePosition)
                            If p(datePosition) <> 0 Then rsProdStat.Fields("p" & Trim(Str(datePosition))).Value = p(datePosition)
                        Next
                        PBS.UpdateRec(rsProdStat)
                        rsProdStat.MoveNext() : nn = nn + 1
                        If nn Mod 100 = 0 Then nn = nn 'For debugging
                    End While
                End If
            End If

            rsProdStat.Close() : rsProdGrph.Close()

            'Where entries of Prodgrph exist but no entries of Prodstat (or beyond last record of Prodstat)
            rsProdStat = objSrcDB.OpenRecordset("ProdStat")
            ' A table-type recordset with the Part index is needed for Seek.
            rsProdStat.Index = "Part"


            Dim CntrecsAdded As Integer = 0
            For nn = 0 To rsProdGrphCount - 1
                ' Rows still 'N' belong to parts that had no ProdStat row in range, or to any part
                ' when ProdStat had no rows in range. The first such row for a part adds the
                ' record, and later rows for the same part find it by Seek and edit it.
                If ss(9, nn) = "N" Then
                    rsProdStat.Seek("=", ss(0, nn))
                    If rsProdStat.NoMatch Then
                        PBS.AddNewRec(rsProdStat)
                    Else
                        PBS.EditRec(rsProdStat)
                    End If
                    rsProdStat.Fields("Part").Value = Trim(ss(0, nn) & "")
                    grphMonth = Val(ss(1, nn) & "") : grphYear = Val(ss(2, nn) & "")
                    datePosition = 24 - (grphYM - ((grphYear * 12) + grphMonth)) 'Gets the dateposition for the date from ss 
                    For rii = 1 To 24
                        ' A new record gets zeros in every other month. An existing record only
                        ' has the matching month written. When datePosition is outside 1 to 24, no
                        ' month column is set.
                        If (rii = datePosition) Then
                            rsProdStat.Fields("u" & Trim(Str(rii))).Value = Val(ss(3, nn) & "")  'SalesQty
                            rsProdStat.Fields("x" & Trim(Str(rii))).Value = Val(ss(4, nn) & "") 'UsageQty
                            rsProdStat.Fields("s" & Trim(Str(rii))).Value = Val(ss(5, nn) & "") 'SalesVal
                            rsProdStat.Fields("p" & Trim(Str(rii))).Value = Val(ss(8, nn) & "") 'ProfitVal
                        ElseIf rsProdStat.NoMatch Then
                            rsProdStat.Fields("u" & Trim(Str(rii))).Value = 0
                            rsProdStat.Fields("x" & Trim(Str(rii))).Value = 0
                            rsProdStat.Fields("s" & Trim(Str(rii))).Value = 0
                            rsProdStat.Fields("p" & Trim(Str(rii))).Value = 0
                        End If
                    Next
                    CntrecsAdded = CntrecsAdded + 1
                    PBS.UpdateRec(rsProdStat)
                End If
            Next

            rsProdStat.Close() : objSrcDB.Close()
            elapsedTimer.Stop()
            ChDir(prevDir)
            If Mid(prevDir, 2, 1) = ":" Then ChDrive(Mid(prevDir, 1, 1))
            ' A finished run returns "" so the caller knows no batch remains.
            If lastRowToProcess = True Then ProcessedUpTo = ""
            Return ProcessedUpTo

        Catch ex As Exception
            ' The working directory is not restored on this path.
            Return "!" & ex.Message
        End Try

    End Function

End Class
