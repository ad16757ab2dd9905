Imports System.IO

Partial Public Class PeachDB

    ''' <summary>
    ''' Writes the string and a line break to FleName, replacing any existing file. Any failure,
    ''' such as a bad path, is swallowed, so the caller gets no sign of it.
    ''' </summary>
    Private Sub StoreOrder(ByVal ds As String, ByVal FleName As String)
        Try
            Dim writer As StreamWriter = New StreamWriter(FleName)
            writer.WriteLine(ds)
            writer.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tries Update up to five times. A failure at counts 0 to 3 waits through Delay and tries
    ''' again. A failure at count 4 stores its message in errorMessage and returns False.
    ''' errorMessage is cleared first, so a caller that reads it after False sees only this call's
    ''' error. UpdateUID tests the result against False and builds its exception text from
    ''' errorMessage.
    ''' </summary>
    Private Function UpdateRec(ByVal tbl As DAO.Recordset)
        Dim x As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Update(1, False)
                Return True
            Catch ex As Exception
                If x > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If
            End Try
            x += 1
        Loop
    End Function

    ''' <summary>
    ''' Same five-attempt retry and errorMessage handling as UpdateRec, applied to AddNew.
    ''' </summary>
    Private Function AddNewRec(ByVal tbl As DAO.Recordset)
        Dim x As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If x > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If
            End Try
            x += 1
        Loop
    End Function

    ''' <summary>
    ''' Same retry pattern as UpdateRec, applied to Edit. UpdateUID calls this before changing a
    ''' field and UpdateRec afterwards, and the change is saved only if both succeed.
    ''' </summary>
    Private Function EditRec(ByVal tbl As DAO.Recordset)
        Dim x As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If x > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If
            End Try
            x += 1
        Loop
    End Function

    ''' <summary>
    ''' Same five-attempt retry and errorMessage handling as UpdateRec, applied to Delete on the
    ''' current record.
    ''' </summary>
    Private Function DeleteRec(ByVal tbl As DAO.Recordset)
        Dim x As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If x > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                End If
            End Try
            x += 1
        Loop
    End Function

    ''' <summary>
    ''' Spins until the rounded whole-second value of the time of day changes. Each wait lasts at
    ''' most about one second, and it can be much shorter if the call starts just before the
    ''' boundary. At midnight the value drops to zero, which still differs, so the loop ends.
    ''' </summary>
    Private Sub Delay()
        Dim sec As Integer = CInt(Now.TimeOfDay.TotalSeconds)
        Do While sec = CInt(Now.TimeOfDay.TotalSeconds)

        Loop
    End Sub


    ''' <summary>
    ''' Trims the value, then swaps characters in place one position at a time: underscore becomes
    ''' hyphen, vertical bar becomes colon and a null character becomes a space. The length after
    ''' trimming never changes. For example, " a_b|c " gives "a-b:c".
    ''' </summary>
    Private Function dxtrim(ByVal fld As String) As String
        fld = Trim(fld)
        For iTmp = 1 To Len(fld)
            If Mid(fld, iTmp, 1) = "_" Then
                Mid(fld, iTmp, 1) = "-"
            End If
            If Mid(fld, iTmp, 1) = "|" Then
                Mid(fld, iTmp, 1) = ":"
            End If
            If Mid(fld, iTmp, 1) = Chr(0) Then
                Mid(fld, iTmp, 1) = " "
            End If
        Next

        dxtrim = fld
    End Function

