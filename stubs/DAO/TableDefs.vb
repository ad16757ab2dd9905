' Stand-in for DAO's TableDefs, TableDef, Indexes, Index, QueryDef, Parameters and Properties,
' read from and written to the SQLite schema (Jet index N of table T is the SQLite index "T.N").
Imports Mono.Data.Sqlite

''' <summary>
''' Each collection is built from the SQLite schema when it is fetched, so TableDefs, Fields and
''' Indexes show the tables and indexes as they stand at that moment, while Indexes.Append and
''' TableDef.AddColumn write their changes to the database at once.
''' </summary>
Friend Module DAOCollections
    ''' <summary>The item of a DAO collection with this name (ignoring case); DAO's error when there is none.</summary>
    Function ByName(Of T As Class)(list As IEnumerable(Of T), name As String, nameOfItem As Func(Of T, String), Optional message As String = "Item not found in this collection.", Optional number As Integer = 3265) As T
        Dim item = list.FirstOrDefault(Function(x) String.Equals(nameOfItem(x), name, StringComparison.OrdinalIgnoreCase))
        If item Is Nothing Then Throw New DAOException(message, number)
        Return item
    End Function
End Module

Public Class TableDefs
    Implements IEnumerable
    Private ReadOnly db As Database

    Friend Sub New(db As Database)
        Me.db = db
    End Sub

    Default Public ReadOnly Property Item(Index As Object) As TableDef
        Get
            If TypeOf Index Is String Then
                Dim n = db.FindTable(CStr(Index))
                If n Is Nothing Then Throw New DAOException("Item not found in this collection.", 3265)
                Return New TableDef(db, n)
            End If
            Return New TableDef(db, db.TableNames()(CInt(Index)))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return db.TableNames().Count
        End Get
    End Property

    ''' <summary>
    ''' Does nothing, unlike DAO's Refresh; Item, Count and the enumerator already reread the table
    ''' names on every call.
    ''' </summary>
    Public Sub Refresh()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return db.TableNames().Select(Function(n) New TableDef(db, n)).ToList().GetEnumerator()
    End Function
End Class

