' Stand-in for the System.Data.OleDb classes the code uses with the Jet provider (Microsoft.JET.OLEDB.4.0), which
' Mono does not have. Compiled into DraleRex as source, so it shadows the framework types; the work is handed on to
' the DAO stand-in: the file named by "data source=" is opened with DAO.DBEngine.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
        Public Shared ReadOnly Columns As New Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Public Class OleDbConnection
        Implements IDisposable
        Public Property ConnectionString As String
        Friend Db As DAO.Database
        Friend Engine As DAO.DBEngine

        Public Sub New(Optional connectionString As String = "")
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property DataSource As String
            Get
                For Each part In ConnectionString.Split(";"c)
                    Dim kv = part.Split({"="c}, 2)
                    If kv.Length = 2 AndAlso String.Equals(Trim(kv(0)), "data source", StringComparison.OrdinalIgnoreCase) Then Return Trim(kv(1))
                Next
                Return ""
            End Get
        End Property

        Public Sub Open()
            Engine = New DAO.DBEngine()
            Db = Engine.OpenDatabase(DataSource)
        End Sub

        ''' <summary>Hands on to the DAO engine's BeginTrans; the statements of every command on this connection join it.</summary>
        Public Function BeginTransaction() As OleDbTransaction
            Engine.BeginTrans()
            Return New OleDbTransaction With {.Engine = Engine}
        End Function

        Public Sub Close()
            If Db IsNot Nothing Then Db.Close()
            Db = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>Tables: TABLE_NAME, TABLE_TYPE; Columns: TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION. Restrictions: {catalog, schema, table, column/type}.</summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            Dim dt As New DataTable(schema.ToString())
            ' Only the third restriction, the table name, is used in this stub, while the OleDb
            ' provider applies the others too and its schema tables also carry columns such as
            ' TABLE_CATALOG and TABLE_SCHEMA.
            Dim tableName = If(restrictions IsNot Nothing AndAlso restrictions.Length > 2, restrictions(2), Nothing)
            dt.Columns.Add("TABLE_NAME", GetType(String))
            If schema = OleDbSchemaGuid.Tables Then
                dt.Columns.Add("TABLE_TYPE", GetType(String))
            Else
                dt.Columns.Add("COLUMN_NAME", GetType(String))
                dt.Columns.Add("ORDINAL_POSITION", GetType(Long))
            End If
            For Each td As DAO.TableDef In Db.TableDefs
                If tableName IsNot Nothing AndAlso Not String.Equals(td.Name, CStr(tableName), StringComparison.OrdinalIgnoreCase) Then Continue For
                If schema = OleDbSchemaGuid.Tables Then
                    dt.Rows.Add(td.Name, "TABLE")
                Else
                    Dim pos = 0
                    For Each f As DAO.Field In td.Fields
                        pos += 1
                        dt.Rows.Add(td.Name, f.Name, pos)
                    Next
                End If
            Next
            Return dt
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        ''' <summary>
        ''' Nothing here reads Transaction, so each statement joins whatever transaction the DAO
        ''' engine has open, whereas System.Data.OleDb throws when a command on a connection with a
        ''' pending transaction is not given that transaction.
        ''' </summary>
        Public Property Transaction As OleDbTransaction

        Public Sub New(Optional cmdText As String = "", Optional connection As OleDbConnection = Nothing)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        ''' <summary>Runs the statement through DAO's Database.Execute, which reports no count: returns -1 as OleDb does when none is known.</summary>
        Public Function ExecuteNonQuery() As Integer
            ' This stub always returns -1, unlike System.Data.OleDb, whose ExecuteNonQuery returns
            ' the number of rows an UPDATE, INSERT or DELETE affected.
            Connection.Db.Execute(CommandText)
            Return -1
        End Function

        ''' <summary>The first field of the first row, or Nothing when the query has no rows.</summary>
        Public Function ExecuteScalar() As Object
            Dim rs = Connection.Db.OpenRecordset(CommandText)
            Dim value As Object = Nothing
            If Not rs.EOF Then value = rs.Fields(0).Value
            rs.Close()
            Return value
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbTransaction
        Friend Engine As DAO.DBEngine

        Public Sub Commit()
            Engine.CommitTrans()
        End Sub

        Public Sub Rollback()
            Engine.Rollback()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Public Property SelectCommand As OleDbCommand

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        ''' <summary>Adds the rows of the query to table srcTable of ds, opening the connection for the call if it is closed.</summary>
        Public Function Fill(ds As DataSet, srcTable As String) As Integer
            Dim conn = SelectCommand.Connection
            Dim opened = conn.Db Is Nothing
            If opened Then conn.Open()
            Try
                Dim rs = conn.Db.OpenRecordset(SelectCommand.CommandText)
                Dim dt = If(ds.Tables.Contains(srcTable), ds.Tables(srcTable), ds.Tables.Add(srcTable))
                Dim cols As New List(Of DataColumn)
                For Each f As DAO.Field In rs.Fields
                    Dim name = f.Name, n = 0
                    While dt.Columns.Contains(name) AndAlso cols.Contains(dt.Columns(name))
                        n += 1
                        name = f.Name & n
                    End While
                    If Not dt.Columns.Contains(name) Then
                        Dim col = dt.Columns.Add(name, ColumnType(f.Type))
                        If (f.Type = 10 OrElse f.Type = 12) AndAlso f.Size > 0 Then col.MaxLength = f.Size
                    End If
                    cols.Add(dt.Columns(name))
                Next
                Dim count = 0
                Do While Not rs.EOF
                    Dim row = dt.NewRow()
                    For i = 0 To cols.Count - 1
                        Dim v = rs.Fields(i).Value
                        row(cols(i)) = If(v Is Nothing OrElse IsDBNull(v), DBNull.Value, If(cols(i).DataType Is GetType(Boolean), CBool(v), v))
                    Next
                    dt.Rows.Add(row)
                    count += 1
                    rs.MoveNext()
                Loop
                rs.Close()
                Return count
            Finally
                If opened Then conn.Close()
            End Try
        End Function

        Private Shared Function ColumnType(jetType As Integer) As Type
            Select Case jetType
                Case 1 : Return GetType(Boolean)
                Case 3, 4 : Return GetType(Integer)
                Case 5 : Return GetType(Decimal)
                Case 6 : Return GetType(Single)
                Case 7 : Return GetType(Double)
                Case 8 : Return GetType(DateTime)
                Case 10, 12 : Return GetType(String)
                Case Else : Return GetType(Object)
            End Select
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
