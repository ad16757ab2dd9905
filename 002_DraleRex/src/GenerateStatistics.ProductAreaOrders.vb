' Recomputes open order totals for each product and area from stock transactions and writes them
' into prodcsgn, one batch of parts at a time. Both methods pick a part range in the same way:
' either fromItem to toItem as given, or the batch of up to maxRecords parts that follow fromItem.
' They then zero the eight order columns in that range and fill them again.
' GenerateProductAreaOrders does this with DAO, merging prodcsgn rows and transaction rows that
' share one sort order. GenerateProductAreaOrdersSQL uses a grouped INSERT into tmpProduct and
' then a joined UPDATE. Each returns the last part of the batch, an empty string after the final
' batch, or an error text.
Imports System.Web
Imports Microsoft.Reporting.WebForms
Imports System.Security.AccessControl
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib
Imports System.Data.SqlClient

Imports GemBox.Spreadsheet

Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Walks prodcsgn rows and the BO, CO and SO stock transactions in step, both sorted by part
    ''' and area, so each transaction is read only once. The totals for a row are built in local
    ''' variables and written when the row is updated. When the returned part is given again as
    ''' fromItem, the next call starts after it because every range test uses part &gt; fromItem.
    ''' </summary>
    Public Function GenerateProductAreaOrders(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean _
                                               , Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0 _
                                               , Optional ByVal currDate As String = "") As String
        'Purpose : Get stock transactions and updates bkorder stktrans until end of month culmulative figures 
        'Approach: Read and accumulate stock transactions and 
        '          update bkorder stktrans until end of month culmulative figures into pbs.prodcsgn file 
        'Inputs  : TmpFile exist within pbs database, TmpFile otherwise will be created from blank template Before calling this function
        '          pbs databasename 
        '          pbs database file name 
        'Outputs : pbs.prodcsgn tmpcompany file
        'Created : 30 Aug 2009. 

        Dim CMD As String
        Dim daoDbEngine As New DAO.DBEngine
        Dim daoPbsDb As DAO.Database
        Dim daoStkTransRs As DAO.Recordset
        Dim daoOhRs As DAO.Recordset
        Dim periodEndDate As Date
        Dim TmpStr = ""
        Dim OriginalDir As String
        Dim recCnt As Integer = 0
        Dim SqlWhr As String = ""

        Dim SqlStr3 As String = ""
        Dim SqlStr4 As String = ""
        Dim fromitmout As String = ""
        Dim toitmout As String = ""
        Dim lastitem As Boolean = False
        Dim Activated999 As Boolean
        Dim csgnYN As Boolean = False
        Dim areaConsolidated As Boolean = False
        Dim salesIncludeUsage As Boolean = False
        Try


            Dim elapsedWatch As New Stopwatch()

            elapsedWatch.Start()

            ' Only the first row of this info/businfo query is read; if it returns no rows,
            ' Rows(0) throws and the catch returns "!" with the message.
            Dim dsbiz As DataSet = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,BOMonths,COMonths,SOMonths from info,businfo", "Info", dbLocation)


            Dim drDataRows = dsbiz.Tables(0).Rows(0)
            'If we are processing new year then month value will be zero
            periodEndDate = drDataRows("PbsDate")
            ' A new period moves the date to the first of the next month. For example, a PbsDate
            ' of 15 Mar 2010 becomes the text "01/Apr/2010", which is converted back to a Date.
            If NewPeriodYN Then
                periodEndDate = DateAdd(DateInterval.Month, 1, periodEndDate).ToString("01/MMM/yyyy")
            End If
            ' Any non-empty currDate overrides both the stored date and the new-period shift. Text
            ' that is not a date returns an error before any data is changed.
            If currDate > "" Then
                If IsDate(currDate) Then
                    periodEndDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Activated999 = drDataRows("Activated999")
            csgnYN = drDataRows("CsgnYN")
            areaConsolidated = drDataRows("ConsolidateMinMax")
            salesIncludeUsage = drDataRows("SalesIncludeUsage")


            Dim firstmonthpos As Integer
            ' Months are numbered as year*12+month so that ranges can be compared as integers;
            ' March 2010 gives 2010*12+3 = 24123.
            firstmonthpos = (Year(periodEndDate) * 12) + Month(periodEndDate)

            Dim CurrMonthPos As Integer = firstmonthpos
            Dim CurrYearStartPos As Integer 'Position of first month in current year
            Dim CurrYearEndPos As Integer
            Dim PrvYearStartPos As Integer
            Dim PrvYearEndPos As Integer
            ' Years here start in July. For March 2010 (month 3, not above 6), the current year
            ' starts at 2009*12+7 = 24115 and the previous year covers 24103 to 24114.
            If Month(periodEndDate) > 6 Then
                CurrYearStartPos = (Year(periodEndDate) * 12) + 7
                CurrYearEndPos = CurrMonthPos
                PrvYearStartPos = CurrYearStartPos - 12
                PrvYearEndPos = CurrYearStartPos - 1
            Else
                CurrYearStartPos = ((Year(periodEndDate) - 1) * 12) + 7
                CurrYearEndPos = CurrMonthPos
                PrvYearStartPos = CurrYearStartPos - 12
                PrvYearEndPos = CurrYearStartPos - 1
            End If

            ' The database is opened below by the bare name "pbs.mdb", so the working directory is
            ' switched to dbLocation. ChDir does not change the current drive, so a path with a
            ' drive letter also needs ChDrive.
            OriginalDir = CurDir()
            ChDir(dbLocation)

            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If


            'PBS database
            daoPbsDb = daoDbEngine.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)
            ' Asks for one part more than maxRecords; the extra row only shows that more parts
            ' remain. Example: with maxRecords=100 and 101 rows, toitmout is row index 99 (the
            ' 100th part) and lastitem stays False. With maxRecords=0, no TOP is added, so every
            ' part after fromItem forms one batch; if no parts are found, toitmout stays empty.
            If toItem = "" Then
                'Purpose : retrieve high no of products for statistics top up
                SqlWhr = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim prodDetails As DataTable = GetPBSData(SqlWhr, "Product", dbLocation).Tables(0)
                fromitmout = fromItem
                If maxRecords > 0 AndAlso prodDetails.Rows.Count > maxRecords Then
                    toitmout = prodDetails.Rows(prodDetails.Rows.Count - 2).Item("Part")
                    lastitem = False
                Else
                    If prodDetails.Rows.Count > 0 Then toitmout = prodDetails.Rows(prodDetails.Rows.Count - 1).Item("Part")
                    lastitem = True
                End If
            Else
                fromitmout = fromItem
                toitmout = toItem
            End If

            ' Clears the order columns over the whole range first. A row that the merge below
            ' skips, because it has no matching transactions, is then left at zero and not at the
            ' totals of an earlier run.
            SqlStr4 = "update prodcsgn set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0"
            SqlStr4 = SqlStr4 & " where part >'" & Replace(fromitmout, "'", "''") & "' and part <='" & Replace(toitmout, "'", "''") & "'"
            If UpdateSQL(SqlStr4, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If

            Dim arrArray2 = New Object
            Dim rowCount2 = 0
            Dim intRow2 = 0
            Dim key1 = ""
            Dim key2 = ""
            Dim intRow1 = 0
            Dim prtCnt = 0

            Dim custQty As Double = 0.0#
            Dim custVal As Double = 0.0#
            Dim suppQty As Double = 0.0#

            Dim suppVal As Double = 0.0#
            Dim bkoQty As Double = 0.0#
            Dim bkoVal As Double = 0.0#
            Dim openJCQty As Double = 0.0#
            Dim openJCVal As Double = 0.0#

            Dim valLastCost As Double = 0.0#

            elapsedWatch.Start()


            '20101115
            SqlStr3 = "Part,  Area"
            SqlStr3 = SqlStr3 & ",CustOrdQty,CustOrdVal,SuppOrdQty,SuppOrdVal,BkOrdQty,BkOrdVal,JCOrdQty,JCOrdVal,AveCost"
            ' The order by part, area must match the transaction ordering below, because the merge
            ' compares keys with string comparison and only moves forward.
            SqlWhr = "Select " & SqlStr3 & " from ProdCsgn where part >'" & Replace(fromitmout, "'", "''") & "' and part <= '" & Replace(toitmout, "'", "''") & "'" & " order by part,area"

            daoOhRs = daoPbsDb.OpenRecordset(SqlWhr)


            ' Activated999 picks whether the transactions come from the pbo or the pbs stktrans
            ' table; the column list is the same either way.
            If Activated999 Then
                SqlWhr = "Select Part,FromArea,TrnType,Ord,Supp,Price,Nett,Suspended from pbo.Stktrans"
            Else
                SqlWhr = "Select Part,FromArea,TrnType,Ord,Supp,Price,Nett,Suspended from pbs.Stktrans"
            End If
            Dim fromitmin = fromitmout
            ' Only the transaction filter swaps an empty start for "." and so reads part > '.';
            ' the prodcsgn queries above keep the empty value.
            If fromitmin = "" Then
                fromitmin = "."
            End If

            '20101115
            SqlWhr = SqlWhr & " where part >'" & Replace(fromitmin, "'", "''") & "' and part <= '" & Replace(toitmout, "'", "''") & "'"
            ' Jet LIKE uses * as its wildcard, so only transactions whose id starts with BO, CO or
            ' SO are read.
            SqlWhr = SqlWhr & " and (id like 'BO*' or id like 'CO*' or id like 'SO*')"
            SqlWhr = SqlWhr & " order by part, fromarea"


            daoStkTransRs = daoPbsDb.OpenRecordset(SqlWhr)

            ' DAO RecordCount only counts the rows reached so far, so MoveLast is needed before
            ' the count can size GetRows. MoveFirst then rewinds so that GetRows starts at row 0.
            If daoStkTransRs.RecordCount > 0 Then

                daoStkTransRs.MoveLast()
                daoStkTransRs.MoveFirst()

                rowCount2 = daoStkTransRs.RecordCount
                ' GetRows returns an array indexed (field, row): 0 Part, 1 FromArea, 2 TrnType, 3
                ' Ord, 4 Supp, 5 Price, 6 Nett, 7 Suspended.
                arrArray2 = daoStkTransRs.GetRows(rowCount2)
                intRow2 = 0
                intRow1 = 0

                ' The merge key pads the trimmed part to 20 characters before adding the area, so
                ' string order matches part-then-area order. Part "AB" with area "1" gives "AB",
                ' 18 spaces, then "1".
                key2 = Trim(arrArray2(0, intRow2)) & Space(20 - Len(Trim(arrArray2(0, intRow2)))) & Trim(arrArray2(1, intRow2))


                If daoOhRs.RecordCount > 0 Then
                    daoOhRs.MoveFirst()
                    While Not daoOhRs.EOF


                        key1 = Trim(daoOhRs.Fields("Part").Value & "") & Space(20 - Len(Trim(daoOhRs.Fields("Part").Value & ""))) & Trim(daoOhRs.Fields("Area").Value & "")

                        ' The row's AveCost values supplier orders below. Val turns a null or
                        ' blank cost into 0.
                        valLastCost = Val(daoOhRs.Fields("AveCost").Value & "")


                        custQty = 0.0#
                        custVal = 0.0#
                        suppQty = 0.0#

                        suppVal = 0.0#
                        bkoQty = 0.0#
                        bkoVal = 0.0#
                        openJCQty = 0.0#
                        openJCVal = 0.0#

                        ' If the next transaction already sorts after this row, the row has none;
                        ' it is skipped unwritten and keeps the zeros set earlier.
                        If key2 > key1 Then
                        Else
                            ' Transactions whose key sorts before key1 have no prodcsgn row in
                            ' this pass. They are stepped over without being counted.
                            While key2 <= key1

                                If key2 = key1 Then

                                    ' Back orders add Ord and Ord*Price. For example, Ord 4 at
                                    ' Price 2.5 adds 4 to bkoQty and 10 to bkoVal.
                                    If Trim(arrArray2(2, intRow2) & "") = "BO" Then
                                        bkoQty = bkoQty + Val(arrArray2(3, intRow2) & "")
                                        bkoVal = bkoVal + (Val(arrArray2(3, intRow2) & "") * Val(arrArray2(5, intRow2) & ""))
                                    End If

                                    If Trim(arrArray2(2, intRow2) & "") = "CO" Then
                                        ' A suspended CO transaction counts as a job card order;
                                        ' any other CO counts as a customer order. Both use
                                        ' Ord*Price.
                                        If fnTrue(arrArray2(7, intRow2)) = True Then
                                            openJCQty = openJCQty + Val(arrArray2(3, intRow2) & "")
                                            openJCVal = openJCVal + Val(arrArray2(3, intRow2) & "") * Val(arrArray2(5, intRow2) & "")
                                        Else
                                            custQty = custQty + Val(arrArray2(3, intRow2) & "")
                                            custVal = custVal + Val(arrArray2(3, intRow2) & "") * Val(arrArray2(5, intRow2) & "")
                                        End If
                                    End If

                                    ' Supplier orders are valued at the row's AveCost and not at
                                    ' the transaction price.
                                    If Trim(arrArray2(2, intRow2) & "") = "SO" Then
                                        suppQty = suppQty + Val(arrArray2(3, intRow2) & "")
                                        suppVal = suppVal + (Val(arrArray2(3, intRow2) & "") * valLastCost)
                                    End If

                                    intRow1 = intRow1 + 1

                                End If

                                ' At the last transaction the loop exits with key2 still holding
                                ' that key. Later rows with greater keys then enter once, add
                                ' nothing and are written with zeros.
                                If intRow2 < rowCount2 - 1 Then
                                    intRow2 = intRow2 + 1
                                    key2 = Trim(arrArray2(0, intRow2)) & Space(20 - Len(Trim(arrArray2(0, intRow2)))) & Trim(arrArray2(1, intRow2))
                                Else
                                    Exit While
                                End If
                            End While
                            ' All eight totals are written, even when they are zero, for every row
                            ' that reached the inner loop.
                            EditRec(daoOhRs)
                            daoOhRs.Fields("BkOrdQty").Value = bkoQty
                            daoOhRs.Fields("BkOrdVal").Value = bkoVal
                            daoOhRs.Fields("CustOrdQty").Value = custQty
                            daoOhRs.Fields("CustOrdVal").Value = custVal
                            daoOhRs.Fields("SuppOrdQty").Value = suppQty
                            daoOhRs.Fields("SuppOrdVal").Value = suppVal
                            daoOhRs.Fields("JCOrdQty").Value = openJCQty
                            daoOhRs.Fields("JCOrdVal").Value = openJCVal
                            UpdateRec(daoOhRs)
                        End If
                        daoOhRs.MoveNext()

                        prtCnt = prtCnt + 1
                        If prtCnt Mod 100 = 0 Then
                            prtCnt = prtCnt
                        End If
                    End While
                End If
            End If


            ' The transaction recordset is also open when there are no transactions, so all three
            ' objects are closed on every normal path.
            daoOhRs.Close()
            daoStkTransRs.Close()
            daoPbsDb.Close()

            elapsedWatch.Stop()

            ' Puts back the directory and drive that were current before ChDir and ChDrive were
            ' called above.
            ChDir(OriginalDir)

            If Mid(OriginalDir, 2, 1) = ":" Then
                ChDrive(Mid(OriginalDir, 1, 1))
            End If


            ' An empty return marks the final batch; otherwise the caller gets the last part
            ' written, to use as the next fromItem.
            If lastitem = True Then
                toitmout = ""
            End If
            Return toitmout

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Produces the same prodcsgn totals as the DAO version through set-based Jet SQL, so no rows
    ''' are looped over in code. Here quantities come from Supp and values from Nett, and the range
    ''' includes fromItem itself (&gt;=).
    ''' </summary>
    Public Function GenerateProductAreaOrdersSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean _
                                               , Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0 _
                                               , Optional ByVal currDate As String = "") As String
        'Purpose : Get stock transactions and updates bkorder stktrans until end of month culmulative figures 
        'Approach: Read and accumulate stock transactions and 
        '          update bkorder stktrans until end of month culmulative figures into pbs.prodcsgn file 
        'Inputs  : TmpFile exist within pbs database, TmpFile otherwise will be created from blank template Before calling this function
        '          pbs databasename 
        '          pbs database file name 
        'Outputs : pbs.prodcsgn tmpcompany file
        'Created : 30 Aug 2009. 
        Dim CMD As String
        Dim periodEndDate As Date
        Dim SqlWhr As String = ""
        Dim fromitmout As String = ""
        Dim toitmout As String = ""
        Dim lastitem As Boolean = False
        Dim Activated999 As Boolean
        Try

            Dim elapsedWatch As New Stopwatch()
            elapsedWatch.Start()

            ' Calls copytmpFile with pbzsql.mdb and pbssql.mdb before anything else; the INSERT
            ' below writes its groups into pbssql's tmpProduct. A result other than "Success"
            ' returns errorMessage.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return errorMessage
            End If
            Dim dsbiz As DataSet = GetPBSData("Select pbsdate, activated999 from info,businfo", "Info", dbLocation)

            Dim drDataRows = dsbiz.Tables(0).Rows(0)
            'If we are processing new year then month value will be zero
            periodEndDate = drDataRows("PbsDate")
            If NewPeriodYN Then
                periodEndDate = DateAdd(DateInterval.Month, 1, periodEndDate).ToString("01/MMM/yyyy")
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    periodEndDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Activated999 = drDataRows("Activated999")
            If toItem = "" Then
                'Purpose : retrieve high no of products for statistics top up

                SqlWhr = "select top " & Str(maxRecords + 1) & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim prodDetails As DataTable = GetPBSData(SqlWhr, "Product", dbLocation).Tables(0)
                fromitmout = fromItem
                If prodDetails.Rows.Count > maxRecords Then
                    toitmout = prodDetails.Rows(prodDetails.Rows.Count - 2).Item("Part")
                    lastitem = False
                Else
                    toitmout = prodDetails.Rows(prodDetails.Rows.Count - 1).Item("Part")
                    lastitem = True
                End If
            Else
                fromitmout = fromItem
                toitmout = toItem
            End If

            Dim SqlStr4 As String = ""
            SqlStr4 = "update prodcsgn set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0"
            ' Uses >= on the start part, so fromItem itself is zeroed and recomputed, unlike the
            ' DAO version, which uses >.
            SqlStr4 = SqlStr4 & " where part >='" & Replace(fromitmout, "'", "''") & "' and part <='" & Replace(toitmout, "'", "''") & "'"
            If UpdateSQL(SqlStr4, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If


            Dim firstmonthpos As Integer
            firstmonthpos = (Year(periodEndDate) * 12) + Month(periodEndDate)

            Dim CurrMonthPos As Integer = firstmonthpos
            Dim CurrYearStartPos As Integer 'Position of first month in current year
            Dim CurrYearEndPos As Integer
            Dim PrvYearStartPos As Integer
            Dim PrvYearEndPos As Integer
            ' Computes the same July-start year positions as the DAO version; 24115 to 24123 for
            ' March 2010.
            If Month(periodEndDate) > 6 Then
                CurrYearStartPos = (Year(periodEndDate) * 12) + 7
                CurrYearEndPos = CurrMonthPos
                PrvYearStartPos = CurrYearStartPos - 12
                PrvYearEndPos = CurrYearStartPos - 1
            Else
                CurrYearStartPos = ((Year(periodEndDate) - 1) * 12) + 7
                CurrYearEndPos = CurrMonthPos
                PrvYearStartPos = CurrYearStartPos - 12
                PrvYearEndPos = CurrYearStartPos - 1
            End If

            '20101115
            SqlStr4 = " INSERT INTO [pbssql].tmpProduct SELECT stktrans.part AS part,stktrans.fromarea as area"

            ' CO transactions are split on the suspended flag into customer and job card totals.
            ' The isnull checks make a null Supp or Nett add 0 to the sum.
            SqlStr4 = SqlStr4 & ", sum(iif(stktrans.trntype='CO' and suspended=false and isnull(stktrans.supp)=false,stktrans.supp,0)) AS [custordqty]"
            SqlStr4 = SqlStr4 & ", sum(iif(stktrans.trntype='CO' and suspended=false and isnull(stktrans.nett)=false,stktrans.nett,0)) AS [custordval]"
            SqlStr4 = SqlStr4 & ", sum(iif(stktrans.trntype='CO' and suspended=true and isnull(stktrans.supp)=false,stktrans.supp,0)) AS [jcordqty]"
            SqlStr4 = SqlStr4 & ", sum(iif(stktrans.trntype='CO' and suspended=true and isnull(stktrans.nett)=false,stktrans.nett,0)) AS [jcordval]"

            SqlStr4 = SqlStr4 & ", sum(iif(stktrans.trntype='SO' and isnull(stktrans.supp)=false ,stktrans.supp,0)) AS [suppordqty]"
            ' Supplier order value is Supp times the product's lastcost, taken through the join
            ' with product.
            SqlStr4 = SqlStr4 & ", sum(iif(stktrans.trntype='SO' and isnull(stktrans.supp)=false,stktrans.supp*product.lastcost,0)) AS [suppordval]"

            SqlStr4 = SqlStr4 & ", sum(iif(stktrans.trntype='BO' and isnull(stktrans.supp)=false ,stktrans.supp,0)) AS [bkordqty]"
            SqlStr4 = SqlStr4 & ", sum(iif(stktrans.trntype='BO' and isnull(stktrans.nett)=false ,stktrans.nett,0)) AS [bkordval]"

            If Activated999 Then
                ' The inner join drops any transaction whose part has no product row, so such
                ' parts add nothing to tmpProduct.
                SqlStr4 = SqlStr4 & " from pbo.stktrans inner join pbs.product on stktrans.part=product.part"
            Else
                SqlStr4 = SqlStr4 & " from pbs.stktrans inner join pbs.product on stktrans.part=product.part"
            End If

            SqlStr4 = SqlStr4 & " where stktrans.part >='" & Replace(fromitmout, "'", "''") & "' and stktrans.part <='" & Replace(toitmout, "'", "''") & "'"

            SqlStr4 = SqlStr4 & " and  (id  like 'BO*' or id  like 'CO*' or id like 'SO*')"
            ' Grouping by part and fromarea gives one tmpProduct row per prodcsgn key, which the
            ' joined UPDATE below matches on part and area.
            SqlStr4 = SqlStr4 & " GROUP BY stktrans.part, stktrans.fromarea"
            If UpdateSQL(SqlStr4, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If

            ' Only prodcsgn rows that have a tmpProduct group are updated. The others keep the
            ' zeros written before, and a null total is stored as 0.
            SqlStr4 = "UPDATE prodcsgn INNER JOIN [pbssql].tmpProduct ON prodcsgn.part=tmpProduct.part and prodcsgn.area= tmpProduct.area set"

            '20101115
            SqlStr4 = SqlStr4 & "  prodcsgn.[custordqty]=iif(isnull(tmpProduct.[custordqty]),0,tmpProduct.[custordqty])"
            SqlStr4 = SqlStr4 & ", prodcsgn.[custordval]=iif(isnull(tmpProduct.[custordval]),0,tmpProduct.[custordval])"
            SqlStr4 = SqlStr4 & ", prodcsgn.[suppordqty]=iif(isnull(tmpProduct.[suppordqty]),0,tmpProduct.[suppordqty])"
            SqlStr4 = SqlStr4 & ", prodcsgn.[suppordval]=iif(isnull(tmpProduct.[suppordval]),0,tmpProduct.[suppordval])"

            SqlStr4 = SqlStr4 & ", prodcsgn.[bkordqty]=iif(isnull(tmpProduct.[bkordqty]),0,tmpProduct.[bkordqty])"
            SqlStr4 = SqlStr4 & ", prodcsgn.[bkordval]=iif(isnull(tmpProduct.[bkordval]),0,tmpProduct.[bkordval])"

            SqlStr4 = SqlStr4 & ", prodcsgn.[jcordqty]=iif(isnull(tmpProduct.[jcordqty]),0,tmpProduct.[jcordqty])"
            SqlStr4 = SqlStr4 & ", prodcsgn.[jcordval]=iif(isnull(tmpProduct.[jcordval]),0,tmpProduct.[jcordval])"

            SqlStr4 = SqlStr4 & " where prodcsgn.part >='" & Replace(fromitmout, "'", "''") & "' and prodcsgn.part <='" & Replace(toitmout, "'", "''") & "'"
            If UpdateSQL(SqlStr4, dbLocation, "pbs.mdb", "", True) <> "Success" Then
                Return errorMessage
            End If

            elapsedWatch.Stop()

            ' Uses the same return rule as the DAO version: empty after the final batch, otherwise
            ' the last part in range.
            If lastitem = True Then
                toitmout = ""
            End If
            Return toitmout

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

End Class
