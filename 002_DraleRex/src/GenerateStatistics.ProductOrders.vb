Imports DAO
Imports System.Math
Imports System.Data.SqlClient
Imports DraleRex.clsBusiness
Imports GemBox.Spreadsheet
Partial Public Class GenerateStatistics
    Inherits System.Web.Services.WebService

    Public Function GenerateProductOrders(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, _
                                          Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", _
                                      Optional ByVal maxRecords As Integer = 0, Optional currDate As String = "") As String
        Dim dbEng As New DAO.DBEngine
        Dim db As Database
        Dim rsT, rs As Recordset
        Dim VELVATIXDate As Date
        Dim sdrecs(,) As Object
        Dim OldPath As String
        Dim recCnt As Integer
        Dim lastItem As String = ""
        Dim SQL As String = ""
        Dim fromPart As String = ""
        Dim toPart As String = ""
        Dim stkFromDate As String = ""
        Dim VELVATIX999Active As Boolean = False
        Dim CSGN_Compliant As Boolean = False
        Dim Cons_MinMax As Boolean = False
        Dim lastBatch As Boolean = False
        Dim SaleIncludeUsage As Boolean = False

        ' Part codes arrive with "&" sent as "^" and "<" as "`". They are mapped back here, before
        ' any comparison with PART values or use in SQL.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try

            Dim sw As New Stopwatch
            sw.Start()
            'get info from database
            Dim r As DataRow
            ' The settings tables are cross-joined and only the first row is read, so each table
            ' is expected to hold a single row.
            r = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,BOMonths,COMonths,SOMonths from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            VELVATIXDate = r.Item("PbsDate")
            ' A new period moves to the first day of the following month, so any day in December
            ' becomes the 1st of January of the next year.
            If NewPeriodYN Then VELVATIXDate = CDate(DateAdd(DateInterval.Month, 1, VELVATIXDate).ToString("01/MMM/yyyy"))
            ' An explicit currDate replaces the date, even one just advanced for a new period. An
            ' unparseable value returns a "!" message before any data is changed.
            If currDate > "" Then
                If IsDate(currDate) Then
                    VELVATIXDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            VELVATIX999Active = r.Item("Activated999")
            CSGN_Compliant = r.Item("CsgnYN")
            Cons_MinMax = r.Item("ConsolidateMinMax")
            SaleIncludeUsage = r.Item("SalesIncludeUsage")

            Dim Thismonth As Integer = (Year(VELVATIXDate) * 12) + Month(VELVATIXDate)
            Dim minMonth As Integer = Thismonth

            Dim minStartMth As Integer
            Dim MinEndMth As Integer
            Dim txMinStartMth As Integer
            Dim txMinEndMth As Integer
            If Month(VELVATIXDate) > 6 Then ' we are in the second half of the year 
                'the sales min shows 7 months from the first column month.
                minStartMth = (Year(VELVATIXDate) * 12) + 7
                MinEndMth = minMonth
                txMinStartMth = minStartMth - 12
                txMinEndMth = minStartMth - 1
                'produce a list of months from 7/year to this month
            Else ' can use 7 months 
                minStartMth = (Year(VELVATIXDate) - 1) * 12 + 7
                MinEndMth = minMonth
                txMinStartMth = minStartMth - 12
                txMinEndMth = minStartMth - 1
            End If

            'save the current directory
            OldPath = CurDir() : ChDir(dbLocation)
            'is the path to the database, drop the drive colon,
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            'open the database
            db = dbEng.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            ' Purging runs only when fromItem is empty, which is the first batch of a paged run.
            ' Later batches skip it so the tables are not purged again for each batch.
            Dim boMonths As Integer = 0
            Dim coMonths As Integer = 0
            Dim soMonths As Integer = 0

            If fromItem = "" Then
                ' Appending "" turns a null setting into an empty string, which Val reads as 0. A
                ' zero or negative count skips that purge.
                boMonths = Val(r("BOMonths") & "")
                coMonths = Val(r("COMonths") & "")
                soMonths = Val(r("SOMonths") & "")
                Dim delDate As DateTime
                If boMonths > 0 Then
                    ' The cutoff is one month further back than the setting. Example: boMonths 3
                    ' and a date of 15 Jun gives (3+1)*-1 = -4, so the cutoff is 15 Feb and back
                    ' orders due on or before it are deleted.
                    delDate = DateAdd(DateInterval.Month, (boMonths + 1) * -1, VELVATIXDate)
                    SQL = "Delete * from pbo.stktrans where id like 'BO*' and stktrans.duedate <=#" & delDate.ToString("dd/MMM/yyyy") & "#"
                    ' Each statement must report "Success". Otherwise the function stops and
                    ' returns ErrorMessage, and no later step in the run is applied.
                    If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                        Return ErrorMessage
                    End If
                End If
                If coMonths > 0 Then
                    delDate = DateAdd(DateInterval.Month, (coMonths + 1) * -1, VELVATIXDate)
                    ' Unlike the BO and SO purges, suspended customer orders and those entered
                    ' from POS are kept whatever their due date.
                    SQL = "Delete * from pbo.stktrans where id like 'CO*' and stktrans.duedate <=#" & delDate.ToString("dd/MMM/yyyy") & "# and suspended=false and enteredfrom<>'POS'"
                    If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                        Return ErrorMessage
                    End If
                End If

                If soMonths > 0 Then
                    delDate = DateAdd(DateInterval.Month, (soMonths + 1) * -1, VELVATIXDate)
                    SQL = "Delete * from pbo.stktrans where id like 'SO*' and stktrans.duedate <=#" & delDate.ToString("dd/MMM/yyyy") & "#"
                    If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                        Return ErrorMessage
                    End If
                End If

                ' Lets get rid of endorsements stocktrans which have 0 Quantity and already factored into VELVATIXTrans

                SQL = "DELETE *FROM [pbo].Stktrans WHERE stktrans.id like 'CO*' and (isnull(stktrans.part)=false and stktrans.part>'.') and stktrans.ord=0"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If
                SQL = "DELETE *FROM [pbo].Stktrans WHERE stktrans.id like 'SO*' and (isnull(stktrans.part)=false and stktrans.part>'.') and stktrans.ord=0"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If
                ' Orphan CO lines with no matching PBSTRANS header are marked with the reference
                ' 'DELETE' through the left join. The next statement then deletes every CO row
                ' carrying that mark.
                SQL = "update pbo.stktrans left join pbo.pbstrans on pbstrans.id=stktrans.id set stktrans.reference ='DELETE' where  stktrans.id like 'CO*' and isnull(pbstrans.id)"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If
                SQL = "Delete * from pbo.stktrans where stktrans.reference ='DELETE' and stktrans.id like 'CO*'"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If
                ' The same mark-then-delete pair is applied to SO lines without a header.
                SQL = "update pbo.stktrans left join pbo.pbstrans on pbstrans.id=stktrans.id set stktrans.reference ='DELETE' where  stktrans.id like 'SO*' and isnull(pbstrans.id)"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If
                SQL = "Delete * from pbo.stktrans where stktrans.reference ='DELETE' and stktrans.id like 'SO*'"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If

                ' This runs after the line purges, so headers whose lines were all deleted above
                ' also count as orphans. CO headers are marked in custcode and SO headers in
                ' suppcode, then deleted.
                SQL = "update pbo.pbstrans left join pbo.stktrans on stktrans.id=pbstrans.id set pbstrans.custcode ='DELETE' where  pbstrans.id like 'CO*' and isnull(stktrans.id)"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If
                SQL = "Delete * from pbo.pbstrans where pbstrans.custcode ='DELETE' and pbstrans.id like 'CO*'"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If
                SQL = "update pbo.pbstrans left join pbo.stktrans on stktrans.id=pbstrans.id set pbstrans.suppcode ='DELETE' where  pbstrans.id like 'SO*' and isnull(stktrans.id)"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If
                SQL = "Delete * from pbo.pbstrans where pbstrans.suppcode ='DELETE' and pbstrans.id like 'SO*'"
                If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                    Return ErrorMessage
                End If
            End If

            If toItem = "" Then
                ' Asks for one row more than maxRecords. The extra row only shows that another
                ' batch follows. Quotes in fromItem are doubled for the SQL literal.
                SQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim table As DataTable = GetPBSData(SQL, "Product", dbLocation).Tables(0)

                fromPart = fromItem
                ' Example: maxRecords 50 returns 51 rows, so toPart is the part at index 49 and
                ' the next call starts after it.
                If maxRecords > 0 AndAlso table.Rows.Count > maxRecords Then
                    toPart = table.Rows(table.Rows.Count - 2)("Part")
                    lastBatch = False 'not the last part
                Else
                    ' With no parts after fromItem, toPart stays empty, so the range "part <= ''"
                    ' selects nothing. The call still reports the last batch.
                    If table.Rows.Count > 0 Then toPart = table.Rows(table.Rows.Count - 1)("Part")
                    lastBatch = True
                End If

                'get the last part in the period
            Else
                ' With an explicit toItem the range is used as given, and lastBatch stays False,
                ' so toItem itself is returned.
                fromPart = fromItem
                toPart = toItem
            End If

            'make the mods to the Transactions
            'clear the order quantities
            SQL = "update product set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0"
            ' The lower bound is exclusive because fromPart is the last part of the previous
            ' batch, which has already been processed.
            SQL = SQL & " where part >'" & Replace(fromPart, "'", "''") & "' and part <='" & Replace(toPart, "'", "''") & "'"

            If UpdateSQL(SQL, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return ErrorMessage
            End If

            Dim sdRecs1 = New Object
            Dim Nbrrecords1 As Integer = 0
            Dim x = 0
            Dim stPart As String = ""
            Dim lastPart As String = ""
            Dim cnt1 As Integer = 0
            Dim CO As Integer = 0
            Dim CustOrdQty As Double = 0.0
            Dim CustOrdVal As Double = 0.0
            Dim SuppOrdQty As Double = 0.0
            Dim SuppOrdVal As Double = 0.0
            Dim BkOrdQty As Double = 0.0
            Dim BkOrdVal As Double = 0.0
            Dim JCOrdQty As Double = 0.0
            Dim JCOrdVal As Double = 0.0
            Dim prodAveCost As Double = 0.0

            sw.Start()
            SQL = "Part"
            SQL &= ",CustOrdQty,CustOrdVal,SuppOrdQty,SuppOrdVal,BkOrdQty,BkOrdVal,JCOrdQty,JCOrdVal,AveCost"

            ' Products and order lines are both read in part order. The loop below relies on this
            ' to walk the two sets in step as a merge.
            SQL = "Select " & SQL & " from Product where part >'" & Replace(fromPart, "'", "''") & "' and part <= '" & Replace(toPart, "'", "''") & "' order by part"
            rsT = db.OpenRecordset(SQL)

            ' When VELVATIX999Active is set, order lines come from the pbo Stktrans table,
            ' otherwise from the pbs one.
            If VELVATIX999Active Then
                SQL = "Select Part,TrnType,Ord,Supp,Price,Nett,suspended from pbo.Stktrans"
            Else
                SQL = "Select Part,TrnType,Ord,Supp,Price,Nett,suspended from pbs.Stktrans"
            End If

            ' An empty start is replaced by ".", so order lines with part codes sorting at or
            ' below "." are never summed.
            Dim tempfrom As String = fromPart
            If tempfrom = "" Then
                tempfrom = "."
            End If
            SQL = SQL & " where part >'" & Replace(tempfrom, "'", "''") & "' and part <= '" & Replace(toPart, "'", "''") & "'"
            SQL = SQL & " and (id like 'BO*' or id like 'CO*' or id like 'SO*')"
            SQL = SQL & " order by part"
            rs = db.OpenRecordset(SQL)
            ' The RecordCount of a DAO recordset can be partial until MoveLast has been called.
            ' The move to the end and back makes GetRows read every row.
            If rs.RecordCount > 0 Then
                rs.MoveLast(0) : rs.MoveFirst()
                Nbrrecords1 = rs.RecordCount
                ' GetRows gives a (field, row) array in SELECT order: 0 Part, 1 TrnType, 2 Ord, 3
                ' Supp, 4 Price, 5 Nett, 6 suspended.
                sdRecs1 = rs.GetRows(Nbrrecords1)
                x = 0
                CO = 0
                stPart = Trim(sdRecs1(0, x))
                If rsT.RecordCount > 0 Then
                    rsT.MoveFirst()
                    While Not rsT.EOF
                        lastPart = Trim(rsT.Fields("Part").Value & "")
                        prodAveCost = Val(rsT.Fields("AveCost").Value & "")
                        CustOrdQty = 0.0 : CustOrdVal = 0.0 : SuppOrdQty = 0.0 : SuppOrdVal = 0.0
                        BkOrdQty = 0.0 : BkOrdVal = 0.0 : JCOrdQty = 0.0 : JCOrdVal = 0.0
                        ' If the next order line sorts after this product, the product has no
                        ' orders. It is left with the zeros written earlier.
                        If stPart > lastPart Then
                        Else
                            ' Order lines are consumed up to and including the current product and
                            ' are never revisited. Lines whose part sorts below the product, with
                            ' no product row, are passed over without being added.
                            While stPart <= lastPart
                                If stPart = lastPart Then
                                    'accumlate the sales and orders quantities and add to the appropriate order total
                                    If Trim(sdRecs1(1, x) & "") = "BO" Then
                                        ' Back order value is quantity times line price. Example:
                                        ' Ord 4 at Price 2.5 adds 4 to BkOrdQty and 10 to
                                        ' BkOrdVal.
                                        BkOrdQty = BkOrdQty + Val(sdRecs1(2, x) & "")
                                        BkOrdVal = BkOrdVal + (Val(sdRecs1(2, x) & "") * Val(sdRecs1(4, x) & ""))
                                    End If
                                    If Trim(sdRecs1(1, x) & "") = "CO" Then
                                        ' CO lines that fnTrue reports as suspended go to the JC
                                        ' totals. All other CO lines go to the customer order
                                        ' totals.
                                        If PBS.fnTrue(sdRecs1(6, x)) = True Then
                                            JCOrdQty = JCOrdQty + Val(sdRecs1(2, x) & "")
                                            JCOrdVal = JCOrdVal + (Val(sdRecs1(2, x) & "") * Val(sdRecs1(4, x) & ""))
                                        Else
                                            CustOrdQty = CustOrdQty + Val(sdRecs1(2, x) & "")
                                            CustOrdVal = CustOrdVal + (Val(sdRecs1(2, x) & "") * Val(sdRecs1(4, x) & ""))
                                        End If
                                    End If
                                    If Trim(sdRecs1(1, x) & "") = "SO" Then
                                        SuppOrdQty = SuppOrdQty + Val(sdRecs1(2, x) & "")
                                        ' Supplier order value uses the product's AveCost, not the
                                        ' line price. Example: Ord 10 with AveCost 3 adds 30.
                                        SuppOrdVal = SuppOrdVal + (Val(sdRecs1(2, x) & "") * prodAveCost)
                                    End If
                                    CO = CO + 1
                                End If
                                ' At the last order line the loop exits without advancing. Every
                                ' later product then leaves the inner loop at once, after
                                ' comparing with that final part.
                                If x < Nbrrecords1 - 1 Then
                                    x = x + 1
                                    stPart = Trim(sdRecs1(0, x))
                                Else
                                    Exit While
                                End If
                            End While
                            'Do the updates 
                            EditRec(rsT)
                            rsT.Fields("BkOrdQty").Value = BkOrdQty
                            rsT.Fields("BkOrdVal").Value = BkOrdVal
                            rsT.Fields("CustOrdQty").Value = CustOrdQty
                            rsT.Fields("CustOrdVal").Value = CustOrdVal
                            rsT.Fields("SuppOrdQty").Value = SuppOrdQty
                            rsT.Fields("SuppOrdVal").Value = SuppOrdVal
                            rsT.Fields("JCOrdQty").Value = JCOrdQty
                            rsT.Fields("JCOrdVal").Value = JCOrdVal
                            UpdateRec(rsT)
                        End If
                        rsT.MoveNext()
                        cnt1 = cnt1 + 1
                        If cnt1 Mod 100 = 0 Then
                            cnt1 = cnt1
                        End If 'had to stick this in so that 
                        'I can run from debug the compiled version works fine
                    End While
                End If
            Else
                'no orders or backorders so no processing of Product records
            End If
            rsT.Close() : rs.Close()
            db.Close()
            sw.Stop()

            ' The final batch returns an empty string, so the caller knows no further start point
            ' remains.
            If lastBatch Then
                toPart = ""
            End If

            'return to the original directory
            ChDir(OldPath)
            'return to the original drive
            If Mid(OldPath, 2, 1) = ":" Then ChDrive(Mid(OldPath, 1, 1))
            'return the part of the last item processed for paging
            Return toPart

        Catch ex As Exception
            ' Failures return the exception text prefixed with "!", the same marker used for a bad
            ' date.
            Return "!" & ex.Message
        End Try
    End Function


End Class
