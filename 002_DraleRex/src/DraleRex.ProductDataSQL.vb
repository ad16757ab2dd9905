Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data
Imports System.Math
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports OdbcSer = System.Data.ODBC.ODBCException
Imports Microsoft.Reporting.WebForms
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports M4USMS

Partial Public Class DraleRex
    Inherits System.Web.UI.Page


#Region " Services "
    ''' <summary>
    ''' Lists the files in a folder as a DX-style string. It starts with the header
    ''' "1~_FileName~_FileSize", and each file adds "~|" followed by a running number, its name and
    ''' its size in bytes, separated by "~_". A folder without a backslash is taken as relative to
    ''' the current page's folder.
    ''' </summary>
    Private Function GetFileListDX(ByVal folderLocation As String, ByVal itemName As String) As String
        Dim titleDX As String

        titleDX = ""
        titleDX = "1~_FileName~_FileSize"
        Try
            If InStr(folderLocation, "\") = 0 Then folderLocation = Server.MapPath(".") & "\" & folderLocation
            Dim fList As String = ""
            Dim dirInfo As System.IO.DirectoryInfo
            dirInfo = New System.IO.DirectoryInfo(folderLocation)
            Dim files() As System.IO.FileInfo
            ' An item without a dot is used as a prefix, so "AB12" matches "AB12*.*"; one with a
            ' dot is passed as the exact name or pattern.
            If InStr(itemName, ".") = 0 Then
                files = dirInfo.GetFiles(itemName & "*.*")
            Else
                files = dirInfo.GetFiles(itemName)
            End If
            Dim file As System.IO.FileInfo
            Dim fx As Integer
            fx = 0
            For Each file In files
                Dim fn As String
                fn = file.Name
                If titleDX > "" Then titleDX = titleDX & "~|"
                fn = fn.Replace(vbNullChar, " ")
                fx = fx + 1
                ' Str puts a leading space before positive numbers, which Trim removes. A single
                ' file AB12.jpg of 2048 bytes gives "1~_FileName~_FileSize~|1~_AB12.jpg~_2048".
                titleDX = titleDX & Trim(Str(fx)) & "~_" & fn & "~_" & file.Length
            Next
            Return titleDX
        Catch ex As Exception
            Try
                System.IO.Directory.CreateDirectory(folderLocation)
                Return titleDX
            Catch ex2 As Exception
                Return ex2.Message
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Gives the same six-section "~~" result as GetProductDataDX, but reads through PBS.getD and
    ''' serialises DataTables with CreateDXFromDataTable. Paging comes from "select top" queries
    ''' ordered by part rather than from walking an index. A pending edit goes through UpdatePDX
    ''' first, and any exception returns "!" plus its message.
    ''' </summary>
    Public Function GetProductDataSQLDX(ByVal productcontrolfields As String, ByVal part As String, ByVal navigate As Integer, ByVal bufferRecords As Integer, ByVal DBLocation As String, ByVal db As String, ByVal Area As String, ByVal ProdAlt As Boolean, ByVal ProdCsgn As Boolean, ByVal ProdGrph As Boolean, ByVal dxUpdate As String, ByVal dxTable As String) As String
        Dim SW1 As New Stopwatch
        SW1.Start()

        Dim PbsDate As Date
        Dim CsgnWh As String
        Dim Csgnyn As Boolean
        Dim resultStr As String
        Dim prodfields As String
        Dim FPart As String
        Dim LPart As String
        Dim prodstr As String
        Dim altstr As String
        Dim csgnstr As String
        Dim grphstr As String
        Dim lcnstr As String
        Dim sqlst As String
        Dim fields As String
        Dim rowCount As Integer
        Dim dsVB As DataTable
        Dim dsProd As DataTable
        Dim dsProdAlt As DataTable
        Dim dsProdCsgn As DataTable
        Dim dsProdGrph As DataTable
        Dim dsProdLcn As DataTable

        ' Any result from UpdatePDX other than "Success" ends the call before anything is read.
        If dxUpdate > "" Then
            Dim a As String = UpdatePDX(dxUpdate, dxTable, DBLocation, db)
            If a <> "Success" Then Return a
        End If

        CsgnWh = ""
        resultStr = ""
        prodfields = ""
        FPart = ""
        LPart = ""
        prodstr = ""
        altstr = ""
        csgnstr = ""
        grphstr = ""
        lcnstr = ""
        rowCount = 0
        sqlst = ""

        ' A page size of zero becomes 1 so the "top" clauses below still return a row.
        If bufferRecords = 0 Then bufferRecords = 1
        'get the stock fields
        If InStr(productcontrolfields, "[productcontrolfields]") > 0 Then
            ' As in GetProductDataDX, the placeholder expands to the full Product column list
            ' before validation.
            prodfields = "uid,part,picturefile,descr,barcode,oem, grpcode,subgroup,prefsupp,prefsupp2,location,codefield,deposit,category,taxcode,packsize"
            prodfields = prodfields & ",unitqty,unitsale,weight,volume,price1,price2,price3,price4,price5,price6,currcost,lastcost,avecost,pricelvl,markup,duty,notes"
            prodfields = prodfields & ",prostdate,profindate,futstartdt,labprint,labprice,labretail,active,zerostock,kitmanual,romanual,tag,fixprice,pricelist"
            prodfields = prodfields & ",sample,instkqty,instkval,minlvlqty,minlvlval,maxlvlqty,maxlvlval,custordqty,custordval,suppordqty,suppordval,bkordqty"
            prodfields = prodfields & ",bkordval,jcordqty,jcordval,salqtymtd,salvalmtd,salqtyytd,salvalytd,salqtyly,salvally,purqtymtd,purvalmtd,purqtyytd"
            prodfields = prodfields & ",purvalytd,purqtyly,purvally,pftvalmtd,pftvalytd,pftvally,useqtymtd,useqtyytd,fsaledate,lsaledate,fpurdate,lpurdate"
            prodfields = prodfields & ",promo1,promo2,promo3,promo4,promo5,promo6,future1,future2,future3,future4,future5,future6,pqty1,pqty2,pqty3,pqty4,pqty5,pqty6"
            prodfields = prodfields & ",pftpcly, pftpcytd, pftpcmtd, useqtyly, supporddate"
            productcontrolfields = productcontrolfields.Replace("[productcontrolfields]", " " & prodfields & " ")
        End If

        dsVB = New DataTable
        dsProd = New DataTable
        dsProdAlt = New DataTable
        dsProdCsgn = New DataTable
        dsProdGrph = New DataTable
        dsProdLcn = New DataTable

        Try
            If Not IsColumnListDX(productcontrolfields) Then
                Throw New ArgumentException("Invalid product field list.")
            End If

            ' Only the first Info row is read; an empty Info table makes Rows(0) throw, and the
            ' Catch returns the message. PbsDate sets the graph history cut-off, and a False
            ' CsgnYN turns ProdCsgn off.
            dsVB = PBS.getD("Select PbsDate,CsgnWH,CsgnYN,BOSystem from Info").Tables(0) 'Get the PbsDate by default
            PbsDate = CType(dsVB.Rows(0).Item("PbsDate"), Date)
            Csgnyn = CType(dsVB.Rows(0).Item("CsgnYN"), Boolean)
            CsgnWh = Trim(dsVB.Rows(0).Item("CsgnWH") & "")

            If Csgnyn = False Then ProdCsgn = False

            ' Appending "" turns Nothing into an empty string. Apostrophes are doubled once here
            ' because part is pasted straight into the quoted literals below.
            part = (part & "").Replace("'", "''")

            ' Mode 0 returns only the exact part and ignores bufferRecords. Mode 1 takes the first
            ' N parts above "."; 2 takes the N parts below part, highest first; 3 the N parts
            ' after part; 4 the last N parts, highest first.
            If navigate = 0 Then
                sqlst = "select " & productcontrolfields & " from product where part= '" & part & "'"
            End If

            If navigate = 1 Then
                sqlst = "select top " & Str(bufferRecords) & " " & productcontrolfields & " from product where part> '.' order by part ASC"
            End If

            If navigate = 2 Then
                sqlst = "select top " & Str(bufferRecords) & " " & productcontrolfields & " from product where part  < '" & part & "'  order by part DESC"
            End If

            If navigate = 3 Then
                sqlst = "select top " & Str(bufferRecords) & " " & productcontrolfields & " from product where part > '" & part & "' order by part ASC"
            End If

            If navigate = 4 Then
                sqlst = "select top " & Str(bufferRecords) & " " & productcontrolfields & " from product order by part DESC"
            End If

            dsProd = PBS.getD(sqlst).Tables(0) 'Get the Table

            prodstr = CreateDXFromDataTable(dsProd, 0)

            FPart = ""
            LPart = ""

            ' FPart and LPart are the first and last rows as returned, so in the descending modes
            ' FPart is the higher code. For example, mode 2 returning D, C, B gives FPart D and
            ' LPart B, and the swapped branches below then query between B and D.
            If dsProd.Rows.Count > 0 Then
                FPart = CType(dsProd.Rows.Item(0)("Part"), String)
                LPart = CType(dsProd.Rows.Item(dsProd.Rows.Count - 1)("Part"), String)
            End If
            ' fileItem keeps the unquoted first part for the file lookup, because FPart and LPart
            ' are about to get doubled apostrophes for SQL.
            Dim fileItem As String = FPart
            FPart = FPart.Replace("'", "''")
            LPart = LPart.Replace("'", "''")

            ' Supplier rows for the whole page range, ordered by part.
            If FPart > "" Then
                fields = "uid, suppprod, suppcode, supppart, active, suppbcode, suppfob, suppcost, refprice, suppdate,suppinv,suppfutcost,suppfutdate"
                If UCase(LPart) = UCase(FPart) Then
                    sqlst = "Select " & fields & " from ProdAlt where SuppProd = '" & FPart & "' order By SuppProd"
                Else
                    If UCase(LPart) >= UCase(FPart) Then
                        sqlst = "Select " & fields & " from ProdAlt where SuppProd >= '" & FPart & "' and SuppProd <= '" & LPart & "' order By SuppProd"
                    Else
                        sqlst = "Select " & fields & " from ProdAlt where SuppProd >= '" & LPart & "' and SuppProd <= '" & FPart & "' order By SuppProd"
                    End If
                End If

                dsProdAlt = PBS.getD(sqlst).Tables(0)
                altstr = CreateDXFromDataTable(dsProdAlt, 0)
            End If

            If FPart > "" Then
                ' ProdCsgn rows for the range are not filtered by Area; they come back ordered by
                ' part then area.
                fields = "uid, area, part,  location, instkqty, instkval, minlvlqty, minlvlval, maxlvlqty, maxlvlval, custordqty, custordval, "
                fields = fields & "jcordqty, jcordval, suppordqty, suppordval, bkordqty, bkordval, fpurdate, lpurdate, fsaledate, lsaledate, "
                fields = fields & "salqtymtd, salqtyytd, salqtyly,  purqtymtd, purqtyytd, purqtyly, useqtymtd, useqtyytd, openqty, "
                fields = fields & "salvalmtd, salvalytd, salvally, purvalmtd, purvalytd, purvally, pftvalmtd, pftvalytd, pftvally,  "
                fields = fields & "lastcost, avecost, salqtym1, salqtym2, salqtym3, avesale, ave3month, ave6month, ave9month, ave12month,  "
                fields = fields & "pftpcly, pftpcytd, pftpcmtd, useqtyly, supporddate"
                If UCase(LPart) = UCase(FPart) Then
                    sqlst = "Select " & fields & " from ProdCsgn where Part = '" & FPart & "'"
                    If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                    End If
                Else
                    If UCase(LPart) >= UCase(FPart) Then
                        sqlst = "Select " & fields & " from ProdCsgn where Part >= '" & FPart & "' and Part <= '" & LPart & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                        End If
                    Else
                        sqlst = "Select " & fields & " from ProdCsgn where Part >= '" & LPart & "' and Part <= '" & FPart & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                        End If
                    End If
                End If
                sqlst = sqlst & " order By Part,Area"

                dsProdCsgn = PBS.getD(sqlst).Tables(0)
                csgnstr = CreateDXFromDataTable(dsProdCsgn, 0)
            End If

            If FPart > "" Then
                ' Only an Area that is non-blank and not "ALL" reads CsgnGrph filtered to that
                ' area. A blank Area or "ALL" reads the product-wide ProdGrph rows.
                If Trim(Area) > "" And Trim(Area) <> "ALL" Then
                    If UCase(LPart) = UCase(FPart) Then
                        fields = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                        sqlst = "Select " & fields & " from CsgnGrph where Part = '" & FPart & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then sqlst = sqlst & " and Area ='" & Trim(Area).Replace("'", "''") & "'"
                    Else
                        If UCase(LPart) >= UCase(FPart) Then
                            fields = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                            sqlst = "Select " & fields & " from CsgnGrph where Part >= '" & FPart & "' and Part <= '" & LPart & "'"
                            If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then sqlst = sqlst & " and Area ='" & Trim(Area).Replace("'", "''") & "'"
                        Else
                            fields = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                            sqlst = "Select " & fields & " from CsgnGrph where Part >= '" & LPart & "' and Part <= '" & FPart & "'"
                            If UCase(Trim(Area)) <> "ALL" Then sqlst = sqlst & " and Area ='" & Trim(Area).Replace("'", "''") & "'"
                        End If
                    End If

                    ' Keeps rows from two years before the year of PbsDate onward: a PbsDate in
                    ' year Y keeps Year >= Y - 2, newest month first within each part.
                    sqlst = sqlst & " and Year >= " & Trim(CStr(Year(PbsDate) - 2))
                    sqlst = sqlst & " Order By Part ASC,Year DESC, Month DESC"
                Else
                    fields = "part, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                    If UCase(LPart) = UCase(FPart) Then
                        sqlst = "Select " & fields & " from ProdGrph where Part = '" & FPart & "'"
                    Else
                        If UCase(LPart) >= UCase(FPart) Then
                            sqlst = "Select " & fields & " from ProdGrph where Part >= '" & FPart & "' and Part <= '" & LPart & "'"
                        Else
                            sqlst = "Select " & fields & " from ProdGrph where Part >= '" & LPart & "' and Part <= '" & FPart & "'"
                        End If
                    End If

                    sqlst = sqlst & " and Year >= " & Trim(CStr(Year(PbsDate) - 2))
                    sqlst = sqlst & " Order By Part ASC,Year DESC, Month DESC"
                End If
                dsProdGrph = PBS.getD(sqlst).Tables(0)
                grphstr = CreateDXFromDataTable(dsProdGrph, 0)
            End If

            If FPart > "" Then
                ' ProdLcn rows give the quantity held at each location for every part in the
                ' range, ordered by part then location.
                fields = "uid, part, csgnarea, location, instkqty, lastupdated"
                If UCase(LPart) = UCase(FPart) Then
                    sqlst = "Select " & fields & " from ProdLcn where Part = '" & FPart & "' order By Part, Location"
                Else
                    If UCase(LPart) >= UCase(FPart) Then
                        sqlst = "Select " & fields & " from ProdLcn where Part >= '" & FPart & "' and Part <= '" & LPart & "' order By Part, Location"
                    Else
                        sqlst = "Select " & fields & " from ProdLcn where Part >= '" & LPart & "' and Part <= '" & FPart & "' order By Part, Location"
                    End If
                End If

                dsProdLcn = PBS.getD(sqlst).Tables(0)
                lcnstr = CreateDXFromDataTable(dsProdLcn, 0)
            End If

            ' The unquoted first part selects matching files in the site's Product folder; when no
            ' product was returned fileItem is empty and every file in that folder is listed.
            Dim fileList As String = GetFileListDX(Server.MapPath(".") & "\Product", fileItem)
            resultStr = prodstr & "~~" & altstr & "~~" & csgnstr & "~~" & grphstr & "~~" & lcnstr & "~~" & fileList

            SW1.Stop()
            Return resultStr

        Catch ex As Exception
            ' Any failure, including a rejected field list or an empty Info table, comes back as
            ' "!" plus the exception message.
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns a page of customers with their graph history, special prices and collection notes,
    ''' plus the files in the site's Customer folder, as five "~~"-separated sections. It first
    ''' refuses to run when getLockStatus reports an error for a read, then optionally applies an
    ''' update and opens the database read-only through DAO. Failures return "!" and the message.
    ''' </summary>
    Public Function GetCustomerDataDX(ByVal customercontrolfields As String, ByVal custcode As String, ByVal navigate As Integer, ByVal bufferRecords As Integer, ByVal DBLocation As String, ByVal db As String, ByVal dxUpdate As String, ByVal dxTable As String) As String
        Dim SW1 As New Stopwatch
        SW1.Start()

        Dim Lockstatus As String
        Lockstatus = getLockStatus(DBLocation, "READ")

        ' A lock status beginning with "!" is returned as-is, before any update or database
        ' access.
        If Mid(Lockstatus, 1, 1) = "!" Then Return Lockstatus

        Dim dbe As DAO.DBEngine
        Dim rs As DAO.Recordset
        Dim rs2 As DAO.Recordset

        Dim PbsDate As Date
        Dim CsgnWH As String
        Dim CsgnYN As Boolean

        Dim titleDX As String
        Dim custstr As String
        Dim firstCust As String
        Dim lastCust As String
        Dim sqlstr As String
        Dim custDX As String
        Dim custGrphDX As String
        Dim custPrceDX As String
        Dim collection As String
        Dim custgrph As String
        Dim custgrph2 As String
        Dim fields As String

        If dxUpdate > "" Then
            Dim a As String = UpdatePDX(dxUpdate, dxTable, DBLocation, db)
            If a <> "Success" Then Return a
        End If

        dbe = New DAO.DBEngine
        Dim Database As DAO.Database = Nothing

        CsgnWH = ""
        titleDX = ""
        custstr = ""
        firstCust = ""
        lastCust = ""
        sqlstr = ""
        custDX = ""
        custGrphDX = ""
        custPrceDX = ""
        collection = ""
        custgrph = ""
        custgrph2 = ""

        ' The code is mapped before use: "^" becomes "&", "`" becomes "<" and "~" becomes "=", and
        ' then apostrophes are doubled. So "A^B" arrives as "A&B" and "O'N" as "O''N".
        custcode = custcode.Replace("^", "&").Replace("`", "<").Replace("~", "=").Replace("'", "''")
        If InStr(customercontrolfields, "[customercontrolfields]") > 0 Then
            ' The placeholder expands to the full Customer column list, padded with spaces, before
            ' validation.
            custstr = "uid, custcode,billto,name,address1,address2,address3,pcode,notes,phone,mobile,fax,contact1,contact2,priceas,internet,salesman"
            custstr = custstr & ",rptcode,mktcode,area,cycle,commrate,pricelvl,courier,frtrate,delad1,delad2,delad3,delpcode,budget,crdlmt,terms,cashdisc"
            custstr = custstr & ",days,rebate,fee,id,glcode,bank,branch,drawer,bkord,requireordernumber,nofreight,financed,active,chkcredit,gstexempt"
            custstr = custstr & ",current,thirtydays,sixtydays,ninetydays,total,future,openbal,lastpddate,lastpdamt,salvalmtd,pftvalmtd,salvalytd,pftvalytd,salvally,pftvally"
            custstr = custstr & ",avesale,pftpcmtd,fsale,pftpcytd,lsale,pftpcly,recmtd,recytd, abn, acctno, bsbno, posdktonly, posinvonly, emailstmtyn, emailinvoiceyn"
            custstr = custstr & ", nopromo, pricedisk, overridef8, primarysupplierpricef, priceas2, nostatement, pricelastinvoiced"
            customercontrolfields = customercontrolfields.Replace("[customercontrolfields]", " " & custstr & " ")
        End If

        Try
            If Not IsColumnListDX(customercontrolfields) Then
                Throw New ArgumentException("Invalid customer field list.")
            End If

            ' The folder is normalised exactly as in GetProductDataDX: "." and "./" are relative
            ' to the application base folder, bare names turn dots into backslashes, and a
            ' trailing backslash is forced.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            ' Set Default friendly dbLocation
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))
            Database = dbe.OpenDatabase(System.IO.Path.Combine(DBLocation, db), False, True, ";pwd=" & dbPwd)
            rs2 = Database.OpenRecordset("Info")

            ' PbsDate from the Info row sets the two-year cut-off applied to CustGrph below.
            PbsDate = CType(rs2.Fields("PbsDate").Value, Date)

            CsgnYN = CType(rs2.Fields("CsgnYN").Value, Boolean)
            CsgnWH = Trim(rs2.Fields("CsgnWH").Value & "")
            rs2.Close()

            ' The navigate modes match the product SQL version; here bufferRecords is not raised
            ' from zero.
            If navigate = 0 Then
                sqlstr = "select " & customercontrolfields & " from customer where custcode= '" & custcode & "'"
            End If

            If navigate = 1 Then
                sqlstr = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode> '.' order by custcode ASC"
            End If

            If navigate = 2 Then
                sqlstr = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode  < '" & custcode & "'  order by custcode DESC"
            End If

            If navigate = 3 Then
                sqlstr = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode > '" & custcode & "' order by custcode ASC"
            End If

            If navigate = 4 Then
                sqlstr = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer order by custcode DESC"
            End If

            rs = Database.OpenRecordset(sqlstr)

            ' A RecordCount above zero means at least one row came back. MoveLast reads the last
            ' code, and MoveFirst returns the cursor to the first row, both to read its code and
            ' before the recordset is serialised.
            If rs.RecordCount > 0 Then
                rs.MoveLast(0)
                lastCust = Trim(rs.Fields("CustCode").Value & "") 'get the Last Cust
                rs.MoveFirst()
                firstCust = Trim(rs.Fields("CustCode").Value & "") 'get the First Cust
            End If

            ' An empty column list is passed here, unlike the product functions, which pass their
            ' requested fields.
            custDX = CreateDXFromRecordset(rs, 0, "", 0, "")
            rs.Close()
            ' fileCust keeps the unquoted first code for the file lookup; firstCust and lastCust
            ' get doubled apostrophes for SQL.
            Dim fileCust As String = firstCust
            firstCust = firstCust.Replace("'", "''")
            lastCust = lastCust.Replace("'", "''")

            If firstCust > "" Then
                fields = "custcode, year, month, salesval, profitval, rcptval, balance,trans "

                ' As with parts, the bounds are swapped when the last code sorts below the first,
                ' which happens in the descending modes 2 and 4.
                If UCase(lastCust) = UCase(firstCust) Then
                    sqlstr = "Select " & fields & " from CustGrph where CustCode = '" & firstCust & "'"
                Else
                    If UCase(lastCust) >= UCase(firstCust) Then
                        sqlstr = "Select " & fields & " from CustGrph where CustCode >= '" & firstCust & "' and CustCode <= '" & lastCust & "'"
                    Else
                        sqlstr = "Select " & fields & " from CustGrph where CustCode >= '" & lastCust & "' and CustCode <= '" & firstCust & "'"
                    End If
                End If

                'We will limit the Items to 2 Years for now

                sqlstr = sqlstr & " and Year >= " & Trim(CStr(Year(PbsDate) - 2))
                ' Graph rows are grouped by customer, newest month first, and the related sections
                ' use CreateTypedDXFromRecordset rather than CreateDXFromRecordset.
                sqlstr = sqlstr & " Order By CustCode,Year DESC,Month DESC"
                rs = Database.OpenRecordset(sqlstr)
                custGrphDX = CreateTypedDXFromRecordset(rs, 0, "", 0, "") 'Now Create the Dx Output
                rs.Close()

                ' "top 20" sits at the head of the field list, so at most 20 price rows come back
                ' for the whole range of customers, not 20 per customer.
                fields = "top 20 uid, custcode, part, group ,subgroup, price, disc, grpprice, qtyprice, custpart, startdate, enddate,refprice, barcode, note "

                If UCase(lastCust) = UCase(firstCust) Then
                    sqlstr = "Select " & fields & " from CustPrce where CustCode = '" & firstCust & "'"
                Else
                    If UCase(lastCust) >= UCase(firstCust) Then
                        sqlstr = "Select " & fields & " from CustPrce where CustCode >= '" & firstCust & "' and CustCode <= '" & lastCust & "'"
                    Else
                        sqlstr = "Select " & fields & " from CustPrce where CustCode >= '" & lastCust & "' and CustCode <= '" & firstCust & "'"
                    End If
                End If
                ' Within that limit, price rows are ordered by part descending, then quantity
                ' price ascending, then group and subgroup.
                sqlstr = sqlstr & " order by part desc, qtyprice asc, [group], subgroup"

                rs = Database.OpenRecordset(sqlstr)
                custPrceDX = CreateTypedDXFromRecordset(rs, 0, "", 0, "")
                rs.Close()

                ' Collection notes for the range are ordered by customer, then by date within each
                ' customer.
                fields = "uid, collcust, collnote, colldate, collaction, colldone "

                If UCase(lastCust) = UCase(firstCust) Then
                    sqlstr = "Select " & fields & " from collect where collcust = '" & firstCust & "'"
                Else
                    If UCase(lastCust) >= UCase(firstCust) Then
                        sqlstr = "Select " & fields & " from collect where collcust >= '" & firstCust & "' and collcust <= '" & lastCust & "'"
                    Else
                        sqlstr = "Select " & fields & " from collect where collcust >= '" & lastCust & "' and collcust <= '" & firstCust & "'"
                    End If
                End If

                sqlstr = sqlstr & " Order By CollCust, CollDate"

                rs = Database.OpenRecordset(sqlstr)
                collection = CreateTypedDXFromRecordset(rs, 0, "", 0, "")
                rs.Close()
            End If


            titleDX = custDX & "~~" & custGrphDX & "~~" & custPrceDX & "~~" & collection & "~~"

            SW1.Stop()
            SW1.Stop()
            ' The database is closed before the folder is listed, so a failure in the file lookup
            ' cannot leave it open.
            Database.Close()

            ' Files in the site's Customer folder whose names start with the first customer code
            ' form the fifth section; an empty code lists the whole folder.
            Dim FileList As String = GetFileListDX(Server.MapPath(".") & "\Customer", fileCust)

            titleDX = custDX & "~~" & custGrphDX & "~~" & custPrceDX & "~~" & collection & "~~" & FileList


            Return titleDX


        Catch ex As Exception
            Dim a As String = "!" & ex.Message
            ' On failure the recordsets and the database are handed to PBS.CloseAll before the
            ' message is returned with its "!" prefix.
            PBS.CloseAll(rs, rs2, Database)
            Return a

        End Try


    End Function

#End Region

End Class
