' Recomputes per-product totals from consignment area rows, and rebuilds the rolling 24-month
' statistics, one batch of parts at a time. Each public function reads the period date and flags
' from info and businfo, then settles a part range: either the caller's fromItem to toItem, or the
' next maxRecords parts after fromItem. It works on that range and returns the range's upper part
' so the caller can pass it back as fromItem. An empty return means the product table is
' exhausted, and a leading "!" marks an error. GenerateProductAreaQty walks two DAO recordsets in
' step, while the SQL variants run statements through UpdateSQL in a fixed order.
Imports System.Math
Imports DAO

Partial Public Class GenerateStatistics
    ''' <summary>
    ''' Sets Product.InStkQty to the sum of the ProdCsgn quantities of the part's included areas. It
    ''' also copies the summed MinLvlQty and MaxLvlQty when ConsolidateMinMax is on. Parts with no
    ''' matching area rows keep their current values. The lower bound fromItem is exclusive and the
    ''' upper bound is inclusive.
    ''' </summary>
    Public Function GenerateProductAreaQty(ByVal dbLocation As String, NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String


        Dim dBE As New DAO.DBEngine
        Dim mydb As DAO.Database
        Dim prec As DAO.Recordset, rec2 As DAO.Recordset
        Dim currPbsDate As Date
        Dim currDir As String

        Dim totlines As Integer = 0

        Dim strsql As String = ""
        Dim pfrompart As String = ""
        Dim ptopart As String = ""
        Dim reachedend As Boolean = False

        Dim salesYN As Boolean = False
        Dim activated999 As Boolean = False
        Dim csgnYN As Boolean = False
        Dim consolidateMinMax As Boolean = False
        Try
            Dim prodarr
            Dim maxarea As Integer
            Dim prodinx As Integer
            Dim currProdPart As String
            Dim currProdArea As String
            Dim usedArea As Integer
            Dim Instkqty As Double, minlvlqty As Double, maxlvlqty As Double
            Dim sequence As Integer, recordsProcessed As Integer, recordsUpdated As Integer

            Dim sw As New Stopwatch
            sw.Start()
            Dim pinforec = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo",
                                      "Info", dbLocation)
            ' Only the first row of the info/businfo join is read. If the join yields no rows, the
            ' lookup throws and the Catch returns a "!" message.
            With pinforec.Tables(0).Rows(0)
                currPbsDate = .Item("PbsDate")
                If NewPeriodYN Then
                    ' Moves to the first day of the next month, for example a PbsDate of 15 Mar
                    ' 2024 becomes 01/Apr/2024. The formatted string is converted back to a Date
                    ' on assignment.
                    currPbsDate = DateAdd(DateInterval.Month, 1, currPbsDate).ToString("01/MMM/yyyy")
                End If
                ' A non-empty currDate overrides both the stored date and the NewPeriodYN shift.
                ' This return happens before the directory changes, so there is nothing to undo.
                If currDate > "" Then
                    If IsDate(currDate) Then
                        currPbsDate = currDate
                    Else
                        Return "! Incorrect date format: " & currDate
                    End If
                End If
                activated999 = .Item("Activated999")
                csgnYN = .Item("CsgnYN")
                consolidateMinMax = .Item("ConsolidateMinMax")
                salesYN = .Item("SalesIncludeUsage")

            End With

            Dim curYYYYMM As Integer
            Dim curMMYYYYMM As Integer
            ' Months are counted as year*12+month so that ranges become plain integer subtraction,
            ' for example March 2024 gives 24288+3 = 24291.
            curYYYYMM = (Year(currPbsDate) * 12) + Month(currPbsDate)
            curMMYYYYMM = curYYYYMM
            Dim curydYYYYMM As Integer
            Dim curydMMYYYYMM As Integer
            Dim firstydYYYYMM As Integer
            Dim lastydYYYYMM As Integer

            ' Picks the July that starts the year containing the date. For March 2024 that is
            ' 2023*12+7 = 24283, with first 24271 and last 24282; for August 2024 it is 24295.
            If Month(currPbsDate) > 6 Then
                curydYYYYMM = (Year(currPbsDate) * 12) + 7
                curydMMYYYYMM = curMMYYYYMM
                firstydYYYYMM = curydYYYYMM - 12
                lastydYYYYMM = curydYYYYMM - 1
            Else
                curydYYYYMM = ((Year(currPbsDate) - 1) * 12) + 7
                curydMMYYYYMM = curMMYYYYMM
                firstydYYYYMM = curydYYYYMM - 12
                lastydYYYYMM = curydYYYYMM - 1
            End If


            ' The current directory is saved and switched to dbLocation because OpenDatabase is
            ' given the bare file name pbs.mdb. ChDir alone does not change the current drive, so
            ' a path such as "D:\..." also needs ChDrive. Both are restored after the database is
            ' closed.
            currDir = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            mydb = dBE.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)
            ' get list of parts to process
            If toItem = "" Then
                Dim rec As Data.DataTable
                Dim sw2 = New Stopwatch
                ' no part supplied get the next batch of records
                strsql = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1) & " ", "") & "part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                ' Asks for one row more than maxRecords; the extra row only proves that more parts
                ' remain after this batch. With maxRecords 0 there is no TOP, so every remaining
                ' part forms one batch.
                rec = GetPBSData(strsql, "Product", dbLocation).Tables(0)
                pfrompart = fromItem
                ' No parts after fromItem: the range becomes empty, both recordsets find nothing,
                ' and the caller gets "".
                If rec.Rows.Count = 0 Then
                    ptopart = ""
                    reachedend = True
                ElseIf maxRecords > 0 AndAlso rec.Rows.Count > maxRecords Then
                    ptopart = rec.Rows(rec.Rows.Count - 2)("Part")

                    reachedend = False
                Else
                    ' Fewer rows than asked for means this batch reaches the last part, so
                    ' reachedend later blanks the return value.
                    ptopart = rec.Rows(rec.Rows.Count - 1)("Part")
                    reachedend = True
                End If

            Else
                pfrompart = fromItem
                ptopart = toItem
            End If
            sw.Stop()

            totlines = 0

            sequence = 0
            recordsProcessed = 0
            recordsUpdated = 0
            currProdPart = ""
            currProdArea = ""
            totlines = 0

            ' get the product areas to work through
            maxarea = 0
            prodinx = 0
            sw.Start()

            ' The lower bound is exclusive so that a returned ptopart, passed back as fromItem, is
            ' not processed twice.
            strsql = "Select Part,InStkQty,InStkVal,MinLvlQty,MinLvlVal,MaxLvlQty,MaxLvlVal,AveCost from Product where part >'" &
                     Replace(pfrompart, "'", "''") & "' and part <= '" & Replace(ptopart, "'", "''") & "' order by part"
            prec = mydb.OpenRecordset(strsql)

            ' Areas at or below '.' and areas flagged Exclude are left out of the totals. Sorting
            ' by part matches the product recordset, which the merge walk below depends on.
            strsql = "Select Part,prodCsgn.Area,InStkQty,MinLvlQty,MaxLvlQty from ProdCsgn inner Join CsgnArea on ProdCsgn.Area = CsgnArea.Area"
            strsql = strsql & " where part >'" & Replace(pfrompart, "'", "''") & "' and part <= '" & Replace(ptopart, "'", "''") & "' and ProdCsgn.Area >'.' and CsgnArea.Exclude=false order by part,ProdCsgn.Area"
            rec2 = mydb.OpenRecordset(strsql)
            ' A DAO RecordCount is only complete after moving to the last record, hence MoveLast
            ' then MoveFirst before it is used as the row count.
            If rec2.RecordCount > 0 Then
                rec2.MoveLast()
                rec2.MoveFirst()
                maxarea = rec2.RecordCount
                ' GetRows returns a two-dimensional array indexed (field, row). Field 0 is Part, 2
                ' is InStkQty, 3 is MinLvlQty and 4 is MaxLvlQty; Area in field 1 is not read.
                prodarr = rec2.GetRows(maxarea)
                prodinx = 0
                usedArea = 0
                ' currProdArea holds the Part column of the area row at prodinx, not an area code.
                ' It acts as the cursor compared against each product part.
                currProdArea = Trim(prodarr(0, prodinx))
                If prec.RecordCount > 0 Then
                    prec.MoveFirst()
                    While prec.EOF = False

                        currProdPart = Trim(prec!Part & "")
                        Instkqty = 0
                        minlvlqty = 0
                        maxlvlqty = 0
                        ' The area cursor is already past this part, so no area rows exist for it
                        ' and the product record is not touched.
                        If currProdArea > currProdPart Then
                            ' no areas for this product
                        Else
                            ' The usedArea count before the walk shows afterwards whether any row
                            ' matched this part. This distinguishes "no rows" from rows that sum
                            ' to zero.
                            Dim prevUsedArea As Integer = usedArea
                            ' This is a merge of two part-sorted lists. Area rows with a smaller
                            ' part (no product in range) are skipped, and equal ones are summed.
                            ' For example, rows A,A,B against product A add the two A rows and
                            ' stop on B. Val on value & "" turns a Null quantity into 0.
                            Do Until currProdArea > currProdPart
                                If currProdArea = currProdPart Then
                                    Instkqty = Instkqty + Val(prodarr(2, prodinx) & "")
                                    minlvlqty = minlvlqty + Val(prodarr(3, prodinx) & "")
                                    maxlvlqty = maxlvlqty + Val(prodarr(4, prodinx) & "")
                                    usedArea = usedArea + 1
                                End If
                                ' At the last area row the cursor stays put and the loop exits.
                                ' Every later product then compares against that last part, which
                                ' is smaller, so nothing more is added.
                                If prodinx < maxarea - 1 Then
                                    prodinx = prodinx + 1
                                    currProdArea = Trim(prodarr(0, prodinx))
                                Else
                                    Exit Do
                                End If
                            Loop

                            ' update product details
                            If usedArea > prevUsedArea Then
                                ' Only written when at least one area row matched, so a part whose
                                ' areas all sum to zero still gets InStkQty set to 0.
                                EditRec(prec)
                                prec!InStkQty = Instkqty
                                ' Min and max levels are replaced only under ConsolidateMinMax;
                                ' otherwise the product keeps its own levels.
                                If consolidateMinMax Then
                                    prec!MinLvlQty = minlvlqty
                                    prec!MaxLvlQty = maxlvlqty
                                End If
                                UpdateRec(prec)
                            End If

                        End If
                        prec.MoveNext()
                        totlines = totlines + 1
                        If totlines Mod 100 = 0 Then
                            totlines = totlines
                        End If
                    End While
                End If
            End If
            ' Closing happens only on the success path; any exception skips it and goes through
            ' releaseQuietly instead.
            prec.Close()
            rec2.Close()
            mydb.Close()

            sw.Stop()
            ' Returns to the directory and drive saved before the database was opened.
            ChDir(currDir)
            If Mid(currDir, 2, 1) = ":" Then ChDrive(Mid(currDir, 1, 1))

            ' An empty return tells the caller that no further batch is needed.
            If reachedend Then
                ptopart = ""
            End If
            Return ptopart
        Catch ex As Exception
            ' mydb, currDir and the recordsets may still be Nothing if the failure came early,
            ' which releaseQuietly has to tolerate.
            releaseQuietly(mydb, currDir, prec, rec2)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' For the error paths: closes the recordsets and the database, ignoring failures, and goes
    ''' back to the folder and drive of before (none when origDir is empty).
    ''' </summary>
    Private Sub releaseQuietly(ByVal db As DAO.Database, ByVal origDir As String, ByVal ParamArray rsts() As DAO.Recordset)
        PBS.CloseAll(rsts)
        PBS.CloseAll(db)
        PBS.RestoreDirQuiet(origDir)
    End Sub

    ''' <summary>
    ''' Does the area-quantity totals in bulk SQL. It zeroes InStkQty for the range, stages per-part
    ''' sums in tmpProduct, then copies the sums back. Here both range bounds are inclusive, and
    ''' parts without area rows end with InStkQty 0.
    ''' </summary>
    Public Function GenerateProductAreaQtySQL(ByVal dbLocation As String, NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String


        Try

            Dim sqlcmd As String = ""

            Dim strsql2 As String = ""
            Dim pfrompart As String = ""
            Dim ptopart As String = ""
            Dim reachedend As Boolean = False

            Dim sw As New Stopwatch
            Dim activated999 As Boolean = False
            Dim consolidateMinMax As Boolean = False
            Dim consolidateMinMaxVal As Boolean = False

            sw.Start()
            ' pbssql.mdb is prepared from pbzsql.mdb before the staging table in it is filled. Any
            ' result other than "Success" returns errorMessage.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return errorMessage
            End If
            Dim pinforec = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax from info,businfo",
                                      "Info", dbLocation)
            Dim currPbsDate As Date
            With pinforec.Tables(0).Rows(0)
                currPbsDate = .Item("PbsDate")
                If NewPeriodYN Then
                    currPbsDate = DateAdd(DateInterval.Month, 1, currPbsDate).ToString("01/MMM/yyyy")
                End If
                If currDate > "" Then
                    If IsDate(currDate) Then
                        currPbsDate = currDate
                    Else
                        Return "! Incorrect date format: " & currDate
                    End If
                End If
                activated999 = .Item("Activated999")
                consolidateMinMax = .Item("ConsolidateMinMax")
            End With
            ' get list of parts to process
            If toItem = "" Then
                ' no part supplied get the next batch of records
                strsql2 = "select top " & Str(maxRecords + 1) & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim rec As Data.DataTable
                ' The query always uses TOP maxRecords+1, so maxRecords 0 asks for a single part.
                ' If no parts remain, the row index becomes -1, the lookup throws, and the Catch
                ' returns a "!" message.
                rec = GetPBSData(strsql2, "Product", dbLocation).Tables(0)
                pfrompart = fromItem
                ' Same batch rule as the DAO version: an extra row means more parts follow, so the
                ' batch ends on the second-to-last row.
                If rec.Rows.Count > maxRecords Then
                    ptopart = rec.Rows(rec.Rows.Count - 2)("Part")
                    reachedend = False
                Else
                    ptopart = rec.Rows(rec.Rows.Count - 1)("Part")
                    reachedend = True
                End If

            Else
                pfrompart = fromItem
                ptopart = toItem
            End If
            sw.Start()

            ' get parts that qualify and table having default values
            sqlcmd = "update product set instkqty = 0"
            If consolidateMinMaxVal And consolidateMinMax Then
                sqlcmd = sqlcmd & ",minlvlqty=0, maxlvlqty=0,minlvlval=0,maxlvlval=0"
            End If
            ' Zeroing first makes every part in the range end at 0 unless the staged sums below
            ' replace the value.
            sqlcmd = sqlcmd & " where part >='" & Replace(pfrompart, "'", "''") & "' and part <='" & Replace(ptopart, "'", "''") & "'"
            If UpdateSQL(sqlcmd, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If

            ' Sums InStkQty per part over the included areas into tmpProduct, addressed through
            ' [pbssql]. The area filter is the same as in the DAO version.
            sqlcmd = "INSERT INTO [pbssql].tmpProduct SELECT prodcsgn.part AS part, sum(prodcsgn.instkqty) AS instkqty"
            If consolidateMinMaxVal And consolidateMinMax Then
                sqlcmd = sqlcmd & ", sum(prodcsgn.minlvlqty) AS minlvlqty, sum(prodcsgn.maxlvlqty) AS maxlvlqty"
            End If

            sqlcmd = sqlcmd & " FROM prodcsgn inner join csgnarea on prodcsgn.area = csgnarea.area"
            sqlcmd = sqlcmd & " where prodcsgn.part >='" & Replace(pfrompart, "'", "''") & "' and prodcsgn.part <='" & Replace(ptopart, "'", "''") & "' and prodcsgn.area > '.' and csgnarea.exclude = false "
            sqlcmd = sqlcmd & " GROUP BY prodcsgn.part"
            If UpdateSQL(sqlcmd, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If
            ' copy values back into product
            sqlcmd = "UPDATE product INNER JOIN [pbssql].tmpProduct ON product.part=tmpProduct.part SET"
            ' A Null staged sum is written as 0.
            sqlcmd = sqlcmd & " product.[instkqty]=iif(isnull(tmpProduct.[instkqty]),0,tmpProduct.[instkqty])"
            If consolidateMinMaxVal And consolidateMinMax Then
                sqlcmd = sqlcmd & ", product.[minlvlqty]=iif(isnull(tmpProduct.[minlvlqty]),0,tmpProduct.[minlvlqty])"
                sqlcmd = sqlcmd & ", product.[maxlvlqty]=iif(isnull(tmpProduct.[maxlvlqty]),0,tmpProduct.[maxlvlqty])"
                sqlcmd = sqlcmd & ", product.minlvlval = tmpProduct.minlvlqty*product.avecost"
                sqlcmd = sqlcmd & ", product.maxlvlval = tmpProduct.maxlvlqty*product.avecost"
            End If
            sqlcmd = sqlcmd & " where product.part >='" & Replace(pfrompart, "'", "''") & "' and product.part <='" & Replace(ptopart, "'", "''") & "'"
            ' Rows whose sum is 0 are skipped, which changes nothing because those parts were
            ' already zeroed above.
            sqlcmd = sqlcmd & " and tmpProduct.instkqty<>0"

            If UpdateSQL(sqlcmd, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If

            sw.Stop()
            ' An empty string tells the caller that the last batch is done.
            If reachedend Then
                ptopart = ""
            End If
            Return ptopart
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds the 24-month columns of prodstat from prodgrph for a batch of parts. It clears the
    ''' 96 columns, removes statistics for parts no longer in product, and adds prodstat rows for
    ''' parts that have graph data but no row. It then fills the columns through buildstatsql. Both
    ''' range bounds are inclusive.
    ''' </summary>
    Public Function GenerateProdStat24SQL(ByVal dbLocation As String, NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String


        Try

            Dim sqlcmd As String = ""

            Dim strsql2 As String = ""
            Dim pfrompart As String = ""
            Dim ptopart As String = ""
            Dim reachedend As Boolean = False

            Dim csgnYN As Boolean = False
            Dim consolidateMinMax As Boolean = False
            Dim salesYN As Boolean = False
            Dim sw As New Stopwatch
            Dim activated999 As Boolean = False

            sw.Start()
            ' Same preparation of pbssql.mdb as in the area SQL version; a failure returns
            ' errorMessage.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return errorMessage
            End If
            Dim pinforec = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage from info,businfo",
                                      "Info", dbLocation)
            Dim currPbsDate As Date
            With pinforec.Tables(0).Rows(0)
                currPbsDate = .Item("PbsDate")
                If NewPeriodYN Then
                    currPbsDate = DateAdd(DateInterval.Month, 1, currPbsDate).ToString("01/MMM/yyyy")
                End If
                If currDate > "" Then
                    If IsDate(currDate) Then
                        currPbsDate = currDate
                    Else
                        Return "! Incorrect date format: " & currDate
                    End If
                End If
                activated999 = .Item("Activated999")
                csgnYN = .Item("CsgnYN")
                consolidateMinMax = .Item("ConsolidateMinMax")
                salesYN = .Item("SalesIncludeUsage")
            End With
            ' get list of parts to process
            If toItem = "" Then
                ' no part supplied get the next batch of records
                strsql2 = "select top " & Str(maxRecords + 1) & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim rec As Data.DataTable
                rec = GetPBSData(strsql2, "Product", dbLocation).Tables(0)
                pfrompart = fromItem
                ' An empty product result throws on the row index and ends in the Catch. An extra
                ' row means the batch stops one part short of the rows returned.
                If rec.Rows.Count > maxRecords Then
                    ptopart = rec.Rows(rec.Rows.Count - 2)("Part")
                    reachedend = False
                Else
                    ptopart = rec.Rows(rec.Rows.Count - 1)("Part")
                    reachedend = True
                End If

            Else
                pfrompart = fromItem
                ptopart = toItem
            End If

            ' get parts that qualify and table having default values
            Dim setClauses As String = ""
            Dim x As Integer
            ' Builds u1=0,s1=0,p1=0,x1=0 through u24 to x24, 96 assignments in all, so months with
            ' no prodgrph data read 0 after the fill below.
            For x = 1 To 24
                If setClauses > "" Then setClauses = setClauses & ","
                setClauses = setClauses & "u" & Trim(Str(x)) & "=0"
                setClauses = setClauses & ",s" & Trim(Str(x)) & "=0"
                setClauses = setClauses & ",p" & Trim(Str(x)) & "=0"
                setClauses = setClauses & ",x" & Trim(Str(x)) & "=0"
            Next
            sqlcmd = "update prodstat set " & setClauses
            sqlcmd = sqlcmd & " where part >='" & Replace(pfrompart, "'", "''") & "' and part <='" & Replace(ptopart, "'", "''") & "'"
            If UpdateSQL(sqlcmd, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If

            Dim curYYYYMM As Integer
            Dim curMMYYYYMM As Integer
            ' Example: a period date in March 2024 gives 24291, the reference month that
            ' buildstatsql counts the 24 months from.
            curYYYYMM = (Year(currPbsDate) * 12) + Month(currPbsDate)
            curMMYYYYMM = curYYYYMM
            Dim curydYYYYMM As Integer
            Dim curydMMYYYYMM As Integer
            Dim firstydYYYYMM As Integer
            Dim lastydYYYYMM As Integer

            ' Same July-based year boundaries as in GenerateProductAreaQty, for example March 2024
            ' gives 24283.
            If Month(currPbsDate) > 6 Then
                curydYYYYMM = (Year(currPbsDate) * 12) + 7
                curydMMYYYYMM = curMMYYYYMM
                firstydYYYYMM = curydYYYYMM - 12
                lastydYYYYMM = curydYYYYMM - 1
            Else
                curydYYYYMM = ((Year(currPbsDate) - 1) * 12) + 7
                curydMMYYYYMM = curMMYYYYMM
                firstydYYYYMM = curydYYYYMM - 12
                lastydYYYYMM = curydYYYYMM - 1
            End If

            ' delete any prodgrph details for parts that no longer exist
            sqlcmd = "delete prodgrph.* from prodgrph left join product on product.part = prodgrph.part where isnull(product.part) "
            ' Removes prodgrph rows whose part no longer has a product. This has to run before the
            ' insert below, which takes its parts from prodgrph and would otherwise bring back
            ' prodstat rows for removed parts.
            sqlcmd = sqlcmd & " and prodgrph.part >='" & Replace(pfrompart, "'", "''") & "' and prodgrph.part <='" & Replace(ptopart, "'", "''") & "'"
            If UpdateSQL(sqlcmd, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If
            ' delete any prodstat details for parts that no longer exist
            sqlcmd = "delete prodstat.* from prodstat left join product on product.part = prodstat.part where isnull(product.part) "
            ' Removes prodstat rows for the same removed parts.
            sqlcmd = sqlcmd & " and prodstat.part >='" & Replace(pfrompart, "'", "''") & "' and prodstat.part <='" & Replace(ptopart, "'", "''") & "'"
            If UpdateSQL(sqlcmd, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If
            ' get parts that have no prodstat record and add
            sqlcmd = "insert into prodstat select distinct prodgrph.part from prodgrph left join prodstat on prodstat.part = prodgrph.part where isnull(prodstat.part) "
            ' Only the part is supplied; rows added here were not covered by the zeroing above, so
            ' their other columns start from the table's defaults.
            sqlcmd = sqlcmd & " and prodgrph.part >='" & Replace(pfrompart, "'", "''") & "' and prodgrph.part <='" & Replace(ptopart, "'", "''") & "'"
            If UpdateSQL(sqlcmd, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If

            'update the last 24 months
            setClauses = ""
            ' Each month offset x from 1 to 24 gets four columns: u from salesqty, s from
            ' salesval, p from profitval and x from usageqty. salesYN, read from
            ' SalesIncludeUsage, is passed through to each.
            For x = 1 To 24
                If setClauses > "" Then setClauses = setClauses & ","
                setClauses = setClauses & buildstatsql(curYYYYMM, x, "prodstat", "u", "prodgrph", "salesqty", salesYN)
                setClauses = setClauses & "," & buildstatsql(curYYYYMM, x, "prodstat", "s", "prodgrph", "salesval", salesYN)
                setClauses = setClauses & "," & buildstatsql(curYYYYMM, x, "prodstat", "p", "prodgrph", "profitval", salesYN)
                setClauses = setClauses & "," & buildstatsql(curYYYYMM, x, "prodstat", "x", "prodgrph", "usageqty", salesYN)
            Next
            sqlcmd = "update prodstat inner join prodgrph on prodgrph.part=prodstat.part SET " & setClauses
            ' Limits the joined graph rows to month indexes from curYYYYMM-24 onwards. For March
            ' 2024 (24291) that is 24267, which is March 2022.
            sqlcmd = sqlcmd & " where( prodgrph.[month]+prodgrph.[year]*12)  >=" & curYYYYMM - 24
            sqlcmd = sqlcmd & " and prodgrph.part >='" & Replace(pfrompart, "'", "''") & "' and prodgrph.part <='" & Replace(ptopart, "'", "''") & "'"
            If UpdateSQL(sqlcmd, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If

            sw.Stop()
            ' As in the other functions, an empty return marks the final batch.
            If reachedend Then
                ptopart = ""
            End If
            Return ptopart
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

End Class
