Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Net.HttpWebRequest
Imports System.Net.WebRequest
Imports System.Net.WebResponse


Partial Public Class DraleRex
    Inherits System.Web.UI.Page


#Region "Product Search"

    Function GetProductMultiSearchSQLDX(ByVal Srch As String,
                                        ByVal sqlWhere As String,
                                        ByVal productsYN As Boolean,
                                        ByVal alternatesYN As Boolean,
                                        ByVal referenceYN As Boolean,
                                        ByVal WHArea As String,
                                        ByVal DBLocation As String,
                                        ByVal SearchRecords As Integer,
                                        ByVal CustCode As String,
                                        ByVal SuppCode As String,
                                        ByVal RebateYN As Boolean,
                                        ByVal PricingQty As Single) As String

        Dim ds As New DataSet
        Dim DLM As String = Chr(149)
        Dim DLM2 As String = Chr(151)
        Dim DLM3 As String = Chr(155)
        Dim AreaCsgn As String = ""
        Dim AreaCsgnYN As Boolean
        Dim picFile As String
        Dim i As Integer
        Dim j As Integer
        Dim sql2 As String
        Dim picYN As Boolean
        Dim picPath As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
        Dim rowsYN As Boolean
        Dim multiProdTable As String = ""
        Dim multiAlternatesTable As String = ""
        Dim multiCustomerTable As String = ""
        Dim multiRefTable As String = ""
        Dim strarr() As String
        Dim varr() As String
        Dim rowView As DataRowView
        Dim dataView1 As DataView
        Dim num_rows As Integer
        Dim prodRows As Integer = 0
        Dim alternateRows As Integer = 0
        Dim refRows As Integer = 0
        Dim customerRows As Integer = 0
        Dim dtrecords As Integer = 0
        Dim FirstProduct As String = ""

        Dim x As New Stopwatch 'testing
        Dim y As New Stopwatch 'testing
        x.Start() 'testing
        y.Start() 'testing
        Dim tblInfo As New DataTable
        Dim tblProduct As New DataTable
        Dim tblAlternates As New DataTable
        Dim tblCsgn As New DataTable
        Dim tblPrice As New DataTable
        Dim tblReference As New DataTable
        Dim tblCustProd As New DataTable
        Dim tblCustPart As New DataTable

        'check to see if the areaqty opption is on, if it is, check the area qty and set the view on to filter the product table that will be populated later 
        tblInfo = PBS.getD("Select PbsDate,CsgnWH,CsgnYN,BOSystem,RefFile from Info").Tables(0)
        AreaCsgnYN = tblInfo.Rows(0)("CsgnYN")
        AreaCsgn = Trim(tblInfo.Rows(0)("CsgnWH") & "")


        CustCode = CustCode.Replace("^", "&").Replace("`", "<").Replace("~", "=")
        Srch = Srch.Replace("^", "&").Replace("`", "<").Replace("~", "=")
        sqlWhere = sqlWhere.Replace("^", "&").Replace("`", "<").Replace("~", "=")

        'values that are put into the sql text
        Dim SrchSQL As String = Srch.Replace("'", "''")
        Dim CustCodeSQL As String = CustCode.Replace("'", "''")
        Dim AreaCsgnSQL As String = AreaCsgn.Replace("'", "''")

        'get the amount of records to be searched for in all tables
        If Val(SearchRecords) = 0 Then
            dtrecords = 10 'default if not selected
        Else
            dtrecords = Val(SearchRecords)
        End If

        'get the field names that will be needed in all tables
        Dim tSQL As String
        Dim strDXResult As String
        Dim strDXSelectColumns As String = ""
        Dim strDXCondensedColumnLayout As String = ""
        Dim strDXCondensedDataType As String = ""

        'fields required for barcode search to be cut down to essential for speed - use only in barcode search
        '****If this changes then you will have to change upload to suit, other major files will use more than this****
        ReDim varr(20)
        varr(0) = Trim(prodRows)
        varr(1) = "part"
        varr(2) = "refpart"
        varr(3) = "descr"
        varr(4) = "grpcode"
        varr(5) = "prefsupp"
        varr(6) = "location"
        varr(7) = "instkqty"
        varr(8) = "available"
        varr(9) = "localinstkqty"
        varr(10) = "localavailable"
        varr(11) = "packsize"
        varr(12) = "picturefile"
        varr(13) = "price1"
        varr(14) = "avecost"
        varr(15) = "lastcost"
        varr(16) = "currcost"
        varr(17) = "customerpart"
        varr(18) = "uid"
        varr(19) = "areaqtyavailable"
        varr(20) = "areadetails"
        strDXCondensedColumnLayout = String.Join("~_", varr)

        'field datatype marker used to determine what columns should be calculated to in the jasonstore (so all data types are stored the first time when its double converted to string)
        'also used to determine what columns should be datetime compatible when the datatable is converted from a jasonstore 
        varr(0) = "DataType"
        varr(1) = "10"
        varr(2) = "10"
        varr(3) = "10"
        varr(4) = "10"
        varr(5) = "10"
        varr(6) = "10"
        varr(7) = "6"
        varr(8) = "6"
        varr(9) = "6"
        varr(10) = "6"
        varr(11) = "10"
        varr(12) = "10"
        varr(13) = "6"
        varr(14) = "6"
        varr(15) = "6"
        varr(16) = "6"
        varr(17) = "10"
        varr(18) = "6"
        varr(19) = "10"
        varr(20) = "10"

        strDXCondensedDataType = String.Join("~_", varr)

        'search the product table
        If productsYN = True Then
            'get the number of records in the data table that need to be searched
            tSQL = "Select count(*)" 'no indexes for this search - danger here
            tSQL = tSQL & " from Product"

            If Mid(Srch, 1, 1) = "." Then
                tSQL = tSQL & " Where Descr Like '*" & Mid(Srch, 2, 50).Replace("'", "''") & "*'"
                alternatesYN = False
                referenceYN = False 'do not search the other tables
            Else
                If isBarcode(Srch) = True Then
                    tSQL = tSQL & " Where (Part Like '" & SrchSQL & "%' or Barcode='" & SrchSQL & "')" 'picks up data without using the search table
                Else
                    tSQL = tSQL & " Where Part Like '" & SrchSQL & "%'"
                End If

            End If
            If Trim(sqlWhere) > "" Then
                tSQL = tSQL & " and " & sqlWhere
            End If

            tblCustPart = PBS.getD(tSQL).Tables(0)
            strDXResult = CreateDXFromDataTable(tblCustPart, 0)

            If tblCustPart.Rows.Count > 0 Then
                prodRows = tblCustPart.Rows(0).Item(0)
            Else
                prodRows = 0
            End If

            If prodRows > 0 Then

                'get the number of records in the data table that need to be searched
                tSQL = "Select  top " & Str(dtrecords)
                strDXSelectColumns = ""
                strDXSelectColumns = strDXSelectColumns & " part, uid, oem as refpart, descr, price1, grpcode, subgroup, prefsupp, location, barcode, "
                strDXSelectColumns = strDXSelectColumns & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile, price1, avecost, lastcost, currcost"
                tSQL = tSQL & strDXSelectColumns & " from Product  "

                If Mid(Srch, 1, 1) = "." Then
                    tSQL = tSQL & " Where Descr Like '%" & Mid(Srch, 2, 50).Replace("'", "''") & "%'"
                    alternatesYN = False
                    referenceYN = False 'do not search the other tables
                Else
                    If Len(Trim(Srch)) > 3 Then
                        tSQL = tSQL & " Where (Part Like '" & SrchSQL & "%' or Barcode='" & SrchSQL & "')" 'picks up data without using the search table
                    Else
                        tSQL = tSQL & " Where Part Like '" & SrchSQL & "%'"
                    End If

                End If
                If Trim(sqlWhere) > "" Then
                    tSQL = tSQL & " and " & sqlWhere
                End If

                If prodRows > 1 Then
                    tSQL = tSQL & " Order By Part " ' need to be careful with paging with this line here, includes a clustered index but could be very memory intensive
                End If

                ds = New DataSet("dsPBS")
                tblProduct = PBS.getD(tSQL).Tables(0).Copy
                tblProduct.TableName = "Product"
                ds.Tables.Add(tblProduct)

                'create the view to sort from
                dataView1 = ds.Tables("Product").DefaultView
                num_rows = dataView1.Count()

                'set up the vawraye that will be used to create the string array
                ReDim strarr(num_rows + 1)

                'create the header info for the dataxapp control
                varr = strDXCondensedColumnLayout.Replace("~_", DLM2).Split(DLM2)
                varr(0) = prodRows
                strarr(0) = String.Join("~_", varr)
                strarr(1) = strDXCondensedDataType

                'get the values into the DX array
                i = 0

                If num_rows > 0 Then
                    For i = 0 To num_rows - 1
                        picYN = False
                        rowsYN = True
                        If rowsYN = True Then
                            'layout asuming columns with be used
                            'part	uid	refpart	descr	price1	grpcode	subgroup	prefsupp	location	barcode	
                            'instkqty	custordqty	bkordqty	jcordqty	suppordqty	notes	packsize	picturefile 
                            'price1	avecost	lastcost	currcost

                            For j = 0 To varr.Length - 1
                                varr(j) = ""
                            Next
                            varr(0) = i

                            rowView = dataView1.Item(i)
                            If i = 0 Then
                                FirstProduct = fnPad(rowView("Part") & "")
                            End If

                            varr(1) = fnPad(rowView("Part") & "")

                            varr(2) = fnPad(rowView("RefPart") & "")
                            If Trim(rowView("Barcode") & "") = Trim(Srch) And isBarcode(Srch) = True Then
                                varr(2) = fnPad(rowView("Barcode") & "")
                            End If


                            varr(3) = fnPad(rowView("Descr") & "")
                            varr(4) = fnPad(rowView("GrpCode") & "")
                            varr(5) = fnPad(rowView("PrefSupp") & "")
                            varr(6) = fnPad(rowView("Location") & "")

                            varr(7) = Format(Val(rowView("InStkQty") & ""), "#####0")
                            varr(8) = Format(Val(rowView("InStkQty") & "") - Val(rowView("CustOrdQty") & "") - Val(rowView("JCOrdQty") & ""), "#####0")

                            If AreaCsgnYN = True And AreaCsgn > "" Then
                                sql2 = "Select Part, InStkQty,CustOrdQty,BkOrdQty,JCOrdQty from ProdCsgn where Part ='" & CStr(rowView("Part") & "").Replace("'", "''") & "' and Area ='" & AreaCsgnSQL & "'"
                                tblCsgn = PBS.getD(sql2).Tables(0)
                                'calculate totals
                                If tblCsgn.Rows.Count > 0 Then
                                    varr(9) = Format(Val(tblCsgn.Rows(0)("Instkqty") & ""), "#####0")
                                    varr(10) = Format(Val(tblCsgn.Rows(0)("Instkqty") & "") - Val(tblCsgn.Rows(0)("CustOrdQty") & "") - Val(tblCsgn.Rows(0)("JCOrdQty") & ""), "#####0")
                                Else
                                    varr(9) = 0
                                    varr(10) = 0
                                End If
                            Else
                                varr(9) = Format(Val(rowView("InStkQty") & ""), "#####0")
                                varr(10) = Format(Val(rowView("InStkQty") & "") - Val(rowView("CustOrdQty") & "") - Val(rowView("JCOrdQty") & ""), "#####0")
                            End If

                            varr(11) = Trim(rowView("PackSize") & "")


                            picFile = picPath & Trim(rowView("Part") & "") & ".jpg"
                            If File.Exists(picFile) Then
                                picYN = True
                                varr(12) = Trim(rowView("Part") & "") & ".jpg"
                            Else
                                varr(12) = ""
                            End If

                            varr(13) = Format(Val(rowView("Price1") & ""), "#####.#0")
                            varr(14) = Format(Val(rowView("AveCost") & ""), "#####.#0")
                            varr(15) = Format(Val(rowView("LastCost") & ""), "#####.#0")
                            varr(16) = Format(Val(rowView("CurrCost") & ""), "#####.#0")

                            'custom fields that are filled or calculated
                            varr(17) = "" 'cust part
                            varr(18) = Val(rowView("UID") & "")
                            varr(19) = createAreaQtySQL(WHArea, rowView)

                            strarr(i + 2) = String.Join("~_", varr)
                        End If
                    Next
                Else
                    'no values, return ""
                End If

                multiProdTable = String.Join("~|", strarr)
            End If
        End If
        x.Stop() 'testing
        'end search the product table

        If alternatesYN = True Then 'do not compose this style of search unless necessery
            tSQL = "Select  count (*)"
            tSQL = tSQL & " from ProdAlt inner Join Product on Product.Part = ProdAlt.SuppProd"
            If isBarcode(Srch) = True Then
                tSQL = tSQL & " Where ( (SuppPart Like '" & SrchSQL & "%' and SuppPart <> SuppProd) or SuppBCode ='" & SrchSQL & "') " ' this bit runs the query real slow without an index, a table could be created that runs every day that contains the same data as ProdAlts, but ordered on suppart so that this query runs clustered, the tricky part is to find the where clause that will select the same records but orderd by suppart rather than suppcode, may also be able to put the table in a view
            Else
                tSQL = tSQL & " Where (SuppPart Like '" & SrchSQL & "%' and SuppPart <> SuppProd)" ' this bit runs the query real slow without an index, a table could be created that runs every day that contains the same data as ProdAlts, but ordered on suppart so that this query runs clustered, the tricky part is to find the where clause that will select the same records but orderd by suppart rather than suppcode, may also be able to put the table in a view
            End If
            If Trim(sqlWhere) > "" Then
                tSQL = tSQL & " and " & sqlWhere
            End If

            tblCustPart = PBS.getD(tSQL).Tables(0)
            strDXResult = CreateDXFromDataTable(tblCustPart, 0)
            If tblCustPart.Rows.Count > 0 Then
                alternateRows = tblCustPart.Rows(0).Item(0)
            Else
                alternateRows = 0
            End If

            If alternateRows > 0 Then 'no need to search further if one is not found

                'get the number of records in the data table that need to be searched
                tSQL = "Select  top " & Str(dtrecords)
                strDXSelectColumns = ""
                strDXSelectColumns = strDXSelectColumns & " product.uid,part, supppart as refpart, suppcode, descr,  grpcode, subgroup, prefsupp, location, suppbcode,"
                strDXSelectColumns = strDXSelectColumns & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, packsize, picturefile, price1, avecost,lastcost,currcost, suppfob, suppcost"
                tSQL = tSQL & strDXSelectColumns & " from ProdAlt inner Join Product on Product.Part = ProdAlt.SuppProd "
                If isBarcode(Srch) = True Then
                    tSQL = tSQL & " Where ( (SuppPart Like '" & SrchSQL & "%' and SuppPart <> SuppProd) or SuppBCode ='" & SrchSQL & "') " ' this bit runs the query real slow without an index, a table could be created that runs every day that contains the same data as ProdAlts, but ordered on suppart so that this query runs clustered, the tricky part is to find the where clause that will select the same records but orderd by suppart rather than suppcode, may also be able to put the table in a view
                Else
                    tSQL = tSQL & " Where (SuppPart Like '" & SrchSQL & "%' and SuppPart <> SuppProd)" ' this bit runs the query real slow without an index, a table could be created that runs every day that contains the same data as ProdAlts, but ordered on suppart so that this query runs clustered, the tricky part is to find the where clause that will select the same records but orderd by suppart rather than suppcode, may also be able to put the table in a view
                End If
                If Trim(sqlWhere) > "" Then
                    tSQL = tSQL & " and " & sqlWhere
                End If

                If alternateRows > 1 Then
                    tSQL = tSQL & " Order By SuppPart " ' need to be careful with paging with this line here, the records will need to be added to the result table as they come in and sort after each add, when paging, the sort will be after the temp records have been taken to the final table otherwise alternates will be in different pages
                End If

                tblAlternates = PBS.getD(tSQL).Tables(0).Copy
                tblAlternates.TableName = "ProdAlt"
                ds.Tables.Add(tblAlternates)

                'create the view to sort from
                dataView1 = ds.Tables("ProdAlt").DefaultView
                num_rows = dataView1.Count()

                'set up the vawraye that will be used to create the string array
                ReDim strarr(num_rows + 1)

                'create the header info for the dataxapp control
                varr = strDXCondensedColumnLayout.Replace("~_", DLM2).Split(DLM2)
                varr(0) = alternateRows
                strarr(0) = String.Join("~_", varr)
                strarr(1) = strDXCondensedDataType

                'get the values into the DX array
                i = 0

                i = 0
                If num_rows > 0 Then
                    For i = 0 To num_rows - 1
                        picYN = False
                        rowsYN = True
                        If rowsYN = True Then
                            rowView = dataView1.Item(i)
                            varr(1) = fnPad(rowView("Part") & "")
                            varr(2) = fnPad(rowView("RefPart") & "")
                            If Trim(rowView("SuppBCode") & "") = Trim(Srch) And isBarcode(Srch) = True Then
                                varr(2) = fnPad(rowView("SuppBCode") & "")
                            End If


                            varr(3) = fnPad(rowView("Descr") & "")
                            varr(4) = fnPad(rowView("GrpCode") & "")
                            varr(5) = fnPad(rowView("SuppCode") & "")
                            varr(6) = fnPad(rowView("Location") & "")


                            varr(7) = Format(Val(rowView("InStkQty") & ""), "#####0")
                            varr(8) = Format(Val(rowView("InStkQty") & "") - Val(rowView("CustOrdQty") & "") - Val(rowView("JCOrdQty") & ""), "#####0")

                            If AreaCsgnYN = True And AreaCsgn > "" Then
                                sql2 = "Select Part, InStkQty,CustOrdQty,BkOrdQty,JCOrdQty from ProdCsgn where Part ='" & CStr(rowView("Part") & "").Replace("'", "''") & "' and Area ='" & AreaCsgnSQL & "'"
                                tblCsgn = PBS.getD(sql2).Tables(0)

                                'calculate totals
                                If tblCsgn.Rows.Count > 0 Then
                                    varr(9) = Format(Val(tblCsgn.Rows(0)("Instkqty") & ""), "#####0")
                                    varr(10) = Format(Val(tblCsgn.Rows(0)("Instkqty") & "") - Val(tblCsgn.Rows(0)("CustOrdQty") & "") - Val(tblCsgn.Rows(0)("JCOrdQty") & ""), "#####0")
                                Else
                                    varr(9) = 0
                                    varr(10) = 0
                                End If
                            Else
                                varr(9) = Format(Val(rowView("InStkQty") & ""), "#####0")
                                varr(10) = Format(Val(rowView("InStkQty") & "") - Val(rowView("CustOrdQty") & "") - Val(rowView("JCOrdQty") & ""), "#####0")
                            End If

                            varr(11) = Trim(rowView("PackSize") & "")

                            picFile = picPath & Trim(rowView("Part") & "") & ".jpg"
                            If File.Exists(picFile) Then
                                picYN = True
                                varr(12) = Trim(rowView("Part") & "") & ".jpg"
                            Else
                                varr(12) = ""
                            End If

                            varr(13) = Format(Val(rowView("Price1") & ""), "#####.#0")
                            varr(14) = Format(Val(rowView("AveCost") & ""), "#####.#0")
                            varr(15) = Format(Val(rowView("LastCost") & ""), "#####.#0")
                            varr(16) = Format(Val(rowView("CurrCost") & ""), "#####.#0")

                            'custom fields that are filled or calculated
                            varr(17) = "" 'no cust part

                            varr(18) = Val(rowView("UID") & "")
                            varr(19) = createAreaQtySQL(WHArea, rowView)

                            strarr(i + 2) = String.Join("~_", varr)
                        End If

                    Next
                Else
                    'no values, return ""
                End If
                multiAlternatesTable = String.Join("~|", strarr)
            End If
        End If

        If tblInfo.Rows(0).Item("RefFile") = True Then
            tSQL = "Select count(*)" 'no indexes for this search - danger here
            tSQL = tSQL & " from pbsref.refpart  "

            If isBarcode(Srch) = True Then
                tSQL = tSQL & " Where (Part Like '" & SrchSQL & "%' or Barcode='" & SrchSQL & "')" 'picks up data without using the search table
            Else
                tSQL = tSQL & " Where Part Like '" & SrchSQL & "%'"
            End If

            If Trim(sqlWhere) > "" Then
                Dim WhereSQL As String = sqlWhere.Replace("GrpCode", "RefPart.Group").Replace("PrefSupp", "RefPart.SupplierCode")
                tSQL = tSQL & " and " & WhereSQL
            End If

            tblCustPart = PBS.getD(tSQL).Tables(0)
            strDXResult = CreateDXFromDataTable(tblCustPart, 0)
            If tblCustPart.Rows.Count > 0 Then
                refRows = tblCustPart.Rows(0).Item(0)
            Else
                refRows = 0
            End If

            If refRows > 0 Then
                tSQL = "Select  top " & Str(dtrecords)
                strDXSelectColumns = ""
                strDXSelectColumns = strDXSelectColumns & " part, [desc] as descr, mfgcode as prefsupp, oem as refpart, [group] as grpcode, barcode, pricea as price1, cost as currcost, uid, superseded, packsize, subgroup "
                tSQL = tSQL & strDXSelectColumns & " from pbsref.refpart  "

                If isBarcode(Srch) = True Then
                    tSQL = tSQL & " Where (Part Like '" & SrchSQL & "%' or Barcode='" & SrchSQL & "')" 'picks up data without using the search table
                Else
                    tSQL = tSQL & " Where Part Like '" & SrchSQL & "%'"
                End If

                If Trim(sqlWhere) > "" Then
                    tSQL = tSQL & " and " & sqlWhere
                End If

                If refRows > 1 Then
                    tSQL = tSQL & " Order By Part " ' need to be careful with paging with this line here, includes a clustered index but could be very memory intensive
                End If

                tblReference = PBS.getD(tSQL).Tables(0).Copy
                tblReference.TableName = "ProdRef"
                ds.Tables.Add(tblReference)

                'create the view to sort from
                dataView1 = ds.Tables("ProdRef").DefaultView
                num_rows = dataView1.Count()

                'set up the vawraye that will be used to create the string array
                ReDim strarr(num_rows + 1)

                'create the header info for the dataxapp control
                varr = strDXCondensedColumnLayout.Replace("~_", DLM2).Split(DLM2)
                varr(0) = alternateRows
                strarr(0) = String.Join("~_", varr)
                strarr(1) = strDXCondensedDataType

                'get the values into the DX array
                i = 0

                i = 0
                If num_rows > 0 Then
                    For i = 0 To num_rows - 1
                        rowView = dataView1.Item(i)
                        varr(1) = fnPad(rowView("Part") & "")
                        varr(2) = fnPad(rowView("RefPart") & "")
                        If Trim(rowView("SuppBCode") & "") = Trim(Srch) And isBarcode(Srch) = True Then
                            varr(2) = fnPad(rowView("SuppBCode") & "")
                        End If
                        varr(3) = fnPad(rowView("Descr") & "")

                        'check the product table
                        tSQL = ""
                        tSQL = strDXSelectColumns & " part, uid, oem as refpart, descr, price1, grpcode, subgroup, prefsupp, location, barcode, "
                        tSQL = strDXSelectColumns & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile, price1, avecost, lastcost, currcost"
                        tSQL = tSQL & strDXSelectColumns & " from Product where Part = '" & Trim(rowView("Part") & "").Replace("'", "''")

                        tblProduct = PBS.getD(tSQL).Tables(0).Copy

                        If tblProduct.Rows.Count > 0 Then
                            varr(4) = fnPad(tblProduct.Rows(0)("GrpCode") & "")
                            varr(5) = fnPad(tblProduct.Rows(0)("PrefSupp") & "")
                            varr(6) = fnPad(tblProduct.Rows(0)("Location") & "")

                            varr(7) = Format(Val(tblProduct.Rows(0)("InStkQty") & ""), "#####0")
                            varr(8) = Format(Val(tblProduct.Rows(0)("InStkQty") & "") - Val(tblProduct.Rows(0)("CustOrdQty") & "") - Val(tblProduct.Rows(0)("JCOrdQty") & ""), "#####0")

                            If AreaCsgnYN = True And AreaCsgn > "" Then
                                sql2 = "Select Part, InStkQty,CustOrdQty,BkOrdQty,JCOrdQty from ProdCsgn where Part ='" & CStr(rowView("Part") & "").Replace("'", "''") & "' and Area ='" & AreaCsgnSQL & "'"
                                tblCsgn = PBS.getD(sql2).Tables(0)

                                'calculate totals
                                If tblCsgn.Rows.Count > 0 Then
                                    varr(9) = Format(Val(tblCsgn.Rows(0)("Instkqty") & ""), "#####0")
                                    varr(10) = Format(Val(tblCsgn.Rows(0)("Instkqty") & "") - Val(tblCsgn.Rows(0)("CustOrdQty") & "") - Val(tblCsgn.Rows(0)("CustOrdQty") & ""), "#####0")
                                Else
                                    varr(9) = 0
                                    varr(10) = 0
                                End If
                            Else
                                varr(9) = Format(Val(rowView("InStkQty") & ""), "#####0")
                                varr(10) = Format(Val(rowView("InStkQty") & "") - Val(rowView("CustOrdQty") & "") - Val(rowView("JCOrdQty") & ""), "#####0")
                            End If

                            varr(9) = Format(Val(tblProduct.Rows(0)("InStkQty") & ""), "#####0")
                            varr(10) = Format(Val(tblProduct.Rows(0)("InStkQty") & "") - Val(tblProduct.Rows(0)("CustOrdQty") & "") - Val(tblProduct.Rows(0)("JCOrdQty") & ""), "#####0")


                            varr(11) = tblProduct.Rows(0)("PackSize") & ""

                            picFile = picPath & Trim(tblProduct.Rows(0)("Part") & "") & ".jpg"
                            If File.Exists(picFile) Then
                                picYN = True
                                varr(12) = Trim(tblProduct.Rows(0)("Part") & "") & ".jpg"
                            Else
                                varr(12) = ""
                            End If

                            varr(13) = Format(Val(tblProduct.Rows(0)("Price1") & ""), "#####.#0")
                            varr(14) = Format(Val(tblProduct.Rows(0)("AveCost") & ""), "#####.#0")
                            varr(15) = Format(Val(tblProduct.Rows(0)("LastCost") & ""), "#####.#0")
                            varr(16) = Format(Val(tblProduct.Rows(0)("CurrCost") & ""), "#####.#0")

                            'custom fields that are filled or calculated
                            varr(17) = "" 'no cust part
                            varr(18) = Val(rowView("UID") & "")
                            varr(19) = createAreaQtySQL(WHArea, rowView)
                        Else
                            varr(4) = fnPad(rowView("GrpCode") & "")
                            varr(5) = fnPad(rowView("PrefSupp") & "")
                            varr(6) = "" ' no local Instock
                            varr(7) = "REF"
                            varr(8) = "" ' no local available
                            varr(9) = ""
                            varr(10) = ""

                            varr(11) = rowView("PackSize") & ""
                            varr(12) = "" ' no local picture
                            varr(13) = Format(Val(rowView("Price1") & ""), "#####.#0")
                            varr(14) = "" ' no local ave cost
                            varr(15) = "" ' no local last cost
                            varr(16) = Format(Val(rowView("CurrCost") & ""), "#####.#0")

                            'custom fields that are filled or calculated
                            varr(17) = "" 'no cust part
                            varr(18) = Val(rowView("UID") & "")
                            varr(19) = ""
                        End If

                        strarr(i + 2) = String.Join("~_", varr)
                    Next
                    multiRefTable = String.Join("~|", strarr)
                End If
            End If

            If tblInfo.Rows(0).Item("CustomerPart") = True Then
                tSQL = "Select count(*) from CustPrce inner Join Product on Product.Part = CustPrce.Part where CustCode ='" & CustCodeSQL & "' and CustPrce.CustPart Like '" & SrchSQL & "%'"
                tSQL = tSQL & " and CustPrce.Part <> CustPrce.CustPart "
                tblCustPart = PBS.getD(tSQL).Tables(0)
                strDXResult = CreateDXFromDataTable(tblCustPart, 0)
                If tblCustPart.Rows.Count > 0 Then
                    customerRows = tblCustPart.Rows(0).Item(0)
                Else
                    customerRows = 0
                End If

                If customerRows > 0 Then 'no need to search further if one is not found

                    'get the number of records in the data table that need to be searched
                    tSQL = "Select  top " & Str(dtrecords)
                    strDXSelectColumns = ""
                    strDXSelectColumns = strDXSelectColumns & " product.uid,product.part, custprce.custpart as custpart, oem as refpart, descr, product.grpcode, product.subgroup, prefsupp, product.location, product.barcode, "
                    strDXSelectColumns = strDXSelectColumns & " instkqty, custordqty,bkordqty,jcordqty,suppordqty, notes,packsize, picturefile, price1, avecost, lastcost, currcost"
                    tSQL = tSQL & strDXSelectColumns & " from CustPrce inner Join Product on Product.Part = CustPrce.Part where CustCode ='" & CustCodeSQL & "' and CustPrce.CustPart Like '" & SrchSQL & "%"
                    tSQL = tSQL & " and CustPrce.Part <> CustPrce.CustPart "

                    If Trim(sqlWhere) > "" Then
                        tSQL = tSQL & " and " & sqlWhere
                    End If

                    If customerRows > 1 Then
                        tSQL = tSQL & " Order By CustPart " ' need to be careful with paging with this line here, the records will need to be added to the result table as they come in and sort after each add, when paging, the sort will be after the temp records have been taken to the final table otherwise alternates will be in different pages
                    End If

                    tblCustProd = PBS.getD(tSQL).Tables(0).Copy
                    tblCustProd.TableName = "CustPrce"
                    ds.Tables.Add(tblCustProd)

                    'create the view to sort from
                    dataView1 = ds.Tables("CustPrce").DefaultView
                    num_rows = dataView1.Count()

                    'set up the vawraye that will be used to create the string array
                    ReDim strarr(num_rows + 1)

                    'create the header info for the dataxapp control
                    varr = strDXCondensedColumnLayout.Replace("~_", DLM2).Split(DLM2)
                    varr(0) = customerRows
                    strarr(0) = String.Join("~_", varr)
                    strarr(1) = strDXCondensedDataType

                    'get the values into the DX array                
                    i = 0

                    i = 0
                    If num_rows > 0 Then
                        For i = 0 To num_rows - 1
                            picYN = False
                            rowsYN = True
                            If rowsYN = True Then
                                rowView = dataView1.Item(i)
                                varr(1) = fnPad(rowView("Part") & "")
                                varr(2) = fnPad(rowView("RefPart") & "")
                                If Trim(rowView("SuppBCode") & "") = Trim(Srch) And isBarcode(Srch) = True Then
                                    varr(2) = fnPad(rowView("SuppBCode") & "")
                                End If
                                varr(3) = fnPad(rowView("Descr") & "")
                                varr(4) = fnPad(rowView("GrpCode") & "")
                                varr(5) = fnPad(rowView("SuppCode") & "")
                                varr(6) = fnPad(rowView("Location") & "")


                                varr(7) = Format(Val(rowView("InStkQty") & ""), "#####0")
                                varr(8) = Format(Val(rowView("InStkQty") & "") - Val(rowView("CustOrdQty") & "") - Val(rowView("JCOrdQty") & ""), "#####0")

                                If AreaCsgnYN = True And AreaCsgn > "" Then
                                    sql2 = "Select Part, InStkQty,CustOrdQty,BkOrdQty,JCOrdQty from ProdCsgn where Part ='" & CStr(rowView("Part") & "").Replace("'", "''") & "' and Area ='" & AreaCsgnSQL & "'"
                                    tblCsgn = PBS.getD(sql2).Tables(0)

                                    'calculate totals
                                    If tblCsgn.Rows.Count > 0 Then
                                        varr(9) = Format(Val(tblCsgn.Rows(0)("Instkqty") & ""), "#####0")
                                        varr(10) = Format(Val(tblCsgn.Rows(0)("Instkqty") & "") - Val(tblCsgn.Rows(0)("CustOrdQty") & "") - Val(tblCsgn.Rows(0)("JCOrdQty") & ""), "#####0")
                                    Else
                                        varr(9) = 0
                                        varr(10) = 0
                                    End If
                                Else
                                    varr(9) = Format(Val(rowView("InStkQty") & ""), "#####0")
                                    varr(10) = Format(Val(rowView("InStkQty") & "") - Val(rowView("CustOrdQty") & "") - Val(rowView("JCOrdQty") & ""), "#####0")
                                End If

                                varr(11) = Trim(rowView("PackSize") & "")

                                picFile = picPath & Trim(rowView("Part") & "") & ".jpg"
                                If File.Exists(picFile) Then
                                    picYN = True
                                    varr(12) = Trim(rowView("Part") & "") & ".jpg"
                                Else
                                    varr(12) = ""
                                End If

                                varr(13) = Format(Val(rowView("Price1") & ""), "#####.#0")
                                varr(14) = Format(Val(rowView("AveCost") & ""), "#####.#0")
                                varr(15) = Format(Val(rowView("LastCost") & ""), "#####.#0")
                                varr(16) = Format(Val(rowView("CurrCost") & ""), "#####.#0")

                                'custom fields that are filled or calculated
                                varr(17) = Format(Val(rowView("CustPart") & ""), "#####.#0")

                                varr(18) = Val(rowView("UID") & "")
                                varr(19) = createAreaQtySQL(WHArea, rowView)

                                strarr(i + 2) = String.Join("~_", varr)
                            End If

                        Next
                    Else
                        'no values, return ""
                    End If
                    multiCustomerTable = String.Join("~|", strarr)
                End If

            End If
        End If

        If prodRows = 1 And alternateRows = 0 And customerRows = 0 And refRows = 0 Then
        End If
        y.Stop()

        threadResult = multiProdTable & "~~" &
            multiAlternatesTable & "~~" &
            multiRefTable & "~~" &
            multiCustomerTable
        Return multiProdTable & "~~" &
            multiAlternatesTable & "~~" &
            multiRefTable & "~~" &
            multiCustomerTable
    End Function


#End Region
End Class
