' Rebuilds the 24 monthly slots of u, x, s and p values in CsgnStat from the CsgnGrph month rows,
' one band of parts per call, so a caller can walk the whole product list in batches. The method
' picks the reporting month from the info tables and fixes the part range. It zeroes the matching
' CsgnStat rows, then loads the CsgnGrph rows into an array and merges them into the existing
' CsgnStat rows in key order. CsgnGrph rows that no CsgnStat row claimed are written in a second
' pass that adds records where needed. The process's current directory and drive are changed while
' it runs.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet

Partial Public Class GenerateStatistics

    ''' <summary>
    ''' fromItem is an exclusive lower part bound and toItem an inclusive upper bound. When toItem
    ''' is empty, the upper bound comes from the product table, capped at maxRecords parts when
    ''' maxRecords is above 0. On success the upper bound is returned so the next call can pass it
    ''' as fromItem; an empty return means no parts remain, and error text otherwise.
    ''' </summary>
    Public Function GenerateCsgnStat24(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        'Generate DB table csgnstat (Sales, Usage, Sales value and Profit for month 1...24) from CsgnGrph
        Dim dbEngine As New DAO.DBEngine
        Dim db As DAO.Database
        Dim rs, rs1 As DAO.Recordset
        Dim currSystemPeriod As Date
        Dim oldDir As String
        Dim itemsProcessed As Integer = 0
        Dim strSQL, strSQL2, strSQL3, fromItem2, toItem2 As String
        Dim maxReached As Boolean = False
        Dim consolidateMinMax, salesIncludeUsage As Boolean
        ' Both bounds have ^ mapped to & and ` mapped to < before they are put into any query.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try
            Dim stopwatch As New Stopwatch
            stopwatch.Start()
            Dim infoRow = DataAccess.GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            currSystemPeriod = infoRow.Item("PbsDate")
            ' The formatted string pins the day to the first of the month before it is converted
            ' back to a Date.
            If NewPeriodYN Then currSystemPeriod = DateAdd(DateInterval.Month, 1, currSystemPeriod).ToString("01/MMM/yyyy")
            ' A valid currDate replaces the period entirely, including any NewPeriodYN step; an
            ' unparseable one ends the call before the database is opened.
            If currDate > "" Then
                If IsDate(currDate) Then
                    currSystemPeriod = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim currIs999 As Boolean = infoRow.Item("Activated999")
            Dim currUsesCsgn As Boolean = infoRow.Item("CsgnYN")
            consolidateMinMax = infoRow.Item("ConsolidateMinMax")
            salesIncludeUsage = infoRow.Item("SalesIncludeUsage")
            ' Months are counted from year zero so month gaps are plain subtraction: month 3 of
            ' year Y gives Y*12+3, and the same month a year earlier is 12 less.
            Dim currYrMo24 As Integer = Year(currSystemPeriod) * 12 + Month(currSystemPeriod)
            Dim currFinYrMo24 As Integer = currYrMo24  'Always handle 24 months
            Dim currFinYrStart, currFinYrMo, currFinYrMo1, currFinYrMo12 As Integer
            ' Financial years start in month 7: for month 9 of year Y the start is Y*12+7 and the
            ' previous year spans Y*12-5 to Y*12+6; for month 3 the start drops to (Y-1)*12+7.
            If Month(currSystemPeriod) > 6 Then
                currFinYrStart = Year(currSystemPeriod) * 12 + 7
                currFinYrMo = currFinYrMo24
                currFinYrMo1 = currFinYrStart - 12
                currFinYrMo12 = currFinYrStart - 1
            Else
                currFinYrStart = (Year(currSystemPeriod) - 1) * 12 + 7
                currFinYrMo = currFinYrMo24
                currFinYrMo1 = currFinYrStart - 12
                currFinYrMo12 = currFinYrStart - 1
            End If

            ' OpenDatabase below uses the relative name pbs.mdb, so the directory is switched to
            ' dbLocation and the old one kept for restoring; ChDir alone does not change the
            ' drive.
            oldDir = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If

            db = dbEngine.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)

            ' Total records are deleted only when fromItem is empty, that is on the first batch of
            ' a walk.
            If fromItem = "" Then
                'Clear the total record first.
                strSQL3 = "Delete * from csgnstat where part like '\*'"

                Dim results As String = DataAccess.UpdateSQL(strSQL3, dbLocation, "pbs.mdb", "", True)
                If results <> "Success" Then
                    Return PBS.errorMessage
                End If

                strSQL3 = "Delete * from csgngrph where part like '\*'"
                results = DataAccess.UpdateSQL(strSQL3, dbLocation, "pbs.mdb", "", True)

                If results <> "Success" Then
                    Return PBS.errorMessage
                End If

            End If

            If toItem = "" Then
                Dim tmpIterations As New Stopwatch

                ' Select the next nn+1 products in the specified group. 
                ' This will let us load all those product values into an array
                ' and use stored values to calculate and save all those products info in one hit.
                ' We need nn+1 products cos we build saving from the highest product so we can use the next one as the nextstockcode.
                strSQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & fromItem.Replace("'", "''") & "' order by part"
                Dim prodTable As DataTable = DataAccess.GetPBSData(strSQL, "Product", dbLocation).Tables(0)

                fromItem2 = fromItem
                ' With maxRecords 100 and 101 rows returned, the bound is the 100th part (index
                ' 99), and the 101st only shows that more remain. With fewer rows, the last part
                ' is the bound and maxReached makes the call return empty. maxRecords 0 adds no
                ' TOP, so all remaining parts form one batch.
                If maxRecords > 0 AndAlso prodTable.Rows.Count > maxRecords Then ' if nn+1 products  then part = the nn code so we can use it to get the final code.
                    toItem2 = prodTable.Rows(prodTable.Rows.Count - 2).Item("Part")
                    maxReached = False
                Else
                    If prodTable.Rows.Count > 0 Then toItem2 = prodTable.Rows(prodTable.Rows.Count - 1).Item("Part") Else toItem2 = "" 'Else part=the final product in the last row.
                    maxReached = True
                End If

            Else
                ' With an explicit toItem the range is used as given and maxReached stays False,
                ' so toItem itself is returned.
                fromItem2 = fromItem
                toItem2 = toItem
            End If

            stopwatch.Stop()
            stopwatch.Start()

            strSQL = "Select CsgnStat.Part ,CsgnStat.area"
            strSQL = strSQL & ",u1,u2,u3,u4,u5,u6,u7,u8,u9,u10,u11,u12,u13,u14,u15,u16,u17,u18,u19,u20,u21,u22,u23,u24"
            strSQL = strSQL & ",x1,x2,x3,x4,x5,x6,x7,x8,x9,x10,x11,x12,x13,x14,x15,x16,x17,x18,x19,x20,x21,x22,x23,x24"
            strSQL = strSQL & ",s1,s2,s3,s4,s5,s6,s7,s8,s9,s10,s11,s12,s13,s14,s15,s16,s17,s18,s19,s20,s21,s22,s23,s24"
            strSQL = strSQL & ",p1,p2,p3,p4,p5,p6,p7,p8,p9,p10,p11,p12,p13,p14,p15,p16,p17,p18,p19,p20,p21,p22,p23,p24"

            ' Same exclusive/inclusive bounds as the product query; an empty toItem2 matches no
            ' rows.
            strSQL = strSQL & " from CsgnStat where part >'" & fromItem2.Replace("'", "''") & "' and part <= '" & toItem2.Replace("'", "''") & "' order by part"

            rs = db.OpenRecordset(strSQL)

            stopwatch.Stop()
            stopwatch.Start()

            ' Create an array for each type of data.
            ' Load them from db if they're in range, 
            ' Then update db only when sense data was changed..

            stopwatch.Stop()
            stopwatch.Start()

            ' Column order matters because GetRows is read by position: 0 Part, 1 area, 2 Month, 3
            ' Year, 4 SalesQty, 5 UsageQty, 6 SalesVal, 9 ProfitVal, 10 the N/Y flag used to track
            ' which rows were merged.
            strSQL2 = "Select csgngrph.Part, csgngrph.area ,[Month],[Year], SalesQty,UsageQty,SalesVal,PurchQty,PurchVal,ProfitVal, 'N' as updated  from csgngrph"
            ' Only months from 24 before the current one are read; the oldest of these maps to
            ' slot 0 and is dropped later.
            strSQL2 = strSQL2 & " where part >'" & fromItem2.Replace("'", "''") & "' and part <= '" & toItem2.Replace("'", "''") & "' and [year]*12+[month] >= " & currYrMo24 - 24
            strSQL2 = strSQL2 & " order by part,area"

            rs1 = db.OpenRecordset(strSQL2)

            stopwatch.Stop()
            stopwatch.Start()

            'Reset csgnstat for items in the group.

            strSQL3 = "update CsgnStat set "
            ' Every slot in the range is zeroed first, so months without a CsgnGrph row end as 0
            ' and the merge only has to write nonzero values.
            strSQL3 = strSQL3 & " u1=0,u2=0,u3=0,u4=0,u5=0,u6=0,u7=0,u8=0,u9=0,u10=0,u11=0,u12=0"
            strSQL3 = strSQL3 & ",u13=0,u14=0,u15=0,u16=0,u17=0,u18=0,u19=0,u20=0,u21=0,u22=0,u23=0,u24=0"
            strSQL3 = strSQL3 & ",x1=0,x2=0,x3=0,x4=0,x5=0,x6=0,x7=0,x8=0,x9=0,x10=0,x11=0,x12=0"
            strSQL3 = strSQL3 & ",x13=0,x14=0,x15=0,x16=0,x17=0,x18=0,x19=0,x20=0,x21=0,x22=0,x23=0,x24=0"
            strSQL3 = strSQL3 & ",s1=0,s2=0,s3=0,s4=0,s5=0,s6=0,s7=0,s8=0,s9=0,s10=0,s11=0,s12=0"
            strSQL3 = strSQL3 & ",s13=0,s14=0,s15=0,s16=0,s17=0,s18=0,s19=0,s20=0,s21=0,s22=0,s23=0,s24=0"
            strSQL3 = strSQL3 & ",p1=0,p2=0,p3=0,p4=0,p5=0,p6=0,p7=0,p8=0,p9=0,p10=0,p11=0,p12=0"
            strSQL3 = strSQL3 & ",p13=0,p14=0,p15=0,p16=0,p17=0,p18=0,p19=0,p20=0,p21=0,p22=0,p23=0,p24=0"

            strSQL3 = strSQL3 & " where  CsgnStat.part >'" & fromItem2.Replace("'", "''") & "' and CsgnStat.part <='" & toItem2.Replace("'", "''") & "'"

            Dim results2 As String = DataAccess.UpdateSQL(strSQL3, dbLocation, "pbs.mdb", "", True)
            If results2 <> "Success" Then
                Return PBS.errorMessage
            End If

            stopwatch.Stop()
            stopwatch.Start()

            Dim rzCount As Integer
            Dim rows, row As New Object
            rzCount = 0

            Dim rowCount As Integer = 0
            Dim srow As Integer = 0
            Dim partArea As String = ""
            Dim readPartArea As String = ""
            Dim rowsProcessed As Integer = 0
            Dim recCount As Integer = 0
            Dim rzMo As Integer = 0
            Dim rzYr As Integer = 0
            Dim rzYrMo As Integer = 0 'We will track the number order for months sent to rz based on fin yr and position in fin year.
            Dim c As Integer = 0

            'For every record in the Csgnstat recordset, load all data for that part and area into the current month 
            'note that we need to reject reloading the same recordset, or we will overwrite existing values. 
            'Reload the rows only when the part has changed.

            If rs1.RecordCount > 0 Then
                ' DAO's RecordCount only counts rows visited so far, so MoveLast is needed before
                ' the count can size GetRows.
                rs1.MoveLast(0)
                rs1.MoveFirst()
                rowCount = rs1.RecordCount
                ' The array is indexed (column, row).
                rows = rs1.GetRows(rowCount)
                rzCount = 0
                rowsProcessed = 0
                ' The key is the trimmed part padded to 20 characters followed by the area, so a
                ' string comparison orders by part and then by area, as the CsgnGrph query does.
                partArea = Trim(rows(0, rzCount)) & Space(20 - Len(Trim(rows(0, rzCount)))) & Trim(rows(1, rzCount))
                Dim rzUqty(25) As Double, rzXqty(25) As Double
                Dim rzSval(25) As Double, rzPval(25) As Double

                If rs.RecordCount > 0 Then
                    rs.MoveLast(0)
                    rs.MoveFirst()

                    ' A merge walk: rzCount only moves forward, and each CsgnStat record consumes
                    ' every array row whose key is not above its own.
                    Do While rs.EOF = False
                        readPartArea = Trim(rs.Fields("Part").Value & "") & Space(20 - Len(Trim(rs.Fields("Part").Value & ""))) & Trim(rs.Fields("Area").Value & "")

                        ' The slot arrays are cleared for each record so values from the previous
                        ' part and area cannot carry over.
                        For c = 1 To 24
                            rzUqty(c) = 0
                            rzXqty(c) = 0
                            rzSval(c) = 0
                            rzPval(c) = 0
                        Next

                        ' The array pointer is already past this key, so no CsgnGrph data applies
                        ' and the record keeps its zeros.
                        If partArea > readPartArea Then 'read the next record we're past this one.

                        Else
                            ' Rows with a lower key are stepped over without being marked, so they
                            ' stay N for the second pass.
                            Do While partArea <= readPartArea 'load in the record information to update if the readpartarea matches.

                                If partArea = readPartArea Then
                                    rzMo = Val(rows(2, rzCount) & "")
                                    rzYr = Val(rows(3, rzCount) & "")
                                    ' The current month maps to slot 24, the one before to 23, and
                                    ' 23 months back to 1; for example, 3 months back gives
                                    ' 24-3=21.
                                    rzYrMo = 24 - (currYrMo24 - (rzYr * 12 + rzMo))

                                    ' Slot 0 and future months fall outside 1..24 and are ignored,
                                    ' though the row is still marked below.
                                    If rzYrMo >= 1 And rzYrMo <= 24 Then
                                        rzUqty(rzYrMo) = Val(rows(4, rzCount) & "")
                                        rzXqty(rzYrMo) = Val(rows(5, rzCount) & "")
                                        rzSval(rzYrMo) = Val(rows(6, rzCount) & "")
                                        rzPval(rzYrMo) = Val(rows(9, rzCount) & "")
                                        rowsProcessed = rowsProcessed + 1 'rowsProcessed counts the rows in CsgnGrph, not the items in Product.

                                    End If
                                    ' A Y row is skipped by the second pass, so it is never
                                    ' written twice.
                                    rows(10, rzCount) = "Y" 'mark this row as downloaded

                                End If

                                ' At the final row the loop exits with the pointer left there;
                                ' later records compare against it again but only apply it on an
                                ' equal key.
                                If rzCount < rowCount - 1 Then
                                    rzCount = rzCount + 1
                                    partArea = Trim(rows(0, rzCount)) & Space(20 - Len(Trim(rows(0, rzCount)))) & Trim(rows(1, rzCount))
                                Else
                                    Exit Do
                                End If
                            Loop
                        End If

                        PBS.EditRec(rs)
                        For c = 1 To 24
                            ' Zeros are skipped because the range was already zeroed by the update
                            ' above.
                            If rzUqty(c) <> 0 Then
                                rs.Fields("u" & Trim(Str(c))).Value = rzUqty(c)
                            End If

                            If rzXqty(c) <> 0 Then
                                rs.Fields("x" & Trim(Str(c))).Value = rzXqty(c)
                            End If

                            If rzSval(c) <> 0 Then
                                rs.Fields("s" & Trim(Str(c))).Value = rzSval(c)
                            End If

                            If rzPval(c) <> 0 Then
                                rs.Fields("p" & Trim(Str(c))).Value = rzPval(c)
                            End If
                        Next

                        PBS.UpdateRec(rs)
                        rs.MoveNext()


                        recCount = recCount + 1
                        If recCount Mod 100 = 0 Then
                            recCount = recCount
                        End If

                    Loop

                End If

            End If

            rs.Close()
            rs1.Close()

            ' Opening by table name gives a table-type recordset, which Index and Seek require.
            rs = db.OpenRecordset("CsgnStat")

            rs.Index = "Part"
            Dim docount As Integer = 0

            For a As Integer = 0 To rowCount - 1

                ' N rows are CsgnGrph rows that no CsgnStat record claimed during the merge walk.
                If rows(10, a) = "N" Then
                    rs.Seek("=", rows(0, a), rows(1, a))
                    Dim isNewRec As Boolean = rs.NoMatch
                    ' When several N rows share a part and area, the first adds the record with
                    ' all slots set, and later ones find it and edit only their own slot, keeping
                    ' earlier values.
                    If isNewRec Then
                        PBS.AddNewRec(rs)
                        rs.Fields("Part").Value = Trim(rows(0, a) & "")
                        rs.Fields("Area").Value = Trim(rows(1, a) & "")
                    Else
                        PBS.EditRec(rs)
                    End If

                    rzMo = Val(rows(2, a) & "")
                    rzYr = Val(rows(3, a) & "")
                    rzYrMo = 24 - (currYrMo24 - (rzYr * 12 + rzMo))

                    For c = 1 To 24

                        ' A slot outside 1..24 matches no c, so a new record from such a row is
                        ' left all zeros.
                        If c = rzYrMo Then
                            rs.Fields("u" & Trim(Str(c))).Value = Val(rows(4, a) & "")
                            rs.Fields("x" & Trim(Str(c))).Value = Val(rows(5, a) & "")
                            rs.Fields("s" & Trim(Str(c))).Value = Val(rows(6, a) & "")
                            rs.Fields("p" & Trim(Str(c))).Value = Val(rows(9, a) & "")

                        ElseIf isNewRec Then
                            rs.Fields("u" & Trim(Str(c))).Value = 0
                            rs.Fields("x" & Trim(Str(c))).Value = 0
                            rs.Fields("s" & Trim(Str(c))).Value = 0
                            rs.Fields("p" & Trim(Str(c))).Value = 0
                        End If

                    Next
                    docount = docount + 1
                    PBS.UpdateRec(rs)
                End If

            Next
            rs.Close()
            db.Close()

            stopwatch.Stop()
            ' Restores the directory and drive saved before the database was opened.
            ChDir((oldDir))
            If Mid(oldDir, 2, 1) = ":" Then
                ChDrive(Mid(oldDir, 1, 1))
            End If

            ' An empty return tells the caller that the product list is exhausted.
            If maxReached Then toItem2 = ""

            Return toItem2
        Catch ex As Exception
            ' Exceptions come back as text starting with !, the same marker as the date-format
            ' error.
            Return "!" & ex.Message
        End Try

    End Function

End Class
