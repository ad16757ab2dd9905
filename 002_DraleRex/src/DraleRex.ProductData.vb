Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Math

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region "DX"

    ''' <summary>
    ''' Optionally applies a pending edit through UpdateProductPDX, then opens the database
    ''' read-only through DAO and walks the Product table's Part index to find the first and last
    ''' part codes of a page of up to bufferRecords products. That range then drives queries on
    ''' Product, ProdAlt, ProdCsgn, ProdGrph or CsgnGrph, and ProdLcn. Each result is serialised
    ''' with CreateDXFromRecordset, and the sections, ending with the matching file list, are joined
    ''' with "~~". Any exception yields "!" followed by its message instead.
    ''' </summary>
    Public Function GetProductDataDX(productcontrolfields As String, part As String, navigate As Integer, bufferRecords As Integer, DBLocation As String, db As String, Area As String, _
                                     ProdAlt As Boolean, ProdCsgn As Boolean, ProdGrph As Boolean, dxUpdate As String, dxTable As String) As String

        Dim mytimer As Stopwatch = New Stopwatch
        mytimer.Start()
        Dim querytimer1 As Stopwatch = New Stopwatch
        querytimer1.Start()
        Dim ProdAltQueryTimer As Stopwatch = New Stopwatch
        ProdAltQueryTimer.Start()

        ' A non-empty dxUpdate is written before anything is read, so the returned page already
        ' reflects it. Any result other than "Success" is handed back unchanged and no read takes
        ' place.
        If dxUpdate > "" Then
            Dim updateResult As String = UpdateProductPDX(dxUpdate, dxTable, DBLocation, db)
            If updateResult <> "Success" Then
                Return updateResult
            End If
        End If

        Dim MyEng As DAO.DBEngine = New DAO.DBEngine
        Dim MyDBS, MyDBSAlt As DAO.Recordset
        Dim MyDB As DAO.Database = Nothing
        Dim MyDate As Date
        Dim MyResults As String = ""
        Dim ProdCsgnWH, ProdDX, ProdAltDX, ProdCsgnDX, ProdGrphDX, ProdLcnDX As String
        Dim SQLstr, ValidFields As String
        Dim FirstPart, LastPart As String
        Dim CsgnYN As Boolean
        Dim x As Integer

        Dim myFileList As String

        FirstPart = ""
        LastPart = ""
        x = 0

        ValidFields = ""
        ProdCsgnWH = ""
        ProdDX = ""
        ProdAltDX = ""
        ProdCsgnDX = ""
        ProdGrphDX = ""
        ProdLcnDX = ""

        'No Need to add fields as inserting opposite of select statement
        If InStr(productcontrolfields, "[productcontrolfields]") > 0 Then
            ' The placeholder is swapped for the full Product column list, padded with a space on
            ' each side so it joins cleanly with any caller text around it. The padding and the
            ' spaces inside the list do not upset IsColumnListDX, because entries are trimmed
            ' before the check.
            ValidFields = "uid,part,picturefile,descr,barcode,oem, grpcode,subgroup,prefsupp,prefsupp2,location,codefield,deposit,category,taxcode,packsize"
            ValidFields = ValidFields + ",unitqty,unitsale,weight,volume,price1,price2,price3,price4,price5,price6,currcost,lastcost,avecost,pricelvl,markup,duty,notes"
            ValidFields = ValidFields + ",prostdate,profindate,futstartdt,labprint,labprice,labretail,active,zerostock,kitmanual,romanual,tag,fixprice,pricelist"
            ValidFields = ValidFields + ",sample,instkqty,instkval,minlvlqty,minlvlval,maxlvlqty,maxlvlval,custordqty,custordval,suppordqty,suppordval,bkordqty"
            ValidFields = ValidFields + ",bkordval,jcordqty,jcordval,salqtymtd,salvalmtd,salqtyytd,salvalytd,salqtyly,salvally,purqtymtd,purvalmtd,purqtyytd"
            ValidFields = ValidFields + ",purvalytd,purqtyly,purvally,pftvalmtd,pftvalytd,pftvally,useqtymtd,useqtyytd,fsaledate,lsaledate,fpurdate,lpurdate"
            ValidFields = ValidFields + ",promo1,promo2,promo3,promo4,promo5,promo6,future1,future2,future3,future4,future5,future6,pqty1,pqty2,pqty3,pqty4,pqty5,pqty6"
            ValidFields = ValidFields + ",pftpcly, pftpcytd, pftpcmtd, useqtyly, supporddate"
            productcontrolfields = productcontrolfields.Replace("[productcontrolfields]", " " + ValidFields + " ")
        End If

        ' myData carries the column list that CreateDXFromRecordset receives. It starts as the
        ' Product list and is reassigned before each related table is serialised.
        Dim myData As String = productcontrolfields

        Try

            ' The list is checked before any path or database work, so a rejected list reaches the
            ' Catch with MyDB still Nothing and returns "!Invalid product field list.".
            If Not IsColumnListDX(productcontrolfields) Then
                Throw New ArgumentException("Invalid product field list.")
            End If

            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            ' A "./" prefix is relative to the application base folder: "./data/pbs" keeps
            ' "data/pbs" (Mid from position 3 drops the prefix) and then has its slashes turned
            ' into backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A bare name without any backslash has its dots turned into folder separators, so
            ' "pbs.data" becomes "pbs\data"; a name with no dot, such as "pbs", becomes "\pbs".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            'Default location.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' A trailing backslash is forced so that Path.Combine and ChDir see a folder. ChDir
            ' and ChDrive change the process-wide current folder and drive. The drive changes only
            ' when the second character is a colon, so "d:\pbs\" switches to drive d.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))

            ' The database is opened non-exclusive and read-only, with the file name in db
            ' resolved against the normalised folder.
            MyDB = MyEng.OpenDatabase(System.IO.Path.Combine(DBLocation, db), False, True, ";pwd=" + dbPwd)

            'System date
            MyDBS = MyDB.OpenRecordset("Info")
            ' The Info row supplies PbsDate, the reference date for the graph history cut-off
            ' below. It also supplies CsgnYN, which turns ProdCsgn off when it is False.
            MyDate = MyDBS.Fields("PbsDate").Value
            CsgnYN = MyDBS.Fields("CsgnYN").Value
            ProdCsgnWH = Trim(MyDBS.Fields("CsgnWH").Value & "")
            If CsgnYN = False Then ProdCsgn = False
            MyDBS.Close()

            'Build Product DX Object
            Dim MyDBSProduct As DAO.Recordset = MyDB.OpenRecordset("Product")
            ' Seek only works on a table-type recordset with an Index set, so the Part index is
            ' selected before any navigation mode positions the cursor.
            MyDBSProduct.Index = "Part"
            SQLstr = ""

            FirstPart = ""
            LastPart = ""
            ' Mode 0 starts at the exact part and counts it and the following rows up to
            ' bufferRecords. With parts A, B, C, D, part "B" and bufferRecords 3, the loop counts
            ' B, C and D, giving the range B..D. A bufferRecords of 0 or 1 stops after the first
            ' row. If part is blank or not found, both bounds stay empty and every related section
            ' below is skipped.
            If navigate = 0 Then 'get exact part
                If part > "" Then
                    MyDBSProduct.Seek("=", part)
                    If MyDBSProduct.NoMatch = False Then
                        x = 0
                        FirstPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                        LastPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                        Do While MyDBSProduct.EOF = False
                            x = x + 1
                            LastPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                            If x >= bufferRecords Then Exit Do
                            MyDBSProduct.MoveNext()
                        Loop
                    End If
                End If
                ' The Seek pass only finds the bounds; the rows themselves, with the requested
                ' columns, come from this ranged query, with apostrophes in the bounds doubled by
                ' QuoteSqlDX.
                SQLstr = "select " + productcontrolfields + " from product where part >= '" + QuoteSqlDX(FirstPart) + "' and part <= '" + QuoteSqlDX(LastPart) + "'  order by part ASC"

            End If

            ' Leading rows with a blank part are passed over until a non-blank part becomes
            ' FirstPart, and that row is not itself counted. So with parts A, B, C and
            ' bufferRecords 2 the range is A..B, but with "", A, B, C it is A..C. On an empty
            ' table MoveFirst raises an error and the Catch returns its text.
            If navigate = 1 Then 'begining
                MyDBSProduct.MoveFirst()
                x = 0
                FirstPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                LastPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                Do While MyDBSProduct.EOF = False
                    If FirstPart > "" Then
                        x = x + 1
                        LastPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                        If x >= bufferRecords Then Exit Do
                    Else
                        FirstPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                    End If

                    MyDBSProduct.MoveNext()
                Loop

                SQLstr = "select " + productcontrolfields + " from product where part >= '" + QuoteSqlDX(FirstPart) + "' and part <= '" + QuoteSqlDX(LastPart) + "'  order by part ASC"

            End If

            ' Seek with "<" searches backward from the end of the index and lands on the greatest
            ' part below the given one. The loop then walks backward, counting only non-blank
            ' parts and moving FirstPart down. With A, B, C, D, part "D" and bufferRecords 2, it
            ' lands on C and counts C then B, giving B..C, returned C then B by the DESC query. If
            ' nothing lies below, MoveFirst makes the first part the whole window.
            If navigate = 2 Then 'previous and previous 20
                If part > "" Then

                    LastPart = part
                    FirstPart = part

                    MyDBSProduct.Seek("<", part)
                    If MyDBSProduct.NoMatch = True Then
                        MyDBSProduct.MoveFirst()
                    End If

                    LastPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                    FirstPart = Trim(MyDBSProduct.Fields("Part").Value & "")

                    x = 0
                    Do While MyDBSProduct.BOF = False
                        If Trim(MyDBSProduct.Fields("Part").Value & "") > "" Then
                            x = x + 1
                            FirstPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                        End If
                        If x >= bufferRecords Then Exit Do
                        MyDBSProduct.MovePrevious()
                    Loop
                End If
                SQLstr = "select " + productcontrolfields + " from product where part >= '" + QuoteSqlDX(FirstPart) + "' and part <= '" + QuoteSqlDX(LastPart) + "'  order by part DESC"

            End If

            ' Seek with ">" lands on the first part after the given one, or on the last part when
            ' none follows. The forward loop then counts exactly as for mode 1.
            If navigate = 3 Then 'next and Next 20
                If part > "" Then
                    MyDBSProduct.Seek(">", part)
                    If MyDBSProduct.NoMatch = True Then
                        MyDBSProduct.MoveLast(0)
                    End If
                    x = 0
                    FirstPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                    LastPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                    Do While MyDBSProduct.EOF = False
                        If FirstPart > "" Then
                            x = x + 1
                            LastPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                            If x >= bufferRecords Then Exit Do
                        Else
                            FirstPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                        End If
                        MyDBSProduct.MoveNext()
                    Loop
                End If
                SQLstr = "select " + productcontrolfields + " from product where part >= '" + QuoteSqlDX(FirstPart) + "' and part <= '" + QuoteSqlDX(LastPart) + "'  order by part ASC"

            End If

            ' Walks backward from the last row, counting every row including blank ones. With
            ' parts A, B, C, D and bufferRecords 3 the range is B..D, returned D, C, B by the DESC
            ' query.
            If navigate = 4 Then 'end  and last 20
                MyDBSProduct.MoveLast(0)
                x = 0
                LastPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                FirstPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                Do While MyDBSProduct.BOF = False
                    x = x + 1
                    FirstPart = Trim(MyDBSProduct.Fields("Part").Value & "")
                    If x >= bufferRecords Then Exit Do
                    MyDBSProduct.MovePrevious()
                Loop
                SQLstr = "select " + productcontrolfields + " from product where part >= '" + QuoteSqlDX(FirstPart) + "' and part <= '" + QuoteSqlDX(LastPart) + "'  order by part DESC"
            End If
            ' The table recordset is closed before the ranged query opens a new one into MyDBS.
            MyDBSProduct.Close()
            querytimer1.Stop()
            MyDBS = MyDB.OpenRecordset(SQLstr)
            ProdDX = CreateDXFromRecordset(MyDBS, 0, myData, 0, "")
            MyDBS.Close()

            'Build ProdAlt Updates
            'SQL Creation
            If FirstPart > "" Then
                ' Supplier rows come back most recent SuppDate first, with ties broken by SuppCode
                ' descending.
                myData = "uid, suppprod, suppcode, supppart, active, suppbcode, suppfob, suppcost, refprice, suppdate,suppinv,suppfutcost,suppfutdate"
                If UCase(LastPart) = UCase(FirstPart) Then
                    SQLstr = "Select " & myData & " from ProdAlt where SuppProd = '" & QuoteSqlDX(FirstPart) & "' ORDER BY SuppDate Desc, SuppCode DESC"
                ElseIf UCase(LastPart) >= UCase(FirstPart) Then
                    SQLstr = "Select " & myData & " from ProdAlt where SuppProd >= '" & QuoteSqlDX(FirstPart) & "' and SuppProd <= '" & QuoteSqlDX(LastPart) & "' ORDER BY SuppDate Desc, SuppCode DESC"
                Else
                    SQLstr = "Select " & myData & " from ProdAlt where SuppProd >= '" & QuoteSqlDX(LastPart) & "' and SuppProd <= '" & QuoteSqlDX(FirstPart) & "' ORDER BY SuppDate Desc, SuppCode DESC"
                End If
                MyDBS = MyDB.OpenRecordset(SQLstr)
                ProdAltDX = CreateDXFromRecordset(MyDBS, 0, myData, 0, "")
                MyDBS.Close()
            End If
            ProdAltQueryTimer.Stop()

            'Build ProdCsgn Updates
            'SQL Creation
            If FirstPart > "" Then
                ' ProdCsgn holds per-area figures, so rows for the range are ordered by Part then
                ' Area and are not filtered by Area.
                myData = "uid, area, part,  location, instkqty, instkval, minlvlqty, minlvlval, maxlvlqty, maxlvlval, custordqty, custordval, "
                myData = myData & "jcordqty, jcordval, suppordqty, suppordval, bkordqty, bkordval, fpurdate, lpurdate, fsaledate, lsaledate, "
                myData = myData & "salqtymtd, salqtyytd, salqtyly,  purqtymtd, purqtyytd, purqtyly, useqtymtd, useqtyytd, openqty, "
                myData = myData & "salvalmtd, salvalytd, salvally, purvalmtd, purvalytd, purvally, pftvalmtd, pftvalytd, pftvally,  "
                myData = myData & "lastcost, avecost, salqtym1, salqtym2, salqtym3, avesale, ave3month, ave6month, ave9month, ave12month,  "
                myData = myData & "pftpcly, pftpcytd, pftpcmtd, useqtyly, supporddate"
                If UCase(LastPart) = UCase(FirstPart) Then
                    SQLstr = "Select " & myData & " from ProdCsgn where Part = '" & QuoteSqlDX(FirstPart) & "'"
                ElseIf UCase(LastPart) >= UCase(FirstPart) Then
                    SQLstr = "Select " & myData & " from ProdCsgn where Part >= '" & QuoteSqlDX(FirstPart) & "' and Part <= '" & QuoteSqlDX(LastPart) & "'"
                Else
                    SQLstr = "Select " & myData & " from ProdCsgn where Part >= '" & QuoteSqlDX(LastPart) & "' and Part <= '" & QuoteSqlDX(FirstPart) & "'"
                End If
                SQLstr = SQLstr & " order By Part, Area"
                MyDBS = MyDB.OpenRecordset(SQLstr)
                ProdCsgnDX = CreateDXFromRecordset(MyDBS, 0, myData, 0, "")
                MyDBS.Close()

            End If

            'Search For ProdGrph Where Part = And Not less year (Now() 2 Years Back. Order by Part ASC, (KEY) Year DESC, Month DESC
            'Build ProdGrph Updates
            'SQL Creation
            If FirstPart > "" Then
                ' A non-blank Area switches the graph source to CsgnGrph, which carries an area
                ' column. "ALL", in any letter case, keeps every area; any other value restricts
                ' rows to that area. A blank Area reads ProdGrph instead.
                If Trim(Area) > "" And Trim(Area) <> "" Then
                    If UCase(LastPart) = UCase(FirstPart) Then
                        myData = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                        SQLstr = "Select " & myData & " from CsgnGrph where Part = '" & QuoteSqlDX(FirstPart) & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                            SQLstr = SQLstr & " and Area ='" & QuoteSqlDX(Trim(Area)) & "'"
                        End If
                    ElseIf UCase(LastPart) >= UCase(FirstPart) Then
                        myData = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                        SQLstr = "Select " & myData & " from CsgnGrph where Part >= '" & QuoteSqlDX(FirstPart) & "' and Part <= '" & QuoteSqlDX(LastPart) & "'"
                        If UCase(Trim(Area)) <> "ALL" And Trim(Area) > "" Then
                            SQLstr = SQLstr & " and Area ='" & QuoteSqlDX(Trim(Area)) & "'"
                        End If
                    Else
                        myData = "part, area, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "
                        SQLstr = "Select " & myData & " from CsgnGrph where Part >= '" & QuoteSqlDX(LastPart) & "' and Part <= '" & QuoteSqlDX(FirstPart) & "'"
                        If UCase(Trim(Area)) <> "ALL" Then
                            SQLstr = SQLstr & " and Area ='" & QuoteSqlDX(Trim(Area)) & "'"
                        End If
                    End If
                    ' History keeps the year of PbsDate and the two years before it: a PbsDate in
                    ' year Y keeps rows with Year >= Y - 2, newest month first within each part.
                    SQLstr = SQLstr & " and Year >= " & Trim(CStr(Year(MyDate) - 2))
                    SQLstr = SQLstr & " Order By Part ASC,Year DESC, Month DESC"
                Else

                    ' This column list has no area because ProdGrph rows are read here, and the
                    ' serialiser receives this list.
                    myData = "part, year, month, salesqty, salesval, purchqty, purchval, profitval, instkqty, instkval, usageqty "

                    If UCase(LastPart) = UCase(FirstPart) Then
                        SQLstr = "Select " & myData & " from ProdGrph where Part = '" & QuoteSqlDX(FirstPart) & "'"
                    ElseIf UCase(LastPart) >= UCase(FirstPart) Then
                        SQLstr = "Select " & myData & " from ProdGrph where Part >= '" & QuoteSqlDX(FirstPart) & "' and Part <= '" & QuoteSqlDX(LastPart) & "'"
                    Else
                        SQLstr = "Select " & myData & " from ProdGrph where Part >= '" & QuoteSqlDX(LastPart) & "' and Part <= '" & QuoteSqlDX(FirstPart) & "'"
                    End If
                    SQLstr = SQLstr & " and Year >= " & Trim(CStr(Year(MyDate) - 2))
                    SQLstr = SQLstr & " Order By Part ASC,Year DESC, Month DESC"

                End If
                MyDBS = MyDB.OpenRecordset(SQLstr)
                ProdGrphDX = CreateDXFromRecordset(MyDBS, 0, myData, 0, "")
                MyDBS.Close()
            End If


            'Build prodLcn Updates
            'SQL Creation
            If FirstPart > "" Then
                ' ProdLcn rows give the quantity held at each location, ordered by part then
                ' location.
                myData = "uid, part, csgnarea, location, instkqty, lastupdated"
                If UCase(LastPart) = UCase(FirstPart) Then
                    SQLstr = "Select " & myData & " from ProdLcn where Part = '" & QuoteSqlDX(FirstPart) & "' order By Part, Location"
                ElseIf UCase(LastPart) >= UCase(FirstPart) Then
                    SQLstr = "Select " & myData & " from ProdLcn where Part >= '" & QuoteSqlDX(FirstPart) & "' and Part <= '" & QuoteSqlDX(LastPart) & "' order By Part, Location"
                Else
                    SQLstr = "Select " & myData & " from ProdLcn where Part >= '" & QuoteSqlDX(LastPart) & "' and Part <= '" & QuoteSqlDX(FirstPart) & "' order By Part, Location"
                End If
                MyDBS = MyDB.OpenRecordset(SQLstr)
                ProdLcnDX = CreateDXFromRecordset(MyDBS, 0, myData, 0, "")
                MyDBS.Close()
            End If

            ' FirstPart is passed without quoting, so GetFileListDX returns the files in the
            ' site's Product folder whose names start with that part. When no range was found
            ' FirstPart is empty and the pattern matches every file.
            myFileList = GetFileListDX(Server.MapPath(".") & "\Product", FirstPart)

            ' Sections keep fixed positions even when empty, so splitting on "~~" always gives six
            ' pieces: product, suppliers, consignment, graph, locations and files.
            MyResults = ProdDX & "~~" & ProdAltDX & "~~" & ProdCsgnDX & "~~" & ProdGrphDX & "~~" & ProdLcnDX & "~~" & myFileList

            mytimer.Stop()

            ' The database is closed here only on success. On failure the Catch hands MyDB to
            ' PBS.CloseAll and returns the message with a leading "!", which marks the result as
            ' an error rather than data.
            MyDB.Close()
            Return (MyResults)
        Catch ex As Exception
            PBS.CloseAll(MyDB)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Doubles every apostrophe so the value stays inside a single-quoted SQL literal; "O'Neil"
    ''' becomes "O''Neil".
    ''' </summary>
    Private Function QuoteSqlDX(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Accepts only a comma-separated list in which each trimmed entry is "*" or an identifier
    ''' starting with a letter or underscore. Each identifier may be bracketed and may carry one
    ''' qualifier and a dot. "p.part, [descr]" passes. "part desc", "1abc" and the empty entry left
    ''' by a trailing comma fail, as do Nothing and a blank string.
    ''' </summary>
    Private Function IsColumnListDX(ByVal fields As String) As Boolean
        If fields Is Nothing OrElse fields.Trim() = "" Then Return False
        For Each item As String In fields.Split(","c)
            Dim name As String = item.Trim()
            If name = "*" Then Continue For
            If Not System.Text.RegularExpressions.Regex.IsMatch(name, "^(\[?[A-Za-z_][A-Za-z0-9_]*\]?\.)?\[?[A-Za-z_][A-Za-z0-9_]*\]?$") Then Return False
        Next
        Return True
    End Function

#End Region


End Class
