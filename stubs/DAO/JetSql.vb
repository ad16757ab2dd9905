' Stand-in for the Jet SQL engine: translates the Jet SQL the code sends into SQLite SQL
' (#dates#, &, IIf/IsNull/Val/Year/Month/Left, True/False, Like with * and ?, TOP n, DELETE *,
' UPDATE and DELETE over joins, SELECT INTO, INSERT ... SELECT by name, PARAMETERS, Jet DDL, and tables in other files named
' by a "file." prefix or an IN clause, found beside the current folder).
Imports System.Globalization
Imports System.Text
Imports Mono.Data.Sqlite

''' <summary>
''' Jet SQL is turned into SQLite SQL here, and SQLite runs it, not Jet. Translate tokenizes the
''' text, drops any PARAMETERS header, and hands the tokens to a routine for each statement kind.
''' Emit rewrites the tokens and records each table it meets in the shared Ctx. Run executes the
''' result, and the Jet functions the queries call are registered with SQLite as scalar functions.
''' </summary>
Friend Class TranslateResult
    Public Statements As New List(Of String)
    Public BaseAlias As String
    Public BaseTable As String
    Public Tables As New List(Of String())
End Class

Friend Module JetSql
    Private Enum TokKind
        Str
        Word
        Brk
        DateLit
        Num
        Sym
    End Enum

    Private Class Tok
        Public Kind As TokKind
        Public Text As String
        Public Space As Boolean
        Public Function Is_(word As String) As Boolean
            Return Kind = TokKind.Word AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
        End Function
        Public Function IsSym(s As String) As Boolean
            Return Kind = TokKind.Sym AndAlso Text = s
        End Function
    End Class

    Private ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "IN", "IS", "NULL", "LIKE", "AS", "ON", "JOIN", "INNER", "LEFT", "RIGHT",
        "OUTER", "CROSS", "BY", "ASC", "DESC", "UPDATE", "SET", "INSERT", "INTO", "VALUES", "DELETE", "DISTINCT", "TOP", "HAVING",
        "UNION", "ALL", "EXISTS", "BETWEEN", "CASE", "WHEN", "THEN", "ELSE", "END", "CREATE", "TABLE", "INDEX", "UNIQUE", "ALTER",
        "ADD", "COLUMN", "DROP", "PRIMARY", "KEY", "CONSTRAINT", "TRUE", "FALSE", "DISTINCTROW"}
    Private ReadOnly ClauseEnd As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "WHERE", "GROUP", "ORDER", "HAVING", "ON", "SET", "UNION", "VALUES", "SELECT", "INNER", "LEFT", "RIGHT", "JOIN", "OUTER", "CROSS"}
    Private ReadOnly Aggregates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"count", "sum", "avg", "min", "max", "first", "last"}
    ''' <summary>
    ''' Jet's First and Last return the value from the first or last record of each group, but here
    ''' they become min and max. Nz becomes coalesce, which SQLite rejects with a single argument,
    ''' while Jet's Nz accepts one.
    ''' </summary>
    Private ReadOnly FunctionNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"isnull", "jetisnull"}, {"left", "jetleft"}, {"right", "jetright"}, {"mid", "jetmid"}, {"nz", "coalesce"},
        {"ucase", "upper"}, {"lcase", "lower"}, {"len", "length"}, {"first", "min"}, {"last", "max"}}

    Private Class Ctx
        Public Db As Database
        Public Params As ICollection(Of String)
        Public Limit As String
        Public Tables As New List(Of String()) ' {alias, table, reference name}
    End Class

    ''' <summary>
    ''' Only the names are collected and the declared types are never read. Jet converts each
    ''' parameter value to its declared type; here the value is bound as it is given.
    ''' </summary>
    Function ParameterNames(sql As String) As List(Of String)
        Dim names As New List(Of String)
        Dim toks = Tokenize(sql)
        If toks.Count = 0 OrElse Not toks(0).Is_("PARAMETERS") Then Return names
        Dim expectName = True
        Dim depth = 0
        For i = 1 To toks.Count - 1
            Dim t = toks(i)
            If t.IsSym(";") Then Exit For
            If t.IsSym("(") Then depth += 1
            If t.IsSym(")") Then depth -= 1
            If expectName AndAlso (t.Kind = TokKind.Word OrElse t.Kind = TokKind.Brk) Then
                names.Add(t.Text)
                expectName = False
            ElseIf t.IsSym(",") AndAlso depth = 0 Then
                expectName = True
            End If
        Next
        Return names
    End Function

    Function Translate(db As Database, sql As String, params As Dictionary(Of String, Object), Optional forRecordset As Boolean = False) As TranslateResult
        Dim toks = Tokenize(sql)
        If toks.Count > 0 AndAlso toks(0).Is_("PARAMETERS") Then
            Dim semi = toks.FindIndex(Function(t) t.IsSym(";"))
            toks = toks.Skip(semi + 1).ToList()
        End If
        While toks.Count > 0 AndAlso toks(toks.Count - 1).IsSym(";")
            toks.RemoveAt(toks.Count - 1)
        End While
        Dim ctx As New Ctx With {.Db = db, .Params = If(params Is Nothing, New List(Of String), CType(params.Keys, ICollection(Of String)))}
        Dim res As New TranslateResult
        If toks.Count = 0 Then Throw New DAOException("Invalid SQL statement.", 3129)
        Select Case toks(0).Text.ToUpperInvariant()
            ' A TRANSFORM statement is passed through unchanged, and SQLite has no TRANSFORM or
            ' PIVOT. A crosstab query that Jet would run is therefore rejected by SQLite.
            Case "SELECT", "TRANSFORM", "("
                TranslateSelect(toks, ctx, res, forRecordset)
            Case "UPDATE"
                res.Statements.Add(TranslateUpdate(toks, ctx))
            Case "DELETE"
                res.Statements.Add(TranslateDelete(toks, ctx))
            Case "CREATE", "ALTER", "DROP"
                res.Statements.AddRange(TranslateDdl(toks, ctx))
            Case "INSERT"
                res.Statements.Add(TranslateInsert(toks, ctx))
            Case Else
                res.Statements.Add(Emit(toks, 0, toks.Count, ctx) & LimitClause(ctx))
        End Select
        Return res
    End Function

    Private Function LimitClause(ctx As Ctx) As String
        Return If(ctx.Limit Is Nothing, "", " LIMIT " & ctx.Limit)
    End Function

    Private Sub TranslateSelect(toks As List(Of Tok), ctx As Ctx, res As TranslateResult, forRecordset As Boolean)
        Dim into = FindTop(toks, "INTO", 0)
        Dim from = FindTop(toks, "FROM", 0)
        If into > 0 AndAlso (from < 0 OrElse into < from) Then
            ' SELECT list INTO target [IN file] FROM ...: the new table takes the source's definition where it is a plain copy.
            Dim targetSql = Emit(toks, into, from, ctx)
            Dim target = ctx.Tables(ctx.Tables.Count - 1)
            ctx.Tables.Clear()
            Dim rest = Emit(toks, from, toks.Count, ctx)
            Dim selectList = Emit(toks, 1, into, ctx)
            Dim src = If(ctx.Tables.Count = 1, ctx.Tables(0), Nothing)
            Dim srcSql As String = Nothing
            If src IsNot Nothing Then
                Using cmd As New SqliteCommand("SELECT sql FROM """ & src(0) & """.sqlite_master WHERE type='table' AND name = @t COLLATE NOCASE", ctx.Db.Engine.Conn)
                    cmd.Parameters.AddWithValue("@t", src(1))
                    srcSql = TryCast(cmd.ExecuteScalar(), String)
                End Using
            End If
            If srcSql IsNot Nothing AndAlso selectList.EndsWith("*") Then
                Dim paren = srcSql.IndexOf("("c)
                res.Statements.Add("CREATE TABLE """ & target(0) & """.""" & target(1) & """ " & srcSql.Substring(paren))
                res.Statements.Add("INSERT INTO """ & target(0) & """.""" & target(1) & """ SELECT " & selectList & " " & rest & LimitClause(ctx))
            Else
                res.Statements.Add("CREATE TABLE """ & target(0) & """.""" & target(1) & """ AS SELECT " & selectList & " " & rest & LimitClause(ctx))
            End If
            Return
        End If
        Dim sql = Emit(toks, 0, toks.Count, ctx) & LimitClause(ctx)
        res.Tables.AddRange(ctx.Tables)
        Dim simple = forRecordset AndAlso ctx.Tables.Count = 1 AndAlso from > 0 AndAlso
            Not toks.Any(Function(t) t.Is_("JOIN") OrElse t.Is_("GROUP") OrElse t.Is_("DISTINCT") OrElse t.Is_("UNION")) AndAlso
            Not toks.Where(Function(t, i) i + 1 < toks.Count AndAlso toks(i + 1).IsSym("(") AndAlso Aggregates.Contains(t.Text) AndAlso t.Kind = TokKind.Word).Any()
        If simple Then
            res.BaseAlias = ctx.Tables(0)(0)
            res.BaseTable = ctx.Tables(0)(1)
            sql = "SELECT """ & ctx.Tables(0)(2) & """.rowid AS ""__rowid"", " & sql.Substring("SELECT ".Length)
        End If
        res.Statements.Add(sql)
    End Sub

    ''' <summary>INSERT INTO t SELECT ... with no column list: Jet appends by the output names, SQLite by position, so the names become the list.</summary>
    Private Function TranslateInsert(toks As List(Of Tok), ctx As Ctx) As String
        Dim sel = FindTop(toks, "SELECT", 0)
        If sel < 1 OrElse toks(sel - 1).IsSym(")") Then Return Emit(toks, 0, toks.Count, ctx) & LimitClause(ctx)
        Dim first = sel + 1
        If toks(first).Is_("DISTINCT") OrElse toks(first).Is_("DISTINCTROW") Then first += 1
        If toks(first).Is_("TOP") Then first += 2
        Dim from = FindTop(toks, "FROM", sel)
        Dim items = SplitTop(toks, first, If(from < 0, toks.Count, from))
        If items.Any(Function(p) toks(p(2) - 1).IsSym("*")) Then Return Emit(toks, 0, toks.Count, ctx) & LimitClause(ctx)
        Dim names = items.Select(Function(p) """" & toks(p(2) - 1).Text & """")
        Return Emit(toks, 0, sel, ctx) & " (" & String.Join(", ", names) & ") " & Emit(toks, sel, toks.Count, ctx) & LimitClause(ctx)
    End Function

    Private Function TranslateUpdate(toks As List(Of Tok), ctx As Ctx) As String
        Dim setAt = FindTop(toks, "SET", 0)
        Dim whereAt = FindTop(toks, "WHERE", setAt)
        If whereAt < 0 Then whereAt = toks.Count
        Dim assigns = SplitTop(toks, setAt + 1, whereAt)
        Dim values = SetValues(toks, assigns)
        Dim hasJoin = toks.Take(setAt).Any(Function(t) t.Is_("JOIN"))
        If Not hasJoin Then
            Dim sb As New StringBuilder("UPDATE ")
            ctx.Tables.Clear()
            sb.Append(EmitTables(toks, 1, setAt, ctx)).Append(" SET ")
            sb.Append(String.Join(", ", assigns.Select(Function(a, k) """" & Target(toks, a).Text & """ = " & Emit(values(k), 0, values(k).Count, ctx))))
            If whereAt < toks.Count Then sb.Append(" ").Append(Emit(toks, whereAt, toks.Count, ctx))
            Return sb.ToString()
        End If
        ' UPDATE a JOIN b ON ... SET ... WHERE ...: each value is read through the join for the row being updated.
        ctx.Tables.Clear()
        Dim fromSql = "FROM " & EmitTables(toks, 1, setAt, ctx)
        Dim qualifier = TargetQualifier(toks, assigns(0))
        Dim tgt = ctx.Tables.FirstOrDefault(Function(t) qualifier IsNot Nothing AndAlso String.Equals(t(2), qualifier, StringComparison.OrdinalIgnoreCase))
        If tgt Is Nothing Then tgt = ctx.Tables(0)
        Dim whereSql = If(whereAt < toks.Count, " " & Emit(toks, whereAt, toks.Count, ctx), "")
        Dim rowMatch = If(whereSql = "", " WHERE ", " WHERE (" & Emit(toks, whereAt + 1, toks.Count, ctx) & ") AND ") & """" & tgt(2) & """.rowid = ""__u"".rowid"
        ' Jet updates a target row once for each row it joins, in turn: round @__n (see Run) takes the row's n+1th joined row.
        Dim nth = " ORDER BY " & String.Join(", ", ctx.Tables.Select(Function(t) """" & t(2) & """.rowid")) & " LIMIT 1 OFFSET @__n"
        Dim sets = assigns.Select(Function(a, k) """" & Target(toks, a).Text & """ = (SELECT " & Emit(values(k), 0, values(k).Count, ctx) & " " & fromSql & rowMatch & nth & ")")
        Return "UPDATE """ & tgt(0) & """.""" & tgt(1) & """ AS ""__u"" SET " & String.Join(", ", sets) &
            " WHERE ""__u"".rowid IN (SELECT """ & tgt(2) & """.rowid " & fromSql & whereSql & " GROUP BY """ & tgt(2) & """.rowid HAVING count(*) > @__n)"
    End Function

    ''' <summary>Runs a translated statement; an UPDATE over a join runs a round for each joined row until no target row has one more.</summary>
    Public Sub Run(cmd As SqliteCommand)
        If Not cmd.CommandText.Contains("@__n") Then
            cmd.ExecuteNonQuery()
            Return
        End If
        Dim round = cmd.Parameters.AddWithValue("@__n", 0)
        While cmd.ExecuteNonQuery() > 0
            round.Value = CInt(round.Value) + 1
        End While
    End Sub

    ''' <summary>The value of each SET item as tokens. Jet applies the items left to right, so a field set by an
    ''' earlier item is read as that item's value.</summary>
    Private Function SetValues(toks As List(Of Tok), assigns As List(Of Integer())) As List(Of List(Of Tok))
        Dim values As New List(Of List(Of Tok))
        For Each a In assigns
            Dim v As New List(Of Tok)
            For i = a(1) + 1 To a(2) - 1
                Dim t = toks(i)
                Dim qualifier = If(i - 2 > a(1) AndAlso toks(i - 1).IsSym("."), toks(i - 2).Text, Nothing)
                Dim j = Enumerable.Range(0, values.Count).Where(Function(x) (t.Kind = TokKind.Word OrElse t.Kind = TokKind.Brk) AndAlso
                    String.Equals(t.Text, Target(toks, assigns(x)).Text, StringComparison.OrdinalIgnoreCase) AndAlso
                    (qualifier Is Nothing OrElse TargetQualifier(toks, assigns(x)) Is Nothing OrElse String.Equals(qualifier, TargetQualifier(toks, assigns(x)), StringComparison.OrdinalIgnoreCase))).DefaultIfEmpty(-1).Last()
                If j < 0 Then
                    v.Add(t)
                Else
                    If qualifier IsNot Nothing Then v.RemoveRange(v.Count - 2, 2)
                    v.Add(New Tok With {.Kind = TokKind.Sym, .Text = "("})
                    v.AddRange(values(j))
                    v.Add(New Tok With {.Kind = TokKind.Sym, .Text = ")"})
                End If
            Next
            values.Add(v)
        Next
        Return values
    End Function

    Private Function TranslateDelete(toks As List(Of Tok), ctx As Ctx) As String
        Dim fromAt = FindTop(toks, "FROM", 0)
        Dim qualifier As String = Nothing
        If fromAt > 2 AndAlso (toks(1).Kind = TokKind.Word OrElse toks(1).Kind = TokKind.Brk) Then qualifier = toks(1).Text
        Dim whereAt = FindTop(toks, "WHERE", fromAt)
        If whereAt < 0 Then whereAt = toks.Count
        ctx.Tables.Clear()
        Dim tables = EmitTables(toks, fromAt + 1, whereAt, ctx)
        Dim whereSql = If(whereAt < toks.Count, " " & Emit(toks, whereAt, toks.Count, ctx), "")
        If Not toks.Skip(fromAt).Take(whereAt - fromAt).Any(Function(t) t.Is_("JOIN")) Then Return "DELETE FROM " & tables & whereSql
        Dim tgt = ctx.Tables.FirstOrDefault(Function(t) qualifier IsNot Nothing AndAlso String.Equals(t(2), qualifier, StringComparison.OrdinalIgnoreCase))
        If tgt Is Nothing Then tgt = ctx.Tables(0)
        Return "DELETE FROM """ & tgt(0) & """.""" & tgt(1) & """ WHERE rowid IN (SELECT """ & tgt(2) & """.rowid FROM " & tables & whereSql & ")"
    End Function

    Private Function TranslateDdl(toks As List(Of Tok), ctx As Ctx) As List(Of String)
        Dim out As New List(Of String)
        Dim i = 1
        Dim unique = False
        If toks(i).Is_("UNIQUE") Then unique = True : i += 1
        Dim what = toks(i).Text.ToUpperInvariant()
        i += 1
        Dim own = ctx.Db.SchemaAlias
        If what = "TABLE" Then
            Dim name = toks(i).Text
            i += 1
            If toks(0).Is_("DROP") Then
                out.Add("DROP TABLE """ & own & """.""" & name & """")
            ElseIf toks(0).Is_("ALTER") Then
                ' ALTER TABLE t ADD [COLUMN] c type
                If toks(i).Is_("ADD") Then i += 1
                If toks(i).Is_("COLUMN") Then i += 1
                Dim col = toks(i).Text
                Dim typeToks = toks.Skip(i + 1).ToList()
                If typeToks.Any(Function(t) t.Is_("COUNTER") OrElse t.Is_("AUTOINCREMENT")) Then
                    ' The AutoNumber numbers the rows there are, and a trigger numbers each row inserted without one.
                    out.Add("ALTER TABLE """ & own & """.""" & name & """ ADD COLUMN """ & col & """ COUNTER")
                    out.Add("UPDATE """ & own & """.""" & name & """ SET """ & col & """ = rowid")
                    out.Add("CREATE TRIGGER """ & own & """.""" & name & "." & col & """ AFTER INSERT ON """ & name & """ WHEN new.""" & col & """ IS NULL BEGIN UPDATE """ & name & """ SET """ & col & """ = (SELECT coalesce(max(""" & col & """), 0) + 1 FROM """ & name & """) WHERE rowid = new.rowid; END")
                Else
                    out.Add("ALTER TABLE """ & own & """.""" & name & """ ADD COLUMN """ & col & """ " & JetDeclared(typeToks))
                End If
            Else
                ' CREATE TABLE t (col type, ..., CONSTRAINT n PRIMARY KEY (col))
                Dim defs = SplitTop(toks, i + 1, toks.Count - 1, 1)
                Dim cols As New List(Of String)
                For Each d In defs
                    Dim first = toks(d(0))
                    ' CONSTRAINT and PRIMARY KEY items are skipped, so the table gets no primary
                    ' key unless it has a COUNTER column. Jet would create the key.
                    If first.Is_("CONSTRAINT") OrElse first.Is_("PRIMARY") Then Continue For
                    Dim typeToks = toks.Skip(d(0) + 1).Take(d(2) - d(0) - 1).ToList()
                    If typeToks.Any(Function(t) t.Is_("COUNTER") OrElse t.Is_("AUTOINCREMENT")) Then
                        cols.Add("""" & first.Text & """ INTEGER PRIMARY KEY AUTOINCREMENT")
                    Else
                        cols.Add("""" & first.Text & """ " & JetDeclared(typeToks))
                    End If
                Next
                out.Add("CREATE TABLE """ & own & """.""" & name & """ (" & String.Join(", ", cols) & ")")
            End If
        ElseIf what = "INDEX" Then
            Dim name = toks(i).Text
            Dim onAt = toks.FindIndex(Function(t) t.Is_("ON"))
            Dim table = If(toks(0).Is_("DROP") AndAlso onAt < 0, "", toks(onAt + 1).Text)
            If toks(0).Is_("DROP") Then
                out.Add("DROP INDEX """ & own & """.""" & table & "." & name & """")
            Else
                Dim open = toks.FindIndex(onAt, Function(t) t.IsSym("("))
                Dim close = toks.FindIndex(open, Function(t) t.IsSym(")"))
                Dim cols = toks.Skip(open + 1).Take(close - open - 1).Where(Function(t) t.Kind = TokKind.Word OrElse t.Kind = TokKind.Brk).Where(Function(t) Not t.Is_("ASC") AndAlso Not t.Is_("DESC")).Select(Function(t) """" & t.Text & """")
                ' WITH PRIMARY only makes the index unique. Jet makes that index the table's
                ' primary key.
                Dim primary = toks.Skip(close).Any(Function(t) t.Is_("PRIMARY"))
                out.Add("CREATE " & If(unique OrElse primary, "UNIQUE ", "") & "INDEX """ & own & """.""" & table & "." & name & """ ON """ & table & """ (" & String.Join(", ", cols) & ")")
            End If
        End If
        Return out
    End Function

    Private Function JetDeclared(typeToks As List(Of Tok)) As String
        If typeToks.Count = 0 Then Return "TEXT(255) COLLATE NOCASE"
        Dim size = typeToks.FirstOrDefault(Function(t) t.Kind = TokKind.Num)
        Dim c As New ColumnInfo
        ' Only the first type token and the first number are used. Column options such as NOT NULL
        ' or DEFAULT are dropped, where Jet applies them.
        JetTypes.FromDeclared(typeToks(0).Text & If(size Is Nothing, "", "(" & size.Text & ")"), c)
        Return DeclaredType(c.JetType, c.Size)
    End Function

    ''' <summary>The SQLite column type the stand-in declares for a Jet type.</summary>
    Function DeclaredType(jetType As Integer, size As Integer) As String
        Select Case jetType
            Case 1 : Return "BOOLEAN"
            Case 2 : Return "BYTE"
            Case 3 : Return "SHORT"
            Case 4 : Return "LONG"
            Case 5 : Return "CURRENCY"
            Case 6 : Return "SINGLE"
            Case 7 : Return "DOUBLE"
            Case 8 : Return "DATETIME"
            Case 11 : Return "LONGBINARY"
            Case 12 : Return "MEMO COLLATE NOCASE"
            Case Else : Return "TEXT(" & If(size > 0, size, 255) & ") COLLATE NOCASE"
        End Select
    End Function

    ''' <summary>Splits toks(from..to-1) at top-level commas: {start, index of '=' or -1, end}.</summary>
    Private Function SplitTop(toks As List(Of Tok), from As Integer, [to] As Integer, Optional baseDepth As Integer = 0) As List(Of Integer())
        Dim parts As New List(Of Integer())
        Dim depth = 0
        Dim start = from
        Dim eq = -1
        For i = from To [to] - 1
            Dim t = toks(i)
            If t.IsSym("(") Then depth += 1
            If t.IsSym(")") Then depth -= 1
            If depth = 0 AndAlso t.IsSym("=") AndAlso eq < 0 Then eq = i
            If depth = 0 AndAlso t.IsSym(",") Then
                parts.Add({start, eq, i})
                start = i + 1
                eq = -1
            End If
        Next
        If start < [to] Then parts.Add({start, eq, [to]})
        Return parts
    End Function

    Private Function Target(toks As List(Of Tok), a As Integer()) As Tok
        Return toks(a(1) - 1)
    End Function

    Private Function TargetQualifier(toks As List(Of Tok), a As Integer()) As String
        If a(1) - a(0) >= 3 AndAlso toks(a(1) - 2).IsSym(".") Then Return toks(a(1) - 3).Text
        Return Nothing
    End Function

    Private Function FindTop(toks As List(Of Tok), word As String, from As Integer) As Integer
        Dim depth = 0
        For i = Math.Max(from, 0) To toks.Count - 1
            If toks(i).IsSym("(") Then depth += 1
            If toks(i).IsSym(")") Then depth -= 1
            If depth = 0 AndAlso toks(i).Is_(word) Then Return i
        Next
        Return -1
    End Function

    Private Function EmitTables(toks As List(Of Tok), from As Integer, [to] As Integer, ctx As Ctx) As String
        Return Emit(toks, from, [to], ctx, True)
    End Function

    ''' <summary>Writes toks(from..to-1) as SQLite SQL, qualifying each table with the schema of its file. Names in
    ''' expressions are bracketed: SQLite would read an unknown "name" as a string where Jet reports the field.</summary>
    Private Function Emit(toks As List(Of Tok), from As Integer, [to] As Integer, ctx As Ctx, Optional startInTables As Boolean = False) As String
        Dim out As New List(Of String)
        Dim expectTable = startInTables
        Dim inFrom = startInTables
        Dim i = from
        While i < [to]
            Dim t = toks(i)
            Dim nextTok = If(i + 1 < [to], toks(i + 1), Nothing)
            If expectTable AndAlso t.IsSym("(") Then
                out.Add("(")
                i += 1
                Continue While
            End If
            If expectTable AndAlso (t.Kind = TokKind.Word AndAlso Not Keywords.Contains(t.Text) OrElse t.Kind = TokKind.Brk) Then
                Dim schemaName As String = Nothing
                Dim table = t.Text
                i += 1
                If i + 1 < [to] AndAlso toks(i).IsSym(".") AndAlso (toks(i + 1).Kind = TokKind.Word OrElse toks(i + 1).Kind = TokKind.Brk) Then
                    schemaName = table
                    table = toks(i + 1).Text
                    i += 2
                End If
                Dim file As String = Nothing
                If i < [to] AndAlso toks(i).Is_("IN") AndAlso i + 1 < [to] AndAlso Not toks(i + 1).IsSym("(") Then
                    i += 1
                    If toks(i).Kind = TokKind.Str OrElse toks(i).Kind = TokKind.Brk Then
                        file = toks(i).Text
                        i += 1
                    Else
                        Dim sb As New StringBuilder(toks(i).Text)
                        i += 1
                        While i < [to] AndAlso Not toks(i).Space AndAlso (toks(i).Kind = TokKind.Word OrElse toks(i).IsSym(".") OrElse toks(i).IsSym("\") OrElse toks(i).IsSym("/") OrElse toks(i).IsSym(":") OrElse toks(i).Kind = TokKind.Num)
                            sb.Append(toks(i).Text)
                            i += 1
                        End While
                        file = sb.ToString()
                    End If
                End If
                Dim schemaAlias = ResolveSchema(ctx.Db, schemaName, file)
                Dim refName = table
                If i < [to] AndAlso toks(i).Is_("AS") Then i += 1
                Dim aliasText As String = Nothing
                If i < [to] AndAlso (toks(i).Kind = TokKind.Word AndAlso Not Keywords.Contains(toks(i).Text) AndAlso Not ClauseEnd.Contains(toks(i).Text) OrElse toks(i).Kind = TokKind.Brk) Then
                    refName = toks(i).Text
                    aliasText = " AS """ & refName & """"
                    i += 1
                End If
                out.Add("""" & schemaAlias & """.""" & table & """" & aliasText)
                ctx.Tables.Add({schemaAlias, table, refName})
                expectTable = False
                Continue While
            End If
            expectTable = False
            Select Case t.Kind
                Case TokKind.Str
                    Dim s = t.Text
                    ' Only * and ? are converted, and only in a string literal placed right after
                    ' LIKE. Jet's # (any digit) and [...] character lists pass through, and
                    ' SQLite's LIKE reads them as literal characters. A pattern given by a
                    ' parameter or an expression is not converted at all.
                    If i > from AndAlso toks(i - 1).Is_("LIKE") Then s = s.Replace("*", "%").Replace("?", "_")
                    out.Add("'" & s.Replace("'", "''") & "'")
                Case TokKind.DateLit
                    out.Add("'" & JetDate(t.Text) & "'")
                Case TokKind.Num
                    out.Add(t.Text)
                Case TokKind.Brk
                    out.Add(If(ctx.Params.Contains(t.Text), "@" & t.Text, "[" & t.Text & "]"))
                Case TokKind.Sym
                    ' Jet's & treats Null as an empty string, so "a" & Null gives "a". SQLite's ||
                    ' returns NULL when either side is NULL.
                    If t.Text = "&" Then
                        out.Add("||")
                    ElseIf t.Text = "," AndAlso inFrom Then
                        out.Add(",")
                        expectTable = True
                    Else
                        out.Add(t.Text)
                    End If
                Case TokKind.Word
                    Dim u = t.Text.ToUpperInvariant()
                    ' TOP n becomes LIMIT n, which stops at exactly n rows. With ORDER BY, Jet's
                    ' TOP also returns rows tied with the last one, so it can return more than n.
                    ' TOP n PERCENT is not handled this way.
                    If u = "TOP" AndAlso nextTok IsNot Nothing AndAlso nextTok.Kind = TokKind.Num Then
                        ctx.Limit = nextTok.Text
                        i += 2
                        Continue While
                    End If
                    If (u = "GROUP" OrElse u = "ORDER") AndAlso Not (nextTok IsNot Nothing AndAlso nextTok.Is_("BY")) Then
                        out.Add("[" & t.Text & "]")
                    ElseIf u = "TRUE" Then
                        out.Add("-1")
                    ElseIf u = "FALSE" Then
                        out.Add("0")
                    ElseIf ctx.Params.Contains(t.Text) Then
                        out.Add("@" & t.Text)
                    ElseIf nextTok IsNot Nothing AndAlso nextTok.IsSym("(") AndAlso (Not Keywords.Contains(t.Text) OrElse u = "LEFT" OrElse u = "RIGHT") Then
                        Dim fn As String = Nothing
                        out.Add(If(FunctionNames.TryGetValue(t.Text, fn), fn, t.Text.ToLowerInvariant()))
                    ElseIf Keywords.Contains(t.Text) OrElse u = "GROUP" OrElse u = "ORDER" Then
                        out.Add(u)
                        If u = "FROM" OrElse u = "JOIN" OrElse u = "UPDATE" OrElse u = "INTO" Then expectTable = True
                        If u = "FROM" Then inFrom = True
                        If u = "SELECT" Then inFrom = False
                    Else
                        out.Add("[" & t.Text & "]")
                    End If
                    If ClauseEnd.Contains(t.Text) AndAlso u <> "JOIN" Then inFrom = inFrom AndAlso (u = "INNER" OrElse u = "LEFT" OrElse u = "RIGHT" OrElse u = "OUTER" OrElse u = "CROSS")
                    If u = "JOIN" Then inFrom = True
            End Select
            i += 1
        End While
        Return String.Join(" ", out)
    End Function

    ''' <summary>The schema for a table: its own file, "name." a file in the current folder, or "IN file".</summary>
    Private Function ResolveSchema(db As Database, schemaName As String, file As String) As String
        Dim name = If(file, If(schemaName Is Nothing, Nothing, schemaName & ".mdb"))
        If name Is Nothing Then Return db.SchemaAlias
        If schemaName IsNot Nothing AndAlso db.Engine.Aliases.ContainsValue(schemaName.ToLowerInvariant()) AndAlso file Is Nothing Then
            Dim own = db.Engine.Aliases.FirstOrDefault(Function(kv) kv.Value = schemaName.ToLowerInvariant())
            If String.Equals(IO.Path.GetFileNameWithoutExtension(own.Key), schemaName, StringComparison.OrdinalIgnoreCase) Then Return own.Value
        End If
        Dim path = JetFiles.Resolve(name)
        If path Is Nothing OrElse Not IO.File.Exists(path) Then path = JetFiles.Resolve(IO.Path.Combine(IO.Path.GetDirectoryName(db.Path), name.Replace("\", "/")))
        If path Is Nothing OrElse Not IO.File.Exists(path) Then Throw New DAOException("Could not find file '" & name & "'.", 3024)
        Return db.Engine.Attach(path)
    End Function

    ''' <summary>A Jet #date# literal as the sortable text the stand-in stores; #m/d/y# is read as Jet reads it.</summary>
    Private Function JetDate(s As String) As String
        Dim d As Date
        If s.Any(Function(c) Char.IsLetter(c)) Then s = s.Replace(".", "") ' month names as a culture abbreviates them, e.g. "Dec."
        Dim us = CultureInfo.GetCultureInfo("en-US")
        If Date.TryParseExact(s.Trim(), {"M/d/yyyy", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "MM/dd/yyyy HH:mm:ss"}, us, DateTimeStyles.None, d) OrElse
           Date.TryParseExact(s.Trim(), {"d/MMM/yyyy", "dd/MMM/yyyy", "d/M/yyyy", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "d/MMM/yyyy H:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse
           Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse Date.TryParse(s, us, DateTimeStyles.None, d) Then
            Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End If
        Throw New DAOException("Syntax error in date in query expression '#" & s & "#'.", 3075)
    End Function

    Private Function Tokenize(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i = 0
        Dim space = False
        While i < sql.Length
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                space = True
                i += 1
                Continue While
            End If
            Dim t As New Tok With {.Space = space}
            space = False
            If c = "'"c OrElse c = """"c Then
                Dim sb As New StringBuilder
                i += 1
                While i < sql.Length
                    If sql(i) = c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = c Then
                            sb.Append(c)
                            i += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    sb.Append(sql(i))
                    i += 1
                End While
                i += 1
                t.Kind = TokKind.Str
                t.Text = sb.ToString()
            ElseIf c = "["c Then
                Dim e = sql.IndexOf("]"c, i)
                If e < 0 Then e = sql.Length
                t.Kind = TokKind.Brk
                t.Text = sql.Substring(i + 1, e - i - 1)
                i = e + 1
            ElseIf c = "#"c AndAlso sql.IndexOf("#"c, i + 1) > i Then
                Dim e = sql.IndexOf("#"c, i + 1)
                t.Kind = TokKind.DateLit
                t.Text = sql.Substring(i + 1, e - i - 1)
                i = e + 1
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < sql.Length AndAlso Char.IsDigit(sql(i + 1)) AndAlso (toks.Count = 0 OrElse toks(toks.Count - 1).Kind <> TokKind.Word)) Then
                Dim st = i
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                End While
                If i < sql.Length AndAlso (Char.IsLetter(sql(i)) OrElse sql(i) = "_"c) Then
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c)
                        i += 1
                    End While
                    t.Kind = TokKind.Word
                Else
                    t.Kind = TokKind.Num
                End If
                t.Text = sql.Substring(st, i - st)
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "$"c Then
                Dim st = i
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "$"c)
                    i += 1
                End While
                t.Kind = TokKind.Word
                t.Text = sql.Substring(st, i - st)
            Else
                Dim two = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                t.Kind = TokKind.Sym
                If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" OrElse two = "||" Then
                    t.Text = two
                    i += 2
                Else
                    t.Text = c
                    i += 1
                End If
            End If
            toks.Add(t)
        End While
        Return toks
    End Function
End Module

''' <summary>The Jet functions the code uses inside SQL, registered with SQLite.</summary>
Friend Module JetFunctions
    Private registered As Boolean

    Sub Register()
        If registered Then Return
        registered = True
        For Each t In {GetType(JetValFunction), GetType(JetIsNullFunction), GetType(JetYearFunction), GetType(JetMonthFunction),
                       GetType(JetDayFunction), GetType(JetLeftFunction), GetType(JetRightFunction), GetType(JetMidFunction)}
            SqliteFunction.RegisterFunction(t)
        Next
    End Sub

    Function AsDate(v As Object) As Date?
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Dim d = JetTypes.FromStore(v, 8)
        If TypeOf d Is Date Then Return CDate(d)
        Return Nothing
    End Function
End Module

<SqliteFunction(Name:="val", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetValFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return 0.0
        Return Conversion.Val(Convert.ToString(args(0), CultureInfo.InvariantCulture))
    End Function
End Class

<SqliteFunction(Name:="jetisnull", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetIsNullFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return If(args(0) Is Nothing OrElse IsDBNull(args(0)), -1, 0)
    End Function
End Class

<SqliteFunction(Name:="year", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetYearFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Dim d = JetFunctions.AsDate(args(0))
        Return If(d.HasValue, CObj(d.Value.Year), DBNull.Value)
    End Function
End Class

<SqliteFunction(Name:="month", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetMonthFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Dim d = JetFunctions.AsDate(args(0))
        Return If(d.HasValue, CObj(d.Value.Month), DBNull.Value)
    End Function
End Class

<SqliteFunction(Name:="day", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetDayFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Dim d = JetFunctions.AsDate(args(0))
        Return If(d.HasValue, CObj(d.Value.Day), DBNull.Value)
    End Function
End Class

<SqliteFunction(Name:="jetleft", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class JetLeftFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
        Return Strings.Left(Convert.ToString(args(0), CultureInfo.InvariantCulture), CInt(args(1)))
    End Function
End Class

<SqliteFunction(Name:="jetright", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class JetRightFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
        Return Strings.Right(Convert.ToString(args(0), CultureInfo.InvariantCulture), CInt(args(1)))
    End Function
End Class

''' <summary>
''' The function is registered with exactly three arguments. Jet's Mid(s, start), which omits the
''' length and returns the rest of the string, therefore fails in SQLite.
''' </summary>
<SqliteFunction(Name:="jetmid", Arguments:=3, FuncType:=FunctionType.Scalar)>
Public Class JetMidFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
        Return Strings.Mid(Convert.ToString(args(0), CultureInfo.InvariantCulture), CInt(args(1)), CInt(args(2)))
    End Function
End Class
