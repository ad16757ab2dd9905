' Builds the month-to-date row of the Summary table for the month that contains the business date
' read from Info/Businfo. The existing row for that month and year is deleted and re-inserted,
' then filled one column group at a time from aggregates over customer, supplier, product,
' stktrans and pbstrans. Two uid markers, taken from the first stock and ledger transactions on or
' after the first day of the month, bound the "gen" figures, which select rows by posting order
' (uid) instead of by due date. Every update targets the row through one shared month/year
' criteria string, so all updates must run after the insert. A flag read at the start picks the
' pbs or pbo tables for most aggregate queries.
Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Returns "Success" only when every step has run; an UpdateSQL result other than "Success"
    ''' returns PBS.errorMessage at once, and any exception is returned as its message with a
    ''' leading "!", so callers must treat every result other than "Success" as a failure.
    ''' </summary>
    Public Function generateEOMSummary(ByVal dbLocation As String) As String
        Try
            ' Info and Businfo are listed without a join condition, so the result is their cross
            ' product; only the first row is read, giving PbsDate, which sets the period, and
            ' Activated999.
            Dim Sql As String = "Select Name, PbsDate,Activated999 from Info,Businfo"
            Dim tblInfo As DataTable = DataAccess.GetPBSData(Sql, "Info", dbLocation).Tables(0)
            ' The thrown exception is caught by the handler at the end of the method and returned
            ' as a string, so callers never see it raised.
            If tblInfo.Rows.Count = 0 Then Throw New ArgumentException("!Info Data not found...")
            Dim blnActivated999 As Boolean = CBool(tblInfo.Rows(0).Item("Activated999"))

            ' Both markers stay 0 when no matching transaction exists; later blocks treat 0 as "no
            ' marker" and write 0 to the dependent gen columns instead of running a query.
            Dim dblDayUid As Double = 0F
            Dim dblMonthUid As Double = 0F

            ' The literal "01" replaces the day, so a PbsDate on day 17 of a month turns into day
            ' 1 of that same month and year; the string is parsed back by CDate, so it relies on
            ' the current culture reading the month name it just wrote.
            Dim dteMonthStartdate As Date = CDate(Format(tblInfo.Rows(0).Item("PbsDate"), "01/MMM/yyyy"))
            Dim strMonthStartdate As String = dteMonthStartdate.ToString("dd/MMM/yyyy")

            ' The period ends on PbsDate itself, so the "mtd" date ranges below run from day 1 to
            ' the business date, both inclusive.
            Dim dteMonthEnddate As Date = CDate(tblInfo.Rows(0).Item("PbsDate"))
            Dim strMonthEnddate As String = dteMonthEnddate.ToString("dd/MMM/yyyy")

            'delete existing record with month and year 
            Dim sqlUpdate As String = ""
            ' Month and Year come from the start date, which shares its month and year with
            ' PbsDate.
            Dim Month As Integer = Microsoft.VisualBasic.DateAndTime.Month(dteMonthStartdate)
            Dim Year As Integer = Microsoft.VisualBasic.DateAndTime.Year(dteMonthStartdate)
            ' Str puts a leading space before positive numbers, so Trim is needed; month 3 gives "
            ' where [month] = 3 and [year] = " followed by the year. The string is appended to the
            ' delete and to every update, which is how each update reaches the one row.
            Dim strCriteria As String = " where [month] = " & Trim(Str(Month)) & " and [year] = " & Trim(Str(Year))
            Dim strSql As String = ""
            Dim rw As DataRow

            ' Finds the first ledger row dated on or after the month start that has a matching
            ' stock row; its stktrans uid becomes the stock marker, with ties on date broken by
            ' the lowest stock uid. This query always reads the pbs tables, whatever Activated999
            ' holds.
            strSql = "SELECT top 1 date,stktrans.uid as stktransuid ,pbstrans.uid as pbstransuid,pbstrans.duedate  from pbs.pbstrans inner join pbs.stktrans on stktrans.id = pbstrans.id where date >= #" & strMonthStartdate & "# order by date asc ,stktrans.uid asc"
            Dim dtStkOrPbs As DataTable = DataAccess.GetPBSData(strSql, "Stktrans", dbLocation).Tables(0)
            If dtStkOrPbs.Rows.Count > 0 Then
                dblDayUid = CDbl(dtStkOrPbs.Rows(0).Item("stktransuid"))
            End If

            ' Stock takes (ST) are found by duedate, not by posting date. A lower uid here, or
            ' any uid when no marker was found yet, replaces the marker.
            strSql = "SELECT  top 1 duedate, uid as stktransuid from pbs.stktrans where duedate>= #" & strMonthStartdate & "# and trntype='ST' order by duedate asc ,stktrans.uid asc"
            dtStkOrPbs = DataAccess.GetPBSData(strSql, "Stktrans", dbLocation).Tables(0)
            If dtStkOrPbs.Rows.Count > 0 Then
                ' Worked case: if the query above set the marker to 1200 and the first stock take
                ' has uid 1150, the marker becomes 1150; a stock take uid of 1300 leaves 1200 in
                ' place.
                If dblDayUid = 0 OrElse dtStkOrPbs.Rows(0).Item("stktransuid") < dblDayUid Then
                    dblDayUid = CDbl(dtStkOrPbs.Rows(0).Item("stktransuid"))
                End If
            End If

            ' The ledger marker is the uid of the first pbstrans row dated on or after the month
            ' start; it splits ledger rows posted before the month's first entry from those posted
            ' since.
            strSql = "SELECT top 1 date,pbstrans.uid as pbstransuid,pbstrans.duedate from pbs.pbstrans where date >= #" & strMonthStartdate & "# order by date asc,pbstrans.uid asc"
            dtStkOrPbs = DataAccess.GetPBSData(strSql, "Pbstrans", dbLocation).Tables(0)
            If dtStkOrPbs.Rows.Count > 0 Then
                dblMonthUid = CDbl(dtStkOrPbs.Rows(0).Item("pbstransuid"))
            End If

            ' Passed to every UpdateSQL call as the database file that receives the Summary
            ' writes.
            Dim dbf As String = "pbs.mdb"
            sqlUpdate = "Delete * from Summary" & strCriteria
            ' Deleting first makes a rerun in the same month replace the row instead of adding a
            ' second one; a failure here returns before anything is inserted.
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            ' The new row holds only month and year. Every block below fills its own columns, so a
            ' failure partway through returns with the row only partly filled.
            sqlUpdate = "Insert into Summary ([Month], [Year]) values (" & Month & "," & Year & ")"
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'Customer
            sqlUpdate = "select"
            ' IIF(ISNULL(x),0,x) makes a null field count as 0 inside the sum, so one null does
            ' not turn the whole total null.
            sqlUpdate &= " sum(IIF(ISNULL(current),0,current)) as customercurrent"
            sqlUpdate &= ", sum(IIF(ISNULL(thirtydays),0,thirtydays)) as customer30days"
            sqlUpdate &= ", sum(IIF(ISNULL(sixtydays),0,sixtydays)) as customer60days"
            sqlUpdate &= ", sum(IIF(ISNULL(ninetydays),0,ninetydays)) as customer90days"
            sqlUpdate &= ", sum(IIF(ISNULL(total),0,total)) as customertotal"
            sqlUpdate &= ", sum(IIF(ISNULL(future),0,future)) as customerfuture"
            sqlUpdate &= ", sum(IIF(ISNULL(openbal),0,openbal)) as customeropenbalance"
            sqlUpdate &= " from customer"
            ' An aggregate query without GROUP BY returns one row even when the table is empty, so
            ' Rows(0) exists; on an empty table each sum in it is null.
            rw = DataAccess.GetPBSData(sqlUpdate, "Customer", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            ' Appending "" turns a null sum into an empty string, and Val("") is 0, so an empty
            ' table writes 0 instead of failing.
            sqlUpdate &= " customercurrent=" & Val(rw.Item("customercurrent") & "")
            sqlUpdate &= ", customer30days=" & Val(rw.Item("customer30days") & "")
            sqlUpdate &= ", customer60days=" & Val(rw.Item("customer60days") & "")
            sqlUpdate &= ", customer90days=" & Val(rw.Item("customer90days") & "")
            sqlUpdate &= ", customertotal=" & Val(rw.Item("customertotal") & "")
            sqlUpdate &= ", customeropenbalance=" & Val(rw.Item("customeropenbalance") & "")
            sqlUpdate &= ", customerfuture=" & Val(rw.Item("customerfuture") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'supplier
            sqlUpdate = "select"
            ' Same aging buckets and null handling as the customer block, taken from the supplier
            ' table.
            sqlUpdate &= " sum(IIF(ISNULL(current),0,current)) as suppliercurrent"
            sqlUpdate &= ", sum(IIF(ISNULL(thirtydays),0,thirtydays)) as supplier30days"
            sqlUpdate &= ", sum(IIF(ISNULL(sixtydays),0,sixtydays)) as supplier60days"
            sqlUpdate &= ", sum(IIF(ISNULL(ninetydays),0,ninetydays)) as supplier90days"
            sqlUpdate &= ", sum(IIF(ISNULL(total),0,total)) as suppliertotal"
            sqlUpdate &= ", sum(IIF(ISNULL(future),0,future)) as supplierfuture"
            sqlUpdate &= ", sum(IIF(ISNULL(openbal),0,openbal)) as supplieropenbalance"
            sqlUpdate &= " from supplier"
            rw = DataAccess.GetPBSData(sqlUpdate, "supplier", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            sqlUpdate &= " suppliercurrent=" & Val(rw.Item("suppliercurrent") & "")
            sqlUpdate &= ", supplier30days=" & Val(rw.Item("supplier30days") & "")
            sqlUpdate &= ", supplier60days=" & Val(rw.Item("supplier60days") & "")
            sqlUpdate &= ", supplier90days=" & Val(rw.Item("supplier90days") & "")
            sqlUpdate &= ", suppliertotal=" & Val(rw.Item("suppliertotal") & "")
            sqlUpdate &= ", supplieropenbalance=" & Val(rw.Item("supplieropenbalance") & "")
            sqlUpdate &= ", supplierfuture=" & Val(rw.Item("supplierfuture") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'product
            sqlUpdate = "select"
            ' Opening stock value and current in-stock value are summed over all products, with no
            ' date filter.
            sqlUpdate &= " sum(IIF(ISNULL(openval),0,openval)) as productopenbalance"
            sqlUpdate &= ", sum(IIF(ISNULL(instkval),0,instkval)) as producttotal"
            sqlUpdate &= " from product"
            rw = DataAccess.GetPBSData(sqlUpdate, "supplier", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            sqlUpdate &= " productopenbalance=" & Val(rw.Item("productopenbalance") & "")
            sqlUpdate &= ", producttotal=" & Val(rw.Item("producttotal") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'invoice
            sqlUpdate = "select"
            ' Each row adds supp*price to sales, supp*cost to cost of sales and their difference
            ' to profit; a row with supp 3, price 10 and cost 6 adds 30, 18 and 12.
            sqlUpdate &= " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as salesmtd"
            sqlUpdate &= ", sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(cost),0,cost)) as cogsmtd"
            sqlUpdate &= ", sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price) - IIF(ISNULL(supp),0,supp)*IIF(ISNULL(cost),0,cost)) as profitmtd"
            ' Activated999 switches the table prefix from pbs to pbo; the same switch is repeated
            ' in each block below that reads stktrans or pbstrans.
            If blnActivated999 = False Then
                ' Rows are chosen by duedate within the period, day 1 to PbsDate inclusive.
                sqlUpdate &= " from pbs.stktrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            Else
                sqlUpdate &= " from pbo.stktrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            End If
            ' Sales here are chosen by transaction type IE or TI, whereas the gen figures further
            ' down match ids that begin with IE or TI.
            sqlUpdate &= " and (trntype ='IE' or trntype ='TI') "

            rw = DataAccess.GetPBSData(sqlUpdate, "supplier", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            sqlUpdate &= " salesmtd=" & Val(rw.Item("salesmtd") & "")
            sqlUpdate &= ", cogsmtd=" & Val(rw.Item("cogsmtd") & "")
            sqlUpdate &= ", profitmtd=" & Val(rw.Item("profitmtd") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'purchases
            sqlUpdate = "select"
            sqlUpdate &= " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as purchasesmtd"
            If blnActivated999 = False Then
                sqlUpdate &= " from pbs.stktrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            Else
                sqlUpdate &= " from pbo.stktrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            End If
            ' In this SQL dialect * is the LIKE wildcard, so 'GI*' matches ids that begin with GI;
            ' suspended rows are left out.
            sqlUpdate &= " and (id like 'GI*' and suspended = false) "
            rw = DataAccess.GetPBSData(sqlUpdate, "stktrans", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            sqlUpdate &= " purchasesmtd=" & Val(rw.Item("purchasesmtd") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'payments
            sqlUpdate = "select"
            ' Each payment counts its received amount plus its discount; rows are limited to ids
            ' that begin with SP.
            sqlUpdate &= " sum(IIF(ISNULL(received),0,received)+IIF(ISNULL(discount),0,discount)) as paymentsmtd"
            If blnActivated999 = False Then
                sqlUpdate &= " from pbs.pbstrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            Else
                sqlUpdate &= " from pbo.pbstrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            End If
            sqlUpdate &= " and (id like 'SP*') "
            rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            sqlUpdate &= " paymentsmtd=" & Val(rw.Item("paymentsmtd") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'supppmtgenmtd
            If dblMonthUid > 0 Then
                sqlUpdate = "select"
                sqlUpdate &= " sum(IIF(ISNULL(received),0,received)+IIF(ISNULL(discount),0,discount)) as supppmtgenmtd"
                If blnActivated999 = False Then
                    sqlUpdate &= " from pbs.pbstrans where uid >= " & dblMonthUid
                Else
                    sqlUpdate &= " from pbo.pbstrans where uid >= " & dblMonthUid
                End If
                sqlUpdate &= " and (id like 'SP*') "
                rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " supppmtgenmtd=" & Val(rw.Item("supppmtgenmtd") & "")
                sqlUpdate &= strCriteria
            Else
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " supppmtgenmtd=0"
                sqlUpdate &= strCriteria
            End If
            ' One UpdateSQL call after the If serves both branches, because each branch only
            ' assembles the update string.
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'receipts
            sqlUpdate = "select"
            sqlUpdate &= " sum(IIF(ISNULL(received),0,received)+IIF(ISNULL(discount),0,discount)) as receiptsmtd"
            If blnActivated999 = False Then
                sqlUpdate &= " from pbs.pbstrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            Else
                sqlUpdate &= " from pbo.pbstrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            End If
            ' Same sum as payments, limited to ids that begin with CR.
            sqlUpdate &= " and (id like 'CR*') "
            rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            sqlUpdate &= " receiptsmtd=" & Val(rw.Item("receiptsmtd") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'custrecgenmtd
            If dblMonthUid > 0 Then
                sqlUpdate = "select"
                sqlUpdate &= " sum(IIF(ISNULL(received),0,received)+IIF(ISNULL(discount),0,discount)) as custrecgenmtd"
                If blnActivated999 = False Then
                    sqlUpdate &= " from pbs.pbstrans where uid >= " & dblMonthUid
                Else
                    sqlUpdate &= " from pbo.pbstrans where uid >= " & dblMonthUid
                End If
                sqlUpdate &= " and (id like 'CR*') "
                rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " custrecgenmtd=" & Val(rw.Item("custrecgenmtd") & "")
                sqlUpdate &= strCriteria
            Else
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " custrecgenmtd=0"
                sqlUpdate &= strCriteria
            End If
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'customeropenfwd
            'customer invoices only
            If dblMonthUid > 0 Then
                sqlUpdate = "select"
                sqlUpdate &= " sum(IIF(ISNULL(total),0,total)) as customeropenfwd"
                If blnActivated999 = False Then
                    sqlUpdate &= " from pbs.pbstrans where duedate >=#" & strMonthStartdate & "# and uid < " & dblMonthUid
                Else
                    sqlUpdate &= " from pbo.pbstrans where duedate >=#" & strMonthStartdate & "# and uid < " & dblMonthUid
                End If
                ' Only customer invoice ids (IE or TI prefixes) that are not suspended are
                ' included.
                sqlUpdate &= " and ((id like 'IE*' or id like 'TI*') and suspended =false) "
                rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " customeropenfwd=" & Val(rw.Item("customeropenfwd") & "")
                sqlUpdate &= strCriteria
            Else
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " customeropenfwd=0"
                sqlUpdate &= strCriteria
            End If
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'supplieropenfwd
            'supplier invoices only
            If dblMonthUid > 0 Then
                sqlUpdate = "select"
                sqlUpdate &= " sum(IIF(ISNULL(total),0,total)) as supplieropenfwd"
                If blnActivated999 = False Then
                    sqlUpdate &= " from pbs.pbstrans where duedate >=#" & strMonthStartdate & "# and uid < " & dblMonthUid
                Else
                    sqlUpdate &= " from pbo.pbstrans where duedate >=#" & strMonthStartdate & "# and uid < " & dblMonthUid
                End If
                ' Same window as customeropenfwd, for supplier invoice ids beginning with GI that
                ' are not suspended.
                sqlUpdate &= " and (id like 'GI*'  and suspended =false) "
                rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " supplieropenfwd=" & Val(rw.Item("supplieropenfwd") & "")
                sqlUpdate &= strCriteria
            Else
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " supplieropenfwd=0"
                sqlUpdate &= strCriteria
            End If
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'custinvmtd
            'customer invoices only
            sqlUpdate = "select"
            sqlUpdate &= " sum(IIF(ISNULL(total),0,total)) as custinvmtd"
            If blnActivated999 = False Then
                sqlUpdate &= " from pbs.pbstrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            Else
                sqlUpdate &= " from pbo.pbstrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            End If
            ' Unlike customeropenfwd, this month-to-date total has no suspended filter, so
            ' suspended IE/TI rows are included.
            sqlUpdate &= " and ((id like 'IE*' or id like 'TI*') ) "
            rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            sqlUpdate &= " custinvmtd=" & Val(rw.Item("custinvmtd") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            ' Customer invoice gen total: every IE/TI row from the ledger marker onward, with no
            ' date bound; 0 when there is no marker.
            If dblMonthUid > 0 Then
                'custinvgenmtd
                sqlUpdate = "select"
                sqlUpdate &= " sum(IIF(ISNULL(total),0,total)) as custinvgenmtd"
                If blnActivated999 = False Then
                    sqlUpdate &= " from pbs.pbstrans where uid >= " & dblMonthUid
                Else
                    sqlUpdate &= " from pbo.pbstrans where uid >= " & dblMonthUid
                End If
                sqlUpdate &= " and ((id like 'IE*' or id like 'TI*') ) "
                rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " custinvgenmtd=" & Val(rw.Item("custinvgenmtd") & "")
                sqlUpdate &= strCriteria
            Else
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " custinvgenmtd=0"
                sqlUpdate &= strCriteria
            End If
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'suppinvmtd
            'supplier invoices only
            sqlUpdate = "select"
            sqlUpdate &= " sum(IIF(ISNULL(total),0,total)) as suppinvmtd"
            If blnActivated999 = False Then
                sqlUpdate &= " from pbs.pbstrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            Else
                sqlUpdate &= " from pbo.pbstrans where duedate >=#" & strMonthStartdate & "# and duedate <=#" & strMonthEnddate & "#"
            End If
            ' Supplier invoices within the period, limited to GI ids that are not suspended.
            sqlUpdate &= " and (id like  'GI*' and suspended =false) "
            rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            sqlUpdate &= " suppinvmtd=" & Val(rw.Item("suppinvmtd") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'suppinvgenmtd
            'supp invoices only
            If dblMonthUid > 0 Then
                sqlUpdate = "select"
                sqlUpdate &= " sum(IIF(ISNULL(total),0,total)) as suppinvgenmtd"
                If blnActivated999 = False Then
                    sqlUpdate &= " from pbs.pbstrans where uid >= " & dblMonthUid
                Else
                    sqlUpdate &= " from pbo.pbstrans where uid >= " & dblMonthUid
                End If
                sqlUpdate &= " and (id like  'GI*' and suspended =false) "
                rw = DataAccess.GetPBSData(sqlUpdate, "pbstrans", dbLocation).Tables(0).Rows(0)
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " suppinvgenmtd=" & Val(rw.Item("suppinvgenmtd") & "")
                sqlUpdate &= strCriteria
            Else
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " suppinvgenmtd=0"
                sqlUpdate &= strCriteria
            End If
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage


            'salesgenmtd
            'cogsgenmtd
            'profitgenmtd
            If dblDayUid > 0 Then
                sqlUpdate = "select"
                sqlUpdate &= " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as salesgenmtd"
                sqlUpdate &= ", sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(cost),0,cost)) as cogsgenmtd"
                sqlUpdate &= ", sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price) - IIF(ISNULL(supp),0,supp)*IIF(ISNULL(cost),0,cost)) as profitgenmtd"
                If blnActivated999 = False Then
                    sqlUpdate &= " from pbs.stktrans where uid >=" & dblDayUid
                Else
                    sqlUpdate &= " from pbo.stktrans where uid >=" & dblDayUid
                End If
                sqlUpdate &= " and ((id like 'IE*' or id like 'TI*') ) "
                rw = DataAccess.GetPBSData(sqlUpdate, "stktrans", dbLocation).Tables(0).Rows(0)
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " salesgenmtd=" & Val(rw.Item("salesgenmtd") & "")
                sqlUpdate &= ", cogsgenmtd=" & Val(rw.Item("cogsgenmtd") & "")
                sqlUpdate &= ", profitgenmtd=" & Val(rw.Item("profitgenmtd") & "")
                sqlUpdate &= strCriteria
            Else
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " salesgenmtd=0"
                sqlUpdate &= ", cogsgenmtd=0"
                sqlUpdate &= ", profitgenmtd=0"
                sqlUpdate &= strCriteria
            End If
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'purchasesgenmtd
            If dblDayUid > 0 Then
                sqlUpdate = "select"
                sqlUpdate &= " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as purchasesgenmtd"
                If blnActivated999 = False Then
                    ' There is no suspended filter in this block, unlike purchasesmtd.
                    sqlUpdate &= " from pbs.stktrans where uid > " & dblDayUid
                Else
                    sqlUpdate &= " from pbo.stktrans where uid > " & dblDayUid
                End If
                sqlUpdate &= " and (ID Like 'GI*' ) "
                rw = DataAccess.GetPBSData(sqlUpdate, "stktrans", dbLocation).Tables(0).Rows(0)
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " purchasesgenmtd=" & Val(rw.Item("purchasesgenmtd") & "")
                sqlUpdate &= strCriteria
            Else
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " purchasesgenmtd=0"
                sqlUpdate &= strCriteria
            End If
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'stocktakegenmtd
            If dblDayUid > 0 Then
                sqlUpdate = "select"
                sqlUpdate &= " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as stocktakemtd"
                If blnActivated999 = False Then
                    sqlUpdate &= " from pbs.stktrans where uid > " & dblDayUid
                Else
                    sqlUpdate &= " from pbo.stktrans where uid > " & dblDayUid
                End If
                sqlUpdate &= " and (id like 'ST*' ) "
                rw = DataAccess.GetPBSData(sqlUpdate, "stktrans", dbLocation).Tables(0).Rows(0)
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " stocktakemtd=" & Val(rw.Item("stocktakemtd") & "")
                sqlUpdate &= strCriteria
            Else
                sqlUpdate = "Update Summary set"
                sqlUpdate &= " stocktakemtd=0"
                sqlUpdate &= strCriteria
            End If
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            'lastpostinguid
            sqlUpdate = "select"
            ' Copies the last posting uid from the first businfo row, recording how far postings
            ' had reached when the summary was built.
            sqlUpdate &= " lastpostinguid from businfo"
            rw = DataAccess.GetPBSData(sqlUpdate, "businfo", dbLocation).Tables(0).Rows(0)
            sqlUpdate = "Update Summary set"
            sqlUpdate &= " lastpostinguid=" & Val(rw.Item("lastpostinguid") & "")
            sqlUpdate &= strCriteria
            If DataAccess.UpdateSQL(sqlUpdate, dbLocation, dbf, "", True) <> "Success" Then Return PBS.errorMessage

            ' Reached only after all column groups have been written.
            Return "Success"
        Catch ex As Exception
            ' Covers every exception, including the missing Info row, failed conversions and query
            ' errors, and adds "!" to the front of the message.
            Return "!" & ex.Message
        End Try
    End Function

End Class
