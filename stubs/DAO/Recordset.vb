' Stand-in for DAO's Recordset, Fields and Field, over SQLite.
' A table recordset (OpenRecordset on a table name) walks the table in the order of its current
' Index and Seeks on it, as Jet's table-type recordsets do; any other source is run as Jet SQL and
' gives a dynaset, which is edited in place when it reads a single table.
Imports Mono.Data.Sqlite

''' <summary>
''' Keeps a recordset's rows in a list read when it opens, while table recordsets reread rowids and
''' index keys on MoveFirst, MoveLast, Seek and Update. AddNew and Edit buffer values in an array
''' that Update writes, and Fields and Field expose the columns.
''' </summary>
Public Enum RecordsetTypeEnum
    dbOpenTable = 1
    dbOpenDynaset = 2
    dbOpenSnapshot = 4
    dbOpenForwardOnly = 8
End Enum

''' <summary>
''' DAO's DataTypeEnum has more members, among them dbLongBinary (11), the code FromDeclared gives
''' BLOB columns, and dbBigInt, dbDecimal and dbGUID.
''' </summary>
Public Enum DataTypeEnum
    dbBoolean = 1
    dbByte = 2
    dbInteger = 3
    dbLong = 4
    dbCurrency = 5
    dbSingle = 6
    dbDouble = 7
    dbDate = 8
    dbText = 10
    dbMemo = 12
End Enum

Friend Class ColumnInfo
    Public Name As String
    Public JetType As Integer
    Public Size As Integer
    Public IsAuto As Boolean
End Class

Public Class Recordset
    Private ReadOnly db As Database
    Private ReadOnly IsTable As Boolean
    Private ReadOnly TableName As String
    Private ReadOnly Source As String
    Friend ReadOnly Cols As New List(Of ColumnInfo)
    Private mFields As Fields
    ' Table recordsets: {rowid, key values...} in index order. Dynasets: the rows' values, rowid last.
    Private rows As New List(Of Object())
    Private pos As Integer
    Private afterDelete As Boolean
    Private current As Object()
    Private indexName As String = ""
    Private indexCols As New List(Of String)
    Private baseTable As String
    Private baseAlias As String
    Private hasRowid As Boolean
    Private editMode As Integer ' 0 none, 1 Edit, 2 AddNew
    Private buffer As Object()
    Private ReadOnly changed As New HashSet(Of Integer)
    Private mNoMatch As Boolean

    Friend Sub New(db As Database, table As String)
        Me.db = db
        IsTable = True
        TableName = table
        Source = table
        baseTable = table
        baseAlias = db.SchemaAlias
        LoadColumns(db, baseAlias, table, Cols)
        RefreshOrder()
        pos = 0
    End Sub

    Friend Sub New(db As Database, sql As String, params As Dictionary(Of String, Object))
        Me.db = db
        Source = sql
        TableName = sql
        Dim tr = JetSql.Translate(db, sql, params, True)
        Dim stmt = tr.Statements(tr.Statements.Count - 1)
        baseTable = tr.BaseTable
        baseAlias = tr.BaseAlias
        Dim declared As New List(Of Boolean)
        Using cmd As New SqliteCommand(stmt, db.Engine.Conn)
            If params IsNot Nothing Then
                For Each kv In params
                    cmd.Parameters.AddWithValue("@" & kv.Key, JetTypes.ToStore(kv.Value, 0))
                Next
            End If
            Using r = cmd.ExecuteReader()
                Dim n = r.FieldCount
                For i = 0 To n - 1
                    If r.GetName(i) = "__rowid" Then
                        hasRowid = True
                        Continue For
                    End If
                    Dim c As New ColumnInfo With {.Name = r.GetName(i)}
                    ' Jet names a repeated output column as it names an unnamed expression: Expr1 and its 3-digit position.
                    If Cols.Exists(Function(x) String.Equals(x.Name, c.Name, StringComparison.OrdinalIgnoreCase)) Then c.Name = "Expr1" & i.ToString("000")
                    JetTypes.FromDeclared(r.GetDataTypeName(i), c)
                    declared.Add(c.JetType <> 0)
                    Cols.Add(c)
                Next
                While r.Read()
                    Dim vals(n - 1) As Object
                    Dim k = 0
                    Dim rowid As Object = Nothing
                    For i = 0 To n - 1
                        Dim v = ReadRaw(r, i)
                        If r.GetName(i) = "__rowid" Then
                            rowid = v
                        Else
                            vals(k) = v
                            k += 1
                        End If
                    Next
                    If hasRowid Then vals(n - 1) = rowid
                    rows.Add(vals)
                End While
            End Using
        End Using
        For i = 0 To Cols.Count - 1
            If Cols(i).JetType = 0 Then
                Dim sample = rows.Select(Function(v) v(i)).FirstOrDefault(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v))
                Cols(i).JetType = JetTypes.FromValue(sample)
            End If
        Next
        ' A column read straight from a table takes that column's Jet type and size.
        Dim tableCols As New List(Of ColumnInfo)
        For Each t In tr.Tables
            LoadColumns(db, t(0), t(1), tableCols)
        Next
        For i = 0 To Cols.Count - 1
            Dim c = Cols(i)
            Dim tc = tableCols.FirstOrDefault(Function(x) String.Equals(x.Name, c.Name, StringComparison.OrdinalIgnoreCase))
            If tc IsNot Nothing AndAlso declared(i) Then
                c.JetType = tc.JetType
                c.Size = tc.Size
                c.IsAuto = tc.IsAuto AndAlso hasRowid
            End If
        Next
        If baseTable Is Nothing Then hasRowid = False
        pos = 0
    End Sub

    Friend Shared Function ReadRaw(r As SqliteDataReader, i As Integer) As Object
        If r.IsDBNull(i) Then Return DBNull.Value
        Try
            Return r.GetValue(i)
        Catch ex As Exception
            Return r.GetString(i)
        End Try
    End Function

    Friend Shared Sub LoadColumns(db As Database, schemaAlias As String, table As String, cols As List(Of ColumnInfo))
        Using cmd As New SqliteCommand("PRAGMA """ & schemaAlias & """.table_info(""" & table.Replace("""", """""") & """)", db.Engine.Conn)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim c As New ColumnInfo With {.Name = r("name").ToString()}
                    JetTypes.FromDeclared(r("type").ToString(), c)
                    Dim decl = r("type").ToString().ToUpperInvariant()
                    If Convert.ToInt32(r("pk")) = 1 AndAlso decl.Contains("INT") OrElse decl = "COUNTER" Then
                        c.IsAuto = True
                        c.JetType = 4
                    End If
                    cols.Add(c)
                End While
            End Using
        End Using
    End Sub

    Private ReadOnly Property QTable As String
        Get
            Return """" & baseAlias & """.""" & baseTable.Replace("""", """""") & """"
        End Get
    End Property

    ''' <summary>Reads the rowids (and index keys) of a table recordset in index order.</summary>
    Private Sub RefreshOrder()
        Dim keepRowid = CurrentRowid()
        Dim keyList = String.Join(", ", indexCols.Select(Function(c) """" & c & """"))
        Dim sql = "SELECT rowid" & If(keyList = "", "", ", " & keyList) & " FROM " & QTable & " ORDER BY " & If(keyList = "", "", keyList & ", ") & "rowid"
        rows = New List(Of Object())
        Using cmd As New SqliteCommand(sql, db.Engine.Conn)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim v(indexCols.Count) As Object
                    v(0) = r.GetValue(0)
                    For i = 1 To indexCols.Count
                        v(i) = ReadRaw(r, i)
                    Next
                    rows.Add(v)
                End While
            End Using
        End Using
        current = Nothing
        If keepRowid IsNot Nothing Then
            Dim p = rows.FindIndex(Function(v) Convert.ToInt64(v(0)) = Convert.ToInt64(keepRowid))
            If p >= 0 Then pos = p
        End If
    End Sub

    Private Function CurrentRowid() As Object
        If pos < 0 OrElse pos >= rows.Count OrElse afterDelete Then Return Nothing
        Return If(IsTable, rows(pos)(0), If(hasRowid, rows(pos)(Cols.Count), Nothing))
    End Function

    Private Function CurrentValues() As Object()
        If pos < 0 OrElse pos >= rows.Count OrElse afterDelete Then Throw New DAOException("No current record.", 3021)
        ' A DAO dynaset rereads each record by key when it becomes current, so changes made
        ' elsewhere show; here the values read at open time are returned, changed only by this
        ' recordset's own Update.
        If Not IsTable Then Return rows(pos)
        If current Is Nothing Then
            Using cmd As New SqliteCommand("SELECT * FROM " & QTable & " WHERE rowid = @r", db.Engine.Conn)
                cmd.Parameters.AddWithValue("@r", rows(pos)(0))
                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then Throw New DAOException("Record is deleted.", 3167)
                    Dim v(Cols.Count - 1) As Object
                    For i = 0 To Cols.Count - 1
                        v(i) = ReadRaw(r, i)
                    Next
                    current = v
                End Using
            End Using
        End If
        Return current
    End Function

    Friend Function GetValue(i As Integer) As Object
        Dim v = If(editMode <> 0, buffer(i), CurrentValues()(i))
        Return JetTypes.FromStore(v, Cols(i).JetType)
    End Function

    Friend Sub SetValue(i As Integer, value As Object)
        If editMode = 0 Then Throw New DAOException("Update or CancelUpdate without AddNew or Edit.", 3020)
        If TypeOf value Is Field Then value = DirectCast(value, Field).Value
        buffer(i) = JetTypes.ToStore(value, Cols(i).JetType)
        changed.Add(i)
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            If mFields Is Nothing Then mFields = New Fields(Me)
            Return mFields
        End Get
    End Property

    Default Public Property Item(Index As Object) As Object
        Get
            Return Fields(Index)
        End Get
        Set(value As Object)
            Fields(Index).Value = value
        End Set
    End Property

    Public ReadOnly Property Name As String
        Get
            Return Source
        End Get
    End Property

    Public Property Index As String
        Get
            Return indexName
        End Get
        Set(value As String)
            If Not IsTable Then Throw New DAOException("Operation is not supported for this type of object.", 3251)
            Dim colsOf = IndexColumns(db, TableName, value)
            If colsOf Is Nothing Then Throw New DAOException("'" & value & "' isn't an index in this table.", 3800)
            indexName = value
            indexCols = colsOf
            RefreshOrder()
            pos = 0
            afterDelete = False
        End Set
    End Property

    ''' <summary>The columns of Jet index N of table T, stored as the SQLite index "T.N"; Nothing if none.</summary>
    Friend Shared Function IndexColumns(db As Database, table As String, index As String) As List(Of String)
        Dim name As String = Nothing
        Using cmd As New SqliteCommand("SELECT name FROM """ & db.SchemaAlias & """.sqlite_master WHERE type='index' AND tbl_name = @t AND lower(name) = lower(@n)", db.Engine.Conn)
            cmd.Parameters.AddWithValue("@t", table)
            cmd.Parameters.AddWithValue("@n", table & "." & index)
            name = TryCast(cmd.ExecuteScalar(), String)
        End Using
        If name Is Nothing Then Return Nothing
        Dim cols As New List(Of String)
        Using cmd As New SqliteCommand("PRAGMA """ & db.SchemaAlias & """.index_info(""" & name.Replace("""", """""") & """)", db.Engine.Conn)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    cols.Add(r("name").ToString())
                End While
            End Using
        End Using
        Return cols
    End Function

    Public ReadOnly Property Indexes As Indexes
        Get
            Return New Indexes(db, TableName)
        End Get
    End Property

    Public Sub Seek(Comparison As String, Key1 As Object, Optional Key2 As Object = Nothing, Optional Key3 As Object = Nothing, Optional Key4 As Object = Nothing, Optional Key5 As Object = Nothing)
        ' DAO raises error 3019 when no Index is set; here that case gives 3251, as for a
        ' recordset that is not a table.
        If Not IsTable OrElse indexCols.Count = 0 Then Throw New DAOException("Operation is not supported for this type of object.", 3251)
        Dim given = {Key1, Key2, Key3, Key4, Key5}.Take(1 + {Key2, Key3, Key4, Key5}.TakeWhile(Function(k) k IsNot Nothing).Count()).ToList()
        Dim n = Math.Min(given.Count, indexCols.Count)
        Dim keys(n - 1) As Object
        For i = 0 To n - 1
            Dim k = given(i)
            If TypeOf k Is Field Then k = DirectCast(k, Field).Value
            Dim col = Cols.First(Function(c) String.Equals(c.Name, indexCols(i), StringComparison.OrdinalIgnoreCase))
            keys(i) = JetTypes.ToStore(k, col.JetType)
        Next
        afterDelete = False
        RefreshOrder()
        Dim cmpOf = Function(row As Object()) As Integer
                        For i = 0 To n - 1
                            Dim c = JetTypes.Compare(row(i + 1), keys(i))
                            If c <> 0 Then Return c
                        Next
                        Return 0
                    End Function
        Dim found = -1
        Select Case Trim(Comparison)
            Case "="
                found = rows.FindIndex(Function(r) cmpOf(r) = 0)
            Case ">="
                found = rows.FindIndex(Function(r) cmpOf(r) >= 0)
            Case ">"
                found = rows.FindIndex(Function(r) cmpOf(r) > 0)
            Case "<"
                found = rows.FindLastIndex(Function(r) cmpOf(r) < 0)
            Case "<="
                found = rows.FindLastIndex(Function(r) cmpOf(r) <= 0)
            Case Else
                Throw New DAOException("Invalid argument.", 3001)
        End Select
        mNoMatch = found < 0
        pos = If(found < 0, rows.Count, found)
        current = Nothing
    End Sub

    Public ReadOnly Property NoMatch As Boolean
        Get
            Return mNoMatch
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return pos >= rows.Count OrElse (afterDelete AndAlso rows.Count = 0)
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean
        Get
            Return pos < 0 OrElse rows.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' In DAO a dynaset's RecordCount counts only the records reached so far until MoveLast; here
    ''' every recordset counts all rows read when it opened, less those it deleted and plus those it
    ''' added.
    ''' </summary>
    Public ReadOnly Property RecordCount As Integer
        Get
            Return rows.Count
        End Get
    End Property

    Private Sub MoveTo(p As Integer)
        If editMode <> 0 Then CancelEdit()
        afterDelete = False
        pos = Math.Max(-1, Math.Min(p, rows.Count))
        current = Nothing
    End Sub

    Public Sub MoveFirst()
        If IsTable Then RefreshOrder()
        If rows.Count = 0 Then Throw New DAOException("No current record.", 3021)
        MoveTo(0)
    End Sub

    Public Sub MoveLast(Optional Options As Integer = 0)
        If IsTable Then RefreshOrder()
        If rows.Count = 0 Then Throw New DAOException("No current record.", 3021)
        MoveTo(rows.Count - 1)
    End Sub

    Public Sub MoveNext()
        If pos >= rows.Count Then Throw New DAOException("No current record.", 3021)
        MoveTo(pos + 1)
    End Sub

    Public Sub MovePrevious()
        If pos < 0 Then Throw New DAOException("No current record.", 3021)
        MoveTo(If(afterDelete, pos, pos - 1))
    End Sub

    Public Function GetRows(Optional NumRows As Object = Nothing) As Object
        Dim want = If(NumRows Is Nothing, 1, CInt(NumRows))
        Dim take = Math.Max(0, Math.Min(want, rows.Count - pos))
        Dim result(Cols.Count - 1, Math.Max(take, 1) - 1) As Object
        For r = 0 To take - 1
            For c = 0 To Cols.Count - 1
                result(c, r) = GetValue(c)
            Next
            MoveTo(pos + 1)
        Next
        Return result
    End Function

    Private Sub CancelEdit()
        editMode = 0
        buffer = Nothing
        changed.Clear()
    End Sub

    Public Sub CancelUpdate(Optional UpdateType As Integer = 1)
        If editMode = 0 Then Throw New DAOException("Update or CancelUpdate without AddNew or Edit.", 3020)
        CancelEdit()
    End Sub

    Public Sub AddNew()
        If IsTable = False AndAlso Not hasRowid Then Throw New DAOException("Database or object is read-only.", 3027)
        buffer = New Object(Cols.Count - 1) {}
        changed.Clear()
        For i = 0 To Cols.Count - 1
            Dim c = Cols(i)
            If c.IsAuto Then
                buffer(i) = NextAutoNumber(c.Name)
                changed.Add(i)
            ElseIf c.JetType >= 1 AndAlso c.JetType <= 7 Then
                buffer(i) = 0 ' Jet's Yes/No fields are never Null and number fields default to 0
                changed.Add(i)
            Else
                buffer(i) = DBNull.Value
            End If
        Next
        editMode = 2
    End Sub

    Private Function NextAutoNumber(col As String) As Long
        Dim sql = "SELECT max(coalesce((SELECT max(""" & col & """) FROM " & QTable & "), 0), coalesce((SELECT seq FROM """ & baseAlias & """.sqlite_sequence WHERE name = @t), 0)) + 1"
        Try
            Using cmd As New SqliteCommand(sql, db.Engine.Conn)
                cmd.Parameters.AddWithValue("@t", baseTable)
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        Catch ex As SqliteException
            Using cmd As New SqliteCommand("SELECT coalesce(max(""" & col & """), 0) + 1 FROM " & QTable, db.Engine.Conn)
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Try
    End Function

    Public Sub Edit()
        If IsTable = False AndAlso Not hasRowid Then Throw New DAOException("Database or object is read-only.", 3027)
        buffer = CType(CurrentValues().Clone(), Object())
        changed.Clear()
        editMode = 1
    End Sub

    Public Sub Update(Optional UpdateType As Integer = 1, Optional Force As Boolean = False)
        If editMode = 0 Then Throw New DAOException("Update or CancelUpdate without AddNew or Edit.", 3020)
        Dim idx = changed.OrderBy(Function(i) i).ToList()
        Using cmd As New SqliteCommand("", db.Engine.Conn)
            For Each i In idx
                cmd.Parameters.AddWithValue("@p" & i, buffer(i))
            Next
            If editMode = 2 Then
                cmd.CommandText = "INSERT INTO " & QTable & " (" & String.Join(", ", idx.Select(Function(i) """" & Cols(i).Name & """")) & ") VALUES (" & String.Join(", ", idx.Select(Function(i) "@p" & i)) & ")"
                If idx.Count = 0 Then cmd.CommandText = "INSERT INTO " & QTable & " DEFAULT VALUES"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "SELECT last_insert_rowid()"
                Dim rowid = cmd.ExecuteScalar()
                If Not IsTable Then
                    Dim v(Cols.Count) As Object
                    Array.Copy(buffer, v, Cols.Count)
                    v(Cols.Count) = rowid
                    rows.Add(v)
                End If
            ElseIf idx.Count > 0 Then
                cmd.CommandText = "UPDATE " & QTable & " SET " & String.Join(", ", idx.Select(Function(i) """" & Cols(i).Name & """ = @p" & i)) & " WHERE rowid = @rowid"
                cmd.Parameters.AddWithValue("@rowid", CurrentRowid())
                cmd.ExecuteNonQuery()
                If Not IsTable Then Array.Copy(buffer, rows(pos), Cols.Count)
            End If
        End Using
        CancelEdit()
        If IsTable Then RefreshOrder()
    End Sub

    ''' <summary>
    ''' DAO raises error 3021 when there is no current record; here nothing checks for one, so the
    ''' DELETE gets a null rowid and removes nothing. The list entry at pos is still removed, or
    ''' RemoveAt throws when pos is out of range.
    ''' </summary>
    Public Sub Delete()
        If IsTable = False AndAlso Not hasRowid Then Throw New DAOException("Database or object is read-only.", 3027)
        Using cmd As New SqliteCommand("DELETE FROM " & QTable & " WHERE rowid = @rowid", db.Engine.Conn)
            cmd.Parameters.AddWithValue("@rowid", CurrentRowid())
            cmd.ExecuteNonQuery()
        End Using
        rows.RemoveAt(pos)
        pos -= 1
        afterDelete = True
        current = Nothing
    End Sub

    ''' <summary>
    ''' DAO's Close leaves the Recordset unusable, so later use raises error 3420; here it only
    ''' empties the row list, and the object stays usable: moves find no current record and AddNew
    ''' still writes to the table.
    ''' </summary>
    Public Sub Close()
        rows = New List(Of Object())
    End Sub
End Class

Public Class Fields
    Implements IEnumerable
    Private ReadOnly rs As Recordset
    Private ReadOnly list As List(Of Field)

    Friend Sub New(rs As Recordset)
        Me.rs = rs
        list = Enumerable.Range(0, rs.Cols.Count).Select(Function(i) New Field(rs, i)).ToList()
    End Sub

    Friend Sub New(fields As IEnumerable(Of Field))
        list = fields.ToList()
    End Sub

    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            If TypeOf Index Is String Then Return ByName(list, CStr(Index), Function(x) x.Name)
            Dim i = CInt(Index)
            If i < 0 OrElse i >= list.Count Then Throw New DAOException("Item not found in this collection.", 3265)
            Return list(i)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property

    Friend Owner As TableDef

    Public Sub Append(obj As Object)
        Dim f = DirectCast(obj, Field)
        If Owner IsNot Nothing Then Owner.AddColumn(f)
        list.Add(f)
    End Sub

    ''' <summary>
    ''' DAO's Refresh rereads the collection from the database; here it does nothing.
    ''' </summary>
    Public Sub Refresh()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class

Public Class Field
    Implements IConvertible
    Private ReadOnly rs As Recordset
    Private ReadOnly ord As Integer
    Private mName As String
    Private mType As Integer = 10
    Private mSize As Integer

    Public Sub New()
    End Sub

    Friend Sub New(rs As Recordset, ord As Integer)
        Me.rs = rs
        Me.ord = ord
    End Sub

    Friend Sub New(name As String, type As Integer, size As Integer)
        mName = name
        mType = type
        mSize = size
    End Sub

    Public Property Name As String
        Get
            Return If(rs Is Nothing, mName, rs.Cols(ord).Name)
        End Get
        Set(value As String)
            mName = value
        End Set
    End Property

    Public Property Type As Short
        Get
            Return CShort(If(rs Is Nothing, mType, rs.Cols(ord).JetType))
        End Get
        Set(value As Short)
            mType = value
        End Set
    End Property

    Public Property Size As Integer
        Get
            If rs IsNot Nothing Then Return rs.Cols(ord).Size
            Return mSize
        End Get
        Set(value As Integer)
            mSize = value
        End Set
    End Property

    Public Property Value As Object
        Get
            If rs Is Nothing Then Return DBNull.Value
            Return rs.GetValue(ord)
        End Get
        Set(v As Object)
            rs.SetValue(ord, v)
        End Set
    End Property

    ''' <summary>Jet keeps a field's Description only where one was set; the SQLite schema holds none.</summary>
    Public ReadOnly Property Properties As Properties
        Get
            ' DAO's Field has many more properties, such as Attributes, Required and DefaultValue;
            ' here only these three are given.
            Return New Properties({New [Property]("Name", Name), New [Property]("Type", Type), New [Property]("Size", Size)})
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Convert.ToString(Value)
    End Function

    ' A Field compared late-bound (rs!Name = True) compares its Value, DAO's default member.
    Public Shared Operator =(a As Field, b As Object) As Object
        Return CompilerServices.Operators.CompareObjectEqual(a.Value, b, False)
    End Operator
    Public Shared Operator <>(a As Field, b As Object) As Object
        Return CompilerServices.Operators.CompareObjectNotEqual(a.Value, b, False)
    End Operator
    Public Shared Operator <(a As Field, b As Object) As Object
        Return CompilerServices.Operators.CompareObjectLess(a.Value, b, False)
    End Operator
    Public Shared Operator >(a As Field, b As Object) As Object
        Return CompilerServices.Operators.CompareObjectGreater(a.Value, b, False)
    End Operator

    Private Function ValueOrNothing() As Object
        Dim x = Value
        Return If(IsDBNull(x), Nothing, x)
    End Function

    Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
        Dim x = Value
        If IsDBNull(x) OrElse x Is Nothing Then Return TypeCode.DBNull
        Return Convert.GetTypeCode(x)
    End Function
    Public Function ToBoolean(p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
        Return Convert.ToBoolean(ValueOrNothing(), p)
    End Function
    Public Function ToChar(p As IFormatProvider) As Char Implements IConvertible.ToChar
        Return Convert.ToChar(ValueOrNothing(), p)
    End Function
    Public Function ToSByte(p As IFormatProvider) As SByte Implements IConvertible.ToSByte
        Return Convert.ToSByte(ValueOrNothing(), p)
    End Function
    Public Function ToByte(p As IFormatProvider) As Byte Implements IConvertible.ToByte
        Return Convert.ToByte(ValueOrNothing(), p)
    End Function
    Public Function ToInt16(p As IFormatProvider) As Short Implements IConvertible.ToInt16
        Return Convert.ToInt16(ValueOrNothing(), p)
    End Function
    Public Function ToUInt16(p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
        Return Convert.ToUInt16(ValueOrNothing(), p)
    End Function
    Public Function ToInt32(p As IFormatProvider) As Integer Implements IConvertible.ToInt32
        Return Convert.ToInt32(ValueOrNothing(), p)
    End Function
    Public Function ToUInt32(p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
        Return Convert.ToUInt32(ValueOrNothing(), p)
    End Function
    Public Function ToInt64(p As IFormatProvider) As Long Implements IConvertible.ToInt64
        Return Convert.ToInt64(ValueOrNothing(), p)
    End Function
    Public Function ToUInt64(p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
        Return Convert.ToUInt64(ValueOrNothing(), p)
    End Function
    Public Function ToSingle(p As IFormatProvider) As Single Implements IConvertible.ToSingle
        Return Convert.ToSingle(ValueOrNothing(), p)
    End Function
    Public Function ToDouble(p As IFormatProvider) As Double Implements IConvertible.ToDouble
        Return Convert.ToDouble(ValueOrNothing(), p)
    End Function
    Public Function ToDecimal(p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
        Return Convert.ToDecimal(ValueOrNothing(), p)
    End Function
    Public Function ToDateTime(p As IFormatProvider) As Date Implements IConvertible.ToDateTime
        Return Convert.ToDateTime(ValueOrNothing(), p)
    End Function
    Public Function ToString1(p As IFormatProvider) As String Implements IConvertible.ToString
        Return Convert.ToString(ValueOrNothing(), p)
    End Function
    Public Function ToType(t As Type, p As IFormatProvider) As Object Implements IConvertible.ToType
        Return Convert.ChangeType(ValueOrNothing(), t, p)
    End Function
End Class
