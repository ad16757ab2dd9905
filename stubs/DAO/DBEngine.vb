' Stand-in for DAO's DBEngine and Database (the Jet engine), over SQLite.
' A Jet file X.Mdb is an SQLite file of that name. Every database opened from one DBEngine is
' attached to the engine's single SQLite connection, so SQL may reach across files and one
' transaction covers them all, as Jet's workspace transactions do.
Imports Mono.Data.Sqlite

Public Class DAOException
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(message As String, Optional number As Integer = 3000)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class DBEngine
    Friend Conn As SqliteConnection
    Friend ReadOnly Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend TransLevel As Integer

    Public Function OpenDatabase(Name As String, Optional Options As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Connect As Object = Nothing) As Database
        Dim path = JetFiles.Resolve(Name)
        If path Is Nothing OrElse Not IO.File.Exists(path) Then Throw New DAOException("Could not find file '" & Name & "'.", 3024)
        Return New Database(Me, path, Attach(path))
    End Function

    Public Function CreateDatabase(Name As String, Optional Locale As Object = Nothing, Optional Options As Object = Nothing) As Database
        Dim path = JetFiles.Resolve(Name, True)
        If IO.File.Exists(path) Then Throw New DAOException("Database already exists.", 3204)
        Return New Database(Me, path, Attach(path))
    End Function

    ''' <summary>
    ''' RepairDatabase here only runs SQLite's integrity check and throws 3049 if it fails, while
    ''' DAO's RepairDatabase tries to repair the file.
    ''' </summary>
    Public Sub RepairDatabase(Name As String)
        Dim db = OpenDatabase(Name)
        Using cmd As New SqliteCommand("PRAGMA """ & db.SchemaAlias & """.integrity_check", Conn)
            Dim answer = Convert.ToString(cmd.ExecuteScalar())
            If answer <> "ok" Then Throw New DAOException("The database '" & Name & "' is damaged and could not be repaired: " & answer, 3049)
        End Using
    End Sub

    ''' <summary>
    ''' Idle does nothing in this stub, whereas DAO's Idle lets the engine finish pending work and
    ''' release read locks.
    ''' </summary>
    Public Sub Idle(Optional Action As Object = Nothing)
    End Sub

    Public Sub BeginTrans()
        If TransLevel = 0 Then
            ' Attach the neighbours of the open files now: SQLite cannot attach inside a transaction.
            For Each p In Aliases.Keys.ToList()
                For Each f In IO.Directory.GetFiles(IO.Path.GetDirectoryName(p))
                    If f.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then
                        Try
                            Attach(f)
                        Catch ex As SqliteException
                        End Try
                    End If
                Next
            Next
            Exec("BEGIN")
        Else
            Exec("SAVEPOINT t" & TransLevel)
        End If
        TransLevel += 1
    End Sub

    Public Sub CommitTrans(Optional [Option] As Object = Nothing)
        If TransLevel = 0 Then Throw New DAOException("Commit or Rollback without BeginTrans.", 3034)
        TransLevel -= 1
        Exec(If(TransLevel = 0, "COMMIT", "RELEASE t" & TransLevel))
    End Sub

    Public Sub Rollback()
        If TransLevel = 0 Then Throw New DAOException("Commit or Rollback without BeginTrans.", 3034)
        TransLevel -= 1
        If TransLevel = 0 Then
            Exec("ROLLBACK")
        Else
            Exec("ROLLBACK TO t" & TransLevel)
            Exec("RELEASE t" & TransLevel)
        End If
    End Sub

    Friend Sub Exec(sql As String)
        Using cmd As New SqliteCommand(sql, Conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Attaches a file to the engine's connection once and returns its schema name.</summary>
    Friend Function Attach(path As String) As String
        If Conn Is Nothing Then
            JetFunctions.Register()
            Conn = New SqliteConnection("Data Source=:memory:")
            Conn.Open()
            Exec("PRAGMA busy_timeout = 3000")
        End If
        Dim a As String = Nothing
        If Aliases.TryGetValue(path, a) Then Return a
        Dim baseName = New String(IO.Path.GetFileNameWithoutExtension(path).ToLowerInvariant().Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c).ToArray())
        a = If(baseName = "", "db", baseName)
        Dim n = 1
        While Aliases.ContainsValue(a) OrElse a = "main" OrElse a = "temp"
            n += 1
            a = baseName & n
        End While
        Using cmd As New SqliteCommand("ATTACH DATABASE @p AS """ & a & """", Conn)
            cmd.Parameters.AddWithValue("@p", path)
            cmd.ExecuteNonQuery()
        End Using
        Aliases(path) = a
        Return a
    End Function
End Class

Public Class Database
    Friend ReadOnly Engine As DBEngine
    Friend ReadOnly Path As String
    Friend ReadOnly SchemaAlias As String
    Private mTableDefs As TableDefs

    Friend Sub New(engine As DBEngine, path As String, schemaAlias As String)
        Me.Engine = engine
        Me.Path = path
        Me.SchemaAlias = schemaAlias
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Path
        End Get
    End Property

    ''' <summary>
    ''' Type, Options and LockEdit are ignored, so any DAO recordset type requested is opened the
    ''' same way.
    ''' </summary>
    Public Function OpenRecordset(Name As String, Optional Type As Object = Nothing, Optional Options As Object = Nothing, Optional LockEdit As Object = Nothing) As Recordset
        Dim t = FindTable(Name)
        If t IsNot Nothing Then Return New Recordset(Me, t)
        Return New Recordset(Me, Name, Nothing)
    End Function

    Public Function OpenTable(Name As String, Optional Options As Object = Nothing) As Recordset
        Return OpenRecordset(Name)
    End Function

    Public Function CreateDynaset(Source As String, Optional Options As Object = Nothing) As Recordset
        Return OpenRecordset(Source)
    End Function

    Public Function CreateSnapshot(Source As String, Optional Options As Object = Nothing) As Recordset
        Return OpenRecordset(Source)
    End Function

    Public Sub Execute(Query As String, Optional Options As Object = Nothing)
        For Each stmt In JetSql.Translate(Me, Query, Nothing).Statements
            Using cmd As New SqliteCommand(stmt, Engine.Conn)
                JetSql.Run(cmd)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' The name is ignored, so no QueryDef is saved in the file, unlike DAO, which stores a named
    ''' QueryDef in the database.
    ''' </summary>
    Public Function CreateQueryDef(Optional Name As String = "", Optional SQLText As String = "") As QueryDef
        Return New QueryDef(Me, SQLText)
    End Function

    Public ReadOnly Property TableDefs As TableDefs
        Get
            If mTableDefs Is Nothing Then mTableDefs = New TableDefs(Me)
            Return mTableDefs
        End Get
    End Property

    Public ReadOnly Property Properties As Properties
        Get
            ' Version is always "4.0" here, while DAO reports the Jet format of the file actually
            ' opened.
            Return New Properties({New [Property]("Name", Path), New [Property]("Version", "4.0")})
        End Get
    End Property

    ''' <summary>
    ''' Close does nothing in this stub, unlike DAO, where it closes the database and its open
    ''' recordsets.
    ''' </summary>
    Public Sub Close()
    End Sub

    Friend Sub Exec(sql As String)
        Engine.Exec(sql)
    End Sub

    ''' <summary>The table's own name in this file (matched case-insensitively), or Nothing.</summary>
    Friend Function FindTable(name As String) As String
        Dim n = Trim(name)
        If n.StartsWith("[") AndAlso n.EndsWith("]") Then n = n.Substring(1, n.Length - 2)
        If n = "" OrElse n.IndexOfAny({" "c, "("c, ","c}) >= 0 Then Return Nothing
        Return TableNames().FirstOrDefault(Function(t) String.Equals(t, n, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Function TableNames() As List(Of String)
        Dim names As New List(Of String)
        Using cmd As New SqliteCommand("SELECT name FROM """ & SchemaAlias & """.sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite_%' ORDER BY rowid", Engine.Conn)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    names.Add(r.GetString(0))
                End While
            End Using
        End Using
        Return names
    End Function
End Class

''' <summary>Finds Jet file names on Linux: '\' is a separator and names match case-insensitively.</summary>
Friend Module JetFiles
    Function Resolve(name As String, Optional forCreate As Boolean = False) As String
        Dim p = name.Replace("\", "/")
        While p.Contains("//")
            p = p.Replace("//", "/")
        End While
        If Not p.StartsWith("/") Then p = IO.Path.Combine(Environment.CurrentDirectory, p)
        Dim found = Find(p)
        If found Is Nothing AndAlso IO.Path.GetExtension(p) = "" Then found = Find(p & ".mdb")
        If found Is Nothing AndAlso forCreate Then
            Dim dir = Find(IO.Path.GetDirectoryName(p))
            If dir IsNot Nothing Then Return IO.Path.Combine(dir, IO.Path.GetFileName(p))
        End If
        Return If(found, If(forCreate, p, Nothing))
    End Function

    ''' <summary>The existing path whose parts equal p's, ignoring case; Nothing if none.</summary>
    Function Find(p As String) As String
        If IO.File.Exists(p) OrElse IO.Directory.Exists(p) Then Return IO.Path.GetFullPath(p)
        Dim cur = "/"
        For Each part In p.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            If part = "." Then Continue For
            If part = ".." Then
                cur = If(IO.Path.GetDirectoryName(cur), "/")
                Continue For
            End If
            Dim nextPath = IO.Path.Combine(cur, part)
            If Not (IO.File.Exists(nextPath) OrElse IO.Directory.Exists(nextPath)) Then
                If Not IO.Directory.Exists(cur) Then Return Nothing
                nextPath = IO.Directory.GetFileSystemEntries(cur).FirstOrDefault(Function(e) String.Equals(IO.Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase))
                If nextPath Is Nothing Then Return Nothing
            End If
            cur = nextPath
        Next
        Return cur
    End Function
End Module