#Region "DB variables descriptions"
    ''' <summary>
    ''' Builds a dataset named dsInfo with one table, Info. It holds one row per field of the first
    ''' BusInfo record, giving the field's name, whether it is a Yes/No field, its value and its
    ''' Description property. The database is opened non-exclusive and read-only. Any failure is
    ''' swallowed and the dataset is returned as far as it was built, so a caller sees missing rows
    ''' rather than an error.
    ''' </summary>
    Public Function GetInfoFields(ByVal db As String) As DataSet
        Dim DBEngine As New DAO.DBEngine
        Dim ds As New DataSet
        Dim dbs As DAO.Database = Nothing
        Dim rst As DAO.Recordset = Nothing
        Try
            dbs = DBEngine.OpenDatabase(db, False, True, ";pwd=PASSWORD_PLACEHOLDER;")
            Dim str_dsname As String
            str_dsname = "dsInfo"
            ds = New DataSet(str_dsname)

            Dim dt As New DataTable("Info")

            Dim dc4 As DataColumn = dt.Columns.Add("TableName", Type.GetType("System.String"))
            Dim dc1 As DataColumn = dt.Columns.Add("FieldName", Type.GetType("System.String"))
            Dim dc2 As DataColumn = dt.Columns.Add("Boolean", Type.GetType("System.Boolean"))
            Dim dc3 As DataColumn = dt.Columns.Add("Description", Type.GetType("System.String"))
            Dim dc5 As DataColumn = dt.Columns.Add("Filter", Type.GetType("System.String"))

            Dim dc6 As DataColumn = dt.Columns.Add("TextValue", Type.GetType("System.String"))
            Dim dc7 As DataColumn = dt.Columns.Add("BooleanValue", Type.GetType("System.Boolean"))

            ds.Tables.Add(dt)

            Dim descr As String = ""
            rst = dbs.OpenRecordset("BusInfo")
            Dim RecCount As Integer = 0
            ' Only the first record is read, and an empty BusInfo gives an Info table with no
            ' rows.
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                For Each fld As DAO.Field In rst.Fields
                    Dim dr As DataRow = dt.NewRow()
                    dr("TableName") = "Info"
                    dr("FieldName") = fld.Name
                    ' Yes/No fields put their value in BooleanValue and all other fields in
                    ' TextValue, leaving the other column null, so a reader picks the column by
                    ' the Boolean flag.
                    If fld.Type = DAO.DataTypeEnum.dbBoolean Then
                        dr("Boolean") = True
                        dr("BooleanValue") = fld.Value
                        dr("TextValue") = DBNull.Value
                    Else
                        dr("Boolean") = False
                        dr("TextValue") = fld.Value
                        dr("BooleanValue") = DBNull.Value
                    End If
                    Try
                        ' The Description property is split at vertical bars: "Company name|Text"
                        ' gives Description "Company name" and Filter "Text", and any text after a
                        ' second bar is dropped. A field without the property throws here, and the
                        ' catch leaves Description and Filter null while the row is still added
                        ' below.
                        descr = fld.Properties("Description").Value
                        Dim splitparams() As String = descr.Split("|"c)
                        dr("Description") = splitparams(0)
                        If splitparams.Length > 1 Then
                            dr("Filter") = splitparams(1)
                        Else
                            dr("Filter") = DBNull.Value
                        End If
                    Catch ex As Exception
                        descr = ""
                    End Try
                    dt.Rows.Add(dr)
                Next
            Else

            End If
            rst.Close()
            dbs.Close()
            GetInfoFields = ds
        Catch ex As Exception

            ' CloseQuietly skips whichever of rst and dbs is still Nothing. If the failure came
            ' before the named dataset was created, the empty default DataSet is returned.
            Dim msg As String = ex.Message
            CloseQuietly(rst, dbs)
            GetInfoFields = ds
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Runs SrchSQL read-only against the database at db and copies the whole result into one table
    ''' named SrchTbl. That table sits in a dataset named dsPBS followed by the record count. Date
    ''' fields become DateTime columns, field types 4 to 7 become Double, Yes/No becomes Boolean and
    ''' every other type becomes String. On any failure the exception is swallowed and the dataset
    ''' is returned as built so far.
    ''' </summary>
    Public Function GetDS(ByVal SrchSQL As String, ByVal db As String, ByVal SrchTbl As String) As System.Data.DataSet

        Dim DBEngine As New DAO.DBEngine
        Dim ds As New DataSet
        Dim dc4 As DataColumn
        Dim dc3 As DataColumn
        Dim dc2 As DataColumn
        Dim dc1 As DataColumn

        Dim tblMsg As DataTable = New DataTable("ServerMessage")
        dc1 = New DataColumn("Success", GetType(Boolean))
        dc2 = New DataColumn("Note", GetType(String))
        dc3 = New DataColumn("SQL", GetType(String))
        dc4 = New DataColumn("Records", GetType(Integer))

        Dim dbs As DAO.Database = Nothing
        Dim rst As DAO.Recordset = Nothing
        Try
            Dim tblData As DataTable

            dbs = DBEngine.OpenDatabase(db, , True, "")
            rst = dbs.OpenRecordset(SrchSQL)

            If rst.RecordCount > 0 Then
                ' DAO's RecordCount counts only the records visited so far. Moving to the last
                ' record makes it the full count used in the name, so 12 records give "dsPBS12".
                rst.MoveLast(0)
                rst.MoveFirst()
            End If
            Dim str_dsname As String
            str_dsname = "dsPBS" & rst.RecordCount.ToString
            ds = New DataSet(str_dsname)

            tblData = New DataTable(SrchTbl)

            For Each fld As DAO.Field In rst.Fields
                Dim fldType As Integer
                Dim fldName As String
                fldType = fld.Type
                fldName = fld.Name
                Dim dctmp As System.Data.DataColumn
                dctmp = New DataColumn(fldName)
                dctmp.DataType = Type.GetType("System.String")

                ''' 8 is a date field type in Access
                If rst.Fields(fldName).Type = DAO.DataTypeEnum.dbDate Then
                    dctmp.DataType = Type.GetType("System.DateTime")
                    '''    4 is single, 5 is Double, 6 is Currency, 7 is Floating Point (JET 4.0)
                ElseIf rst.Fields(fldName).Type = 4 Or rst.Fields(fldName).Type = 5 Or rst.Fields(fldName).Type = 6 Or rst.Fields(fldName).Type = 7 Then
                    dctmp.DataType = Type.GetType("System.Double")
                ElseIf rst.Fields(fldName).Type = DAO.DataTypeEnum.dbBoolean Then
                    dctmp.DataType = Type.GetType("System.Boolean")
                End If

                dctmp.ColumnName = fldName
                tblData.Columns.Add(dctmp)

            Next
            ds.Tables.Add(tblData)
            Dim cnt As Integer = 0
            ' Each record becomes one row filled by field name, so values line up with the columns
            ' built above whatever their order.
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                Do While Not rst.EOF
                    cnt += 1
                    Dim drr As DataRow = tblData.NewRow()
                    For Each fld As DAO.Field In rst.Fields
                        Dim fldName As String
                        fldName = fld.Name
                        drr(fldName) = rst.Fields(fldName).Value
                    Next
                    tblData.Rows.Add(drr)
                    rst.MoveNext()
                Loop
            Else

            End If

            rst.Close()
            dbs.Close()
            GetDS = ds
        Catch ex As Exception

            ' The message is not passed on. CloseQuietly skips whichever of rst and dbs was never
            ' opened.
            Dim msg As String = ex.Message
            CloseQuietly(rst, dbs)
            GetDS = ds
        End Try
    End Function

    ''' <summary>
    ''' Works like GetDS, except a search record is kept only when its related record in PBSTable
    ''' has PBSField equal to PBSValue. The related record is found by seeking PBSTable's PBSIndex
    ''' index with the value of the search field of the same name. The SQL must therefore return
    ''' such a field, and the PBSTable recordset must support Seek. Records with no related record
    ''' are dropped.
    ''' </summary>
    Public Function GetDSFilter(ByVal SrchSQL As String, ByVal db As String, ByVal SrchTbl As String, ByVal PBSTable As String, ByVal PBSIndex As String, ByVal PBSField As String, ByVal PBSValue As String) As System.Data.DataSet

        Dim DBEngine As New DAO.DBEngine
        Dim ds As New DataSet
        Dim dc4 As DataColumn
        Dim dc3 As DataColumn
        Dim dc2 As DataColumn
        Dim dc1 As DataColumn

        Dim tblMsg As DataTable = New DataTable("ServerMessage")
        dc1 = New DataColumn("Success", GetType(Boolean))
        dc2 = New DataColumn("Note", GetType(String))
        dc3 = New DataColumn("SQL", GetType(String))
        dc4 = New DataColumn("Records", GetType(Integer))

        Dim dbs As DAO.Database = Nothing
        Dim rst As DAO.Recordset = Nothing
        Dim rstIdx As DAO.Recordset = Nothing
        Try
            Dim tblData As DataTable

            dbs = DBEngine.OpenDatabase(db, , True, "")
            rst = dbs.OpenRecordset(SrchSQL)
            rstIdx = dbs.OpenRecordset(PBSTable)
            rstIdx.Index = PBSIndex

            If rst.RecordCount > 0 Then
                rst.MoveLast(0)
                rst.MoveFirst()
            End If
            Dim str_dsname As String
            ' The name carries the count of all searched records, not of the kept ones: 10
            ' searched and 3 kept give "dsPBS10" with 3 rows.
            str_dsname = "dsPBS" & rst.RecordCount.ToString
            ds = New DataSet(str_dsname)

            tblData = New DataTable(SrchTbl)

            For Each fld As DAO.Field In rst.Fields
                Dim fldType As Integer
                Dim fldName As String
                fldType = fld.Type
                fldName = fld.Name
                Dim dctmp As System.Data.DataColumn
                dctmp = New DataColumn(fldName)
                dctmp.DataType = Type.GetType("System.String")

                ''' 8 is a date field type in Access
                If rst.Fields(fldName).Type = DAO.DataTypeEnum.dbDate Then
                    dctmp.DataType = Type.GetType("System.DateTime")
                    '''    4 is single, 5 is Double, 6 is Currency, 7 is Floating Point (JET 4.0)
                ElseIf rst.Fields(fldName).Type = 4 Or rst.Fields(fldName).Type = 5 Or rst.Fields(fldName).Type = 6 Or rst.Fields(fldName).Type = 7 Then
                    dctmp.DataType = Type.GetType("System.Double")
                ElseIf rst.Fields(fldName).Type = DAO.DataTypeEnum.dbBoolean Then
                    dctmp.DataType = Type.GetType("System.Boolean")
                End If

                dctmp.ColumnName = fldName
                tblData.Columns.Add(dctmp)

            Next
            ds.Tables.Add(tblData)
            Dim cnt As Integer = 0
            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                Do While Not rst.EOF
                    rstIdx.Seek("=", rst.Fields(PBSIndex))

                    If Not rstIdx.NoMatch Then
                        ' Appending an empty string turns a null field into an empty one. The
                        ' comparison ignores case and outer spaces, so " abc " matches "ABC", and
                        ' a blank PBSValue matches a null field.
                        If UCase(Trim(rstIdx.Fields(PBSField).Value & "")) = UCase(Trim(PBSValue)) Then
                            cnt += 1
                            Dim drr As DataRow = tblData.NewRow()
                            For Each fld As DAO.Field In rst.Fields
                                Dim fldName As String
                                fldName = fld.Name
                                drr(fldName) = rst.Fields(fldName).Value
                            Next
                            tblData.Rows.Add(drr)
                        End If
                    End If
                    rst.MoveNext()
                Loop
            Else

            End If

            rst.Close()
            dbs.Close()
            GetDSFilter = ds
        Catch ex As Exception

            Dim msg As String = ex.Message
            ' rstIdx is closed here along with rst and dbs, skipping any that was not yet opened.
            CloseQuietly(rstIdx, rst, dbs)
            GetDSFilter = ds
        End Try
    End Function
End Class
