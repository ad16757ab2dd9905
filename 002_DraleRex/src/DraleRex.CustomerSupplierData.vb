Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.HttpContext
Imports DAO
Imports GemBox.Spreadsheet
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions


Partial Public Class DraleRex
    Inherits System.Web.UI.Page
#Region "DX Functions "
    ''' <summary>
    ''' Reads one page of customers and their related rows through getD. A non-empty dxUpdate is
    ''' first passed to UpdatePDX, and any result other than "Success" is returned without reading
    ''' anything. The customer page is chosen by navigate, then the first and last customer codes on
    ''' that page bound three more queries on CustGrph, CustPrce and collect. The four converted
    ''' tables are joined as "cust~~graph~~prices~~collect~~". Any exception returns "!" followed by
    ''' its message, the same failure mark the other methods here test for.
    ''' </summary>
    Public Function GetCustomerDataSQLDX(customercontrolfields As String, custcode As String, navigate As Integer, bufferRecords As Integer, DBLocation As String, db As String, dxUpdate As String, dxTable As String) As String
        Dim sw As New Stopwatch
        sw.Start()
        Dim pbsDate As Date
        Dim custdx As String = ""
        Dim custGrphDX As String = ""
        Dim prceDX As String = ""
        Dim collDX As String = ""
        Dim custcodeStart As String = ""
        Dim custcodeEnd As String = ""
        Dim custgrphFields As String = ""
        Dim prceFields As String = ""
        Dim collFields As String = ""
        Dim sql As String = ""
        Dim dtInfo, dtCust, dtCustomerGraph, dtCustPrce, dtCollect, dt4, dt5 As DataTable
        Dim returnString As String


        ' The comparison is true for any non-empty string, so an empty or Nothing dxUpdate skips
        ' the update step entirely.
        If dxUpdate > "" Then
            Dim result = UpdatePDX(dxUpdate, dxTable, DBLocation, db)
            If result <> "Success" Then
                Return result
            End If
        End If

        custgrphFields = ""
        prceFields = ""
        collFields = ""
        custdx = ""
        custGrphDX = ""
        prceDX = ""
        collDX = ""
        custcodeStart = ""
        custcodeEnd = ""
        ' Maps "^" to "&" and "`" to "<" in the incoming code, then doubles single quotes because
        ' custcode is placed inside a quoted SQL literal below; for example AB'C becomes AB''C.
        custcode = custcode.Replace("^", "&").Replace("`", "<")
        custcode = custcode.Replace("'", "''")

        'Create controlFields 
        If InStr(customercontrolfields, "[customercontrolfields]") > 0 Then
            ' The placeholder [customercontrolfields] may appear alone or beside other columns; it
            ' is replaced by the full customer column list, padded with spaces so it cannot run
            ' into neighbouring text.
            Dim controlFields As String = "uid, custcode,billto,name,address1,address2,address3,pcode,notes,phone,mobile,fax,contact1,contact2,priceas,internet,salesman"
            controlFields &= ",rptcode,mktcode,area,cycle,commrate,pricelvl,courier,frtrate,delad1,delad2,delad3,delpcode,budget,crdlmt,terms,cashdisc"
            controlFields &= ",days,rebate,fee,id,glcode,bank,branch,drawer,bkord,requireordernumber,nofreight,financed,active,chkcredit,gstexempt"
            controlFields &= ",current,thirtydays,sixtydays,ninetydays,total,future,openbal,lastpddate,lastpdamt,salvalmtd,pftvalmtd,salvalytd,pftvalytd,salvally,pftvally"
            controlFields &= ",avesale,pftpcmtd,fsale,pftpcytd,lsale,pftpcly,recmtd,recytd, abn, acctno, bsbno, posdktonly, posinvonly, emailstmtyn, emailinvoiceyn"
            controlFields &= ", nopromo, pricedisk, overridef8, primarysupplierpricef, priceas2, nostatement, pricelastinvoiced"
            customercontrolfields = customercontrolfields.Replace("[customercontrolfields]", " " & controlFields & " ")
        End If

        dtInfo = New DataTable()
        dtCust = New DataTable()
        dtCustomerGraph = New DataTable()
        dtCustPrce = New DataTable()
        dtCollect = New DataTable()
        dt4 = New DataTable()
        dt5 = New DataTable()
        Try
            ' The field list is spliced into the SELECT as text, so it is checked by
            ' IsColumnListDX first; a rejected list is thrown into the Catch below and the caller
            ' receives "!Invalid customer field list.".
            If Not IsColumnListDX(customercontrolfields) Then
                Throw New ArgumentException("Invalid customer field list.")
            End If

            ' PbsDate from the first Info row sets the year window for CustGrph; an empty Info
            ' table makes Rows(0) throw, which ends in a "!" result.
            dtInfo = getD("Select PbsDate,CsgnWH,CsgnYN,BOSystem from Info").Tables(0)
            pbsDate = dtInfo.Rows(0)("PbsDate")

            ' navigate must be 0 to 4: 0 fetches the exact code, 1 the first page in ascending
            ' order (codes sorting above "."), 2 the page just before custcode in descending
            ' order, 3 the page just after custcode ascending, and 4 the last page descending. Str
            ' puts a space before a non-negative number, so bufferRecords 50 gives "top  50".
            If navigate = 0 Then
                sql = "select " & customercontrolfields & " from customer where custcode= '" & custcode & "'"
            End If
            If navigate = 1 Then
                sql = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode> '.' order by custcode ASC"
            End If
            If navigate = 2 Then
                sql = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode  < '" & custcode & "'  order by custcode DESC"
            End If
            If navigate = 3 Then
                sql = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode > '" & custcode & "' order by custcode ASC"
            End If
            If navigate = 4 Then
                sql = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer order by custcode DESC"
            End If
            dtCust = getD(sql).Tables(0)
            custdx = CreateDXFromDataTable(dtCust)

            custcodeStart = ""
            custcodeEnd = ""
            ' Start and end come from the first and last rows in the order returned, so in the
            ' descending modes 2 and 4 the start code is the higher one. Quotes are doubled again
            ' because both values go into SQL literals.
            If dtCust.Rows.Count > 0 Then
                custcodeStart = Replace(dtCust.Rows(0)("CustCode"), "'", "''")
                custcodeEnd = Replace(dtCust.Rows(dtCust.Rows.Count - 1)("CustCode"), "'", "''")
            End If

            ' When the page is empty custcodeStart stays "", the three child queries are skipped
            ' and their sections come back as empty strings between the separators.
            If custcodeStart > "" Then
                custgrphFields = "custcode, year, month, salesval, profitval, rcptval, balance,trans "
                ' Chooses the key range for the child query: a single code when both ends match
                ' ignoring case, start to end for an ascending page, and the swapped range for a
                ' descending one. Example: mode 2 from "M" returns L, K, J, so start is "L" and
                ' end "J"; UCase("J") >= UCase("L") is false and the query uses CustCode >= 'J'
                ' and CustCode <= 'L'.
                If UCase(custcodeEnd) = UCase(custcodeStart) Then
                    sql = "Select " & custgrphFields & " from CustGrph where CustCode = '" & custcodeStart & "'"
                ElseIf UCase(custcodeEnd) >= UCase(custcodeStart) Then
                    sql = "Select " & custgrphFields & " from CustGrph where CustCode >= '" & custcodeStart & "' and CustCode <= '" & custcodeEnd & "'"
                Else
                    sql = "Select " & custgrphFields & " from CustGrph where CustCode >= '" & custcodeEnd & "' and CustCode <= '" & custcodeStart & "'"
                End If
                ' Trim turns the integer year into text, so a PbsDate in year Y adds " and Year >=
                ' Y-2", keeping that year and the two before it.
                sql = sql & " and Year >= " & Trim(Year(pbsDate) - 2)
                ' Rows come grouped by customer with the newest month first within each customer.
                sql &= " Order By CustCode,Year DESC,Month DESC"
                dtCustomerGraph = getD(sql).Tables(0)
                custGrphDX = CreateDXFromDataTable(dtCustomerGraph)

                ' [group] is bracketed because GROUP is an SQL keyword; CustPrce gets the same
                ' range rule as CustGrph but no year filter.
                prceFields = "uid, custcode, part, [group] ,subgroup, price, disc, grpprice, qtyprice, custpart, startdate, enddate,refprice "
                If UCase(custcodeEnd) = UCase(custcodeStart) Then
                    sql = "Select " & prceFields & " from CustPrce where CustCode = '" & custcodeStart & "'"
                ElseIf UCase(custcodeEnd) >= UCase(custcodeStart) Then
                    sql = "Select " & prceFields & " from CustPrce where CustCode >= '" & custcodeStart & "' and CustCode <= '" & custcodeEnd & "'"
                Else
                    sql = "Select " & prceFields & " from CustPrce where CustCode >= '" & custcodeEnd & "' and CustCode <= '" & custcodeStart & "'"
                End If
                sql &= " Order By CustCode,Part, [Group]"
                dtCustPrce = getD(sql).Tables(0)
                prceDX = CreateDXFromDataTable(dtCustPrce)

                ' The collect table holds its customer code in collcust, so the same range is
                ' applied to that column and rows are ordered by date within each customer.
                collFields = "collcust, collnote, colldate, collaction, colldone "
                If UCase(custcodeEnd) = UCase(custcodeStart) Then
                    sql = "Select " & collFields & " from collect where collcust = '" & custcodeStart & "'"
                ElseIf UCase(custcodeEnd) >= UCase(custcodeStart) Then
                    sql = "Select " & collFields & " from collect where collcust >= '" & custcodeStart & "' and collcust <= '" & custcodeEnd & "'"
                Else
                    sql = "Select " & collFields & " from collect where collcust >= '" & custcodeEnd & "' and collcust <= '" & custcodeStart & "'"
                End If
                sql &= " Order By CollCust, CollDate"
                dtCollect = getD(sql).Tables(0)
                collDX = CreateDXFromDataTable(dtCollect)

            End If
            ' Each of the four sections is followed by "~~", so splitting the result on "~~"
            ' yields five pieces with an empty last one; the supplier methods below leave off the
            ' trailing separator.
            returnString = custdx & "~~" & custGrphDX & "~~" & prceDX & "~~" & collDX & "~~"
            sw.Stop()
            sw.Stop()
            Return returnString
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Reads a page of suppliers straight from a DAO database file rather than through getD. The
    ''' database lock is checked first with getLockStatus, then a non-empty dxUpdate goes through
    ''' UpdatePDX, the folder is normalised and the file DBLocation\db is opened read-only. The
    ''' supplier page sets a code range for SuppGrph and ProdAlt, and the first supplier's code is
    ''' used to list files under the site's Supplier folder. The result is
    ''' "supp~~graph~~alternates~~files"; failures come back as "!" plus a message.
    ''' </summary>
    Public Function GetSupplierDataDX(suppliercontrolfields As String, suppcode As String, navigate As Integer, bufferRecords As Integer, DBLocation As String, db As String, dxUpdate As String, dxTable As String) As String
        ' The lock status is checked before the update and before the database is opened; a result
        ' starting with "!" is handed back unchanged.
        Dim result As String = getLockStatus(DBLocation, "READ")
        If Mid(result, 1, 1) = "!" Then
            Return result
        End If
        Dim sw As New Stopwatch
        sw.Start()
        Dim rst As Recordset, rstInfo As Recordset
        Dim db1 As Database = Nothing
        Dim pbsDate As Date, csgnWH As String, csgnYN As Boolean


        If dxUpdate > "" Then
            Dim resultp = UpdatePDX(dxUpdate, dxTable, DBLocation, db)
            If resultp <> "Success" Then
                Return resultp
            End If
        End If

        Dim dbE As New DBEngine
        Dim sql As String = ""
        Dim suppdx As String = ""
        Dim suppGrphDX As String = ""
        Dim prodAltDX As String = ""
        Dim filedx As String = ""
        Dim returnString As String
        Dim suppcodeStart As String = ""
        Dim suppcodeEnd As String = ""
        Dim suppgrphFields As String = ""
        Dim altFields As String = ""
        suppdx = ""
        suppGrphDX = ""
        prodAltDX = ""
        filedx = ""

        suppcodeStart = ""
        suppcodeEnd = ""
        ' Quotes are doubled so the code can sit inside the SQL literals below; unlike the
        ' customer method, "^" and "`" are not mapped here.
        suppcode = suppcode.Replace("'", "''")
        If InStr(suppliercontrolfields, "[suppliercontrolfields]") > 0 Then
            Dim controlFields As String = "uid, suppcode, billto, name, address1, address2, address3, pcode, contact1, email, editp, contact2, fax, mobile, phone, import, kitmfg, bkord, active, emailsupplierorderyn, nogl, markupyn, taxinc, gsteligible"
            controlFields &= ",status,method, averaging, currency, maxsea, minsea, maxstk, minstk, payee, delpcode, delad3, delad2, delad1, purvally, purvalytd, purvalmtd, paidly, paidytd, paidmtd, future, total, ninetydays, sixtydays, thirtydays, current"
            controlFields &= ", acnno, abn, cycle, acctno, glcode, rptcode, lastchqno, lastpaid, days, discount, bsbno, bank, account, lastpddate, notes, terms"
            suppliercontrolfields = suppliercontrolfields.Replace("[suppliercontrolfields]", " " & controlFields & " ")
        End If
        Try
            If Not IsColumnListDX(suppliercontrolfields) Then
                Throw New ArgumentException("Invalid supplier field list.")
            End If

            ' Turns the supplied location into an absolute folder ending in "\": "." becomes the
            ' application base directory, "./data/pbs" becomes that directory plus "data\pbs", and
            ' a name with no backslash has its dots turned into backslashes, first gaining a
            ' leading "\" when it has no dot, so "sales" ends as "\sales\". An empty location
            ' falls back to c:\pbsvb.
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory()
            End If
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If

            ' Moves the process-wide current directory, and the current drive when the path starts
            ' with a letter and colon such as "d:\pbs\"; this affects any other code in the same
            ' process that relies on relative paths.
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then
                ChDrive(Mid(DBLocation, 1, 1))
            End If

            ' The DAO arguments open the file non-exclusively and read-only, with dbPwd supplied
            ' as the password in the connect string.
            db1 = dbE.OpenDatabase(System.IO.Path.Combine(DBLocation, db), False, True, ";pwd=" & dbPwd)
            rstInfo = db1.OpenRecordset("Info")
            ' Appending "" turns a Null CsgnWH into an empty string before Trim; PbsDate sets the
            ' SuppGrph year window below.
            pbsDate = rstInfo.Fields("PbsDate").Value
            csgnYN = rstInfo.Fields("CsgnYN").Value
            csgnWH = Trim(rstInfo.Fields("CsgnWH").Value & "")
            rstInfo.Close()

            ' The navigate modes match the customer method: 0 exact code, 1 first page, 2 previous
            ' page descending, 3 next page ascending, 4 last page descending.
            If navigate = 0 Then
                sql = "select " & suppliercontrolfields & " from supplier where suppcode= '" & suppcode & "'"
            End If
            If navigate = 1 Then
                sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from supplier where suppcode> '.' order by suppcode ASC"
            End If
            If navigate = 2 Then
                sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from supplier where suppcode  < '" & suppcode & "'  order by suppcode DESC"
            End If
            If navigate = 3 Then
                sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from supplier where suppcode > '" & suppcode & "' order by suppcode ASC"
            End If
            If navigate = 4 Then
                sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from supplier order by suppcode DESC"
            End If
            rst = db1.OpenRecordset(sql)
            ' A fresh DAO recordset's RecordCount is only known to be non-zero before MoveLast,
            ' which is all this test needs; MoveLast reads the last code and MoveFirst puts the
            ' cursor back on the first row before the recordset is passed on for conversion.
            If rst.RecordCount > 0 Then
                rst.MoveLast()
                suppcodeEnd = Trim(rst.Fields("SuppCode").Value & "")
                rst.MoveFirst()
                suppcodeStart = Trim(rst.Fields("SuppCode").Value & "")
            End If
            suppdx = CreateTypedDXFromRecordset(rst, 0)
            rst.Close()
            ' fileSupp keeps the first code before quote doubling, since it names files rather
            ' than SQL text; on the descending pages this is the highest code on the page.
            Dim fileSupp As String = suppcodeStart
            suppcodeStart = suppcodeStart.Replace("'", "''")
            suppcodeEnd = suppcodeEnd.Replace("'", "''")

            If suppcodeStart > "" Then
                suppgrphFields = "suppcode, year, month, purchval, purchfob, paidval, balance "
                If UCase(suppcodeEnd) = UCase(suppcodeStart) Then
                    sql = "Select " & suppgrphFields & " from SuppGrph where SuppCode = '" & suppcodeStart & "'"
                ElseIf UCase(suppcodeEnd) >= UCase(suppcodeStart) Then
                    sql = "Select " & suppgrphFields & " from SuppGrph where SuppCode >= '" & suppcodeStart & "' and SuppCode <= '" & suppcodeEnd & "'"
                Else
                    sql = "Select " & suppgrphFields & " from SuppGrph where SuppCode >= '" & suppcodeEnd & "' and SuppCode <= '" & suppcodeStart & "'"
                End If
                ' Same three-year window as CustGrph, but here months are ordered oldest first.
                sql = sql & " and Year >= " & Trim(Year(pbsDate) - 2)
                sql &= " Order By SuppCode,Year,Month"
                rst = db1.OpenRecordset(sql)
                suppGrphDX = CreateTypedDXFromRecordset(rst, 0)
                rst.Close()

                ' "top 20" sits inside the field list, so the ProdAlt query returns at most 20
                ' rows for the whole supplier range, the first 20 by SuppProd, not 20 per
                ' supplier.
                altFields = "top 20 uid, suppprod, suppcode, supppart, active, suppbcode, suppfob, suppcost, refprice, suppdate,suppinv,suppfutcost,suppfutdate,suppchoice"
                If UCase(suppcodeEnd) = UCase(suppcodeStart) Then
                    sql = "Select " & altFields & " from ProdAlt where SuppCode = '" & suppcodeStart & "'"
                ElseIf UCase(suppcodeEnd) >= UCase(suppcodeStart) Then
                    sql = "Select " & altFields & " from ProdAlt where SuppCode >= '" & suppcodeStart & "' and SuppCode <= '" & suppcodeEnd & "'"
                Else
                    sql = "Select " & altFields & " from ProdAlt where SuppCode >= '" & suppcodeEnd & "' and SuppCode <= '" & suppcodeStart & "'"
                End If
                sql &= " Order By SuppProd"
                rst = db1.OpenRecordset(sql)
                prodAltDX = CreateTypedDXFromRecordset(rst, 0)
                rst.Close()

            End If
            sw.Stop()
            sw.Stop()
            ' The database is closed before the file listing; the Catch below closes it when a
            ' failure happens after it was opened.
            db1.Close()
            db1 = Nothing
            ' Server.MapPath(".") resolves the folder of the current request and "\Supplier" is
            ' appended; an empty page leaves fileSupp as "" for this call.
            filedx = GetFileListDX(Server.MapPath(".") & "\Supplier", fileSupp)
            returnString = suppdx & "~~" & suppGrphDX & "~~" & prodAltDX & "~~" & filedx
            Return returnString
        Catch ex As Exception
            If db1 IsNot Nothing Then db1.Close()
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' SQL counterpart of GetSupplierDataDX: same update step, field validation, navigate modes and
    ''' key-range logic, but it reads through getD with no lock check or folder handling, and
    ''' returns "supp~~graph~~contacts", with Contacts rows in place of ProdAlt rows and no file
    ''' list.
    ''' </summary>
    Public Function GetSupplierDataSQLDX(suppliercontrolfields As String, suppcode As String, navigate As Integer, bufferRecords As Integer, DBLocation As String, db As String, dxUpdate As String, dxTable As String) As String
        Dim sw As New Stopwatch
        sw.Start()
        Dim pbsDate As Date
        Dim sql As String = ""
        Dim suppdx As String = ""
        Dim suppGrphDX As String = ""
        Dim suppContactsDX As String = ""
        Dim returnString As String
        Dim suppcodeStart As String = ""
        Dim suppcodeEnd As String = ""
        Dim suppgrphFields As String = ""
        Dim contactsFields As String = ""

        If dxUpdate > "" Then
            Dim resultp = UpdatePDX(dxUpdate, dxTable, DBLocation, db)
            If resultp <> "Success" Then
                Return resultp
            End If
        End If

        suppdx = ""
        suppGrphDX = ""
        suppContactsDX = ""

        suppcodeStart = ""
        suppcodeEnd = ""
        suppcode = suppcode.Replace("'", "''")
        If InStr(suppliercontrolfields, "[suppliercontrolfields]") > 0 Then
            Dim controlFields As String = "uid, suppcode, billto, name, address1, address2, address3, pcode, contact1, email, editp, contact2, fax, mobile, phone, import, kitmfg, bkord, active, emailsupplierorderyn, nogl, markupyn, taxinc, gsteligible"
            ' [current] is bracketed so the column name is not read as the SQL keyword CURRENT.
            controlFields &= ",status,method, averaging, currency, maxsea, minsea, maxstk, minstk, payee, delpcode, delad3, delad2, delad1, purvally, purvalytd, purvalmtd, paidly, paidytd, paidmtd, future, total, ninetydays, sixtydays, thirtydays, [current]"
            controlFields &= ", acnno, abn, cycle, acctno, glcode, rptcode, lastchqno, lastpaid, days, discount, bsbno, bank, account, lastpddate, notes, terms"
            suppliercontrolfields = suppliercontrolfields.Replace("[suppliercontrolfields]", " " & controlFields & " ")
        End If

        Dim dtInfo, dtSupplier, dtSuppGraph, dtContacts As DataTable
        dtInfo = New DataTable()
        dtSupplier = New DataTable()
        dtSuppGraph = New DataTable()
        dtContacts = New DataTable()
        Try
            If Not IsColumnListDX(suppliercontrolfields) Then
                Throw New ArgumentException("Invalid supplier field list.")
            End If

            dtInfo = getD("Select PbsDate,CsgnWH,CsgnYN,BOSystem from Info").Tables(0)
            pbsDate = dtInfo.Rows(0)("PbsDate")

            If navigate = 0 Then
                sql = "select " & suppliercontrolfields & " from Supplier where suppcode= '" & suppcode & "'"
            End If
            If navigate = 1 Then
                sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from Supplier where suppcode> '.' order by suppcode ASC"
            End If
            If navigate = 2 Then
                sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from Supplier where suppcode  < '" & suppcode & "'  order by suppcode DESC"
            End If
            If navigate = 3 Then
                sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from Supplier where suppcode > '" & suppcode & "' order by suppcode ASC"
            End If
            If navigate = 4 Then
                sql = "select top " & Str(bufferRecords) & " " & suppliercontrolfields & " from Supplier order by suppcode DESC"
            End If
            dtSupplier = getD(sql).Tables(0)
            suppdx = CreateDXFromDataTable(dtSupplier)

            suppcodeStart = ""
            suppcodeEnd = ""
            If dtSupplier.Rows.Count > 0 Then
                suppcodeStart = Replace(dtSupplier.Rows(0)("suppcode"), "'", "''")
                suppcodeEnd = Replace(dtSupplier.Rows(dtSupplier.Rows.Count - 1)("suppcode"), "'", "''")
            End If

            If suppcodeStart > "" Then
                suppgrphFields = "suppcode, year, month, purchval, purchfob, paidval, balance "
                If UCase(suppcodeEnd) = UCase(suppcodeStart) Then
                    sql = "Select " & suppgrphFields & " from SuppGrph where suppcode = '" & suppcodeStart & "'"
                ElseIf UCase(suppcodeEnd) >= UCase(suppcodeStart) Then
                    sql = "Select " & suppgrphFields & " from SuppGrph where suppcode >= '" & suppcodeStart & "' and suppcode <= '" & suppcodeEnd & "'"
                Else
                    sql = "Select " & suppgrphFields & " from SuppGrph where suppcode >= '" & suppcodeEnd & "' and suppcode <= '" & suppcodeStart & "'"
                End If
                sql = sql & " and Year >= " & Trim(Year(pbsDate) - 2)
                ' SuppGrph here is ordered newest month first, the reverse of the DAO method.
                sql &= " Order By suppcode,Year DESC,Month DESC"
                dtSuppGraph = getD(sql).Tables(0)
                suppGrphDX = CreateDXFromDataTable(dtSuppGraph)

                ' Contacts rows are picked by their suppcode over the same range and ordered by
                ' supplier, then contact.
                contactsFields = "UID,CustCode,SuppCode, Name, Address1, Address2, Address3, Contact, Phone1, Phone2, Fax, Mobile, Email, Notes  "
                If UCase(suppcodeEnd) = UCase(suppcodeStart) Then
                    sql = "Select " & contactsFields & " from Contacts where suppcode = '" & suppcodeStart & "'"
                ElseIf UCase(suppcodeEnd) >= UCase(suppcodeStart) Then
                    sql = "Select " & contactsFields & " from Contacts where suppcode >= '" & suppcodeStart & "' and suppcode <= '" & suppcodeEnd & "'"
                Else
                    sql = "Select " & contactsFields & " from Contacts where suppcode >= '" & suppcodeEnd & "' and suppcode <= '" & suppcodeStart & "'"
                End If
                sql &= " Order By suppcode, Contact"
                dtContacts = getD(sql).Tables(0)
                suppContactsDX = CreateDXFromDataTable(dtContacts)
            End If

            returnString = suppdx & "~~" & suppGrphDX & "~~" & suppContactsDX
            sw.Stop()
            sw.Stop()
            Return returnString
        Catch ex As Exception
            Return "!" & ex.Message
        End Try


    End Function
    ''' <summary>
    ''' Runs one or more SELECT statements sent as a single string and returns their converted
    ''' results joined by "~~". For each statement a Count(*) query over its FROM part runs first,
    ''' then the statement itself; the count is handed on only when TypedData is true. The first
    ''' exception stops the loop, is logged with logError and returns "!" plus the message,
    ''' discarding results already built.
    ''' </summary>
    Public Function GetPBSDataSQLDX(ByVal sqlCmd As String, DBLocation As String, db As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False) As String
        Dim sqlCounter As Integer
        Dim sql As String = ""
        Dim supCmd As String = ""
        Dim sqlCmds As String()
        Dim response As String = ""
        Dim responseDt As DataTable
        Dim returnString As String = ""
        Dim chr149 As String = Chr(149)
        Dim chr151 As String = Chr(151)
        Dim chr155 As String = Chr(155)
        Dim SQLStart As Integer
        Dim SQLEnd As Integer
        Dim recCount As Integer

        ' "~~" becomes the single-character separator used by Split, and "~_" and "~|" become
        ' other single characters; all three are replaced before the per-statement "~" to "="
        ' step, so none of their tildes turn into equals signs.
        sqlCmd = sqlCmd.Replace("~~", chr149)
        sqlCmd = sqlCmd.Replace("~_", chr151)
        sqlCmd = sqlCmd.Replace("~|", chr155)

        sqlCmds = sqlCmd.Split(chr149)
        Try
            Dim cmd As String = ""
            Dim sw As New Stopwatch
            sw.Start()

            For sqlCounter = 0 To sqlCmds.Length - 1
                Dim sw2 As New Stopwatch
                supCmd = ""
                sw2.Start()
                cmd = sqlCmds(sqlCounter)
                ' Within each statement "^", "`" and "~" are mapped to "&", "<" and "=", so
                ' "select a from t where b ~ 1" runs as "select a from t where b = 1".
                cmd = cmd.Replace("^", "&").Replace("`", "<").Replace("~", "=")


                'Get the record count if required
                If InStr(cmd, ",") > 0 And InStr(cmd, ".") = 0 And InStr(LCase(cmd), "sum") = 0 And InStr(LCase(cmd), "count") = 0 And InStr(LCase(cmd), " as ") = 0 Then
                    SQLStart = InStr(LCase(cmd), "from ")
                    Dim tmp1 As String = Mid(cmd, 1, SQLStart)
                    Dim tmp1arr As String() = tmp1.Split(",")
                    Dim tmp1a As String = tmp1arr(0)
                    Dim tmp1Space As Integer = 0
                    Dim LTmp1arr As Integer = tmp1arr.Length
                    For ilen = 1 To Len(tmp1a)
                        If Mid(tmp1a, ilen, 1) = " " Then
                            tmp1Space = ilen
                        End If
                    Next
                    tmp1arr(0) = Mid(tmp1a, tmp1Space, Len(tmp1a) - tmp1Space + 1)
                    Dim tmp2 As String = Trim(tmp1arr(LTmp1arr - 1))
                    Dim tmp2Space As Integer = 0
                    For ilen = 1 To Len(tmp2)
                        If Mid(tmp2, ilen, 1) = " " Then
                            tmp2Space = ilen
                            Exit For
                        End If
                    Next
                    tmp1arr(LTmp1arr - 1) = Mid(tmp2, 1, tmp2Space)
                    supCmd = String.Join(",", tmp1arr)
                    supCmd = supCmd.Replace(" ", "")
                End If
                ' The count query keeps the text from the first "from " (found ignoring case) up
                ' to just before "order by". Example: "select top 5 a from t where b = 1 order by
                ' a" is counted as "Select Count (*) from t where b = 1", so recCount is every
                ' matching row, not the TOP limit. A statement without "from " gives SQLStart 0,
                ' Mid raises an error and the call returns "!".
                SQLStart = InStr(LCase(cmd), "from ")
                SQLEnd = InStr(LCase(cmd), "order by")
                Dim toCount As String
                If SQLEnd > 0 Then
                    toCount = "Select Count (*) " & Mid(cmd, SQLStart, SQLEnd - SQLStart - 1)
                Else
                    toCount = "Select Count (*) " & Mid(cmd, SQLStart, Len(cmd) - SQLStart + 1)
                End If
                responseDt = getD(toCount).Tables(0)
                response = CreateDXFromDataTable(responseDt)
                ' An empty count result leaves recCount at 0.
                If responseDt.Rows.Count > 0 Then
                    recCount = responseDt.Rows(0)(0)
                Else
                    recCount = 0
                End If
                responseDt = getD(cmd).Tables(0)
                response = CreateDXFromDataTable(responseDt)

                If TypedData = False Then
                    response = CreateDXFromDataTable(responseDt)
                Else

                    response = CreateTypedDXFromRecordset(CObj(responseDt), recCount)

                End If

                ' Results are separated by "~~" only between statements, so two statements give
                ' "first~~second".
                If sqlCounter = 0 Then
                    returnString &= response
                Else
                    returnString &= "~~" & response
                End If

                sw2.Stop()

            Next

            sw.Stop()

            Return returnString
        Catch ex As Exception
            ' sqlCmd was rewritten at the top, so the logged text shows the separator characters
            ' in place of "~~".
            Dim errMes As String = "!" & ex.Message
            logError("Function:GetPBSDataSQLDX sql=" & sqlCmd, ex.Message)
            Return errMes
        End Try
    End Function
#End Region

End Class
