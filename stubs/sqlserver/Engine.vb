' SQL Server stand-in (not SQL Server): the T-SQL side. Each database is one SQLite file in the
' data folder; the T-SQL that autosendtoserver sends is rewritten for SQLite and run there.
' It covers the statement shapes the program sends, not T-SQL in general.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>An error that goes back to the client as an ERROR token.</summary>
Public Class SqlServerError
    Inherits Exception
    Public ReadOnly Property Number As Integer
    ''' <summary>Results of the statements of the batch that ran before the failing one.</summary>
    Public Property Completed As New List(Of StatementResult)
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class ResultColumn
    Public Name As String
    ''' <summary>"bit", "int", "float", "datetime", "nvarchar" or "varbinary".</summary>
    Public Type As String
End Class

Public Class StatementResult
    ''' <summary>Nothing when the statement returns no result set.</summary>
    Public Columns As List(Of ResultColumn)
    ''' <summary>Values: DBNull.Value, Boolean, Long, Double, DateTime, String or Byte().</summary>
    Public Rows As New List(Of Object())
    ''' <summary>Rows affected, for DONE; -1 when no count applies.</summary>
    Public Count As Integer = -1
End Class

''' <summary>One token of T-SQL text.</summary>
Friend Class Tok
    ''' <summary>w word, i quoted name, s string, n number, p @parameter, o other, N a.b.c name.</summary>
    Public Kind As Char
    Public Text As String
    ''' <summary>Word or name without quotes, string value, lower-cased parameter name.</summary>
    Public Value As String
    Public Parts As List(Of String)
    ''' <summary>White space or a comment comes before it.</summary>
    Public Spaced As Boolean

    Public Function IsWord(w As String) As Boolean
        Return Kind = "w"c AndAlso String.Equals(Value, w, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The name's parts (one for a plain word or quoted name).</summary>
    Public Function NameParts() As List(Of String)
        If Kind = "N"c Then Return Parts
        Return New List(Of String) From {Value}
    End Function
End Class

''' <summary>A table source in a FROM clause.</summary>
Friend Class FromItem
    Public Name As Tok
    Public AliasName As String
    Public Function Exposed() As String
        Return If(AliasName, Name.NameParts().Last())
    End Function
End Class

