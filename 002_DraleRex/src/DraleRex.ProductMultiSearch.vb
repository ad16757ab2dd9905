Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region " *** Web Services ***"

#Region " *** Product Search ***"

    ''' <summary>
    ''' Searches the company database for Srch and returns up to four result tables joined by "~~",
    ''' in this order: stock products, alternate supplier parts, reference parts and customer part
    ''' numbers. Each table is a heading line whose first field is the total match count, then a
    ''' column spec line, then one line per returned row. Lines are joined by "~|" and fields by
    ''' "~_". A section that is switched off or finds nothing stays empty, so a search with no hits
    ''' returns "~~~~~~". Any error returns "!" followed by the message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetProductMultiSearchDX(ByVal Srch As String, ByVal sqlWhere As String, _
                  ByVal productsYN As Boolean, ByVal alternatesYN As Boolean, _
                  ByVal referenceYN As Boolean, ByVal WHArea As String, ByVal DBLocation As String, _
                  ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal SuppCode As String, _
                  ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String

        Dim LockStat As String
        ' RecDelim is used below as a one-character temporary separator when the heading line is
        ' split back into its fields.
        Dim Delim As String = Chr(149)
        Dim RecDelim As String = Chr(151)
        Dim LineDelim As String = Chr(155)
        Dim n As Integer

        ' Checks the lock state for a read before any database work. A reply starting with "!" is
        ' a refusal or error and goes back to the caller unchanged, in the same "!" form the Catch
        ' block uses.
        LockStat = getLockStatus(DBLocation, "READ")
        If Mid(LockStat, 1, 1) = "!" Then
            Return LockStat
        End If

        ' One DAO engine per call. Every recordset below comes from the single database dbtmp, and
        ' they are closed together before the normal return.
        Dim DBEngine As New DAO.DBEngine
        Dim rsProduct, rsProdTable, rsPbsInfo, rsInfo, rsBusInfo, rsProdCsgn As DAO.Recordset
        Dim dbtmp As DAO.Database
        ' Product pictures are looked up in the "pics" folder under the application base. A row
        ' gets a picture name only when "<Part>.jpg" exists there.
        Dim PrevDir As String = System.AppDomain.CurrentDomain.BaseDirectory + "pics\"
        Dim csgnYN As Boolean
        Dim csgnWH As String = ""
        Dim sql As String
        Dim nn As Integer

        ' These hold the four output sections. Each stays empty when its section is skipped or
        ' matches nothing, so the "~~" joins still give four positions. RebateResult carries the
        ' customer-part section.
        Dim ProductResult As String = ""
        Dim ProdAltResult As String = ""
        Dim RebateResult As String = ""
        Dim RefPartResult As String = ""

        Dim Headings, ColSpec As String
        Dim LineRec() As String
        Dim RecNo As Integer, recCnt As Integer
        Dim Ffields() As String

        ' Total matches reported by each count query. The value goes into field 0 of that
        ' section's heading line, so it can be larger than the number of rows sent, because rows
        ' are capped at nn.
        Dim prodRecords As Integer = 0
        Dim altRecords As Integer = 0
        Dim refRecords As Integer = 0
        Dim rebRecords As Integer = 0

        Dim prevPart As String = ""
        Dim myTimer As New Stopwatch
        Dim myThreadTimer As New Stopwatch
        myThreadTimer.Start()

        ' Declared outside the Try so the Catch block can restore the working folder. It stays
        ' empty until the folder has actually been changed, which tells the Catch there is nothing
        ' to restore.
        Dim PrevDir1 As String = ""
        Try

            ' A "./" location is made relative to the application base and its slashes turned into
            ' backslashes. For example, "./data/co1" becomes the base folder followed by
            ' "data\co1".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A bare name with no backslash is turned into a path. "co1" has no dot, so it becomes
            ' "\co1". In "co.sub" every dot becomes a backslash, giving "co\sub".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For n = 1 To Len(DBLocation)
                    If Mid(DBLocation, n, 1) = "." Then
                        Mid$(DBLocation, n, 1) = "\"
                    End If
                Next
            End If
            ' An empty location falls back to the fixed default folder.
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' Saves the current folder, then switches to the database folder, and also the drive
            ' when the path starts with a letter and colon, such as "d:\pbs". Both are put back
            ' before the normal return and in the Catch.
            PrevDir1 = CurDir$()
            ChDir(DBLocation)

            If Mid(DBLocation, 2, 1) = ":" Then
                ChDrive(Mid(DBLocation, 1, 1))
            End If

            ' Opens PBS.Mdb in that folder, non-exclusive and read-only, using the password in
            ' dbPwd.
            dbtmp = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            ' Info, PbsInfo and Businfo are opened as tables. Only the first record of Info and of
            ' PbsInfo is read below.
            rsInfo = dbtmp.OpenRecordset("Info")
            rsPbsInfo = dbtmp.OpenRecordset("PbsInfo")
            rsBusInfo = dbtmp.OpenRecordset("Businfo")
            ' Product and ProdCsgn are table-type recordsets with the "Part" index set so Seek
            ' works. Product is sought by part number alone in the reference section. ProdCsgn is
            ' sought by part number plus a warehouse code.
            rsProdTable = dbtmp.OpenRecordset("Product")
            rsProdTable.Index = "Part"
            rsProdCsgn = dbtmp.OpenRecordset("ProdCsgn")
            rsProdCsgn.Index = "Part"
            ' Consignment switch and consignment warehouse from Info. The alternate, reference and
            ' customer sections seek ProdCsgn on csgnWH, while the product section seeks on
            ' WHArea.
            csgnYN = rsInfo.Fields("CsgnYN").Value
            csgnWH = Trim(rsInfo.Fields("CsgnWH").Value & "")
            ' Undoes the client's character encoding: "^" back to "&", "`" to "<" and "~" to "=".
            ' CustCode and Srch are placed inside quoted SQL literals, so their single quotes are
            ' also doubled; "O'RING" becomes "O''RING". sqlWhere is appended as a raw SQL
            ' condition, so its quotes are left as sent.
            CustCode = CustCode.Replace("^", "&").Replace("`", "<").Replace("~", "=").Replace("'", "''")
            Srch = Srch.Replace("^", "&").Replace("`", "<").Replace("~", "=").Replace("'", "''")
            sqlWhere = sqlWhere.Replace("^", "&").Replace("`", "<").Replace("~", "=")
            'USE CLAUSE TO SHOW ONLY FIRST NN RECORDS   
            If Val(SearchRecords) = 0 Then
                nn = 10
            Else
                nn = Val(SearchRecords)
            End If

            ' sqlProd, sqlAlts and sqlRef each serve both as whole queries and as column-list
            ' buffers; the sections reuse them in turn.
            Dim sqlProd, sqlAlts, sqlRef As String

            '*** Create the FileHeading sql string ***
            '1 = Record number from recordset
            Ffields = New String() {Trim(prodRecords), "part", "refpart", "descr", "grpcode", "suppcode", "location", _
                               "instkqty", "available", "localinstkqty", "localavailable", _
                               "packsize", "picturefile", "price1", "avecost", "lastcost", "currcost", "customerpart", "uid", _
                               "areaqtyavailable", "areadetails", "barcode"}
            ' The heading line holds 22 names (indexes 0 to 21). Index 0 starts as the count and
            ' is overwritten with each section's total. Every row loop writes its values at these
            ' same indexes, so adding a column means changing both arrays and all four loops.
            Headings = String.Join("~_", Ffields)
            ' The column spec is sent as the second line of every section. It has one entry per
            ' heading in the same order, with "DataType" in the position of the count.
            Ffields = New String() {"DataType", "10", "10", "10", "10", "10", "10", "6", "6", "6", "6", "10", "10", "6", "6", "6", "6", "10", "6", "10", "10", "10"}
            ColSpec = String.Join("~_", Ffields)

            '*** Build the sql ***
            If productsYN Then
                ' The product section builds the same WHERE clause twice: first inside a count(*)
                ' for the total, then inside a "top nn" select for the rows. The two builders must
                ' stay identical or the heading count will not describe the rows.
                sqlProd = "Select count(*)"
                sqlProd &= " from Product"
                '-------------------------------------------------------
                ' Descriptive search
                '-------------------------------------------------------
                If Mid(Srch, 1, 1) = "." Then
                    ' A leading "." means a word search on the description. The text after the dot
                    ' is split on spaces, and up to three words must all appear somewhere in
                    ' Descr. For example, ".red bolt" gives Descr Like '*red*' and Descr Like
                    ' '*bolt*'. Words after the third are ignored, and an empty remainder gives
                    ' Descr Like '**'.
                    Dim strs() As String = Mid(Srch, 2, 100).Split(" ")
                    If strs.Length = 1 Then
                        sqlProd = sqlProd + " Where Descr Like '*" & Trim(strs(0)) & "*'"
                    End If
                    If strs.Length = 2 Then
                        sqlProd += " Where (Descr Like '*" + Trim(strs(0)) & "*' and Descr Like '*" & Trim(strs(1)) + "*')"
                    End If
                    If strs.Length > 2 Then
                        sqlProd += " Where (Descr Like '*" + Trim(strs(0)) & "*' and Descr Like '*" & Trim(strs(1)) & _
                                   "*' and Descr Like '*" & Trim(strs(2)) + "*')"
                    End If
                    'multi word product seach      
                    alternatesYN = False
                    ' Word searches switch off the alternate and reference sections, which match
                    ' Srch only against part numbers and barcodes. Because the flags are
                    ' parameters, they stay off for the rest of this call.
                    referenceYN = False
                ElseIf Mid(Srch, 1, 1) = "+" Then
                    '-------------------------------------------------------
                    ' Descriptive search
                    '-------------------------------------------------------
                    sqlProd = sqlProd & " Where Descr Like '" & Mid(Srch, 2, 50) & "*'"
                    ' A leading "+" is a starts-with description search. "+BRAKE" gives Descr Like
                    ' 'BRAKE*', using at most 50 characters after the plus. It also switches off
                    ' the alternate and reference sections.
                    alternatesYN = False
                    referenceYN = False
                Else
                    ' Otherwise Srch is treated as a part-number prefix. Text that isBarcode
                    ' accepts may also match Barcode exactly. Other text of two or more characters
                    ' may also match OEM exactly, so "AB" gives (Part Like 'AB*' or OEM='AB'). A
                    ' single character matches part prefixes only.
                    If isBarcode(Srch) Then
                        '-------------------------------------------------------
                        ' Normal product or barcode search
                        '-------------------------------------------------------
                        sqlProd = sqlProd & " Where (Part Like '" & Srch & "*' or Barcode='" & Srch & "')"
                    Else
                        '-------------------------------------------------------
                        ' Normal product or oem search
                        '-------------------------------------------------------
                        If Len(Srch) >= 2 Then
                            sqlProd = sqlProd & " Where (Part Like '" & Srch & "*' or OEM='" & Srch & "')"
                        Else
                            sqlProd = sqlProd & " Where Part Like '" & Srch & "*'"
                        End If
                    End If
                End If
                ' Every branch above has already added a Where, so the caller's extra condition is
                ' always ANDed onto the search clause. It has to be valid Jet SQL over the Product
                ' columns.
                If Trim(sqlWhere) > "" Then
                    sqlProd = sqlProd & " and " & sqlWhere
                End If
                ' A count(*) query returns one row. The RecordCount guard leaves the total at 0
                ' when there is no row.
                rsProduct = dbtmp.OpenRecordset(sqlProd)
                If rsProduct.RecordCount > 0 Then
                    prodRecords = rsProduct.Fields(0).Value
                Else
                    prodRecords = 0
                End If
                rsProduct.Close()
                If prodRecords > 0 Then
                    '*** Get the records ***
                    sqlProd = "Select  top " & Str(nn)
                    sqlAlts = ""
                    ' The aliases (oem as refpart, prefsupp as suppcode) let the row loop read the
                    ' same field names that the other sections use.
                    sqlAlts &= " product.uid,part, oem as refpart, descr, grpcode, subgroup, prefsupp as suppcode, location, barcode, "
                    sqlAlts &= " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile, price1, avecost, lastcost, currcost"
                    sqlProd = sqlProd & sqlAlts & " from Product  "
                    '-------------------------------------------------------
                    ' Descriptive serach
                    '-------------------------------------------------------
                    If Mid(Srch, 1, 1) = "." Then
                        ' Same WHERE clause as the count query above, and the same flag changes.
                        Dim strs() As String = Mid(Srch, 2, 100).Split(" ")
                        If strs.Length = 1 Then
                            sqlProd = sqlProd + " Where Descr Like '*" & Trim(strs(0)) & "*'"
                        End If
                        If strs.Length = 2 Then
                            sqlProd += " Where (Descr Like '*" + Trim(strs(0)) & "*' and Descr Like '*" & Trim(strs(1)) + "*')"
                        End If
                        If strs.Length > 2 Then
                            sqlProd += " Where (Descr Like '*" + Trim(strs(0)) & "*' and Descr Like '*" & Trim(strs(1)) & _
                                       "*' and Descr Like '*" & Trim(strs(2)) + "*')"
                        End If
                        'multi word product seach      
                        alternatesYN = False
                        referenceYN = False
                    ElseIf Mid(Srch, 1, 1) = "+" Then
                        '-------------------------------------------------------
                        ' Descriptive search
                        '-------------------------------------------------------
                        sqlProd = sqlProd & " Where Descr Like '" & Mid(Srch, 2, 50) & "*'"
                        alternatesYN = False
                        referenceYN = False
                    Else
                        If isBarcode(Srch) Then
                            '-------------------------------------------------------
                            ' Normal product or barcode search
                            '-------------------------------------------------------
                            sqlProd = sqlProd & " Where (Part Like '" & Srch & "*' or Barcode='" & Srch & "')"
                        Else
                            '-------------------------------------------------------
                            ' Normal product or oem search
                            '-------------------------------------------------------
                            If Len(Srch) >= 2 Then
                                sqlProd = sqlProd & " Where (Part Like '" & Srch & "*' or OEM='" & Srch & "')"
                            Else
                                sqlProd = sqlProd & " Where Part Like '" & Srch & "*'"
                            End If
                        End If
                    End If
                    If Trim(sqlWhere) > "" Then
                        sqlProd = sqlProd & " and " & sqlWhere
                    End If
                    'order by part 
                    If prodRecords > 1 Then
                        sqlProd = sqlProd + " Order By Part "
                    End If

                    rsProduct = dbtmp.OpenRecordset(sqlProd)

                    'Build the files
                    If rsProduct.RecordCount > 0 Then
                        ' A DAO recordset's RecordCount only covers rows visited so far. MoveLast
                        ' then MoveFirst makes it the full row count before LineRec is sized.
                        rsProduct.MoveLast(0)
                        rsProduct.MoveFirst()
                        recCnt = rsProduct.RecordCount
                        ' Two extra slots hold the heading and column spec lines. With 3 rows,
                        ' LineRec runs from 0 to 4 and the data lines sit at 2, 3 and 4.
                        ReDim LineRec(recCnt + 1)
                        'Build the heading lien
                        Ffields = Headings.Replace("~_", RecDelim).Split(RecDelim)
                        Ffields(0) = prodRecords
                        LineRec(0) = String.Join("~_", Ffields)
                        LineRec(1) = ColSpec
                        RecNo = 0
                        Do While Not rsProduct.EOF
                            ' *** Now for all the records in the file ***
                            For n = 0 To Ffields.Length - 1
                                Ffields(n) = ""
                            Next
                            ' Field 0 of a data line is the row's zero-based position in the
                            ' returned set.
                            Ffields(0) = RecNo
                            If RecNo = 0 Then
                                prevPart = fnPad(rsProduct.Fields("Part").Value & "")
                            End If
                            Ffields(1) = fnPad(rsProduct.Fields("Part").Value & "")
                            Ffields(2) = fnPad(rsProduct.Fields("RefPart").Value & "")
                            'if barcode search use the barcode in the details screen
                            If Trim(rsProduct.Fields("Barcode").Value & "") = Trim(Srch) And isBarcode(Srch) Then
                                Ffields(2) = fnPad(rsProduct.Fields("Barcode").Value & "")
                            End If
                            Ffields(3) = fnPad(rsProduct.Fields("Descr").Value & "")
                            Ffields(4) = fnPad(rsProduct.Fields("GrpCode").Value & "")
                            Ffields(5) = fnPad(rsProduct.Fields("SuppCode").Value & "")
                            Ffields(6) = fnPad(rsProduct.Fields("Location").Value & "")
                            Ffields(7) = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                            ' Available stock is in-stock less customer-ordered less JC-ordered:
                            ' 50 - 12 - 3 = 35. The result can be negative. A null field becomes
                            ' "" through the concatenation, and Val turns that into 0.
                            Ffields(8) = Format(Val(rsProduct.Fields("InStkQty").Value & "") - _
                                                Val(rsProduct.Fields("CustOrdQty").Value & "") - _
                                                Val(rsProduct.Fields("JCOrdQty").Value & ""), "#####0")
                            ' Columns 9 and 10 are the local stock figures. When consignment is on
                            ' and a WHArea is given, they come from the ProdCsgn row for this part
                            ' and WHArea, or 0 when there is none. Otherwise they repeat the
                            ' whole-stock figures from columns 7 and 8.
                            If csgnYN And WHArea > "" Then
                                rsProdCsgn.Seek("=", rsProduct.Fields("Part").Value & "", WHArea)
                                If Not rsProdCsgn.NoMatch Then
                                    Ffields(9) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & ""), "#####0")
                                    Ffields(10) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & "") - _
                                                        Val(rsProdCsgn.Fields("CustOrdQty").Value & "") - _
                                                        Val(rsProdCsgn.Fields("JCOrdQty").Value & ""), "#####0")
                                Else
                                    Ffields(9) = 0
                                    Ffields(10) = 0
                                End If
                            Else
                                Ffields(9) = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                                Ffields(10) = Format(Val(rsProduct.Fields("InStkQty").Value & "") - _
                                                    Val(rsProduct.Fields("CustOrdQty").Value & "") - _
                                                    Val(rsProduct.Fields("JCOrdQty").Value & ""), "#####0")
                            End If
                            ' Pack size is passed on as stored, without number formatting.
                            Ffields(11) = rsProduct.Fields("PackSize").Value & ""
                            'Set image name
                            If IO.File.Exists(PrevDir & Trim(rsProduct.Fields("Part").Value & "") & ".jpg") Then
                                Ffields(12) = Trim(rsProduct.Fields("Part").Value & "") & ".jpg"
                            Else
                                Ffields(12) = ""
                            End If
                            ' Prices and costs are formatted with two fixed decimals, so 12.5
                            ' becomes "12.50".
                            Ffields(13) = Format(Val(rsProduct.Fields("Price1").Value & ""), "#####.#0")
                            Ffields(14) = Format(Val(rsProduct.Fields("AveCost").Value & ""), "#####.#0")
                            Ffields(15) = Format(Val(rsProduct.Fields("LastCost").Value & ""), "#####.#0")
                            Ffields(16) = Format(Val(rsProduct.Fields("CurrCost").Value & ""), "#####.#0")
                            ' Field 17, the customer part, is only filled in the customer-part
                            ' section.
                            Ffields(17) = ""
                            Ffields(18) = Val(rsProduct.Fields("UID").Value & "")
                            ' Field 19 comes from createAreaQty, given WHArea, the current row's
                            ' recordset and the consignment table. Field 20 stays blank.
                            Ffields(19) = createAreaQty(WHArea, rsProduct, rsProdCsgn)
                            Ffields(21) = rsProduct.Fields("BarCode").Value & ""
                            ' Data lines start two slots in, after the heading and column spec
                            ' lines.
                            LineRec(RecNo + 2) = String.Join("~_", Ffields)
                            rsProduct.MoveNext()
                            RecNo = RecNo + 1
                        Loop
                        ' Assembled only when rows came back. Otherwise ProductResult stays empty
                        ' even if the count was positive.
                        ProductResult = String.Join("~|", LineRec)
                    End If
                    ' Closed so the rsProduct variable can be reused by the next section.
                    rsProduct.Close()
                End If
            End If
            ' Alternates join each ProdAlt row to its stock product through SuppProd. A row
            ' matches when its supplier part starts with Srch and differs from the stock part
            ' number, or when Srch looks like a barcode and equals the supplier barcode. As with
            ' products, a count query runs first and then a "top nn" select.
            If alternatesYN Then
                '*** Get the total count of records ***      
                sqlAlts = "Select  count (*)"
                sqlAlts = sqlAlts & " from ProdAlt inner Join Product on Product.Part = ProdAlt.SuppProd"
                If isBarcode(Srch) Then
                    sqlAlts = sqlAlts & " Where ( (SuppPart Like '" & Srch & "*' and SuppPart <> SuppProd) or SuppBCode ='" & Srch & "') "
                Else
                    sqlAlts = sqlAlts & " Where (SuppPart Like '" & Srch & "*' and SuppPart <> SuppProd)"
                End If

                ' The caller's filter is appended to the ProdAlt/Product join rather than to
                ' Product alone.
                If Trim(sqlWhere) > "" Then
                    sqlAlts = sqlAlts + " and " & sqlWhere
                End If

                rsProduct = dbtmp.OpenRecordset(sqlAlts)

                If rsProduct.RecordCount > 0 Then
                    altRecords = rsProduct.Fields(0).Value
                Else
                    altRecords = 0
                End If

                rsProduct.Close()
                If altRecords > 0 Then
                    '*** Get the records ***
                    sqlAlts = "Select  top " & Str(nn)
                    ' Here refpart is the supplier's part number. The supplier barcode is fetched
                    ' as well so a barcode hit can be shown.
                    sqlProd = ""
                    sqlProd &= " product.uid,part, supppart as refpart, suppcode, descr,  grpcode, subgroup, prefsupp, location, barcode,suppbcode,"
                    sqlProd &= " instkqty, custordqty,bkordqty,jcordqty,suppordqty, packsize, picturefile, price1, avecost, suppfob, suppcost"
                    sqlAlts = sqlAlts & sqlProd & " from ProdAlt inner Join Product on Product.Part = ProdAlt.SuppProd "
                    If isBarcode(Srch) Then
                        sqlAlts = sqlAlts & " Where ( (SuppPart Like '" & Srch & "*' and SuppPart <> SuppProd) or SuppBCode ='" & Srch & "') "
                    Else
                        sqlAlts = sqlAlts & " Where (SuppPart Like '" & Srch & "*' and SuppPart <> SuppProd)"
                    End If

                    If Trim(sqlWhere) > "" Then
                        sqlAlts = sqlAlts & " and " & sqlWhere
                    End If

                    ' With several matches, the rows are sorted by supplier part, so the first nn
                    ' supplier parts are returned.
                    If altRecords > 1 Then
                        sqlAlts = sqlAlts + " Order By SuppPart "
                    End If

                    'do alternates search
                    rsProduct = dbtmp.OpenRecordset(sqlAlts)
                    'Build the files
                    If rsProduct.RecordCount > 0 Then
                        ' MoveLast then MoveFirst gives the full RecordCount before LineRec is
                        ' sized.
                        rsProduct.MoveLast(0)
                        rsProduct.MoveFirst()
                        recCnt = rsProduct.RecordCount
                        ReDim LineRec(recCnt + 1)
                        'Build the heading lien
                        Ffields = Headings.Replace("~_", RecDelim).Split(RecDelim)
                        ' The heading carries the alternate-section total.
                        Ffields(0) = altRecords
                        LineRec(0) = String.Join("~_", Ffields)
                        LineRec(1) = ColSpec
                        RecNo = 0
                        Do While Not rsProduct.EOF
                            ' *** Now for all the records in the file ***
                            Ffields(0) = RecNo
                            Ffields(1) = fnPad(rsProduct.Fields("Part").Value & "")
                            Ffields(2) = fnPad(rsProduct.Fields("RefPart").Value & "")
                            'if barcode search use the barcode in the details screen
                            Ffields(20) = ""
                            ' A barcode search that hit the supplier barcode shows that barcode in
                            ' the refpart column.
                            If Trim(rsProduct.Fields("SuppBCode").Value & "") = Trim(Srch) And isBarcode(Srch) Then
                                Ffields(2) = fnPad(rsProduct.Fields("SuppBCode").Value & "")
                            End If
                            Ffields(3) = fnPad(rsProduct.Fields("Descr").Value & "")
                            Ffields(4) = fnPad(rsProduct.Fields("GrpCode").Value & "")
                            Ffields(5) = fnPad(rsProduct.Fields("SuppCode").Value & "")
                            Ffields(6) = fnPad(rsProduct.Fields("Location").Value & "")
                            Ffields(7) = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                            Ffields(8) = Format(Val(rsProduct.Fields("InStkQty").Value & "") - _
                                                Val(rsProduct.Fields("CustOrdQty").Value & "") - _
                                                Val(rsProduct.Fields("JCOrdQty").Value & ""), "#####0")
                            ' Here consignment stock is read for Info's csgnWH, not for WHArea.
                            If csgnYN And csgnWH > "" Then
                                rsProdCsgn.Seek("=", rsProduct.Fields("Part").Value & "", csgnWH)
                                If Not rsProdCsgn.NoMatch Then
                                    Ffields(9) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & ""), "#####0")
                                    Ffields(10) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & "") - _
                                                        Val(rsProdCsgn.Fields("CustOrdQty").Value & "") - _
                                                        Val(rsProdCsgn.Fields("JCOrdQty").Value & ""), "#####0")
                                Else
                                    Ffields(9) = 0
                                    Ffields(10) = 0
                                End If
                            Else
                                Ffields(9) = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                                Ffields(10) = Format(Val(rsProduct.Fields("InStkQty").Value & "") - _
                                                    Val(rsProduct.Fields("CustOrdQty").Value & "") - _
                                                    Val(rsProduct.Fields("JCOrdQty").Value & ""), "#####0")
                            End If
                            Ffields(11) = rsProduct.Fields("PackSize").Value & ""
                            'Set image name
                            If IO.File.Exists(PrevDir & Trim(rsProduct.Fields("Part").Value & "") & ".jpg") Then
                                Ffields(12) = Trim(rsProduct.Fields("Part").Value & "") & ".jpg"
                            Else
                                Ffields(12) = ""
                            End If
                            Ffields(13) = Format(Val(rsProduct.Fields("Price1").Value & ""), "#####.#0")
                            Ffields(14) = Format(Val(rsProduct.Fields("AveCost").Value & ""), "#####.#0")
                            ' In this section fields 15 and 16 carry supplier cost and supplier
                            ' FOB, even though the headings name them lastcost and currcost.
                            Ffields(15) = Format(Val(rsProduct.Fields("SuppCost").Value & ""), "#####.#0")
                            Ffields(16) = Format(Val(rsProduct.Fields("SuppFOB").Value & ""), "#####.#0")
                            Ffields(17) = ""
                            Ffields(18) = Val(rsProduct.Fields("UID").Value & "")
                            ' Area quantities are still worked out against WHArea, using the
                            ' joined product row.
                            Ffields(19) = createAreaQty(WHArea, rsProduct, rsProdCsgn)
                            Ffields(21) = rsProduct.Fields("BarCode").Value & ""
                            LineRec(RecNo + 2) = String.Join("~_", Ffields)
                            rsProduct.MoveNext()
                            RecNo = RecNo + 1
                        Loop
                        ProdAltResult = String.Join("~|", LineRec)
                    End If
                    rsProduct.Close()
                End If
            End If

            '*** References ***
            If referenceYN And IO.File.Exists(DBLocation & "\PBSRef.Mdb") Then
                sql = "Select count(*)"
                sql = sql & " from refpart in '" & DBLocation & "\PBSRef.Mdb'  "
                '-------------------------------------------------------
                ' Normal product or bar code search
                '-------------------------------------------------------
                If isBarcode(Srch) Then
                    ' Reference parts match on a part-number prefix, plus an exact barcode when
                    ' Srch looks like a barcode. OEM and description are not searched here.
                    sql = sql & " Where (Part Like '" & Srch & "*' or Barcode='" & Srch & "')"
                Else
                    sql = sql & " Where Part Like '" & Srch & "*'"
                End If
                'map the product columns to the reference columns
                If Trim(sqlWhere) > "" Then
                    ' Product column names in the caller's filter are rewritten to reference-file
                    ' columns. GrpCode becomes RefPart.Group, PrefSupp becomes
                    ' RefPart.SupplierCode, and Product.Part and ProdAlt.SuppPart become
                    ' RefPart.Part.
                    Dim ww As String = sqlWhere.Replace("GrpCode", "RefPart.Group").Replace("PrefSupp", "RefPart.SupplierCode").Replace("Product.Part", "RefPart.Part")
                    ww = ww.Replace("ProdAlt.SuppPart", "RefPart.Part")
                    sql = sql & " and " & ww
                    ' The whole statement, including the search text and the file path, is
                    ' lower-cased so the "descr like" to "desc like" swap finds its target. "Descr
                    ' Like '*pump*'" ends as "desc like '*pump*'". In the count query this runs
                    ' only when a filter was given.
                    sql = LCase(sql).Replace("descr like", "desc like")
                End If

                rsProduct = dbtmp.OpenRecordset(sql)

                If rsProduct.RecordCount > 0 Then
                    refRecords = rsProduct.Fields(0).Value
                Else
                    refRecords = 0
                End If

                rsProduct.Close()
                If refRecords > 0 Then
                    '*** Get the records ***
                    sql = "Select  top " & Str(nn)

                    sqlRef = ""
                    ' The desc and group columns are bracketed because both are reserved words in
                    ' Jet SQL. The aliases map reference columns onto the names the row loop
                    ' reads: mfgcode to suppcode, pricea to price1 and cost to currcost.
                    sqlRef &= " part, [desc] as descr, mfgcode as suppcode, oem as refpart, [group] as grpcode, barcode, pricea as price1, cost as currcost, uid, superseded, packsize, subgroup "

                    sql = sql & sqlRef & " from refpart in '" & DBLocation & "\PBSRef.Mdb'  "
                    'barcode search
                    If isBarcode(Srch) Then
                        sql = sql & " Where (Part Like '" & Srch & "*' or Barcode='" & Srch & "')"
                    Else
                        sql = sql & " Where Part Like '" & Srch & "*'"
                    End If

                    'map the product columns to the reference columns
                    If Trim(sqlWhere) > "" Then
                        Dim ww As String = sqlWhere.Replace("GrpCode", "RefPart.Group").Replace("PrefSupp", "RefPart.SupplierCode").Replace("Product.Part", "RefPart.Part")
                        ww = ww.Replace("ProdAlt.SuppPart", "RefPart.Part")
                        sql = sql & " and " & ww
                    End If
                    ' In the row query the lower-casing runs even when there is no filter, unlike
                    ' the count query.
                    sql = LCase(sql).Replace("descr like", "desc like")

                    'do references search
                    If refRecords > 1 Then
                        ' With several matches, rows are sorted by part number before the top nn
                        ' are taken.
                        sql = sql + " Order By Part "
                    End If
                    rsProduct = dbtmp.OpenRecordset(sql)

                    'Build the files
                    If rsProduct.RecordCount > 0 Then
                        rsProduct.MoveLast(0)
                        rsProduct.MoveFirst()
                        recCnt = rsProduct.RecordCount
                        ReDim LineRec(recCnt + 1)
                        'Build the heading lien
                        Ffields = Headings.Replace("~_", RecDelim).Split(RecDelim)
                        ' The heading carries the reference-section total.
                        Ffields(0) = refRecords
                        LineRec(0) = String.Join("~_", Ffields)
                        LineRec(1) = ColSpec
                        RecNo = 0
                        Do While Not rsProduct.EOF
                            ' *** Now for all the records in the file ***
                            '1 = Record number from rec
                            Ffields(0) = RecNo
                            ' Field 20 is blanked explicitly. Every other field is assigned on
                            ' both branches below.
                            Ffields(20) = ""
                            Ffields(1) = fnPad(rsProduct.Fields("Part").Value & "")
                            'if a barcode search display the barcode
                            Ffields(2) = fnPad(rsProduct.Fields("RefPart").Value & "")
                            If Trim(rsProduct.Fields("Barcode").Value & "") = Trim(Srch) And isBarcode(Srch) Then
                                Ffields(2) = fnPad(rsProduct.Fields("Barcode").Value & "")
                            End If
                            Ffields(3) = fnPad(rsProduct.Fields("Descr").Value & "")
                            ' Each reference part is looked up in Product by its padded part
                            ' number through the Part index. A hit means the part is also stocked,
                            ' so group, supplier, location, stock, picture and costs come from
                            ' Product.
                            rsProdTable.Seek("=", fnPad(rsProduct.Fields("part").Value & ""))
                            If Not rsProdTable.NoMatch Then
                                Ffields(4) = fnPad(rsProdTable.Fields("GrpCode").Value & "")
                                Ffields(5) = fnPad(rsProdTable.Fields("PrefSupp").Value & "")
                                Ffields(6) = fnPad(rsProdTable.Fields("Location").Value & "")
                                Ffields(7) = Format(Val(rsProdTable.Fields("InStkQty").Value & ""), "#####0")
                                Ffields(8) = Format(Val(rsProdTable.Fields("InStkQty").Value & "") - _
                                                    Val(rsProdTable.Fields("CustOrdQty").Value & "") - _
                                                    Val(rsProdTable.Fields("JCOrdQty").Value & ""), "#####0")
                                'area instock
                                If csgnYN And csgnWH > "" Then
                                    ' Consignment figures are sought with the reference row's
                                    ' unpadded part number and Info's csgnWH.
                                    rsProdCsgn.Seek("=", rsProduct.Fields("Part").Value & "", csgnWH)
                                    If Not rsProdCsgn.NoMatch Then
                                        Ffields(9) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & ""), "#####0")
                                        Ffields(10) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & "") - _
                                                            Val(rsProdCsgn.Fields("CustOrdQty").Value & "") - _
                                                            Val(rsProdCsgn.Fields("JCOrdQty").Value & ""), "#####0")
                                    Else
                                        Ffields(9) = 0
                                        Ffields(10) = 0
                                    End If
                                Else
                                    Ffields(9) = Format(Val(rsProdTable.Fields("InStkQty").Value & ""), "#####0")
                                    Ffields(10) = Format(Val(rsProdTable.Fields("InStkQty").Value & "") - _
                                                        Val(rsProdTable.Fields("CustOrdQty").Value & "") - _
                                                        Val(rsProdTable.Fields("JCOrdQty").Value & ""), "#####0")
                                End If
                                Ffields(11) = rsProdTable.Fields("PackSize").Value & ""
                                'Set image name
                                If IO.File.Exists(PrevDir & Trim(rsProdTable.Fields("Part").Value & "") & ".jpg") Then
                                    Ffields(12) = Trim(rsProdTable.Fields("Part").Value & "") & ".jpg"
                                Else
                                    Ffields(12) = ""
                                End If
                                Ffields(13) = Format(Val(rsProdTable.Fields("Price1").Value & ""), "#####.#0")
                                Ffields(14) = Format(Val(rsProdTable.Fields("AveCost").Value & ""), "#####.#0")
                                Ffields(15) = Format(Val(rsProdTable.Fields("LastCost").Value & ""), "#####.#0")
                                Ffields(16) = Format(Val(rsProdTable.Fields("CurrCost").Value & ""), "#####.#0")
                                Ffields(17) = ""
                                ' The UID sent is the reference row's, even when a matching
                                ' product was found.
                                Ffields(18) = Val(rsProduct.Fields("UID").Value & "")
                                ' createAreaQty is given the Product table recordset, which the
                                ' Seek above has positioned on the matching product.
                                Ffields(19) = createAreaQty(WHArea, rsProdTable, rsProdCsgn)
                                Ffields(21) = rsProdTable.Fields("BarCode").Value & ""
                            Else
                                'reference part / not in stock
                                Ffields(4) = fnPad(rsProduct.Fields("GrpCode").Value & "")
                                Ffields(5) = fnPad(rsProduct.Fields("suppcode").Value & "")
                                Ffields(6) = ""
                                ' For parts not held in Product, field 7 carries the text "REF"
                                ' instead of a quantity. Location, stock, picture, area and
                                ' barcode fields are left blank, and only the reference price and
                                ' cost are shown.
                                Ffields(7) = "REF"
                                Ffields(8) = ""
                                Ffields(9) = ""
                                Ffields(10) = ""
                                Ffields(11) = rsProduct.Fields("PackSize").Value & ""
                                Ffields(12) = ""
                                Ffields(13) = Format(Val(rsProduct.Fields("Price1").Value & ""), "#####.#0")
                                Ffields(14) = ""
                                Ffields(15) = ""
                                Ffields(16) = Format(Val(rsProduct.Fields("CurrCost").Value & ""), "#####.#0")
                                Ffields(17) = ""
                                Ffields(18) = Val(rsProduct.Fields("UID").Value & "")
                                Ffields(19) = ""
                                Ffields(21) = ""
                            End If
                            ' Each reference row is stored two slots in, after the heading lines.
                            LineRec(RecNo + 2) = String.Join("~_", Ffields)

                            rsProduct.MoveNext()
                            RecNo = RecNo + 1
                        Loop
                        ' RefPartResult stays empty when the row query returns nothing.
                        RefPartResult = String.Join("~|", LineRec)
                    End If
                    rsProduct.Close()
                End If
            End If

            '*** Customer Part No ***
            'do cust code part search
            'if customer code part search
            If rsPbsInfo.Fields("CustomerPart").Value = True Then

                'get the total count of records
                sql = "Select count(*) from CustPrce inner Join Product on Product.Part = CustPrce.Part where CustCode ='" & CustCode & "' and CustPrce.CustPart Like '" & Srch & "*'"
                ' The customer-part section runs whenever PbsInfo's CustomerPart flag is true,
                ' whatever the three section switches say. It matches CustPrce rows for CustCode
                ' whose customer part starts with Srch and differs from the stock part. This count
                ' query does not add sqlWhere; the row query below does.
                sql = sql & " and CustPrce.Part <> CustPrce.CustPart "

                ' Uses its own recordset for the count, which is closed straight after reading.
                Dim rsCustCount As DAO.Recordset = dbtmp.OpenRecordset(sql)

                If rsCustCount.RecordCount > 0 Then
                    rebRecords = rsCustCount.Fields(0).Value
                Else
                    rebRecords = 0
                End If

                rsCustCount.Close()
                If rebRecords > 0 Then
                    'get the records
                    sql = "Select  top " & Str(nn)

                    sqlProd = ""
                    ' Customer part numbers come back as custpart, and oem is aliased as refpart
                    ' as in the product section.
                    sqlProd &= " product.uid,product.part, custprce.custpart as custpart, oem as refpart, descr, product.grpcode, product.subgroup, prefsupp as suppcode, product.location, product.barcode, "
                    sqlProd &= " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile, price1, avecost, lastcost, currcost"
                    sql = sql & sqlProd & " from CustPrce inner Join Product on Product.Part = CustPrce.Part where CustCode ='" & CustCode & "' and CustPrce.CustPart Like '" & Srch & "*'"
                    sql = sql & " and CustPrce.Part <> CustPrce.CustPart "
                    ' The caller's filter is applied to the customer-part rows.
                    If Trim(sqlWhere) > "" Then
                        sql = sql & " and " & sqlWhere
                    End If

                    'order by Cust Part 
                    If rebRecords > 1 Then
                        ' With several matches, rows are sorted by the customer's own part number.
                        sql = sql + " Order By CustPart "
                    End If

                    'do customer part search
                    rsProduct = dbtmp.OpenRecordset(sql)

                    'Build the files
                    If rsProduct.RecordCount > 0 Then
                        ' MoveLast then MoveFirst gives the full RecordCount before LineRec is
                        ' sized.
                        rsProduct.MoveLast(0)
                        rsProduct.MoveFirst()
                        recCnt = rsProduct.RecordCount
                        ReDim LineRec(recCnt + 1)
                        'Build the heading lien
                        Ffields = Headings.Replace("~_", RecDelim).Split(RecDelim)
                        ' The heading carries the customer-part total.
                        Ffields(0) = rebRecords
                        LineRec(0) = String.Join("~_", Ffields)
                        LineRec(1) = ColSpec
                        RecNo = 0
                        Do While Not rsProduct.EOF
                            ' *** Now for all the records in the file ***
                            Ffields(0) = RecNo
                            Ffields(1) = fnPad(rsProduct.Fields("Part").Value & "")
                            Ffields(2) = fnPad(rsProduct.Fields("RefPart").Value & "")
                            'if barcode search use the barcode in the details screen
                            Ffields(20) = ""
                            If Trim(rsProduct.Fields("Barcode").Value & "") = Trim(Srch) And isBarcode(Srch) Then
                                Ffields(2) = fnPad(rsProduct.Fields("Barcode").Value & "")
                            End If
                            Ffields(3) = fnPad(rsProduct.Fields("Descr").Value & "")
                            Ffields(4) = fnPad(rsProduct.Fields("GrpCode").Value & "")
                            Ffields(5) = fnPad(rsProduct.Fields("SuppCode").Value & "")
                            Ffields(6) = fnPad(rsProduct.Fields("Location").Value & "")
                            Ffields(7) = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                            Ffields(8) = Format(Val(rsProduct.Fields("InStkQty").Value & "") - _
                                                Val(rsProduct.Fields("CustOrdQty").Value & "") - _
                                                Val(rsProduct.Fields("JCOrdQty").Value & ""), "#####0")
                            ' Consignment stock is read for csgnWH, as in the alternate and
                            ' reference sections.
                            If csgnYN And csgnWH > "" Then
                                rsProdCsgn.Seek("=", rsProduct.Fields("Part").Value & "", csgnWH)
                                If Not rsProdCsgn.NoMatch Then
                                    Ffields(9) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & ""), "#####0")
                                    Ffields(10) = Format(Val(rsProdCsgn.Fields("Instkqty").Value & "") - _
                                                        Val(rsProdCsgn.Fields("CustOrdQty").Value & "") - _
                                                        Val(rsProdCsgn.Fields("JCOrdQty").Value & ""), "#####0")
                                Else
                                    Ffields(9) = 0
                                    Ffields(10) = 0
                                End If
                            Else
                                Ffields(9) = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                                Ffields(10) = Format(Val(rsProduct.Fields("InStkQty").Value & "") - _
                                                    Val(rsProduct.Fields("CustOrdQty").Value & "") - _
                                                    Val(rsProduct.Fields("JCOrdQty").Value & ""), "#####0")
                            End If
                            Ffields(11) = rsProduct.Fields("PackSize").Value & ""
                            'Set image name
                            If IO.File.Exists(PrevDir & Trim(rsProduct.Fields("Part").Value & "") & ".jpg") Then
                                Ffields(12) = Trim(rsProduct.Fields("Part").Value & "") & ".jpg"
                            Else
                                Ffields(12) = ""
                            End If
                            Ffields(13) = Format(Val(rsProduct.Fields("Price1").Value & ""), "#####.#0")
                            Ffields(14) = Format(Val(rsProduct.Fields("AveCost").Value & ""), "#####.#0")
                            Ffields(15) = Format(Val(rsProduct.Fields("LastCost").Value & ""), "#####.#0")
                            Ffields(16) = Format(Val(rsProduct.Fields("CurrCost").Value & ""), "#####.#0")
                            ' Field 17 holds the customer's own part number. This is the only
                            ' section that fills it.
                            Ffields(17) = Trim(rsProduct.Fields("CustPart").Value & "")
                            Ffields(18) = Val(rsProduct.Fields("UID").Value & "")
                            Ffields(19) = createAreaQty(WHArea, rsProduct, rsProdCsgn)
                            Ffields(21) = rsProduct.Fields("Barcode").Value & ""
                            LineRec(RecNo + 2) = String.Join("~_", Ffields)
                            rsProduct.MoveNext()
                            RecNo = RecNo + 1
                        Loop
                        ' The customer-part section goes into RebateResult, the fourth position of
                        ' the output.
                        RebateResult = String.Join("~|", LineRec)

                    End If
                    rsProduct.Close()
                End If
            End If

            ' The shared tables and the database are closed before the working folder is restored.
            rsProdTable.Close()
            rsProdCsgn.Close()
            rsInfo.Close()
            rsPbsInfo.Close()
            rsBusInfo.Close()
            dbtmp.Close()

            ' Puts back the folder and drive that were current on entry.
            ChDir(PrevDir1)
            If Mid(PrevDir1, 2, 1) = ":" Then
                ChDrive(Mid(PrevDir1, 1, 1))
            End If
            myThreadTimer.Stop()
            ' The same combined string is stored in threadResult as well as returned.
            threadResult = ProductResult & "~~" & ProdAltResult & "~~" & RefPartResult & "~~" & RebateResult
            Return ProductResult & "~~" & ProdAltResult & "~~" & RefPartResult & "~~" & RebateResult
        Catch e As Exception
            ' Cleanup runs in its own Try with an empty Catch, so a failure while closing or
            ' changing folder cannot replace the original error message.
            Try
                If dbtmp IsNot Nothing Then dbtmp.Close()
                If PrevDir1 > "" Then
                    ChDir(PrevDir1)
                    If Mid(PrevDir1, 2, 1) = ":" Then
                        ChDrive(Mid(PrevDir1, 1, 1))
                    End If
                End If
            Catch
            End Try
            ' The "!" prefix is how callers tell an error from a result, matching the lock-status
            ' reply.
            Return "!" + e.Message
        End Try

    End Function
#End Region

#End Region

End Class
