' Converts between ADO.NET DataSets and a delimited "dx" text, and also rewrites SQL table
' references. CreateDXFromDataSet writes each table as a header row (row count, then column names)
' followed by numbered data rows. It joins cells with "~_", rows with "~|" and tables with "~~".
' The three readers reverse this by first swapping each two-character delimiter for a single
' placeholder character and then splitting. Failures are reported in-band with a leading "!" on
' the returned string, or on the table or dataset name, and the message is kept in the shared
' errorMessage.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Net.Mail
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Partial Public Module DataAccess

    Public Function CreateDXFromDataSet(ds As DataSet) As String
        'this is for simplifying a multi-table dataset into a dx string for simple transfer over the net
        'the program that calls this knows the format of the data it is sending and in what order
        Try
            Dim t, R, c As Integer
            Dim dx, dxr As String
            dxr = ""
            For t = 0 To ds.Tables.Count - 1
                Dim dxt As String = ""
                Dim DT As DataTable = ds.Tables(t)
                ' Declaring with the count as upper bound gives count+1 slots: slot 0 is the
                ' header row, then one slot per data row. Likewise cell 0 holds the count or row
                ' number and the remaining cells hold the columns.
                Dim dxRows(DT.Rows.Count) As String
                Dim dxcells(DT.Columns.Count) As String
                Dim r1 As Integer = 0
                Dim c1 As Integer = 0
                Dim numRows As Integer = DT.Rows.Count
                Dim numCols As Integer = DT.Columns.Count
                ' For columns A,B with rows (1,x),(2,y) the table becomes
                ' "2~_A~_B~|1~_1~_x~|2~_2~_y"; with no rows it is just "0~_A~_B".
                dxcells(0) = Trim(Str(DT.Rows.Count))
                For c1 = 0 To numCols - 1
                    dxcells(c1 + 1) = DT.Columns(c1).ColumnName
                Next
                dxRows(r1) = String.Join("~_", dxcells)
                For r1 = 0 To numRows - 1
                    dxcells(0) = Trim(Str(r1 + 1))
                    For c1 = 0 To numCols - 1
                        ' Tildes inside values become hyphens, so cell data cannot form any of the
                        ' three delimiters.
                        dxcells(c1 + 1) = (DT.Rows(r1)(c1) & "").Replace("~", "-")
                    Next
                    dxRows(r1 + 1) = String.Join("~_", dxcells)
                Next
                dxt = String.Join("~|", dxRows)
                ' Only tables after the first get the separator in front, so an empty dataset
                ' yields an empty string.
                If dxr > "" Then dxr += "~~"
                dxr += dxt
            Next t
            Return dxr
        Catch ex As Exception
            errorMessage = ex.Message
            ' The "!" prefix lets callers tell an error text from data.
            Return "!" & ex.Message
        End Try
    End Function

    Public Function CreateDataTableFromDX(dx As String) As DataTable
        Dim DT As New DataTable("dt")
        Dim r, c, numCols As Integer
        Dim i, j, tcol, trow As String
        Dim a As String = Chr(149)
        Dim b As String = Chr(151)
        Dim cc As String = Chr(155)
        ' Swapping the two-character delimiters for single characters first lets each Split break
        ' on one character.
        dx = dx.Replace("~~", a) : dx = dx.Replace("~_", b) : dx = dx.Replace("~|", cc)
        Dim dxRows() As String = dx.Split(cc)
        'just the datarows here, nothing else
        Dim dxCells() As String = dxRows(0).Split(b)
        Dim dxValues() As String
        Dim DR As DataRow
        numCols = 0
        ' Header cell 0 holds the row count and is skipped; blank column names get no column, and
        ' their values are skipped below.
        For c = 1 To dxCells.Length - 1
            If dxCells(c) > "" Then
                DT.Columns.Add(dxCells(c), Type.GetType("System.String"))
                numCols += 1
            End If
        Next
        Try
            For r = 1 To dxRows.Length - 1
                dxValues = dxRows(r).Split(b)
                DR = DT.NewRow
                ' Values are matched to columns by header position and stored by name; the row
                ' number in cell 0 is ignored.
                For c = 1 To dxValues.Length - 1
                    If dxCells(c) > "" Then DR(dxCells(c)) = Trim(dxValues(c) & "")
                Next
                DT.Rows.Add(DR)
            Next
            Return DT
        Catch ex As Exception
            errorMessage = ex.Message
            ' The partly filled table is still returned, and the "!" in its name marks the
            ' failure.
            DT.TableName = "!" & Mid(errorMessage, 1, 100)
            Return DT
        End Try

    End Function

    Public Function CreateTypedDataTableFromDX(dx As String) As DataTable
        Dim DT As New DataTable("dt")
        Try
            Dim r, c As Integer
            Dim i, j, tcol, trow As String
            Dim a As String = Chr(149)
            Dim b As String = Chr(151)
            Dim cc As String = Chr(155)
            dx = dx.Replace("~~", a) : dx = dx.Replace("~_", b) : dx = dx.Replace("~|", cc)
            Dim dxRows() As String = dx.Split(cc)
            'just the datarows here, nothing else
            Dim dxCells() As String = dxRows(0).Split(b)
            ' The row after the header carries a numeric type code per column, so data rows begin
            ' at index 2.
            Dim dxTypes() As String = dxRows(1).Split(b)
            Dim DR As DataRow
            For c = 1 To dxCells.Length - 1
                ' Code 1 gives Boolean, 4 to 7 give Double, 8 gives DateTime, and any other value,
                ' including a blank, gives String.
                If Val(dxTypes(c)) = 1 Then 'true or false
                    DT.Columns.Add(dxCells(c), Type.GetType("System.Boolean"))
                ElseIf Val(dxTypes(c)) = 4 Or Val(dxTypes(c)) = 5 Or Val(dxTypes(c)) = 6 Or Val(dxTypes(c)) = 7 Then
                    DT.Columns.Add(dxCells(c), Type.GetType("System.Double")) 'decimal, currency, integer, double
                ElseIf Val(dxTypes(c)) = 8 Then
                    DT.Columns.Add(dxCells(c), Type.GetType("System.DateTime")) 'date/time
                Else
                    DT.Columns.Add(dxCells(c), Type.GetType("System.String"))
                End If
            Next
            For r = 2 To dxRows.Length - 1
                dxCells = dxRows(r).Split(b)
                DR = DT.NewRow
                For c = 1 To dxCells.Length - 1
                    If Val(dxTypes(c)) = 1 Then 'true or false
                        ' Cells are stored by position c-1 because cell 0 is the row number.
                        DR(c - 1) = fnTrue(dxCells(c))
                    ElseIf Val(dxTypes(c)) = 4 Or Val(dxTypes(c)) = 5 Or Val(dxTypes(c)) = 6 Or Val(dxTypes(c)) = 7 Then
                        ' Blank numeric cells, and date cells that IsDate rejects, are left unset,
                        ' so the column keeps DBNull rather than zero or a default date.
                        If Trim(dxCells(c)) = "" Then
                        Else
                            DR(c - 1) = Val(dxCells(c)) 'decimal, currency, integer, double
                        End If
                    ElseIf Val(dxTypes(c)) = 8 Then
                        If IsDate(dxCells(c)) Then DR(c - 1) = Convert.ToDateTime(dxCells(c)) 'date/time
                    Else
                        DR(c - 1) = Trim(dxCells(c))
                    End If
                Next
                DT.Rows.Add(DR)
            Next
            Return DT
        Catch ex As Exception
            errorMessage = ex.Message
            DT.TableName = "!" & Mid(errorMessage, 1, 100)
            Return DT
        End Try
    End Function
    Public Function CreateDataSetFromDX(dx As String) As DataSet
        Dim DS As New DataSet
        Try
            Dim r, c As Integer
            Dim i, j, trow, dxTable As String
            Dim t As Integer
            Dim a As String = Chr(149)
            Dim b As String = Chr(151)
            Dim cc As String = Chr(155)
            dx = dx.Replace("~~", a) : dx = dx.Replace("~_", b) : dx = dx.Replace("~|", cc)
            ' Each table segment is parsed like CreateDataTableFromDX, except that every header
            ' cell after the first becomes a column and the tables keep no name. An empty input
            ' gives one table with no columns and no rows.
            Dim dxTables() As String = dx.Split(a)
            For t = 0 To dxTables.Length - 1
                dxTable = dxTables(t)
                Dim DT As New DataTable
                Dim dxRows() As String = dxTable.Split(cc)
                'just the datarows here, nothing else
                Dim dxCells() As String = dxRows(0).Split(b)
                Dim dxValues() As String
                Dim DR As DataRow
                For c = 1 To dxCells.Length - 1
                    DT.Columns.Add(dxCells(c), Type.GetType("System.String"))
                Next
                For r = 1 To dxRows.Length - 1
                    dxValues = dxRows(r).Split(b)
                    DR = DT.NewRow
                    For c = 1 To dxValues.Length - 1
                        DR(dxCells(c)) = Trim(dxValues(c) & "")
                    Next
                    DT.Rows.Add(DR)
                Next
                DS.Tables.Add(DT)
            Next
            Return DS
        Catch ex As Exception
            errorMessage = ex.Message
            DS.DataSetName = "!" & Mid(errorMessage, 1, 100)
            ' Unlike the single-table readers, this one also logs the failure together with the
            ' input.
            logError("Function:createDatasetFromDX dx=" & dx, ex.Message)
            Return DS
        End Try
    End Function

    ''' <summary>
    ''' Each Replace is case-insensitive and replaces every occurrence. The inserted text is written
    ''' as given, so "SELECT * FROM PbsTrans t" becomes "SELECT * from pbo.pbstrans t".
    ''' </summary>
    Public Function sql999(sql As String) As String
        'point pbstrans and stktrans references at the pbo schema
        sql = Replace(sql, "pbs.pbstrans", "pbo.pbstrans", 1, -1, CompareMethod.Text)
        ' The from, join and parenthesis forms match only with exactly one space before the table
        ' name, and names already qualified with pbo match none of the patterns.
        sql = Replace(sql, "from pbstrans", "from pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join pbstrans", "join pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "(pbstrans ", "(pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( pbstrans ", "( pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "pbs.stktrans", "pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "from stktrans", "from pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join stktrans", "join pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "(stktrans ", "(pbo.stktrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( stktrans ", "( pbo.stktrans ", 1, -1, CompareMethod.Text)
        Return sql
    End Function

End Module