''' <summary>One client connection's state.</summary>
Public Class Session
    Private Shared createLock As New Object
    Private Const DateFormat = "yyyy-MM-dd HH:mm:ss.fff"
    Private Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "on", "left", "right", "inner", "outer", "full", "cross", "join", "where", "with", "option",
        "group", "order", "union", "set", "from", "select", "as"}

    Private folder As String
    Private schema As String
    Private loginDb As String
    Private conn As SqliteConnection
    Private dbName As String
    Private attached As New Dictionary(Of String, String)
    Private fmtOnly As Boolean
    Private pars As Dictionary(Of String, Object)
    Private usedPars As HashSet(Of String)

    Public Sub New(dataFolder As String, schemaFile As String, loginDatabase As String)
        folder = dataFolder
        schema = schemaFile
        Directory.CreateDirectory(folder)
        loginDb = If(String.IsNullOrEmpty(loginDatabase), "master", loginDatabase)
        Reset()
    End Sub

    ''' <summary>The session's current database.</summary>
    Public ReadOnly Property Database As String
        Get
            Return dbName
        End Get
    End Property

    ''' <summary>Back to the login database (reset-connection flag).</summary>
    Public Sub Reset()
        fmtOnly = False
        BulkTable = Nothing
        If conn Is Nothing OrElse Not SameDb(loginDb, dbName) Then UseDatabase(loginDb)
    End Sub

    ''' <summary>The table named by the last "insert bulk t (...)" batch.</summary>
    Public Property BulkTable As String

    Public Sub Close()
        If conn IsNot Nothing Then conn.Dispose()
        conn = Nothing
    End Sub

    ' ---- database files ----

    ''' <summary>The SQLite file of a database: its name lower-cased, odd characters as _.</summary>
    Private Function FileFor(db As String) As String
        Dim sb As New StringBuilder
        For Each ch In db.ToLowerInvariant()
            sb.Append(If(Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "-"c, ch, "_"c))
        Next
        If sb.Length = 0 Then sb.Append("master")
        Return Path.Combine(folder, sb.ToString() & ".db")
    End Function

    Private Function SameDb(a As String, b As String) As Boolean
        Return FileFor(a) = FileFor(b)
    End Function

    ''' <summary>Creates a database that has no file yet: master gets sys.servers, the others the schema.</summary>
    Private Sub EnsureDatabase(db As String)
        Dim file = FileFor(db)
        SyncLock createLock
            If IO.File.Exists(file) Then Return
            Dim ddl As String
            If SameDb(db, "master") Then
                ' Master holds only a sys_servers table here, where SQL Server's master carries
                ' its full set of system catalog views.
                ddl = "CREATE TABLE sys_servers (SERVER_ID integer PRIMARY KEY, name nvarchar(128) NOT NULL, data_source nvarchar(4000));"
            Else
                ' A database with no file is built from the schema file on first use, so an
                ' unknown database name only fails when that file is missing. SQL Server raises
                ' error 911 for any database that does not exist.
                If Not IO.File.Exists(schema) Then Throw New SqlServerError(911, "Database '" & db & "' does not exist and the schema file '" & schema & "' is missing.")
                ddl = IO.File.ReadAllText(schema)
            End If
            Dim tmp = file & ".new"
            IO.File.Delete(tmp)
            Using c As New SqliteConnection(ConnString(tmp))
                c.Open()
                Using cmd = c.CreateCommand()
                    cmd.CommandText = "PRAGMA journal_mode=WAL; BEGIN; " & ddl & vbLf & "; COMMIT;"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            IO.File.Move(tmp, file)
        End SyncLock
    End Sub

    Private Shared Function ConnString(file As String) As String
        Dim b As New SqliteConnectionStringBuilder With {.DataSource = file, .Pooling = False, .DefaultTimeout = 60}
        Return b.ToString()
    End Function

    Private Function OpenDb(db As String) As SqliteConnection
        EnsureDatabase(db)
        Dim c As New SqliteConnection(ConnString(FileFor(db)))
        c.Open()
        Using cmd = c.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=60000"
            cmd.ExecuteNonQuery()
        End Using
        Return c
    End Function

    Private Sub UseDatabase(name As String)
        Dim c = OpenDb(name)
        If conn IsNot Nothing Then conn.Dispose()
        conn = c
        attached.Clear()
        dbName = name
    End Sub

    ''' <summary>The SQLite schema prefix ("" or "att1.") for a database, attaching it when needed.</summary>
    Private Function SchemaOf(db As String) As String
        If db = "" OrElse SameDb(db, dbName) Then Return ""
        Dim key = FileFor(db)
        If Not attached.ContainsKey(key) Then
            EnsureDatabase(db)
            Dim a = "att" & (attached.Count + 1)
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "ATTACH DATABASE @f AS " & a
                cmd.Parameters.AddWithValue("@f", key)
                cmd.ExecuteNonQuery()
            End Using
            attached(key) = a
        End If
        Return attached(key) & "."
    End Function

    ''' <summary>Runs a query on master (sys.servers).</summary>
    Private Function OnMaster(sql As String, ParamArray args() As Object) As Object
        Using c = OpenDb("master"), cmd = c.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@a" & i, If(args(i), DBNull.Value))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function ServerExists(name As String) As Boolean
        Return OnMaster("SELECT count(*) FROM sys_servers WHERE name = @a0 COLLATE NOCASE", name) > 0
    End Function

    ' ---- batches ----

    ''' <summary>Runs a batch. Parameter names keep their @, matched without regard to case.
    ''' Throws SqlServerError at the first failing statement.</summary>
    Public Function Execute(sql As String, parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        pars = New Dictionary(Of String, Object)
        If parameters IsNot Nothing Then
            For Each kv In parameters
                Dim k = kv.Key.ToLowerInvariant()
                If Not k.StartsWith("@") Then k = "@" & k
                pars(k) = kv.Value
            Next
        End If
        Dim stmts = SplitStatements(DropOption(MergeNames(Tokenize(sql))))
        For Each st In stmts
            Try
                Dim r = RunStatement(st)
                If r IsNot Nothing Then results.Add(r)
            Catch ex As SqlServerError
                ex.Completed = results
                Throw
            Catch ex As SqliteException
                Dim e = MapError(ex)
                e.Completed = results
                Throw e
            End Try
        Next
        Return results
    End Function

    Private Function RunStatement(st As List(Of Tok)) As StatementResult
        usedPars = New HashSet(Of String)
        Dim first = If(st(0).Kind = "w"c, st(0).Value.ToUpperInvariant(), "")
        Select Case first
            Case "SET"
                ' Only FMTONLY changes anything; IDENTITY_INSERT, NOCOUNT etc. are no-ops.
                If st.Count >= 3 AndAlso st(1).IsWord("FMTONLY") Then fmtOnly = st(2).IsWord("ON")
                Return Nothing
            ' CHECKPOINT and DBCC do nothing here and return no result. SQL Server writes dirty
            ' pages to disk for CHECKPOINT and runs the named DBCC command.
            Case "CHECKPOINT", "DBCC"
                Return Nothing
            Case "USE"
                UseDatabase(st(1).NameParts().Last())
                Return New StatementResult
            Case "ALTER"
                Return AlterTable(st)
            Case "EXEC", "EXECUTE"
                Return ExecProc(st)
            Case "INSERT"
                If st.Count > 2 AndAlso st(1).IsWord("BULK") Then
                    ' Only the last part of the name is kept, so a database- or schema-qualified
                    ' target is loaded into the session's current database rather than the one the
                    ' name gives, as SQL Server would.
                    BulkTable = st(2).NameParts().Last()
                    Return New StatementResult
                End If
                ' With FMTONLY on, INSERT, UPDATE and DELETE return no result at all, while ALTER,
                ' EXEC, USE and SELECT still run and ReadResult only leaves out the rows. SQL
                ' Server executes none of them and returns only metadata.
                If fmtOnly Then Return Nothing
                Return RunSql(Emit(st, 0, st.Count))
            Case "UPDATE"
                If fmtOnly Then Return Nothing
                Return RunSql(RewriteUpdate(st))
            Case "DELETE"
                If fmtOnly Then Return Nothing
                Return RunSql(RewriteDelete(st))
            Case Else
                Return RunSql(Emit(st, 0, st.Count))
        End Select
    End Function

    ''' <summary>Runs one SQLite statement: a result set, or the count of changed rows.</summary>
    Private Function RunSql(text As String) As StatementResult
        Using cmd = conn.CreateCommand()
            cmd.CommandText = text
            For Each p In usedPars
                cmd.Parameters.AddWithValue(p, ToSqlite(pars(p)))
            Next
            Using rd = cmd.ExecuteReader()
                If rd.FieldCount = 0 Then Return New StatementResult With {.Count = rd.RecordsAffected}
                Return ReadResult(rd, DeclTypes(text))
            End Using
        End Using
    End Function

    ''' <summary>Declared types of a query's columns (Nothing for an expression).</summary>
    Private Function DeclTypes(sql As String) As String()
        Dim stmt As SQLitePCL.sqlite3_stmt = Nothing
        If SQLitePCL.raw.sqlite3_prepare_v2(conn.Handle, sql, stmt) <> 0 Then Return Nothing
        Try
            Dim n = SQLitePCL.raw.sqlite3_column_count(stmt)
            Dim r(n - 1) As String
            For i = 0 To n - 1
                r(i) = SQLitePCL.raw.sqlite3_column_decltype(stmt, i).utf8_to_string()
            Next
            Return r
        Finally
            stmt.Dispose()
        End Try
    End Function

    Private Function ReadResult(rd As SqliteDataReader, decl() As String) As StatementResult
        Dim r As New StatementResult With {.Columns = New List(Of ResultColumn)}
        Dim n = rd.FieldCount
        For i = 0 To n - 1
            Dim d = If(decl IsNot Nothing AndAlso i < decl.Length, decl(i), Nothing)
            r.Columns.Add(New ResultColumn With {.Name = rd.GetName(i), .Type = If(d Is Nothing, Nothing, TypeOfDecl(d))})
        Next
        If Not fmtOnly Then
            While rd.Read()
                Dim row(n - 1) As Object
                For i = 0 To n - 1
                    row(i) = rd.GetValue(i)
                Next
                r.Rows.Add(row)
            End While
        End If
        For i = 0 To n - 1
            Dim col = r.Columns(i)
            If col.Type Is Nothing Then
                ' An expression: typed by its first value.
                col.Type = "int"
                For Each row In r.Rows
                    If Not IsDBNull(row(i)) Then col.Type = TypeOfValue(row(i)) : Exit For
                Next
            End If
            ' A column whose stored values don't fit its type goes out as text.
            Dim conv(r.Rows.Count - 1) As Object
            Dim ok = True
            For k = 0 To r.Rows.Count - 1
                conv(k) = ConvertTo(r.Rows(k)(i), col.Type, ok)
                If Not ok Then Exit For
            Next
            If Not ok Then
                col.Type = "nvarchar"
                For k = 0 To r.Rows.Count - 1
                    conv(k) = ConvertTo(r.Rows(k)(i), "nvarchar", ok)
                Next
            End If
            For k = 0 To r.Rows.Count - 1
                r.Rows(k)(i) = conv(k)
            Next
        Next
        r.Count = r.Rows.Count
        Return r
    End Function

    Private Shared Function TypeOfDecl(d As String) As String
        d = d.ToLowerInvariant()
        If d.Contains("bit") Then Return "bit"
        If d.Contains("binary") OrElse d.Contains("image") OrElse d.Contains("blob") OrElse d.Contains("rowversion") Then Return "varbinary"
        If d.Contains("int") Then Return "int"
        If d.Contains("float") OrElse d.Contains("real") OrElse d.Contains("dec") OrElse d.Contains("numeric") OrElse d.Contains("money") OrElse d.Contains("double") Then Return "float"
        If d.Contains("date") OrElse d.Contains("time") Then Return "datetime"
        Return "nvarchar"
    End Function

    Private Shared Function TypeOfValue(v As Object) As String
        If TypeOf v Is Long Then Return "int"
        If TypeOf v Is Double Then Return "float"
        If TypeOf v Is Byte() Then Return "varbinary"
        Return "nvarchar"
    End Function

    ''' <summary>A stored value as the type says; ok False when it doesn't fit.</summary>
    Private Shared Function ConvertTo(v As Object, type As String, ByRef ok As Boolean) As Object
        ok = True
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        Dim inv = CultureInfo.InvariantCulture
        Select Case type
            Case "bit"
                If TypeOf v Is Long Then Return CLng(v) <> 0
                If TypeOf v Is Double Then Return CDbl(v) <> 0
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim().ToLowerInvariant()
                    If s = "1" OrElse s = "true" Then Return True
                    If s = "0" OrElse s = "false" Then Return False
                End If
            Case "int"
                If TypeOf v Is Long Then Return v
                If TypeOf v Is Double AndAlso Math.Floor(CDbl(v)) = CDbl(v) Then Return CLng(v)
                Dim l As Long
                If TypeOf v Is String AndAlso Long.TryParse(CStr(v), NumberStyles.Integer, inv, l) Then Return l
            Case "float"
                If TypeOf v Is Long OrElse TypeOf v Is Double Then Return CDbl(v)
                Dim d As Double
                If TypeOf v Is String AndAlso Double.TryParse(CStr(v), NumberStyles.Float, inv, d) Then Return d
            Case "datetime"
                Dim t As DateTime
                If TypeOf v Is String AndAlso DateTime.TryParse(CStr(v), inv, DateTimeStyles.None, t) Then Return t
            Case "varbinary"
                If TypeOf v Is Byte() Then Return v
            Case Else
                If TypeOf v Is String Then Return v
                If TypeOf v Is Long Then Return CLng(v).ToString(inv)
                If TypeOf v Is Double Then Return CDbl(v).ToString("R", inv)
                If TypeOf v Is Byte() Then Return BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        End Select
        ok = False
        Return Nothing
    End Function

    ''' <summary>A client value as SQLite stores it.</summary>
    Private Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is DateTime Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CLng(v)
        If TypeOf v Is Guid Then Return v.ToString()
        Return v
    End Function

    Private Shared Function MapError(ex As SqliteException) As SqlServerError
        Dim msg = ex.Message
        ' Microsoft.Data.Sqlite wraps the text as: SQLite Error 19: '...'.
        Dim q = msg.IndexOf("'"c)
        If msg.StartsWith("SQLite Error") AndAlso q > 0 AndAlso msg.EndsWith("'.") Then msg = msg.Substring(q + 1, msg.Length - q - 3)
        If ex.SqliteErrorCode = 19 AndAlso msg.Contains("UNIQUE constraint failed: ") Then
            Dim cols = msg.Substring(msg.IndexOf("failed: ") + 8)
            Dim table = cols.Split("."c)(0).Trim()
            If ex.SqliteExtendedErrorCode = 2067 Then
                Return New SqlServerError(2601, "Cannot insert duplicate key row in object 'dbo." & table & "' with unique index on (" & cols & ").")
            End If
            ' The constraint name is built as PK_ plus the table name rather than read from the
            ' schema, so it can differ from the name SQL Server reports for the same violation.
            Return New SqlServerError(2627, "Violation of PRIMARY KEY constraint 'PK_" & table & "'. Cannot insert duplicate key in object 'dbo." & table & "'.")
        End If
        ' Any other SQLite failure comes back as error 50000 with SQLite's own message, where SQL
        ' Server gives its own number and text for each case.
        Return New SqlServerError(50000, msg)
    End Function

    ' ---- statements ----

    ''' <summary>UPDATE t SET ... [FROM ...] [WHERE ...].</summary>
    Private Function RewriteUpdate(st As List(Of Tok)) As String
        Dim target = st(1)
        Dim iSet = FindTop(st, "SET", 2)
        If iSet < 0 Then Throw New SqlServerError(102, "Incorrect syntax near '" & target.Text & "'.")
        Dim iFrom = FindTop(st, "FROM", iSet + 1)
        Dim iWhere = FindTop(st, "WHERE", If(iFrom < 0, iSet + 1, iFrom + 1))
        Dim setEnd = If(iFrom >= 0, iFrom, If(iWhere >= 0, iWhere, st.Count))
        ' SET items: a qualified column left of = loses its qualifier.
        Dim cols As New List(Of String)
        Dim vals As New List(Of String)
        For Each item In SplitTop(st, iSet + 1, setEnd)
            Dim eq = item.FindIndex(Function(t) t.Text = "=")
            If eq < 1 Then Throw New SqlServerError(102, "Incorrect syntax near 'SET'.")
            cols.Add(QuoteIdent(item(eq - 1).NameParts().Last()))
            vals.Add(Emit(item, eq + 1, item.Count))
        Next
        If iFrom < 0 Then
            Dim sets As New List(Of String)
            For k = 0 To cols.Count - 1
                sets.Add(cols(k) & " = " & vals(k))
            Next
            Return "UPDATE " & EmitName(target) & " SET " & String.Join(", ", sets) & " " & Emit(st, setEnd, st.Count)
        End If
        ' With FROM: the new values are worked out by a select over the same FROM and WHERE, and
        ' matched to the target's rows by rowid.
        Dim bound = BindTarget(target, st, iFrom, If(iWhere < 0, st.Count, iWhere))
        Dim sb As New StringBuilder
        sb.Append("UPDATE ").Append(EmitName(bound.Name)).Append(" AS __t SET ")
        For k = 0 To cols.Count - 1
            If k > 0 Then sb.Append(", ")
            sb.Append(cols(k)).Append(" = __s.__v").Append(k)
        Next
        sb.Append(" FROM (SELECT ").Append(QuoteIdent(bound.Exposed())).Append(".rowid AS __rid")
        For k = 0 To vals.Count - 1
            sb.Append(", (").Append(vals(k)).Append(") AS __v").Append(k)
        Next
        sb.Append(" ").Append(Emit(st, iFrom, st.Count)).Append(") AS __s WHERE __t.rowid = __s.__rid")
        Return sb.ToString()
    End Function

    ''' <summary>DELETE [FROM] t [WHERE ...] and DELETE t FROM ... [WHERE ...].</summary>
    Private Function RewriteDelete(st As List(Of Tok)) As String
        Dim i = 1
        If i < st.Count AndAlso st(i).IsWord("FROM") Then i += 1
        If i >= st.Count Then Throw New SqlServerError(102, "Incorrect syntax near 'DELETE'.")
        Dim target = st(i)
        Dim j = i + 1
        If j < st.Count AndAlso st(j).IsWord("FROM") Then
            Dim iWhere = FindTop(st, "WHERE", j + 1)
            Dim bound = BindTarget(target, st, j, If(iWhere < 0, st.Count, iWhere))
            Return "DELETE FROM " & EmitName(bound.Name) & " WHERE rowid IN (SELECT " & QuoteIdent(bound.Exposed()) &
                ".rowid " & Emit(st, j, st.Count) & ")"
        End If
        Return "DELETE FROM " & EmitName(target) & " " & Emit(st, j, st.Count)
    End Function

    ''' <summary>The FROM item the target of UPDATE/DELETE ... FROM names: by alias or table name,
    ''' failing that the one item naming the target's table in the target's database.</summary>
    Private Function BindTarget(target As Tok, st As List(Of Tok), iFrom As Integer, iEnd As Integer) As FromItem
        Dim items = FromItems(st, iFrom + 1, iEnd)
        If target.Kind <> "N"c Then
            For Each it In items
                If String.Equals(it.Exposed(), target.Value, StringComparison.OrdinalIgnoreCase) Then Return it
            Next
        End If
        Dim tp = target.NameParts()
        Dim found As FromItem = Nothing
        For Each it In items
            Dim ip = it.Name.NameParts()
            If String.Equals(ip.Last(), tp.Last(), StringComparison.OrdinalIgnoreCase) AndAlso SameDb(DbOf(ip), DbOf(tp)) Then
                If found Is Nothing OrElse (ip.Count = tp.Count AndAlso found.Name.NameParts().Count <> tp.Count) Then found = it
            End If
        Next
        If found Is Nothing Then Throw New SqlServerError(4104, "The multi-part identifier """ & String.Join(".", tp) & """ could not be bound.")
        Return found
    End Function

    Private Function FromItems(st As List(Of Tok), a As Integer, b As Integer) As List(Of FromItem)
        Dim items As New List(Of FromItem)
        Dim expect = True
        Dim depth = 0
        Dim k = a
        While k < b
            Dim t = st(k)
            If t.Text = "(" Then
                depth += 1
            ElseIf t.Text = ")" Then
                depth -= 1
            ElseIf depth = 0 Then
                If expect AndAlso IsName(t) Then
                    Dim it As New FromItem With {.Name = t}
                    If k + 2 < b AndAlso st(k + 1).IsWord("AS") Then
                        it.AliasName = st(k + 2).Value
                        k += 2
                    ElseIf k + 1 < b AndAlso IsName(st(k + 1)) AndAlso st(k + 1).Kind <> "N"c Then
                        it.AliasName = st(k + 1).Value
                        k += 1
                    End If
                    items.Add(it)
                    expect = False
                ElseIf t.IsWord("JOIN") OrElse t.Text = "," Then
                    expect = True
                End If
            End If
            k += 1
        End While
        Return items
    End Function

    ''' <summary>ALTER TABLE t ADD [c] [type] NULL, ...</summary>
    Private Function AlterTable(st As List(Of Tok)) As StatementResult
        If st.Count < 5 OrElse Not st(1).IsWord("TABLE") OrElse Not st(3).IsWord("ADD") Then
            Return RunSql(Emit(st, 0, st.Count))
        End If
        Dim table = st(2)
        Dim tname = table.NameParts().Last()
        Dim target = EmitName(table)
        Dim prefix = If(table.Kind = "N"c AndAlso table.Parts.Count >= 3, SchemaOf(DbOf(table.Parts)), "")
        Dim existing As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "PRAGMA " & prefix & "table_info(" & QuoteIdent(tname) & ")"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    existing.Add(rd.GetString(1))
                End While
            End Using
        End Using
        If existing.Count = 0 Then Throw New SqlServerError(4902, "Cannot find the object """ & tname & """ because it does not exist or you do not have permissions.")
        Dim defs As New List(Of String)
        For Each item In SplitTop(st, 4, st.Count)
            Dim col = item(0).Value
            If existing.Contains(col) Then
                Throw New SqlServerError(2705, "Column names in each table must be unique. Column name '" & col & "' in table '" & tname & "' is specified more than once.")
            End If
            existing.Add(col)
            Dim parts As New List(Of String) From {QuoteIdent(col)}
            For k = 1 To item.Count - 1
                parts.Add(If(item(k).Kind = "i"c, item(k).Value, item(k).Text))
            Next
            defs.Add(String.Join(" ", parts))
        Next
        For Each d In defs
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "ALTER TABLE " & target & " ADD COLUMN " & d
                cmd.ExecuteNonQuery()
            End Using
        Next
        Return New StatementResult
    End Function

    ''' <summary>EXEC of the system procedures the program and SqlBulkCopy call.</summary>
    Private Function ExecProc(st As List(Of Tok)) As StatementResult
        If st.Count < 2 Then Throw New SqlServerError(102, "Incorrect syntax near 'EXEC'.")
        Dim proc = st(1).NameParts().Last().ToLowerInvariant()
        ' Arguments: @name = value or value, by position.
        Dim named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim positional As New List(Of Object)
        For Each item In SplitTop(st, 2, st.Count)
            If item.Count >= 3 AndAlso item(0).Kind = "p"c AndAlso item(1).Text = "=" Then
                named(item(0).Value) = ArgValue(item(2))
            ElseIf item.Count >= 1 Then
                positional.Add(ArgValue(item(0)))
            End If
        Next
        Dim arg = Function(name As String, pos As Integer) As Object
                      If named.ContainsKey(name) Then Return named(name)
                      If pos < positional.Count Then Return positional(pos)
                      Return DBNull.Value
                  End Function
        Select Case proc
            Case "sp_addlinkedserver"
                Dim srv = Convert.ToString(arg("@server", 0))
                If ServerExists(srv) Then Throw New SqlServerError(15028, "The server '" & srv & "' already exists.")
                OnMaster("INSERT INTO sys_servers (SERVER_ID, name, data_source) VALUES ((SELECT coalesce(max(SERVER_ID), 0) + 1 FROM sys_servers), @a0, @a1)",
                         srv, ToSqlite(arg("@datasrc", 3)))
            Case "sp_dropserver"
                Dim srv = Convert.ToString(arg("@server", 0))
                If Not ServerExists(srv) Then Throw New SqlServerError(15015, "The server '" & srv & "' does not exist. Use sp_helpserver to show available servers.")
                OnMaster("DELETE FROM sys_servers WHERE name = @a0 COLLATE NOCASE", srv)
            ' This only checks that the server is listed. No login mapping is stored, unlike SQL
            ' Server, which records one for the linked server.
            Case "sp_addlinkedsrvlogin"
                Dim srv = Convert.ToString(arg("@rmtsrvname", 0))
                If Not ServerExists(srv) Then Throw New SqlServerError(15015, "The server '" & srv & "' does not exist. Use sp_helpserver to show available servers.")
            Case "sp_tablecollations_100"
                ' One row per column of the table named like N'.[kind]'.
                Dim nameToks = MergeNames(Tokenize(Convert.ToString(arg("@object", 0))))
                Dim r As New StatementResult With {.Columns = New List(Of ResultColumn) From {
                    New ResultColumn With {.Name = "colid", .Type = "int"},
                    New ResultColumn With {.Name = "name", .Type = "nvarchar"},
                    New ResultColumn With {.Name = "tds_collation", .Type = "varbinary"},
                    New ResultColumn With {.Name = "collation_name", .Type = "nvarchar"}}}
                If nameToks.Count > 0 Then
                    Dim t = nameToks.Last()
                    Using cmd = conn.CreateCommand()
                        cmd.CommandText = "PRAGMA table_info(" & QuoteIdent(t.NameParts().Last()) & ")"
                        Using rd = cmd.ExecuteReader()
                            While rd.Read()
                                ' The collation columns are always null here, where SQL Server
                                ' gives each character column's collation. The table is looked up
                                ' in the current database, and any database part in the name is
                                ' ignored.
                                r.Rows.Add(New Object() {rd.GetInt64(0) + 1, rd.GetString(1), DBNull.Value, DBNull.Value})
                            End While
                        End Using
                    End Using
                End If
                r.Count = r.Rows.Count
                Return r
            Case Else
                ' Any procedure besides these four gives error 2812, including user-defined ones
                ' that SQL Server would run.
                Throw New SqlServerError(2812, "Could not find stored procedure '" & proc & "'.")
        End Select
        Return New StatementResult
    End Function

    Private Function ArgValue(t As Tok) As Object
        If t.Kind = "p"c Then
            If Not pars.ContainsKey(t.Value) Then Throw New SqlServerError(137, "Must declare the scalar variable """ & t.Text & """.")
            Return pars(t.Value)
        End If
        If t.IsWord("NULL") Then Return DBNull.Value
        If t.Kind = "n"c Then Return Double.Parse(t.Text, CultureInfo.InvariantCulture)
        Return t.Value
    End Function

    ''' <summary>Inserts rows into BulkTable of the current database; returns the count.</summary>
    Public Function BulkInsert(columns As List(Of String), rows As List(Of Object())) As Integer
        If String.IsNullOrEmpty(BulkTable) Then Throw New SqlServerError(4022, "Bulk load data was expected but not sent. The batch will be terminated.")
        Dim names As New List(Of String)
        Dim marks As New List(Of String)
        For k = 0 To columns.Count - 1
            names.Add(QuoteIdent(columns(k)))
            marks.Add("@p" & k)
        Next
        Dim n = 0
        Try
            Using tx = conn.BeginTransaction(), cmd = conn.CreateCommand()
                cmd.Transaction = tx
                cmd.CommandText = "INSERT INTO " & QuoteIdent(BulkTable) & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", marks) & ")"
                For k = 0 To columns.Count - 1
                    cmd.Parameters.AddWithValue("@p" & k, DBNull.Value)
                Next
                For Each row In rows
                    For k = 0 To columns.Count - 1
                        cmd.Parameters(k).Value = ToSqlite(If(k < row.Length, row(k), Nothing))
                    Next
                    cmd.ExecuteNonQuery()
                    n += 1
                Next
                tx.Commit()
            End Using
        Catch ex As SqliteException
            Throw MapError(ex)
        End Try
        Return n
    End Function

    ' ---- names and text ----

    ''' <summary>The database a name's parts point to ("" = the session's).</summary>
    Private Function DbOf(parts As List(Of String)) As String
        If parts.Count >= 3 AndAlso parts(parts.Count - 3) <> "" Then Return parts(parts.Count - 3)
        Return dbName
    End Function

    ''' <summary>A name for SQLite: server.db.dbo.t → attached db's t, dbo.t → t, sys.servers → master's.</summary>
    Private Function EmitName(t As Tok) As String
        If t.Kind = "w"c Then Return t.Text
        If t.Kind = "i"c Then Return QuoteIdent(t.Value)
        Dim p = t.Parts
        Dim n = p.Count
        If n >= 3 Then
            ' A four-part name's server is only checked against sys_servers. The table is then
            ' read from the local file of the named database, whereas SQL Server sends the query
            ' to the linked server's data source.
            If n >= 4 AndAlso p(n - 4) <> "" AndAlso Not ServerExists(p(n - 4)) Then
                Throw New SqlServerError(7202, "Could not find server '" & p(n - 4) & "' in sys.servers. Verify that the correct server name was specified. If necessary, execute the stored procedure sp_addlinkedserver to add the server to sys.servers.")
            End If
            Return SchemaOf(DbOf(p)) & QuoteIdent(p(n - 1))
        End If
        If n = 2 AndAlso p(0).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then Return QuoteIdent(p(1))
        If n = 2 AndAlso p(0).Equals("sys", StringComparison.OrdinalIgnoreCase) AndAlso p(1).Equals("servers", StringComparison.OrdinalIgnoreCase) Then
            Return SchemaOf("master") & "sys_servers"
        End If
        Return String.Join(".", p.Select(Function(x) QuoteIdent(x)))
    End Function

    Private Shared Function QuoteIdent(v As String) As String
        If v.Contains("]") Then Return """" & v.Replace("""", """""") & """"
        Return "[" & v & "]"
    End Function

    ''' <summary>Tokens a..b as SQLite text, parameters noted for binding.</summary>
    Private Function Emit(st As List(Of Tok), a As Integer, b As Integer) As String
        Dim sb As New StringBuilder
        For k = a To b - 1
            Dim t = st(k)
            Dim piece As String
            Select Case t.Kind
                Case "N"c, "i"c
                    piece = EmitName(t)
                Case "s"c
                    piece = "'" & t.Value.Replace("'", "''") & "'"
                Case "p"c
                    ' @@trancount always reads as 0 here, where SQL Server reports how many
                    ' transactions the connection has open.
                    If t.Value = "@@trancount" Then
                        piece = "0"
                    ElseIf pars.ContainsKey(t.Value) Then
                        usedPars.Add(t.Value)
                        piece = t.Value
                    Else
                        Throw New SqlServerError(137, "Must declare the scalar variable """ & t.Text & """.")
                    End If
                Case Else
                    piece = t.Text
            End Select
            ' Spacing as sent, and always between two words.
            If sb.Length > 0 AndAlso (t.Spaced OrElse (IsWordChar(sb(sb.Length - 1)) AndAlso IsWordChar(piece(0)))) Then sb.Append(" ")
            sb.Append(piece)
        Next
        Return sb.ToString()
    End Function

    Private Shared Function IsName(t As Tok) As Boolean
        Return t.Kind = "N"c OrElse t.Kind = "i"c OrElse (t.Kind = "w"c AndAlso Not Keywords.Contains(t.Value))
    End Function

    ''' <summary>Index of a keyword at the top level (outside parentheses), from start; -1 if none.</summary>
    Private Shared Function FindTop(st As List(Of Tok), word As String, start As Integer) As Integer
        Dim depth = 0
        For k = Math.Max(start, 0) To st.Count - 1
            If st(k).Text = "(" Then depth += 1
            If st(k).Text = ")" Then depth -= 1
            If depth = 0 AndAlso st(k).IsWord(word) Then Return k
        Next
        Return -1
    End Function

    ''' <summary>Tokens a..b split at top-level commas.</summary>
    Private Shared Function SplitTop(st As List(Of Tok), a As Integer, b As Integer) As List(Of List(Of Tok))
        Dim items As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0
        For k = a To b - 1
            Dim t = st(k)
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            If depth = 0 AndAlso t.Text = "," Then
                If cur.Count > 0 Then items.Add(cur)
                cur = New List(Of Tok)
            Else
                cur.Add(t)
            End If
        Next
        If cur.Count > 0 Then items.Add(cur)
        Return items
    End Function

    ''' <summary>T-SQL text to tokens; comments and white space dropped.</summary>
    Friend Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i = 0
        Dim at = Function(k As Integer) As Char
                     Return If(k < sql.Length, sql(k), ChrW(0))
                 End Function
        Dim spaced = False
        While i < sql.Length
            Dim c = sql(i)
            Dim start = i
            Dim n = toks.Count
            If Char.IsWhiteSpace(c) OrElse (c = "-"c AndAlso at(i + 1) = "-"c) OrElse (c = "/"c AndAlso at(i + 1) = "*"c) Then spaced = True
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso at(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf
                    i += 1
                End While
            ElseIf c = "/"c AndAlso at(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, sql.Length, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso at(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim v = ReadQuoted(sql, i, "'"c)
                toks.Add(New Tok With {.Kind = "s"c, .Text = sql.Substring(start, i - start), .Value = v})
            ElseIf c = "["c Then
                Dim v = ReadQuoted(sql, i, "]"c)
                toks.Add(New Tok With {.Kind = "i"c, .Text = sql.Substring(start, i - start), .Value = v})
            ElseIf c = """"c Then
                Dim v = ReadQuoted(sql, i, """"c)
                toks.Add(New Tok With {.Kind = "i"c, .Text = sql.Substring(start, i - start), .Value = v})
            ElseIf c = "@"c Then
                i += 1
                If at(i) = "@"c Then i += 1
                While i < sql.Length AndAlso IsWordChar(sql(i))
                    i += 1
                End While
                Dim s = sql.Substring(start, i - start)
                toks.Add(New Tok With {.Kind = "p"c, .Text = s, .Value = s.ToLowerInvariant()})
            ElseIf Char.IsDigit(c) AndAlso Not (toks.Count > 0 AndAlso toks.Last().Text = ".") Then
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                End While
                If (at(i) = "e"c OrElse at(i) = "E"c) AndAlso (Char.IsDigit(at(i + 1)) OrElse ((at(i + 1) = "-"c OrElse at(i + 1) = "+"c) AndAlso Char.IsDigit(at(i + 2)))) Then
                    i += 2
                    While i < sql.Length AndAlso Char.IsDigit(sql(i))
                        i += 1
                    End While
                End If
                toks.Add(New Tok With {.Kind = "n"c, .Text = sql.Substring(start, i - start)})
            ElseIf IsWordChar(c) Then
                While i < sql.Length AndAlso IsWordChar(sql(i))
                    i += 1
                End While
                Dim s = sql.Substring(start, i - start)
                toks.Add(New Tok With {.Kind = "w"c, .Text = s, .Value = s})
            Else
                Dim two = c & at(i + 1)
                If two = "<>" OrElse two = ">=" OrElse two = "<=" OrElse two = "!=" OrElse two = "!<" OrElse two = "!>" OrElse two = "||" Then
                    i += 2
                Else
                    i += 1
                End If
                toks.Add(New Tok With {.Kind = "o"c, .Text = sql.Substring(start, i - start)})
            End If
            If toks.Count > n Then
                toks.Last().Spaced = spaced
                spaced = False
            End If
        End While
        Return toks
    End Function

    Private Shared Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
    End Function

    ''' <summary>Reads a quoted piece at i (the opening quote); a doubled closing quote is one.</summary>
    Private Shared Function ReadQuoted(sql As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder
        i += 1
        While i < sql.Length
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    sb.Append(close)
                    i += 2
                    Continue While
                End If
                i += 1
                Return sb.ToString()
            End If
            sb.Append(sql(i))
            i += 1
        End While
        Throw New SqlServerError(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
    End Function

    ''' <summary>Joins a.b.c, a..b and ..b into one name token.</summary>
    Friend Shared Function MergeNames(toks As List(Of Tok)) As List(Of Tok)
        Dim out As New List(Of Tok)
        Dim k = 0
        While k < toks.Count
            Dim t = toks(k)
            ' The run of parts and dots from k; a trailing dot stays out.
            Dim lastPart = -1
            Dim j = k
            While j < toks.Count
                Dim u = toks(j)
                If j > k AndAlso u.Spaced Then Exit While
                If u.Text = "." Then
                    j += 1
                ElseIf (u.Kind = "w"c OrElse u.Kind = "i"c) AndAlso (j = k OrElse toks(j - 1).Text = ".") Then
                    lastPart = j
                    j += 1
                Else
                    Exit While
                End If
            End While
            If lastPart > k Then
                Dim parts As New List(Of String)
                Dim cur = ""
                Dim text As New StringBuilder
                For m = k To lastPart
                    text.Append(toks(m).Text)
                    If toks(m).Text = "." Then
                        parts.Add(cur)
                        cur = ""
                    Else
                        cur = toks(m).Value
                    End If
                Next
                parts.Add(cur)
                out.Add(New Tok With {.Kind = "N"c, .Text = text.ToString(), .Parts = parts, .Spaced = t.Spaced})
                k = lastPart + 1
            Else
                out.Add(t)
                k += 1
            End If
        End While
        Return out
    End Function

    ''' <summary>Drops OPTION (...) query hints.</summary>
    Private Shared Function DropOption(toks As List(Of Tok)) As List(Of Tok)
        Dim out As New List(Of Tok)
        Dim k = 0
        While k < toks.Count
            If toks(k).IsWord("OPTION") AndAlso k + 1 < toks.Count AndAlso toks(k + 1).Text = "(" Then
                Dim depth = 0
                Do
                    k += 1
                    If toks(k).Text = "(" Then depth += 1
                    If toks(k).Text = ")" Then depth -= 1
                Loop While depth > 0 AndAlso k < toks.Count - 1
                k += 1
                Continue While
            End If
            out.Add(toks(k))
            k += 1
        End While
        Return out
    End Function

    ''' <summary>Splits a batch into statements at ; and before a keyword that starts one.</summary>
    Friend Shared Function SplitStatements(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim stmts As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0
        Dim sawSet = False
        Dim sawSelect = False
        For Each t In toks
            If depth = 0 Then
                Dim starts = False
                If t.Text = ";" Then
                    If cur.Count > 0 Then stmts.Add(cur)
                    cur = New List(Of Tok)
                    Continue For
                End If
                If t.IsWord("VALUES") Then sawSelect = True
                If t.Kind = "w"c AndAlso cur.Count > 0 Then
                    Dim first = If(cur(0).Value, "").ToUpperInvariant()
                    Select Case t.Value.ToUpperInvariant()
                        Case "UPDATE", "DELETE", "INSERT", "ALTER", "USE", "EXEC", "EXECUTE", "DBCC", "CHECKPOINT"
                            starts = True
                        Case "SET"
                            starts = Not (first = "UPDATE" AndAlso Not sawSet)
                            If Not starts Then sawSet = True
                        Case "SELECT"
                            Dim prev = cur.Last()
                            If prev.IsWord("UNION") OrElse prev.IsWord("ALL") OrElse prev.IsWord("EXCEPT") OrElse prev.IsWord("INTERSECT") Then
                                starts = False
                            ElseIf first = "INSERT" AndAlso Not sawSelect Then
                                sawSelect = True
                            Else
                                starts = True
                            End If
                    End Select
                End If
                If starts Then
                    stmts.Add(cur)
                    cur = New List(Of Tok)
                End If
                If cur.Count = 0 Then
                    sawSet = False
                    sawSelect = False
                End If
            End If
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            cur.Add(t)
        Next
        If cur.Count > 0 Then stmts.Add(cur)
        Return stmts
    End Function
End Class
