' Keeps outstanding order quantities and values in pbs.mdb up to date. Branch transfer lines add
' to per-area ProdCsgn totals, SetNewPeriod moves the Info period to the first day of the next
' month, and GenerateProductOrdersSQL rebuilds Product order totals for a range of parts after
' purging old and orphaned order lines. The two DAO methods switch the process's working directory
' and drive to the database folder, open pbs.mdb by its relative name with dbPwd, and switch back
' afterwards. Failures come back as return strings, mostly starting with "!", instead of being
' thrown to the caller. With NewPeriodYN set, GenerateProductOrdersSQL works out the same
' next-period date that SetNewPeriod stores, so it can compute figures for the coming period
' before that period is saved.
Imports System.Math
Imports GemBox.Spreadsheet
Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Walks every stock transaction whose id starts with BT and updates two ProdCsgn rows for its
    ''' part: one for the source area and one for the destination area, creating either row if it is
    ''' missing. Only the first character of Status decides the effect. R adds to JCOrdQty/JCOrdVal
    ''' at the source and to SuppOrdQty/SuppOrdVal at the destination, T adds only at the
    ''' destination, and any other status changes no figures but still creates missing rows. Values
    ''' use the product's AveCost, so Supp 5 at AveCost 12.50 adds 5 and 62.50.
    ''' </summary>
    Public Function generateBranchTransfers(ByVal DBLocation As String) As String
        Dim db As New DAO.DBEngine
        Dim pbsDb As DAO.Database
        Dim tProduct, tProdCsgn, trStkTrans As DAO.Recordset
        Dim PBSDate As Date
        Dim i As Integer
        Dim sStart, sdbFile As String
        Dim stkAdr As Integer
        Dim SupplierCode As String = ""
        Dim statement As String = ""
        Dim prevproduct As Integer = 0
        Dim sql As String = ""
        Dim updatesql As String = ""
        Dim deletesql As String = ""
        Dim checkTable As String = ""
        Dim checkPart As String = ""
        Dim part As String = ""
        Dim fromArea As String = ""
        Dim toArea As String = ""
        Dim qty As Double = 0
        Dim trnType As String = ""
        Dim pbs999 As Boolean = False
        Dim Secondstk As Boolean = False
        Dim UpdateSS As Boolean = False
        Dim activated999 As Boolean
        Try
            ' Only the first row of the Info/businfo join is read; activated999 decides below
            ' whether transactions come from the pbo or the pbs Stktrans.
            Dim dRow = DataAccess.GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,BOMonths,COMonths,SOMonths from info,businfo", "Info", DBLocation).Tables(0).Rows(0)
            PBSDate = dRow("PbsDate")
            activated999 = dRow("Activated999")
            pbs999 = dRow("CsgnYN")
            'Update PBS
            sStart = CurDir$()
            ' pbs.mdb is opened by its relative name, so the current directory must point at
            ' DBLocation first; sStart keeps the old directory so both exit paths can restore it.
            ChDir(DBLocation)
            ' ChDir does not change the current drive, so for a path with a drive letter the drive
            ' is switched separately; paths without one skip this step.
            If Mid$(DBLocation, 2, 1) = ":" Then
                ChDrive(Mid$(DBLocation, 1, 1))
            End If
            pbsDb = db.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)
            tProduct = pbsDb.OpenRecordset("Product")
            tProduct.Index = "Part"
            tProdCsgn = pbsDb.OpenRecordset("ProdCsgn")
            ' Seek needs Index set on a table-type recordset; ProdCsgn is sought with part and
            ' area together, so its Part index covers both keys.
            tProdCsgn.Index = "Part"
            If activated999 Then
                sql = "Select Part,TrnType,Ord,Supp,Price,Nett,FromArea,ToArea,Status from pbo.Stktrans"
            Else
                sql = "Select Part,TrnType,Ord,Supp,Price,Nett,FromArea,ToArea,Status from pbs.Stktrans"
            End If
            ' In Access SQL the * is the wildcard, so this keeps ids beginning with BT; sorting by
            ' part only orders the work, since each row is handled on its own.
            sql &= " where (id like 'BT*')"
            sql &= " order by part"
            trStkTrans = pbsDb.OpenRecordset(sql)
            If trStkTrans.RecordCount > 0 Then
                ' MoveLast then MoveFirst loads the whole recordset and starts at the first row;
                ' the RecordCount check skips the loop when the query returns nothing.
                trStkTrans.MoveLast()
                trStkTrans.MoveFirst()
                Do While Not trStkTrans.EOF
                    part = Trim(trStkTrans.Fields("Part").Value & "")
                    fromArea = Trim(trStkTrans.Fields("FromArea").Value & "")
                    toArea = Trim(trStkTrans.Fields("ToArea").Value & "")
                    ' Trimming and upper-casing mean that leading spaces or lower case do not stop
                    ' a match on R or T.
                    trnType = UCase(Trim(trStkTrans.Fields("Status").Value & ""))
                    trnType = Mid(trnType, 1, 1) 'i.e since BTR and BTT should be included
                    ' Val gives 0 for a null or non-numeric Supp, so such a row adds nothing but
                    ' still goes through the writes below.
                    qty = Val(trStkTrans.Fields("Supp").Value & "")
                    ' Every part must exist in Product because its AveCost prices the movement; a
                    ' missing part ends the run with an error, and rows already updated stay as
                    ' written.
                    tProduct.Seek("=", part)
                    If tProduct.NoMatch Then
                        Throw New Exception("Error StkUpdate Part:" & part & " Not Found")
                    End If
                    ' Source-area row: it is edited if found, otherwise appended with Part and
                    ' Area set so that the new row matches the seek keys.
                    tProdCsgn.Seek("=", part, fromArea)
                    If Not tProdCsgn.NoMatch Then
                        If PBS.EditRec(tProdCsgn) = False Then
                            Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    Else
                        If PBS.AddNewRec(tProdCsgn) = False Then
                            Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                        tProdCsgn.Fields("Part").Value = part
                        tProdCsgn.Fields("Area").Value = fromArea
                    End If
                    ' Only R affects the source area, and JCOrdVal grows by AveCost times
                    ' quantity, not by the transaction's own price.
                    If trnType = "R" Then
                        tProdCsgn.Fields("JCOrdQty").Value = Val(tProdCsgn.Fields("JCOrdQty").Value & "") + qty
                        tProdCsgn.Fields("JCOrdVal").Value = Val(tProdCsgn.Fields("JCOrdVal").Value & "") + Val(tProduct.Fields("AveCost").Value & "") * qty
                    End If
                    ' UpdateRec runs even for a T status, so a newly added source row is saved
                    ' with only Part and Area filled.
                    If PBS.UpdateRec(tProdCsgn) = False Then
                        Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    End If
                    ' The destination row follows the same find-or-add pattern; when fromArea
                    ' equals toArea, both steps land on the same row.
                    tProdCsgn.Seek("=", part, toArea)
                    If Not tProdCsgn.NoMatch Then
                        If PBS.EditRec(tProdCsgn) = False Then
                            Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    Else
                        If PBS.AddNewRec(tProdCsgn) = False Then
                            Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                        tProdCsgn.Fields("Part").Value = part
                        tProdCsgn.Fields("Area").Value = toArea
                    End If
                    If trnType = "R" Then
                        tProdCsgn.Fields("SuppOrdQty").Value = Val(tProdCsgn.Fields("SuppOrdQty").Value & "") + qty
                        tProdCsgn.Fields("SuppOrdVal").Value = Val(tProdCsgn.Fields("SuppOrdVal").Value & "") + Val(tProduct.Fields("AveCost").Value & "") * qty
                    End If
                    ' R and T make the same addition here, so an R row adds qty to SuppOrdQty at
                    ' the destination and to JCOrdQty at the source.
                    If trnType = "T" Then
                        tProdCsgn.Fields("SuppOrdQty").Value = Val(tProdCsgn.Fields("SuppOrdQty").Value & "") + qty
                        tProdCsgn.Fields("SuppOrdVal").Value = Val(tProdCsgn.Fields("SuppOrdVal").Value & "") + Val(tProduct.Fields("AveCost").Value & "") * qty
                    End If
                    If PBS.UpdateRec(tProdCsgn) = False Then
                        Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    End If
                    trStkTrans.MoveNext()
                Loop
            End If
            ' Recordsets are closed before the database, then the directory and drive go back to
            ' sStart.
            tProduct.Close()
            tProdCsgn.Close()
            trStkTrans.Close()
            pbsDb.Close()
            ChDir(sStart)
            If Mid$(sStart, 2, 1) = ":" Then
                ChDrive(Mid$(sStart, 1, 1))
            End If
            Return "Success"
        Catch ex As Exception
            PBS.CloseAll(pbsDb)
            ' sStart is empty only if the failure came before the directory was read, and then
            ' there is nothing to restore.
            If sStart <> "" Then
                ChDir(sStart)
                If Mid$(sStart, 2, 1) = ":" Then
                    ChDrive(Mid$(sStart, 1, 1))
                End If
            End If
            ' The leading "!" marks failure, so callers can tell it apart from "Success" by the
            ' first character.
            Return "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Advances the period in the first Info row to the first day of the following month and
    ''' updates PbsDate, PeriodNo and YearNo together. The directory change is undone in Finally, so
    ''' it is restored on success and on failure.
    ''' </summary>
    Public Function SetNewPeriod(ByVal dblocation As String)
        Dim pbsDb As DAO.Database
        ' Read before the Try so that Finally always has a directory to return to.
        Dim sStart As String = CurDir$()
        Try
            Dim db As New DAO.DBEngine
            Dim trInfo As DAO.Recordset
            Dim sdbFile As String
            Dim stkAdr As Integer
            Dim oldPeriod As Date
            ChDir(dblocation)
            If Mid$(dblocation, 2, 1) = ":" Then
                ChDrive(Mid$(dblocation, 1, 1))
            End If
            pbsDb = db.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)
            'Get current period
            trInfo = pbsDb.OpenRecordset("Info")
            trInfo.MoveFirst()
            oldPeriod = trInfo.Fields("PbsDate").Value
            ' DateAdd moves one month, clamping the day to the month's end, then the "01" format
            ' forces day 1, so day 31 of month 12 becomes day 1 of month 1 of the next year. The
            ' string round trip relies on CDate parsing the MMM month name in the current culture.
            Dim newPeriod As Date = CDate(DateAdd(DateInterval.Month, 1, oldPeriod).ToString("01/MMM/yyyy"))
            If PBS.EditRec(trInfo) = False Then
                Throw New Exception("Error SetNewPeriod " & PBS.errorMessage)
            End If
            trInfo.Fields("PbsDate").Value = newPeriod
            ' Both values come from the new date, so in the year-end example PeriodNo becomes 1
            ' and YearNo the old year plus 1.
            trInfo.Fields("PeriodNo").Value = Month(newPeriod)
            trInfo.Fields("YearNo").Value = Year(newPeriod)
            If PBS.UpdateRec(trInfo) = False Then
                Throw New Exception("Error SetNewPeriod " & PBS.errorMessage)
            End If
            trInfo.Close()
            pbsDb.Close()
            Return "Success"
        Catch ex As Exception
            PBS.CloseAll(pbsDb)
            Return "!" & ex.Message
        Finally
            ChDir(sStart)
            If Mid$(sStart, 2, 1) = ":" Then
                ChDrive(Mid$(sStart, 1, 1))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the eight order fields of Product for one contiguous range of parts. These are the
    ''' customer, job, supplier and back orders, each as a quantity and a value. Returns the last
    ''' part of that range so the caller can continue from it, or an empty string once the final
    ''' range is done. An empty fromItem first triggers the purge of aged and orphaned BO, CO and SO
    ''' lines. When CsgnYN is on, the same range is passed to GenerateProductAreaOrders.
    ''' </summary>
    Public Function GenerateProductOrdersSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim sql, updatesql, selectsql, LastPart As String
            Dim fromPbo, CsgnYN, ConsolidateMinMax, SalesIncludeUsage As Boolean
            Dim CurrYYYYMM, minYYYYMM, maxYYYYMM, maxYYYYMMF, maxYYYYMML, minYYYYMMF, minYYYYMML As Integer
            Dim timeCheck As New Stopwatch
            Dim dtProduct As DataTable
            Dim PBSDate As Date
            Dim BOMonths, COMonths, SOMonths, unpaidmonths As Integer
            sql = ""
            updatesql = ""
            selectsql = ""
            LastPart = ""
            Dim done As Boolean = False
            Dim LastCalled As Boolean = False
            Dim CopyWait As Integer = 0
            timeCheck.Start()
            ' copytmpFile, given pbzsql.mdb and pbssql.mdb, must return Success before anything
            ' else runs; the totals are later staged in [pbssql].tmpProduct.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If
            Dim dRow = DataAccess.GetPBSData("Select pbsdate, activated999, CsgnYN, BOMonths, COMonths, SOMonths from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            PBSDate = dRow("PbsDate")
            ' Same first-of-next-month calculation as SetNewPeriod, so order lines can be aged
            ' against the coming period before it is stored.
            If NewPeriodYN Then
                PBSDate = CDate(DateAdd(DateInterval.Month, 1, PBSDate).ToString("01/MMM/yyyy"))
            End If
            ' An explicit currDate overrides both the stored and the advanced period. Any
            ' non-empty string passes this comparison, and one that IsDate rejects ends the call
            ' with a "!" message before pbs.mdb is changed.
            If currDate > "" Then
                If IsDate(currDate) Then
                    PBSDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            fromPbo = dRow("Activated999")
            CsgnYN = dRow("CsgnYN")
            ' An empty fromItem marks the first call of a run, which is the only call that purges
            ' order lines.
            If fromItem = "" Then
                BOMonths = Val(dRow("BOMonths") & "")
                COMonths = Val(dRow("COMonths") & "")
                SOMonths = Val(dRow("SOMonths") & "")
                Dim toDate As Date
                If BOMonths > 0 Then
                    ' The cut-off is the configured months plus one before the period. For
                    ' example, with BOMonths 3 and a period in month 8, lines due on or before the
                    ' same day of month 4 are deleted; a setting of 0 or less skips this purge.
                    toDate = DateAdd(DateInterval.Month, (BOMonths + 1) * -1, PBSDate)
                    sql = "Delete * from pbo.stktrans where id like 'BO*' and stktrans.duedate <=#" & toDate.ToString("dd/MMM/yyyy") & "#"
                    If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                        Return PBS.errorMessage
                    End If
                End If
                If COMonths > 0 Then
                    toDate = DateAdd(DateInterval.Month, (COMonths + 1) * -1, PBSDate)
                    ' The customer-order purge spares suspended lines and lines entered from POS.
                    sql = "Delete * from pbo.stktrans where id like 'CO*' and stktrans.duedate <=#" & toDate.ToString("dd/MMM/yyyy") & "# and suspended=false and enteredfrom<>'POS'"
                    If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                        Return PBS.errorMessage
                    End If
                End If
                If SOMonths > 0 Then
                    toDate = DateAdd(DateInterval.Month, (SOMonths + 1) * -1, PBSDate)
                    sql = "Delete * from pbo.stktrans where id like 'SO*' and stktrans.duedate <=#" & toDate.ToString("dd/MMM/yyyy") & "#"
                    If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                        Return PBS.errorMessage
                    End If
                End If

                ' CO and SO lines that carry a real part code (not null and sorting after '.') but
                ' have an Ord of 0 are removed whatever their age.
                sql = "DELETE *FROM [pbo].Stktrans WHERE stktrans.id like 'CO*' and (isnull(stktrans.part)=false and stktrans.part>'.') and stktrans.ord=0"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "DELETE *FROM [pbo].Stktrans WHERE stktrans.id like 'SO*' and (isnull(stktrans.part)=false and stktrans.part>'.') and stktrans.ord=0"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                ' Orphans are removed by mark-then-delete: lines with no matching pbstrans header
                ' get Reference set to DELETE, then every marked line is deleted. Lines are
                ' handled first, so a header whose lines were all removed above also counts as
                ' orphaned in the header steps.
                sql = "update pbo.stktrans left join pbo.pbstrans on pbstrans.id=stktrans.id set stktrans.reference ='DELETE' where  stktrans.id like 'CO*' and isnull(pbstrans.id)"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "Delete * from pbo.stktrans where stktrans.reference ='DELETE' and stktrans.id like 'CO*'"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "update pbo.stktrans left join pbo.pbstrans on pbstrans.id=stktrans.id set stktrans.reference ='DELETE' where  stktrans.id like 'SO*' and isnull(pbstrans.id)"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "Delete * from pbo.stktrans where stktrans.reference ='DELETE' and stktrans.id like 'SO*'"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                ' Headers with no remaining stktrans lines are marked through CustCode for CO and
                ' SuppCode for SO, then deleted by that marker.
                sql = "update pbo.pbstrans left join pbo.stktrans on stktrans.id=pbstrans.id set pbstrans.custcode ='DELETE' where  pbstrans.id like 'CO*' and isnull(stktrans.id)"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "Delete * from pbo.pbstrans where pbstrans.custcode ='DELETE' and pbstrans.id like 'CO*'"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "update pbo.pbstrans left join pbo.stktrans on stktrans.id=pbstrans.id set pbstrans.suppcode ='DELETE' where  pbstrans.id like 'SO*' and isnull(stktrans.id)"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "Delete * from pbo.pbstrans where pbstrans.suppcode ='DELETE' and pbstrans.id like 'SO*'"
                If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return PBS.errorMessage
                End If

            End If

            Dim fromProduct As String
            Dim toProduct As String
            ' Without toItem the range is found here; fetching one row more than maxRecords shows
            ' whether parts remain after this batch.
            If toItem = "" Then
                sql = "select top " & Str(maxRecords + 1) & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                dtProduct = DataAccess.GetPBSData(sql, "Product", dbLocation).Tables(0)
                fromProduct = fromItem
                ' With maxRecords 100 and 101 rows back, the 100th part ends the range and done
                ' stays False; with 100 or fewer rows, the last part fetched ends it and done is
                ' True. This needs maxRecords of at least 1 and at least one part after fromItem,
                ' otherwise the row index is negative and the error comes back as "!" text.
                If dtProduct.Rows.Count > maxRecords Then
                    toProduct = dtProduct.Rows(dtProduct.Rows.Count - 2)("Part")
                    done = False
                Else
                    toProduct = dtProduct.Rows(dtProduct.Rows.Count - 1)("Part")
                    done = True
                End If
            Else 'sets product order
                fromProduct = fromItem
                toProduct = toItem
            End If
            'Zero out the product order fields
            sql = "update product set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0"
            ' Both ends of the range are inclusive, so fromItem itself is reset and rebuilt even
            ' though the batch query looked only past it. Zeroing first leaves parts with no order
            ' lines at 0, because the later join touches only parts that have lines.
            sql = sql & " where part >='" & Replace(fromProduct, "'", "''") & "' and part <='" & Replace(toProduct, "'", "''") & "'"
            If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If
            ' Counting months as year*12+month lets them compare across years. maxYYYYMML is July
            ' of this year when the month is after June, otherwise July of last year; for month 3
            ' of year Y it is (Y-1)*12+7, minYYYYMMF is twelve lower and maxYYYYMMF one lower.
            CurrYYYYMM = Year(PBSDate) * 12 + Month(PBSDate)
            minYYYYMM = CurrYYYYMM
            If Month(PBSDate) > 6 Then
                maxYYYYMML = Year(PBSDate) * 12 + 7 'Last half year from july
            Else
                maxYYYYMML = ((Year(PBSDate) - 1) * 12 + 7)
            End If
            maxYYYYMM = minYYYYMM
            minYYYYMMF = (maxYYYYMML - 12)
            maxYYYYMMF = (maxYYYYMML - 1)
            ' Stages one row per part. CO lines split by Suspended into customer-order (false) and
            ' job-order (true) totals, SO lines give supplier orders and BO lines back orders, and
            ' a null Supp or Nett adds 0. The category follows TrnType, while the row filter uses
            ' the id prefix.
            sql = " INSERT INTO [pbssql].tmpProduct SELECT stktrans.part AS part,"
            sql &= "  sum(iif(stktrans.trntype='CO'  and isnull(stktrans.supp)=false and suspended=false,stktrans.supp,0)) AS [custordqty]"
            sql &= ", sum(iif(stktrans.trntype='CO'  and isnull(stktrans.nett)=false and suspended=false,stktrans.nett,0)) AS [custordval]"
            sql &= ", sum(iif(stktrans.trntype='CO'  and isnull(stktrans.supp)=false and suspended=true,stktrans.supp,0)) AS [jcordqty]"
            sql &= ", sum(iif(stktrans.trntype='CO' and isnull(stktrans.nett)=false and suspended=true,stktrans.nett,0)) AS [jcordval]"
            sql &= ", sum(iif(stktrans.trntype='SO' and isnull(stktrans.supp)=false ,stktrans.supp,0)) AS [suppordqty]"
            ' Unlike the other values, the supplier-order value is Product.LastCost times quantity
            ' rather than the line's Nett.
            sql &= ", sum(iif(stktrans.trntype='SO' and isnull(stktrans.supp)=false ,stktrans.supp*product.lastcost,0)) AS [suppordval]"
            sql &= ", sum(iif(stktrans.trntype='BO'  and isnull(stktrans.supp)=false,stktrans.supp,0)) AS [bkordqty]"
            sql &= ", sum(iif(stktrans.trntype='BO'  and isnull(stktrans.nett)=false,stktrans.nett,0)) AS [bkordval]"
            ' Activated999 picks the pbo or pbs Stktrans here, as it does in
            ' generateBranchTransfers.
            If fromPbo Then
                sql &= " from pbo.stktrans inner join pbs.product on stktrans.part=product.part"
            Else
                sql &= " from pbs.stktrans inner join pbs.product on stktrans.part=product.part"
            End If
            sql &= " where stktrans.part >='" & Replace(fromProduct, "'", "''") & "' and stktrans.part <='" & Replace(toProduct, "'", "''") & "'"
            sql &= " and  (id  like 'BO*' or id  like 'CO*' or id like 'SO*')"
            sql &= " GROUP BY stktrans.part"
            If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If
            'Update information to product table from temp table
            sql = "UPDATE product INNER JOIN [pbssql].tmpProduct ON product.part=tmpProduct.part set"
            ' The inner join copies only parts that have a staged row, and iif turns a null total
            ' into 0.
            sql &= "  product.[custordqty]=iif(isnull(tmpProduct.[custordqty]),0,tmpProduct.[custordqty])"
            sql &= ", product.[custordval]=iif(isnull(tmpProduct.[custordval]),0,tmpProduct.[custordval])"
            sql &= ", product.[suppordqty]=iif(isnull(tmpProduct.[suppordqty]),0,tmpProduct.[suppordqty])"
            sql &= ", product.[suppordval]=iif(isnull(tmpProduct.[suppordval]),0,tmpProduct.[suppordval])"
            sql &= ", product.[bkordqty]=iif(isnull(tmpProduct.[bkordqty]),0,tmpProduct.[bkordqty])"
            sql &= ", product.[bkordval]=iif(isnull(tmpProduct.[bkordval]),0,tmpProduct.[bkordval])"
            sql &= ", product.[jcordqty]=iif(isnull(tmpProduct.[jcordqty]),0,tmpProduct.[jcordqty])"
            sql &= ", product.[jcordval]=iif(isnull(tmpProduct.[jcordval]),0,tmpProduct.[jcordval])"
            sql = sql & " where product.part >='" & Replace(fromProduct, "'", "''") & "' and product.part <='" & Replace(toProduct, "'", "''") & "'"
            If DataAccess.UpdateSQL(sql, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return PBS.errorMessage
            End If
            timeCheck.Stop()
            ' An area-pass error is rethrown and comes back with a "!" prefix from the Catch
            ' below; a successful result is not otherwise used.
            If CsgnYN Then 'If CsgnYN is active process csgn areas
                Dim result As String = GenerateProductAreaOrders(dbLocation, NewPeriodYN, fromProduct, toProduct, maxRecords, currDate)
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                End If
            End If
            ' An empty return tells the caller the last batch is done; otherwise the returned part
            ' is where the next call should start.
            If done Then toProduct = "" 'Complete last call 
            Return toProduct
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

End Class
