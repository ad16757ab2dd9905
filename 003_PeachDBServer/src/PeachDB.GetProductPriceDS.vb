Option Strict Off
Option Explicit On

Imports DAO
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Drawing.Bitmap
Imports System.Drawing.Text

Partial Public Class PeachDB

    ''' <summary>
    ''' Adds up InStkQty over every ProdCsgn row for the part and returns the total as a Single.
    ''' Single quotes in the part are doubled so the SQL literal stays intact; for example, O'Ring
    ''' becomes 'O''Ring'. A null quantity joined with an empty string gives Val 0. Val reads only a
    ''' leading number, so "12 pcs" counts as 12.
    ''' </summary>
    Public Function addCsgn(ByVal CGPart As String, ByVal pbsdb As Database)
        Dim csgset As Recordset
        Dim csgqty As Single

        csgset = pbsdb.OpenRecordset("Select * from ProdCsgn where Part='" & Replace(CGPart, "'", "''") & "'", RecordsetTypeEnum.dbOpenSnapshot)
        csgqty = 0
        If (csgset.RecordCount > 0) Then
            csgset.MoveFirst()
            ' Looping until EOF covers every row whatever RecordCount reports, so no MoveLast is
            ' needed here.
            Do Until csgset.EOF
                csgqty = csgqty + Val(csgset.Fields("InStkQty").Value & "")
                csgset.MoveNext()
            Loop
        End If
        csgset.Close()
        addCsgn = csgqty
    End Function

    ''' <summary>
    ''' Returns the stock for a part from one of two sources. When Infoset's CsgnYN is not False and
    ''' its CsgnWH is non-blank, CsgnSet is seeked on the pair (Part, CsgnWH). CsgnSet must
    ''' therefore be a table-type recordset whose current index has those two keys in that order,
    ''' and a missing pair gives 0. Otherwise the stock comes from ProdSet's current record, which
    ''' the caller must already have positioned on the part.
    ''' </summary>
    Public Function calcLocalQty(ByVal Part As String, ProdSet As Recordset, Infoset As Recordset, CsgnSet As Recordset)
        Dim localqty As Single
        Dim CsgnWH As String

        localqty = 0
        CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
        If Infoset.Fields("CsgnYN").Value = False Then
            CsgnWH = ""
        End If
        ' The greater-than-empty test means non-blank after the trim above.
        If CsgnWH > "" Then
            CsgnSet.Seek("=", Part, CsgnWH)
            If Not (CsgnSet.NoMatch) Then
                localqty = Val(CsgnSet.Fields("InstkQty").Value & "")
            Else
                localqty = 0
            End If
        Else
            localqty = Val(ProdSet.Fields("InStkQty").Value & "")
        End If
        calcLocalQty = localqty
    End Function

    ''' <summary>
    ''' Sets one field of the record whose UID index matches UID, in table dxTable of database file
    ''' Db. Returns "Success", or "!" followed by the error message. A missing UID changes nothing
    ''' and still returns "Success". Opening the database is outside the Try, so a failure there
    ''' reaches the caller as an exception rather than a "!" string.
    ''' </summary>
    Public Function UpdateUID(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String) As String
        Dim dbs As DBEngine
        Dim dxdb As Database
        Dim dxset As Recordset
        Dim i As Integer

        dbs = New DBEngine
        ' Resolves DBLocation: "./data/x" becomes the application base directory plus "data\x". A
        ' value with no backslash is read as dotted folders, so "pbs.data" becomes "pbs\data",
        ' while "pbsvb", having no dot, becomes "\pbsvb" at the root of the current drive. An
        ' empty value becomes c:\pbsvb.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then
                DBLocation = "\" & DBLocation
            End If
            For i = 1 To Len(DBLocation)
                If Mid(DBLocation, i, 1) = "." Then
                    Mid(DBLocation, i, 1) = "\"
                End If
            Next
        End If
        If DBLocation = "" Then
            DBLocation = "c:\pbsvb"
        End If
        dxdb = dbs.OpenDatabase(DBLocation & "\" & Db, False, False, "")
        Try
            dxset = dxdb.OpenRecordset(dxTable)
            dxset.Index = "UID"
            dxset.Seek("=", UID)
            If Not (dxset.NoMatch) Then
                ' Edit and Update go through the retrying helpers. A False result becomes an
                ' exception carrying errorMessage, which the catch returns as the "!" string.
                If EditRec(dxset) = False Then Throw New Exception("Error-Edit " & dxset.Name & "-" & errorMessage)
                If dxset.Fields(FldName).Type = DataTypeEnum.dbBoolean Then
                    ' Only "True", "true" and "-1" set a Yes/No field to True; any other text,
                    ' such as "TRUE" or "1", sets False.
                    If NewValue = "True" Or NewValue = "true" Or NewValue = "-1" Then
                        dxset.Fields(FldName).Value = True
                    Else
                        dxset.Fields(FldName).Value = False
                    End If
                Else
                    ' DAO type codes below dbText get Val of the text, so "12.5kg" stores 12.5.
                    ' dbText and higher codes get the trimmed text.
                    If dxset.Fields(FldName).Type < DataTypeEnum.dbText Then
                        dxset.Fields(FldName).Value = Val(NewValue)
                    Else
                        dxset.Fields(FldName).Value = Trim(NewValue)
                    End If
                End If
                If UpdateRec(dxset) = False Then Throw New Exception("Error-Update " & dxset.Name & "-" & errorMessage)
            End If
            dxset.Close()
            dxdb.Close()
            UpdateUID = "Success"
        Catch ex As Exception
            ' dxset is still Nothing when OpenRecordset itself failed, hence the check.
            If Not dxset Is Nothing Then dxset.Close()
            dxdb.Close()
            UpdateUID = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs SrchSQL against PBS.Mdb in the folder given by DBLocation and copies the result into a
    ''' table named SrchTbl, typed the same way as in GetDS. The dataset is named dsPBS plus the
    ''' record count. PBO.Mdb in the same folder is opened read-only and closed as well. The current
    ''' directory is switched to DBLocation while the databases are open, and it is set back on both
    ''' the success and failure paths. A failure is reported through the dataset name as "!" and the
    ''' first 100 characters of the message.
    ''' </summary>
    Public Function GetPBSData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String) As DataSet
        Dim dtsDataSet As DataSet = New DataSet()
        Dim dbs As DBEngine
        Dim pwd As String
        Dim DataSetName As String
        Dim DataSetOut As DataSet
        Dim dtData As DataTable = New DataTable("ServerMessage")
        Dim clsSuccess As New DataColumn("Success", GetType(Boolean))
        Dim clsMessage As New DataColumn("Note", GetType(String))
        Dim clsSQL As New DataColumn("SQL", GetType(String))
        Dim clsRecords As New DataColumn("Records", GetType(Integer))
        Dim ColCount, i, iColumn As Integer
        Dim rows As Object
        Dim FType As Integer
        Dim FName As String
        Dim TheField As Field
        Dim saveDir As String
        Dim dbPBO, dbPBS As Database
        Dim rset As Recordset
        Dim j, RowCount As Integer
        Dim dt1Row As DataRow
        Dim tblData As DataTable
        Dim NameCount As Integer
        Dim clsColumn As DataColumn
        Dim Ex As Exception
        Dim sError As String

        dbs = New DBEngine
        pwd = "YOUR_DB_PASSWORD"

        Try
            ' Same DBLocation resolution as UpdateUID, so "pbs.data" becomes "pbs\data".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            ' The previous directory is saved before ChDir so it can be restored afterwards. When
            ' a path starts with a drive letter and colon, ChDrive is also called with that
            ' letter.
            saveDir = CurDir()
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then
                ChDrive(Mid(DBLocation, 1, 1))
            End If
            dbPBS = dbs.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & pwd)
            dbPBO = dbs.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & pwd)

            rset = dbPBS.OpenRecordset(SrchSQL)
            ' MoveLast makes RecordCount the full count, which sets both the dataset name and the
            ' size of the GetRows call below.
            If rset.RecordCount > 0 Then
                rset.MoveLast()
                rset.MoveFirst()
            End If

            DataSetName = "dsPBS" & rset.RecordCount.ToString()
            dtsDataSet = New DataSet(DataSetName)
            tblData = New DataTable(SrchTbl)

            For Each TheField In rset.Fields
                FType = TheField.Type  ' dbBoolean=1; dbText=10
                FName = TheField.Name
                clsColumn = New DataColumn(FName)
                clsColumn.DataType = System.Type.GetType("System.String")
                If rset.Fields(FName).Type = DataTypeEnum.dbDate Then
                    clsColumn.DataType = System.Type.GetType("System.DateTime")
                Else
                    If rset.Fields(FName).Type = 4 Or rset.Fields(FName).Type = 5 Or rset.Fields(FName).Type = 6 Or rset.Fields(FName).Type = 7 Then
                        clsColumn.DataType = System.Type.GetType("System.Double")
                    Else
                        If rset.Fields(FName).Type = DataTypeEnum.dbBoolean Then
                            clsColumn.DataType = System.Type.GetType("System.Boolean")
                        End If
                    End If
                End If
                clsColumn.ColumnName = FName
                tblData.Columns.Add(clsColumn)
            Next
            dtsDataSet.Tables.Add(tblData)

            rows = New Object()
            RowCount = rset.RecordCount
            ColCount = rset.Fields.Count
            j = 0

            If RowCount > 0 Then
                ' GetRows returns a two-dimensional array indexed by field, then record, so
                ' rows(iColumn, i) is field iColumn of record i. The columns were added in field
                ' order, so copying by position lines them up.
                rows = rset.GetRows(RowCount)

                For i = 0 To RowCount - 1
                    dt1Row = tblData.NewRow()
                    For iColumn = 0 To ColCount - 1
                        dt1Row(iColumn) = rows(iColumn, i)
                    Next
                    tblData.Rows.Add(dt1Row)
                Next i
            Else
            End If

            rset.Close()
            dbPBS.Close()
            dbPBO.Close()
            ChDir(saveDir)
            If Mid(saveDir, 2, 1) = ":" Then
                ChDrive(Mid(saveDir, 1, 1))
            End If
            DataSetOut = dtsDataSet
        Catch Ex
            ' Any of rset, dbPBS and dbPBO still unset is skipped, and RestoreDirQuiet does
            ' nothing if saveDir was never set.
            CloseQuietly(rset, dbPBS, dbPBO)
            RestoreDirQuiet(saveDir)
            sError = Ex.Message
            ' A caller detects failure by the leading "!": the message "Could not find file" gives
            ' the name "!Could not find file". The dataset may already hold the table built before
            ' the failure.
            dtsDataSet.DataSetName = "!" & Mid(sError, 1, 100)
            DataSetOut = dtsDataSet
        End Try
        GetPBSData = DataSetOut
    End Function   'GetPBSData

    ''' <summary>
    ''' Works like GetPBSData for PBS.Mdb, but adds a Double column, CustomerPrice, holding the
    ''' price of each row's part for customer CustCode. It can also stop after SearchRecords rows.
    ''' An unknown CustCode returns an empty DataSet with no tables and no "!" name. Failures are
    ''' reported in the dataset name as "!" and the first 200 characters of the message.
    ''' </summary>
    Public Function GetProductPriceDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer) As DataSet
        Dim dtsDataSet As DataSet = New DataSet()
        Dim dbs As DBEngine
        Dim pwd As String
        Dim DataSetName As String
        Dim DataSetOut As DataSet
        Dim dtData As DataTable = New DataTable("ServerMessage")
        Dim clsSuccess As New DataColumn("Success", GetType(Boolean))
        Dim clsMessage As New DataColumn("Note", GetType(String))
        Dim clsSQL As New DataColumn("SQL", GetType(String))
        Dim clsRecords As New DataColumn("Records", GetType(Integer))
        Dim ColCount, i, iColumn As Integer
        Dim rows As Object
        Dim CustPrceRows As Object
        Dim FType As Integer
        Dim FName As String
        Dim TheField As Field
        Dim saveDir As String
        Dim dbPBS As Database
        Dim j, RowCount, CustPrceCount As Integer
        Dim PartColumn As Integer
        Dim dt1Row As DataRow
        Dim tblData As DataTable
        Dim NameCount As Integer
        Dim clsColumn As DataColumn
        Dim Ex As Exception
        Dim sError As String
        Dim rsPbsInfo, rsInfo, rsCustomer, rsProduct, rsSearch, rsCustPrce As Recordset
        Dim UnitPrice As Double
        Dim OrderBy As String
        Dim CustPrceSQL As String
        Dim SpecPrice As Double
        Dim RebateBool As Boolean

        dbs = New DBEngine
        pwd = "YOUR_DB_PASSWORD"

        Try

            If Mid(DBLocation, 1, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            saveDir = CurDir()
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then
                ChDrive(Mid(DBLocation, 1, 1))
            End If

            dbPBS = dbs.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & pwd)
            rsInfo = dbPBS.OpenRecordset("Info")
            rsPbsInfo = dbPBS.OpenRecordset("PbsInfo")
            rsCustomer = dbPBS.OpenRecordset("Customer")
            rsCustomer.Index = "CustCode"
            rsProduct = dbPBS.OpenRecordset("Product")
            rsProduct.Index = "Part"
            rsSearch = dbPBS.OpenRecordset(SrchSQL)
            If rsSearch.RecordCount > 0 Then
                rsSearch.MoveLast()
                rsSearch.MoveFirst()
            End If

            ' Customer is seeked on its CustCode index. If there is no match, every recordset
            ' opened so far is closed and the directory is restored before the early return.
            rsCustomer.Seek("=", CustCode)
            If rsCustomer.NoMatch Then
                rsSearch.Close()
                rsInfo.Close()
                rsPbsInfo.Close()
                rsCustomer.Close()
                rsProduct.Close()
                dbPBS.Close()
                RestoreDirQuiet(saveDir)
                DataSetOut = dtsDataSet
                Return DataSetOut
            End If

            ' CustPrce rows are fetched for the customer and, when it is set, for its PriceAs
            ' customer. They are ordered by CustCode in the direction that puts the PriceAs rows
            ' first: CustCode "B" with PriceAs "C" gives DESC, so C rows come before B, and
            ' PriceAs "A" gives ASC with the same effect.
            OrderBy = "ASC"
            If Trim(rsCustomer.Fields("PriceAs").Value & "") > "" Then
                If Trim(rsCustomer.Fields("PriceAs").Value & "") > Trim(rsCustomer.Fields("Custcode").Value & "") Then
                    OrderBy = "DESC"
                Else
                    OrderBy = "ASC"
                End If
                ' Single quotes in the codes are doubled so the SQL literals stay intact.
                CustPrceSQL = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce WHERE (CustCode = '" & Replace(Trim(rsCustomer.Fields("Custcode").Value & ""), "'", "''") & "'"
                CustPrceSQL = CustPrceSQL & " or CustCode = '" & Replace(rsCustomer.Fields("PriceAs").Value & "", "'", "''") & "')"
            Else
                CustPrceSQL = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce WHERE CustCode = '" & Replace(Trim(rsCustomer.Fields("Custcode").Value & ""), "'", "''") & "'"
            End If
            ' Group is bracketed because it is an SQL keyword. Within each CustCode, rows go by
            ' Group, then by QtyPrice.
            CustPrceSQL = CustPrceSQL & " ORDER BY CustCode " & OrderBy & " , [Group] ASC, QtyPrice ASC"
            rsCustPrce = dbPBS.OpenRecordset(CustPrceSQL)
            If rsCustPrce.RecordCount > 0 Then
                rsCustPrce.MoveLast()
                rsCustPrce.MoveFirst()
            End If
            CustPrceCount = rsCustPrce.RecordCount
            CustPrceRows = New Object()
            If CustPrceCount > 0 Then
                ' GetRows copies every CustPrce row into an array before the recordset is closed.
                ' That array and CustPrceCount are what SpecPriceArray receives below.
                CustPrceRows = rsCustPrce.GetRows(CustPrceCount)
            End If
            rsCustPrce.Close()

            DataSetName = "dsPBS" & rsSearch.RecordCount.ToString()
            dtsDataSet = New DataSet(DataSetName)
            tblData = New DataTable(SrchTbl)
            iColumn = 0
            ' PartColumn ends as the position of the last field named "part", ignoring case. It
            ' stays -1 when there is none, and then no row gets a CustomerPrice, so the column
            ' stays null.
            PartColumn = -1
            For Each TheField In rsSearch.Fields
                FType = TheField.Type  ' dbBoolean=1; dbText=10
                FName = TheField.Name
                If LCase(FName) = "part" Then
                    PartColumn = iColumn
                End If
                clsColumn = New DataColumn(FName)
                clsColumn.DataType = System.Type.GetType("System.String")
                If rsSearch.Fields(FName).Type = DataTypeEnum.dbDate Then
                    clsColumn.DataType = System.Type.GetType("System.DateTime")
                Else
                    If rsSearch.Fields(FName).Type = 4 Or rsSearch.Fields(FName).Type = 5 Or rsSearch.Fields(FName).Type = 6 Or rsSearch.Fields(FName).Type = 7 Then
                        clsColumn.DataType = System.Type.GetType("System.Double")
                    Else
                        If rsSearch.Fields(FName).Type = DataTypeEnum.dbBoolean Then
                            clsColumn.DataType = System.Type.GetType("System.Boolean")
                        End If
                    End If
                End If
                clsColumn.ColumnName = FName
                tblData.Columns.Add(clsColumn)
                iColumn = iColumn + 1
            Next
            ' CustomerPrice is added after every search column, so the positional copy below never
            ' reaches it.
            tblData.Columns.Add("CustomerPrice", System.Type.GetType("System.Double"))
            dtsDataSet.Tables.Add(tblData)

            rows = New Object()
            RowCount = rsSearch.RecordCount
            ColCount = rsSearch.Fields.Count
            j = 0

            If RowCount > 0 Then
                rows = rsSearch.GetRows(RowCount)

                For i = 0 To RowCount - 1
                    ' A SearchRecords of 0 or less keeps every row; otherwise only the first
                    ' SearchRecords rows are kept. For example, 250 found and 100 requested give
                    ' 100 rows, while the name still reads "dsPBS250".
                    If SearchRecords > 0 And i >= SearchRecords Then
                        Exit For
                    End If
                    dt1Row = tblData.NewRow()
                    For iColumn = 0 To ColCount - 1
                        dt1Row(iColumn) = rows(iColumn, i)
                    Next
                    If PartColumn > -1 Then
                        ' A part not found in Product leaves CustomerPrice null for that row.
                        rsProduct.Seek("=", rows(PartColumn, i))
                        If Not rsProduct.NoMatch Then
                            RebateBool = True
                            CustomerDisc = ""
                            QtyPriceLevels = ""
                            ' CalcPrice gives the price for the customer's PriceLvl. When the
                            ' customer has CustPrce rows, SpecPriceArray's result replaces it only
                            ' if lower: 10.00 and 8.50 give 8.50.
                            UnitPrice = CalcPrice(rsCustomer.Fields("PriceLvl").Value & "", UnitPrice, rsInfo, rsProduct, rsCustomer, rsPbsInfo, rsCustPrce, 0)
                            If CustPrceCount > 0 Then
                                SpecPrice = SpecPriceArray(rsCustomer.Fields("PriceLvl").Value & "", UnitPrice, rsInfo, rsProduct, rsCustomer, rsPbsInfo, CustPrceRows, 0, CustPrceCount)
                                If SpecPrice < UnitPrice Then UnitPrice = SpecPrice
                            End If
                            ' The Rebate percentage applies only when it is non-zero and the
                            ' product's PriceLvl is not exactly "N". For example, 8.50 with Rebate
                            ' 10 gives 8.50 × 90 / 100 = 7.65, which then goes through Rounding
                            ' with a step of 0.01.
                            If RebateBool = True And (Val(rsCustomer.Fields("Rebate").Value & "") <> 0 And Trim(rsProduct.Fields("PriceLvl").Value & "") <> "N") Then
                                UnitPrice = (UnitPrice * (100 - Val(rsCustomer.Fields("Rebate").Value & ""))) / 100
                                UnitPrice = Rounding(UnitPrice, 0.01)
                            End If
                            dt1Row("CustomerPrice") = UnitPrice
                        Else        'Error
                            UnitPrice = 0.0
                        End If
                    Else
                        UnitPrice = 0.0
                    End If
                    tblData.Rows.Add(dt1Row)
                Next i
            Else
            End If

            ' rsCustPrce is not closed here because it was already closed once its rows were
            ' copied.
            rsSearch.Close()
            rsInfo.Close()
            rsPbsInfo.Close()
            rsCustomer.Close()
            rsProduct.Close()
            dbPBS.Close()
            ChDir(saveDir)
            If Mid(saveDir, 2, 1) = ":" Then
                ChDrive(Mid(saveDir, 1, 1))
            End If
            DataSetOut = dtsDataSet
        Catch Ex
            ' The list includes rsCustPrce, which may already be closed; CloseQuietly moves past a
            ' failing close.
            CloseQuietly(rsSearch, rsInfo, rsPbsInfo, rsCustomer, rsProduct, rsCustPrce, dbPBS)
            RestoreDirQuiet(saveDir)
            sError = Ex.Message
            dtsDataSet.DataSetName = "!" & Mid(sError, 1, 200)
            DataSetOut = dtsDataSet
        End Try
        GetProductPriceDS = DataSetOut
    End Function  'GetProductPriceDS

    ''' <summary>
    ''' Closes each recordset, query or database given, skipping one that is Nothing and going
    ''' on past one that fails to close.
    ''' </summary>
    Private Sub CloseQuietly(ByVal ParamArray items() As Object)
        ' Close is resolved at run time, which Option Strict Off in this file allows, so any
        ' object with a Close method can be passed.
        For Each item As Object In items
            Try
                If item IsNot Nothing Then item.Close()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns at once when dirPath is empty or Nothing, as when the failure came before the
    ''' directory was saved. Otherwise it changes back to that directory, also switching drive for a
    ''' path that begins with a letter and colon, and ignores any error.
    ''' </summary>
    Private Sub RestoreDirQuiet(ByVal dirPath As String)
        If Not dirPath > "" Then Return
        Try
            ChDir(dirPath)
            If Mid(dirPath, 2, 1) = ":" Then
                ChDrive(Mid(dirPath, 1, 1))
            End If
        Catch
        End Try
    End Sub

End Class