Public Class TableDef
    Private ReadOnly db As Database
    Public ReadOnly Property Name As String

    Friend Sub New(db As Database, name As String)
        Me.db = db
        Me.Name = name
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Dim cols As New List(Of ColumnInfo)
            Recordset.LoadColumns(db, db.SchemaAlias, Name, cols)
            Return New Fields(cols.Select(Function(c) New Field(c.Name, c.JetType, c.Size))) With {.Owner = Me}
        End Get
    End Property

    Public ReadOnly Property Indexes As Indexes
        Get
            Return New Indexes(db, Name)
        End Get
    End Property

    Public Function CreateField(Optional Name As Object = Nothing, Optional Type As Object = Nothing, Optional Size As Object = Nothing) As Field
        Return New Field(If(IsNothing(Name), "", CStr(Name)), If(IsNumeric(Type), CInt(Type), 10), If(IsNumeric(Size), CInt(Size), 0))
    End Function

    Public Function CreateIndex(Optional Name As Object = Nothing) As Index
        Return New Index With {.Name = If(IsNothing(Name), "", CStr(Name))}
    End Function

    Friend Sub AddColumn(f As Field)
        db.Exec("ALTER TABLE """ & db.SchemaAlias & """.""" & Name & """ ADD COLUMN """ & f.Name & """ " & JetSql.DeclaredType(f.Type, f.Size))
    End Sub
End Class

Public Class Indexes
    Implements IEnumerable
    Private ReadOnly db As Database
    Private ReadOnly table As String
    Private ReadOnly list As New List(Of Index)

    Friend Sub New(db As Database, table As String)
        Me.db = db
        Me.table = table
        Using cmd As New SqliteCommand("SELECT name, sql FROM """ & db.SchemaAlias & """.sqlite_master WHERE type='index' AND tbl_name = @t AND name LIKE @p ORDER BY rowid", db.Engine.Conn)
            cmd.Parameters.AddWithValue("@t", table)
            cmd.Parameters.AddWithValue("@p", table & ".%")
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim full = r.GetString(0)
                    Dim ix As New Index With {.Name = full.Substring(table.Length + 1)}
                    ix.Unique = Convert.ToString(r(1)).StartsWith("CREATE UNIQUE", StringComparison.OrdinalIgnoreCase)
                    list.Add(ix)
                End While
            End Using
        End Using
        For Each ix In list
            ix.Fields = New Fields(Recordset.IndexColumns(db, table, ix.Name).Select(Function(c) New Field(c, 10, 0)))
        Next
    End Sub

    Default Public ReadOnly Property Item(Index As Object) As Index
        Get
            If TypeOf Index Is String Then Return ByName(list, CStr(Index), Function(x) x.Name)
            Return list(CInt(Index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property

    Public Sub Append(obj As Object)
        Dim ix = DirectCast(obj, Index)
        Dim cols = String.Join(", ", DirectCast(ix.Fields, IEnumerable).Cast(Of Field)().Select(Function(f) """" & f.Name & """"))
        ' Only Unique and Primary shape the index here, and a primary index becomes just a unique
        ' one; Required and IgnoreNulls are ignored, unlike DAO, which applies them.
        db.Exec("CREATE " & If(ix.Unique OrElse ix.Primary, "UNIQUE ", "") & "INDEX """ & db.SchemaAlias & """.""" & table & "." & ix.Name & """ ON """ & table & """ (" & cols & ")")
        list.Add(ix)
    End Sub

    Public Sub Refresh()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class

Public Class Index
    Public Property Name As String = ""
    Public Property Primary As Boolean
    Public Property Unique As Boolean
    Public Property Required As Boolean
    Public Property IgnoreNulls As Boolean
    Public Property Fields As Object = New Fields(New List(Of Field))

    Public Function CreateField(Optional Name As Object = Nothing, Optional Type As Object = Nothing, Optional Size As Object = Nothing) As Field
        Return New Field(If(IsNothing(Name), "", CStr(Name)), 10, 0)
    End Function
End Class

Public Class QueryDef
    Private ReadOnly db As Database
    Private mSql As String
    Private mParameters As Parameters

    Friend Sub New(db As Database, sql As String)
        Me.db = db
        Me.SQL = sql
    End Sub

    Public Property SQL As String
        Get
            Return mSql
        End Get
        Set(value As String)
            mSql = value
            mParameters = New Parameters(JetSql.ParameterNames(value))
        End Set
    End Property

    Public ReadOnly Property Parameters As Parameters
        Get
            Return mParameters
        End Get
    End Property

    ''' <summary>
    ''' Type, Options and LockEdit are ignored in this stub, whereas DAO uses them to choose the
    ''' kind of recordset and its locking.
    ''' </summary>
    Public Function OpenRecordset(Optional Type As Object = Nothing, Optional Options As Object = Nothing, Optional LockEdit As Object = Nothing) As Recordset
        Return New Recordset(db, mSql, mParameters.Values())
    End Function

    ''' <summary>
    ''' Options is ignored here, so flags such as dbFailOnError have none of the effect they have in
    ''' DAO.
    ''' </summary>
    Public Sub Execute(Optional Options As Object = Nothing)
        For Each stmt In JetSql.Translate(db, mSql, mParameters.Values()).Statements
            Using cmd As New SqliteCommand(stmt, db.Engine.Conn)
                For Each kv In mParameters.Values()
                    cmd.Parameters.AddWithValue("@" & kv.Key, JetTypes.ToStore(kv.Value, 0))
                Next
                JetSql.Run(cmd)
            End Using
        Next
    End Sub

    Public Sub Close()
    End Sub
End Class

Public Class Parameter
    Public Property Name As String
    Public Property Value As Object
End Class

Public Class Parameters
    Implements IEnumerable
    Private ReadOnly list As New List(Of Parameter)

    Friend Sub New(names As IEnumerable(Of String))
        list.AddRange(names.Select(Function(n) New Parameter With {.Name = n}))
    End Sub

    Default Public ReadOnly Property Item(Index As Object) As Parameter
        Get
            If TypeOf Index Is String Then Return ByName(list, CStr(Index), Function(x) x.Name)
            Return list(CInt(Index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property

    Friend Function Values() As Dictionary(Of String, Object)
        Return list.ToDictionary(Function(p) p.Name, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class

Public Class [Property]
    Public ReadOnly Property Name As String
    Public Property Value As Object

    Friend Sub New(name As String, value As Object)
        Me.Name = name
        Me.Value = value
    End Sub
End Class

Public Class Properties
    Implements IEnumerable
    Private ReadOnly list As List(Of [Property])

    Friend Sub New(items As IEnumerable(Of [Property]))
        list = items.ToList()
    End Sub

    Default Public ReadOnly Property Item(Index As Object) As [Property]
        Get
            If TypeOf Index Is String Then Return ByName(list, CStr(Index), Function(x) x.Name, "Property not found.", 3270)
            Return list(CInt(Index))
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class
