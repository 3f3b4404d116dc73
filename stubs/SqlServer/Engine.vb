' Stand-in for SQL Server (the real product can't be had here): runs T-SQL on PostgreSQL.

Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Npgsql
Imports NpgsqlTypes

Partial Public Class Engine
    Friend ReadOnly ConnectionString As String
    Private ReadOnly gate As New Object
    ' table -> column -> class, and each table's columns in order.
    Private tables As Dictionary(Of String, Dictionary(Of String, String))
    Private tableColumns As Dictionary(Of String, List(Of String))
    Private anyColumn As Dictionary(Of String, String)
    Private identities As Dictionary(Of String, String)
    Friend Names As Dictionary(Of String, String)
    Private ReadOnly procs As New Dictionary(Of String, ProcedureStatementBody)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(postgresConnectionString As String)
        Dim b As New NpgsqlConnectionStringBuilder(postgresConnectionString) With {.IncludeErrorDetail = True}
        ConnectionString = b.ConnectionString
        postgresConnectionString = b.ConnectionString
        Try
            Using c = OpenConnection()
            End Using
        Catch ex As PostgresException When ex.SqlState = "3D000"
            Dim admin As New NpgsqlConnectionStringBuilder(postgresConnectionString) With {.Database = "postgres", .Pooling = False}
            Using c As New NpgsqlConnection(admin.ConnectionString)
                c.Open()
                Using cmd As New NpgsqlCommand("CREATE DATABASE """ & b.Database.Replace("""", """""") & """", c)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Try
        Using c = OpenConnection()
            Using cmd As New NpgsqlCommand("SELECT pg_advisory_lock(7431); " & Prelude & "; SELECT pg_advisory_unlock(7431);", c)
                cmd.ExecuteNonQuery()
            End Using
            ' citext came with the prelude: make the pooled connections learn its type.
            c.ReloadTypes()
        End Using
        RefreshCatalog()
    End Sub

    Friend Function OpenConnection() As NpgsqlConnection
        Dim c As New NpgsqlConnection(ConnectionString)
        c.Open()
        Dim tz = TimeZoneInfo.Local.Id
        If tz = "Local" OrElse tz = "" Then tz = "UTC"
        Using cmd As New NpgsqlCommand("SET search_path = public, tsql; SET DateStyle = 'ISO, MDY'; SET TimeZone = '" & tz.Replace("'", "") & "'", c)
            Try
                cmd.ExecuteNonQuery()
            Catch ex As PostgresException
                cmd.CommandText = "SET search_path = public, tsql; SET DateStyle = 'ISO, MDY'"
                cmd.ExecuteNonQuery()
            End Try
        End Using
        Return c
    End Function

    ' Reads the column types of the tables and views (after DDL).
    Friend Sub RefreshCatalog(Optional conn As NpgsqlConnection = Nothing)
        Dim t As New Dictionary(Of String, Dictionary(Of String, String))
        Dim tc As New Dictionary(Of String, List(Of String))
        Dim any As New Dictionary(Of String, String)
        Dim nm As New Dictionary(Of String, String)
        Dim ids As New Dictionary(Of String, String)
        Dim c = If(conn, OpenConnection())
        Try
            Using cmd As New NpgsqlCommand("SELECT r.relname, a.attname, format_type(a.atttypid, a.atttypmod), a.attidentity <> '' FROM pg_attribute a JOIN pg_class r ON r.oid = a.attrelid JOIN pg_namespace n ON n.oid = r.relnamespace WHERE n.nspname = 'public' AND r.relkind IN ('r', 'v', 'p') AND a.attnum > 0 AND NOT a.attisdropped ORDER BY r.relname, a.attnum", c)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim tbl = rd.GetString(0), col = rd.GetString(1)
                        Dim cls = PgClass(rd.GetString(2))
                        If Not t.ContainsKey(tbl) Then
                            t(tbl) = New Dictionary(Of String, String)
                            tc(tbl) = New List(Of String)
                        End If
                        t(tbl)(col) = cls
                        tc(tbl).Add(col)
                        If rd.GetBoolean(3) Then ids(tbl) = col
                        If Not any.ContainsKey(col) Then any(col) = cls
                    End While
                End Using
            End Using
            Using cmd As New NpgsqlCommand("SELECT lname, orig FROM tsql.names", c)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        nm(rd.GetString(0)) = rd.GetString(1)
                    End While
                End Using
            End Using
        Finally
            If conn Is Nothing Then c.Dispose()
        End Try
        SyncLock gate
            tables = t
            tableColumns = tc
            anyColumn = any
            identities = ids
            Names = nm
        End SyncLock
    End Sub

    Friend Shared Function PgClass(t As String) As String
        Select Case True
            Case t.StartsWith("timestamp") : Return "datetime"
            Case t = "date" : Return "date"
            Case t = "numeric(19,4)" OrElse t = "numeric(10,4)" : Return "money"
            Case t.StartsWith("numeric") : Return "numeric"
            Case t = "boolean" : Return "bit"
            Case t = "integer" OrElse t = "smallint" OrElse t = "bigint" : Return "int"
            Case t = "double precision" OrElse t = "real" : Return "float"
            Case t = "bytea" : Return "binary"
            Case Else : Return "text"
        End Select
    End Function

    Friend Function ColumnClass(table As String, column As String) As String
        Dim cols As Dictionary(Of String, String) = Nothing
        Dim cls As String = Nothing
        SyncLock gate
            If tables.TryGetValue(table, cols) AndAlso cols.TryGetValue(column, cls) Then Return cls
        End SyncLock
        Return Nothing
    End Function

    Friend Function AnyColumnClass(column As String) As String
        Dim cls As String = Nothing
        SyncLock gate
            If anyColumn.TryGetValue(column, cls) Then Return cls
        End SyncLock
        Return ""
    End Function

    Friend Function IdentityOf(table As String) As String
        Dim c As String = Nothing
        SyncLock gate
            If identities.TryGetValue(table, c) Then Return c
        End SyncLock
        Return Nothing
    End Function

    Friend Function ColumnsOf(table As String) As List(Of String)
        Dim l As List(Of String) = Nothing
        SyncLock gate
            If tableColumns.TryGetValue(table, l) Then Return l
        End SyncLock
        Return Nothing
    End Function

    Friend Function OriginalName(lower As String) As String
        Dim n As String = Nothing
        SyncLock gate
            If Names.TryGetValue(lower, n) Then Return n
        End SyncLock
        Return lower
    End Function

    Friend Sub ForgetProcedure(name As String)
        SyncLock gate
            If name Is Nothing Then procs.Clear() Else procs.Remove(name)
        End SyncLock
    End Sub

    ' The stored CREATE PROCEDURE of a procedure, parsed once.
    Friend Function FindProcedure(name As String, conn As NpgsqlConnection) As ProcedureStatementBody
        SyncLock gate
            Dim p As ProcedureStatementBody = Nothing
            If procs.TryGetValue(name, p) Then Return p
        End SyncLock
        Dim body As String = Nothing
        Using cmd As New NpgsqlCommand("SELECT body FROM tsql.procs WHERE name = $1", conn)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = name, .NpgsqlDbType = NpgsqlDbType.Text})
            body = TryCast(cmd.ExecuteScalar(), String)
        End Using
        If body Is Nothing Then Throw New EngineException("Could not find stored procedure '" & name & "'.", 2812)
        Dim script = Session.Parse(body)
        Dim proc = TryCast(script.Batches(0).Statements(0), ProcedureStatementBody)
        SyncLock gate
            procs(name) = proc
        End SyncLock
        Return proc
    End Function

    ' Runs the *.sql files of the folder (batches split on GO, name order) when the database is empty.
    Public Sub LoadScripts(folder As String)
        Using s As New Session(Me)
            Dim r = s.ExecuteBatch("SELECT COUNT(*) FROM sysobjects WHERE xtype IN ('U', 'P')", New List(Of QueryParameter))
            If CInt(r(0).Rows(0)(0)) > 0 Then Return
            Dim files = Directory.GetFiles(folder, "*.sql").OrderBy(Function(f) Path.GetFileName(f), StringComparer.Ordinal).ToList()
            For Each f In files
                Dim text = File.ReadAllText(f)
                For Each batch In Regex.Split(text, "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim() = "" Then Continue For
                    Try
                        s.ExecuteBatch(batch, New List(Of QueryParameter))
                    Catch ex As EngineException
                        Throw New EngineException(Path.GetFileName(f) & ": " & ex.Message & " in: " & Left(batch.Trim(), 300), ex.Number, ex)
                    End Try
                Next
            Next
        End Using
    End Sub
End Class

Friend Class Frame
    Public Vars As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
    Public Results As List(Of StatementResult)
    Public Returned As Boolean
    Public Breaking As Boolean
    Public Continuing As Boolean
    ' SET NOCOUNT ON: no row counts for INSERT/UPDATE/DELETE.
    Public NoCount As Boolean
End Class

Public Class Session
    Implements IDisposable

    Private ReadOnly eng As Engine
    Private conn As NpgsqlConnection
    Private tx As NpgsqlTransaction
    Private current As NpgsqlCommand
    Private ReadOnly cmdGate As New Object
    Private rowCount As Integer
    ' Column classes of this session's #temp tables.
    Private ReadOnly temps As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.Ordinal)
    Private Shared ReadOnly Invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    Public Sub New(engine As Engine)
        eng = engine
        conn = engine.OpenConnection()
    End Sub

    Friend Shared Function Parse(sql As String) As TSqlScript
        Dim parser As New TSql160Parser(True)
        Dim errors As IList(Of ParseError) = Nothing
        Dim frag = parser.Parse(New StringReader(sql), errors)
        If errors IsNot Nothing AndAlso errors.Count > 0 Then
            Dim e = errors(0)
            Throw New EngineException("Incorrect syntax (line " & e.Line & ", column " & e.Column & "): " & e.Message, 102)
        End If
        Return DirectCast(frag, TSqlScript)
    End Function

    ' A SQL batch, or the statement of sp_executesql with its parameters. Throws EngineException.
    Public Function ExecuteBatch(sql As String, parameters As List(Of QueryParameter)) As List(Of StatementResult)
        Dim f = NewFrame(parameters)
        Try
            Dim script = Parse(sql)
            For Each b In script.Batches
                RunList(b.Statements, f)
            Next
        Catch ex As Exception
            Throw Wrap(ex)
        End Try
        Return f.Results
    End Function

    ' An RPC request naming a stored procedure. Throws EngineException.
    Public Function ExecuteProcedure(name As String, parameters As List(Of QueryParameter)) As List(Of StatementResult)
        Dim f = NewFrame(Nothing)
        Try
            Dim args As New List(Of KeyValuePair(Of String, Variable))
            If parameters IsNot Nothing Then
                For Each p In parameters
                    args.Add(New KeyValuePair(Of String, Variable)(If(p.Name, "").TrimStart("@"c), New Variable With {.TypeName = Translator.BaseType(p.TypeName), .Value = If(p.Value, DBNull.Value)}))
                Next
            End If
            CallProcedure(StripSchema(name), args, f)
        Catch ex As Exception
            Throw Wrap(ex)
        End Try
        Return f.Results
    End Function

    Private Shared Function StripSchema(name As String) As String
        Dim n = name.Replace("[", "").Replace("]", "")
        Dim i = n.LastIndexOf("."c)
        Return If(i >= 0, n.Substring(i + 1), n)
    End Function

    Private Function NewFrame(parameters As List(Of QueryParameter)) As Frame
        Dim f As New Frame With {.Results = New List(Of StatementResult)}
        If parameters IsNot Nothing Then
            For Each p In parameters
                Dim n = If(p.Name, "").TrimStart("@"c)
                f.Vars(n) = New Variable With {.Name = n, .TypeName = Translator.BaseType(p.TypeName), .Value = If(p.Value, DBNull.Value)}
            Next
        End If
        Return f
    End Function

    Private Shared Function Wrap(ex As Exception) As EngineException
        If TypeOf ex Is EngineException Then Return DirectCast(ex, EngineException)
        If TypeOf ex Is OperationCanceledException Then Return New EngineException("Operation cancelled by user.", 3617, ex)
        Dim pg = TryCast(ex, PostgresException)
        If pg IsNot Nothing Then
            Dim number = 50000
            Select Case pg.SqlState
                Case "23505" : number = 2627
                Case "23502" : number = 515
                Case "22007", "22008" : number = 241
                Case "22P02" : number = 245
                Case "42P01" : number = 208
                Case "42703" : number = 207
                Case "57014" : number = 3617
            End Select
            ' Messages here are PostgreSQL's own text, and only the SQLSTATEs listed get a SQL
            ' Server error number; all others become 50000. SQL Server instead raises its own
            ' wording and a specific number for each error.
            Return New EngineException(pg.MessageText & If(pg.Detail IsNot Nothing, " (" & pg.Detail & ")", ""), number, ex)
        End If
        Return New EngineException(ex.Message, 50000, ex)
    End Function

    ' ---------- transactions ----------

    Public Sub BeginTransaction()
        Try
            ' A second BEGIN TRANSACTION while one is open does nothing here, so one COMMIT ends
            ' everything. SQL Server nests them and commits only when the count returns to zero.
            If tx Is Nothing Then tx = conn.BeginTransaction()
        Catch ex As Exception
            Throw Wrap(ex)
        End Try
    End Sub

    Public Sub CommitTransaction()
        ' A COMMIT without an open transaction returns quietly in this stub, whereas SQL Server
        ' raises error 3902.
        If tx Is Nothing Then Return
        Try
            tx.Commit()
        Catch ex As Exception
            Throw Wrap(ex)
        Finally
            tx = Nothing
        End Try
    End Sub

    Public Sub RollbackTransaction()
        ' A ROLLBACK without an open transaction returns quietly in this stub, whereas SQL Server
        ' raises error 3903.
        If tx Is Nothing Then Return
        Try
            tx.Rollback()
        Catch ex As Exception
            Throw Wrap(ex)
        Finally
            tx = Nothing
        End Try
    End Sub

    ' The reset-connection flag of a pooled connection: roll back what is open, clear the session's state.
    Public Sub Reset()
        temps.Clear()
        Try
            RollbackTransaction()
        Catch
            tx = Nothing
        End Try
        Try
            Using cmd As New NpgsqlCommand("DISCARD TEMP", conn)
                cmd.ExecuteNonQuery()
            End Using
        Catch
            conn.Dispose()
            conn = eng.OpenConnection()
        End Try
    End Sub

    ' Attention from the client; may come from another thread while a statement runs.
    Public Sub Cancel()
        SyncLock cmdGate
            If current IsNot Nothing Then
                Try
                    current.Cancel()
                Catch
                End Try
            End If
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            RollbackTransaction()
        Catch
        End Try
        conn.Dispose()
    End Sub

    ' ---------- running PostgreSQL ----------

    Private Function MakeParameter(v As Variable) As NpgsqlParameter
        Dim val = If(v.Value, DBNull.Value)
        Dim p As New NpgsqlParameter()
        Select Case True
            Case TypeOf val Is String
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                val = DirectCast(val, String).Replace(ChrW(&H202F), " ")
            Case TypeOf val Is Integer : p.NpgsqlDbType = NpgsqlDbType.Integer
            Case TypeOf val Is Long : p.NpgsqlDbType = NpgsqlDbType.Bigint
            Case TypeOf val Is Short : p.NpgsqlDbType = NpgsqlDbType.Smallint
            Case TypeOf val Is Byte
                p.NpgsqlDbType = NpgsqlDbType.Smallint
                val = CShort(DirectCast(val, Byte))
            Case TypeOf val Is Boolean : p.NpgsqlDbType = NpgsqlDbType.Boolean
            Case TypeOf val Is Double : p.NpgsqlDbType = NpgsqlDbType.Double
            Case TypeOf val Is Single
                p.NpgsqlDbType = NpgsqlDbType.Double
                val = CDbl(DirectCast(val, Single))
            Case TypeOf val Is Decimal : p.NpgsqlDbType = NpgsqlDbType.Numeric
            Case TypeOf val Is DateTime
                p.NpgsqlDbType = NpgsqlDbType.Timestamp
                val = DateTime.SpecifyKind(DirectCast(val, DateTime), DateTimeKind.Unspecified)
            Case TypeOf val Is Byte() : p.NpgsqlDbType = NpgsqlDbType.Bytea
            Case TypeOf val Is Guid : p.NpgsqlDbType = NpgsqlDbType.Uuid
            Case TypeOf val Is DBNull
                Select Case Translator.ClassOfType(Translator.BaseType(v.TypeName))
                    Case "datetime", "date" : p.NpgsqlDbType = NpgsqlDbType.Timestamp
                    Case "int" : p.NpgsqlDbType = NpgsqlDbType.Integer
                    Case "money", "numeric" : p.NpgsqlDbType = NpgsqlDbType.Numeric
                    Case "bit" : p.NpgsqlDbType = NpgsqlDbType.Boolean
                    Case "float" : p.NpgsqlDbType = NpgsqlDbType.Double
                    Case "binary" : p.NpgsqlDbType = NpgsqlDbType.Bytea
                    Case Else : p.NpgsqlDbType = NpgsqlDbType.Unknown
                End Select
            Case Else
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                val = System.Convert.ToString(val, Invariant)
        End Select
        p.Value = val
        Return p
    End Function

    ' Runs one PostgreSQL statement; inside a transaction a failure rolls back to a savepoint so the transaction stays usable.
    Private Function Exec(sql As String, binds As List(Of Variable), wantRows As Boolean) As StatementResult
        ' No time limit here: the client sends an attention (Cancel) when it gives up.
        Dim cmd As New NpgsqlCommand(sql, conn) With {.CommandTimeout = 0}
        For Each v In binds
            cmd.Parameters.Add(MakeParameter(v))
        Next
        Dim sp = tx IsNot Nothing
        If sp Then tx.Save("a2_stmt")
        SyncLock cmdGate
            current = cmd
        End SyncLock
        Try
            Dim result As New StatementResult
            If wantRows Then
                Using rd = cmd.ExecuteReader()
                    result = ReadResult(rd)
                End Using
                result.RowCount = result.Rows.Count
            Else
                result.RowCount = cmd.ExecuteNonQuery()
            End If
            If sp Then tx.Release("a2_stmt")
            rowCount = Math.Max(result.RowCount, 0)
            Return result
        Catch ex As Exception
            If sp Then
                Try
                    tx.Rollback("a2_stmt")
                Catch
                End Try
            End If
            Throw
        Finally
            SyncLock cmdGate
                current = Nothing
            End SyncLock
            cmd.Dispose()
        End Try
    End Function

    Private Function ReadResult(rd As NpgsqlDataReader) As StatementResult
        Dim r As New StatementResult With {.Columns = New List(Of ResultColumn)}
        Dim schema = rd.GetColumnSchema()
        Dim n = rd.FieldCount
        For i = 0 To n - 1
            Dim col As New ResultColumn With {.Name = eng.OriginalName(rd.GetName(i))}
            Dim t = rd.GetDataTypeName(i)
            Select Case True
                Case t = "boolean" : col.Kind = ColumnKind.Bit
                Case t = "smallint" : col.Kind = ColumnKind.SmallInt
                Case t = "integer" : col.Kind = ColumnKind.Int
                Case t = "bigint" : col.Kind = ColumnKind.BigInt
                Case t.StartsWith("numeric")
                    Dim prec = schema(i).NumericPrecision, scale = schema(i).NumericScale
                    If prec.HasValue AndAlso scale.HasValue AndAlso scale.Value = 4 AndAlso (prec.Value = 19 OrElse prec.Value = 10) Then
                        col.Kind = ColumnKind.Money
                        col.Scale = 4
                    Else
                        col.Kind = ColumnKind.Decimal
                        col.Scale = If(scale.HasValue, scale.Value, -1)
                    End If
                Case t = "double precision" OrElse t = "real" : col.Kind = ColumnKind.Float
                Case t.StartsWith("timestamp") OrElse t = "date" : col.Kind = ColumnKind.DateTime
                Case t = "bytea" : col.Kind = ColumnKind.VarBinary
                Case Else : col.Kind = ColumnKind.NVarChar
            End Select
            r.Columns.Add(col)
        Next
        While rd.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                If rd.IsDBNull(i) Then
                    row(i) = DBNull.Value
                    Continue For
                End If
                Dim v = rd.GetValue(i)
                Select Case r.Columns(i).Kind
                    Case ColumnKind.Float : v = System.Convert.ToDouble(v)
                    Case ColumnKind.DateTime
                        If TypeOf v Is DateOnly Then v = DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                    Case ColumnKind.NVarChar
                        If Not TypeOf v Is String Then v = System.Convert.ToString(v, Invariant)
                End Select
                row(i) = v
            Next
            r.Rows.Add(row)
        End While
        ' Numeric expressions without a declared scale take the largest scale of their values.
        For i = 0 To n - 1
            If r.Columns(i).Kind = ColumnKind.Decimal AndAlso r.Columns(i).Scale < 0 Then
                Dim s = 0
                For Each row In r.Rows
                    If TypeOf row(i) Is Decimal Then s = Math.Max(s, (Decimal.GetBits(DirectCast(row(i), Decimal))(3) >> 16) And &HFF)
                Next
                r.Columns(i).Scale = s
            End If
        Next
        Return r
    End Function

    ' ---------- the runner ----------

    Private Sub RunList(stmts As IEnumerable(Of TSqlStatement), f As Frame)
        For Each s In stmts
            Run(s, f)
            If f.Returned OrElse f.Breaking OrElse f.Continuing Then Exit For
        Next
    End Sub

    Private Function NewTranslator(f As Frame) As Translator
        Dim sys As New Dictionary(Of String, Variable)(f.Vars, StringComparer.OrdinalIgnoreCase)
        sys("@@rowcount") = New Variable With {.TypeName = "int", .Value = rowCount}
        ' @@ERROR is always 0 in this stub, while SQL Server gives the error number of the
        ' previous statement.
        sys("@@error") = New Variable With {.TypeName = "int", .Value = 0}
        ' @@TRANCOUNT is only ever 0 or 1 here, while SQL Server counts each nested BEGIN
        ' TRANSACTION.
        sys("@@trancount") = New Variable With {.TypeName = "int", .Value = If(tx Is Nothing, 0, 1)}
        Return New Translator(eng, sys) With {.Temps = temps}
    End Function

    ' Reads the columns of a #temp table after it was created or dropped.
    Private Sub LoadTemp(name As String)
        Dim cols As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Using cmd As New NpgsqlCommand("SELECT a.attname, format_type(a.atttypid, a.atttypmod) FROM pg_attribute a WHERE a.attrelid = to_regclass($1) AND a.attnum > 0 AND NOT a.attisdropped ORDER BY a.attnum", conn)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = "pg_temp.""" & name.Replace("""", """""") & """", .NpgsqlDbType = NpgsqlDbType.Text})
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    cols(rd.GetString(0)) = Engine.PgClass(rd.GetString(1))
                End While
            End Using
        End Using
        If cols.Count = 0 Then temps.Remove(name) Else temps(name) = cols
    End Sub

    ' After DDL: the session's temp tables or the shared catalog.
    Private Sub AfterDdl(t As Translator)
        If t.TempTables.Count > 0 Then
            For Each n In t.TempTables
                LoadTemp(n)
            Next
        Else
            ' The session's own connection sees DDL of its open transaction.
            eng.RefreshCatalog(conn)
        End If
    End Sub

    Private Sub Run(s As TSqlStatement, f As Frame)
        Select Case True
            Case TypeOf s Is SelectStatement : RunSelect(DirectCast(s, SelectStatement), f)
            Case TypeOf s Is InsertStatement, TypeOf s Is UpdateStatement, TypeOf s Is DeleteStatement
                Dim t = NewTranslator(f)
                Dim sql = t.DmlSql(s)
                Dim r = Exec(sql, t.Binds, False)
                If t.AfterInsert IsNot Nothing Then Exec(t.AfterInsert, New List(Of Variable), True)
                If Not f.NoCount Then f.Results.Add(r)
            Case TypeOf s Is DeclareVariableStatement
                For Each d In DirectCast(s, DeclareVariableStatement).Declarations
                    Dim n = d.VariableName.Value.TrimStart("@"c)
                    Dim v As New Variable With {.Name = n, .TypeName = TypeText(d.DataType)}
                    f.Vars(n) = v
                    If d.Value IsNot Nothing Then v.Value = Evaluate(d.Value, v.TypeName, f)
                Next
            Case TypeOf s Is SetVariableStatement
                Dim sv = DirectCast(s, SetVariableStatement)
                Dim v = FindVar(sv.Variable.Name, f)
                Dim value = Evaluate(sv.Expression, v.TypeName, f)
                If sv.AssignmentKind = AssignmentKind.AddEquals Then
                    value = EvaluateSql("$1 + $2", {v, New Variable With {.TypeName = v.TypeName, .Value = value}}.ToList(), v.TypeName)
                End If
                v.Value = value
            Case TypeOf s Is IfStatement
                Dim i = DirectCast(s, IfStatement)
                If Test(i.Predicate, f) Then
                    Run(i.ThenStatement, f)
                ElseIf i.ElseStatement IsNot Nothing Then
                    Run(i.ElseStatement, f)
                End If
            Case TypeOf s Is WhileStatement
                Dim w = DirectCast(s, WhileStatement)
                Dim guard = 0
                While Test(w.Predicate, f)
                    Run(w.Statement, f)
                    f.Continuing = False
                    If f.Breaking Then
                        f.Breaking = False
                        Exit While
                    End If
                    If f.Returned Then Exit While
                    guard += 1
                    ' This stub stops a WHILE loop after 100000 passes with an error, whereas SQL
                    ' Server sets no such limit.
                    If guard > 100000 Then Throw New EngineException("WHILE loop runs too long.")
                End While
            Case TypeOf s Is BreakStatement : f.Breaking = True
            Case TypeOf s Is ContinueStatement : f.Continuing = True
            Case TypeOf s Is BeginEndBlockStatement : RunList(DirectCast(s, BeginEndBlockStatement).StatementList.Statements, f)
            ' RETURN only stops the batch or procedure here, and any integer given with it is
            ' dropped. SQL Server hands that value back as the procedure's return status.
            Case TypeOf s Is ReturnStatement : f.Returned = True
            Case TypeOf s Is ExecuteStatement : RunExecute(DirectCast(s, ExecuteStatement), f)
            Case TypeOf s Is BeginTransactionStatement : BeginTransaction()
            Case TypeOf s Is CommitTransactionStatement : CommitTransaction()
            Case TypeOf s Is RollbackTransactionStatement : RollbackTransaction()
            Case TypeOf s Is PredicateSetStatement AndAlso (DirectCast(s, PredicateSetStatement).Options And SetOptions.NoCount) <> 0
                f.NoCount = DirectCast(s, PredicateSetStatement).IsOn
            ' PRINT sends no message here and SET ROWCOUNT limits no rows, unlike SQL Server,
            ' which does both.
            Case TypeOf s Is PredicateSetStatement, TypeOf s Is SetCommandStatement, TypeOf s Is PrintStatement,
                 TypeOf s Is SetIdentityInsertStatement, TypeOf s Is SetRowCountStatement
                ' Session options: the stand-in keeps its fixed settings.
            Case TypeOf s Is ProcedureStatementBody : StoreProcedure(DirectCast(s, ProcedureStatementBody))
            Case Else
                Dim t = NewTranslator(f)
                Dim sql = t.DdlSql(s)
                If sql IsNot Nothing Then
                    Exec(sql, New List(Of Variable), False)
                    AfterDdl(t)
                    If TypeOf s Is DropProcedureStatement Then eng.ForgetProcedure(Nothing)
                End If
        End Select
    End Sub

    Private Shared Function TypeText(dt As DataTypeReference) As String
        Dim t = Translator.TypeNameOf(dt)
        Dim p = TryCast(dt, ParameterizedDataTypeReference)
        If p IsNot Nothing AndAlso p.Parameters.Count > 0 Then
            t &= "(" & String.Join(",", p.Parameters.Select(Function(x) If(TypeOf x Is MaxLiteral, "max", x.Value))) & ")"
        End If
        Return t
    End Function

    Private Shared Function FindVar(name As String, f As Frame) As Variable
        Dim v As Variable = Nothing
        If Not f.Vars.TryGetValue(name.TrimStart("@"c), v) Then Throw New EngineException("Must declare the scalar variable """ & name & """.", 137)
        Return v
    End Function

    Private Function Test(b As BooleanExpression, f As Frame) As Boolean
        Dim t = NewTranslator(f)
        Dim sql = "SELECT CASE WHEN " & t.Cond(b) & " THEN 1 ELSE 0 END"
        Dim r = Exec(sql, t.Binds, True)
        Return CInt(r.Rows(0)(0)) = 1
    End Function

    ' The value of an expression converted to a T-SQL type.
    Private Function Evaluate(e As ScalarExpression, typeName As String, f As Frame) As Object
        Select Case True
            Case TypeOf e Is StringLiteral : Return CoerceValue(DirectCast(e, StringLiteral).Value, typeName)
            Case TypeOf e Is IntegerLiteral : Return CoerceValue(Integer.Parse(DirectCast(e, IntegerLiteral).Value, Invariant), typeName)
            Case TypeOf e Is NullLiteral : Return DBNull.Value
            Case TypeOf e Is VariableReference : Return CoerceValue(FindVar(DirectCast(e, VariableReference).Name, f).Value, typeName)
        End Select
        Dim t = NewTranslator(f)
        Dim sql = t.Expr(e)
        Return EvaluateSql(sql, t.Binds, typeName)
    End Function

    Private Function EvaluateSql(sql As String, binds As List(Of Variable), typeName As String) As Object
        Dim r = Exec("SELECT " & sql, binds, True)
        Return CoerceValue(r.Rows(0)(0), typeName)
    End Function

    ' Converts a value to a variable's T-SQL type, as SQL Server does on assignment.
    Private Function CoerceValue(v As Object, typeName As String) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Dim cls = Translator.ClassOfType(Translator.BaseType(typeName))
        Select Case cls
            Case "text"
                If TypeOf v Is String Then Return v
                If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
                If TypeOf v Is DateTime Then Return EvaluateSql("tsql.str($1)", {New Variable With {.Value = v}}.ToList(), "nvarchar")
                Return System.Convert.ToString(v, Invariant)
            Case "int"
                If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
                If TypeOf v Is String Then
                    Dim text = DirectCast(v, String).Trim()
                    If text = "" Then Return 0
                    Dim n As Long
                    If Not Long.TryParse(text, Globalization.NumberStyles.Integer, Invariant, n) Then Throw New EngineException("Conversion failed when converting the nvarchar value '" & text & "' to data type int.", 245)
                    v = n
                End If
                Dim l = System.Convert.ToInt64(Math.Truncate(System.Convert.ToDecimal(v)))
                If Translator.BaseType(typeName) = "bigint" Then Return l
                Return CInt(l)
            Case "datetime", "date"
                If TypeOf v Is DateTime Then Return v
                Return EvaluateSql("tsql.dt($1)", {New Variable With {.Value = System.Convert.ToString(v, Invariant)}}.ToList(), "datetime")
            Case "money", "numeric"
                If TypeOf v Is String Then Return EvaluateSql("tsql.money($1)", {New Variable With {.Value = v}}.ToList(), "numeric")
                If TypeOf v Is Boolean Then Return If(CBool(v), 1D, 0D)
                Return System.Convert.ToDecimal(v)
            Case "float"
                If TypeOf v Is String Then Return If(DirectCast(v, String).Trim() = "", 0.0, Double.Parse(DirectCast(v, String), Invariant))
                Return System.Convert.ToDouble(v)
            Case "bit"
                If TypeOf v Is Boolean Then Return v
                If TypeOf v Is String Then
                    Dim s = DirectCast(v, String).Trim().ToLowerInvariant()
                    ' Text that is neither true, false nor a number gives 0 and so False in this
                    ' stub. SQL Server refuses such a conversion to bit with a conversion error.
                    Return s = "true" OrElse (s <> "false" AndAlso Val(s) <> 0)
                End If
                Return System.Convert.ToDecimal(v) <> 0
            Case Else
                Return v
        End Select
    End Function

    Private Sub RunSelect(s As SelectStatement, f As Frame)
        Dim t = NewTranslator(f)
        Dim sql = t.SelectStatementSql(s)
        If s.Into IsNot Nothing Then
            Exec(sql, t.Binds, False)
            AfterDdl(t)
            Return
        End If
        Dim r = Exec(sql, t.Binds, True)
        If t.Assignments IsNot Nothing Then
            If r.Rows.Count > 0 Then
                Dim last = r.Rows(r.Rows.Count - 1)
                For i = 0 To t.Assignments.Count - 1
                    Dim v = FindVar(t.Assignments(i), f)
                    v.Value = CoerceValue(last(i), v.TypeName)
                Next
            End If
            Return
        End If
        If t.OutputNames IsNot Nothing AndAlso t.OutputNames.Count = r.Columns.Count Then
            For i = 0 To r.Columns.Count - 1
                r.Columns(i).Name = t.OutputNames(i)
            Next
        Else
            For Each c In r.Columns
                Dim written As String = Nothing
                Dim low = c.Name.ToLowerInvariant()
                If low.StartsWith("__noname") Then c.Name = ""
                If eng.OriginalName(low) = low AndAlso t.NameMap.TryGetValue(low, written) Then c.Name = written
            Next
        End If
        f.Results.Add(r)
    End Sub

    ' ---------- procedures and EXEC ----------

    Private Sub StoreProcedure(p As ProcedureStatementBody)
        Dim name = p.ProcedureReference.Name.BaseIdentifier.Value
        Dim body = p.ScriptTokenStream.Skip(p.FirstTokenIndex).Take(p.LastTokenIndex - p.FirstTokenIndex + 1).Aggregate(New Text.StringBuilder, Function(sb, tk) sb.Append(tk.Text)).ToString()
        Exec("INSERT INTO tsql.procs (name, body) VALUES ($1, $2) ON CONFLICT (name) DO UPDATE SET body = EXCLUDED.body",
             {New Variable With {.Value = name}, New Variable With {.Value = body}}.ToList(), False)
        eng.ForgetProcedure(name)
    End Sub

    Private Sub RunExecute(s As ExecuteStatement, f As Frame)
        Dim ent = s.ExecuteSpecification.ExecutableEntity
        If TypeOf ent Is ExecutableStringList Then
            Dim sl = DirectCast(ent, ExecutableStringList)
            Dim sql As New Text.StringBuilder
            For Each part In sl.Strings
                sql.Append(System.Convert.ToString(Evaluate(part, "nvarchar(max)", f), Invariant))
            Next
            ' The inner frame starts with NoCount off, so dynamic SQL reports row counts even
            ' after SET NOCOUNT ON. In SQL Server that setting belongs to the session and also
            ' applies inside EXEC of a string.
            Dim inner As New Frame With {.Results = f.Results}
            For Each b In Parse(sql.ToString()).Batches
                RunList(b.Statements, inner)
            Next
            Return
        End If
        Dim pr = DirectCast(ent, ExecutableProcedureReference)
        ' EXEC of a variable holding a procedure name is refused here, while SQL Server runs the
        ' procedure the variable names.
        If pr.ProcedureReference.ProcedureReference Is Nothing Then Throw Translator.Fail("EXEC of a procedure variable")
        Dim name = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value
        Dim args As New List(Of KeyValuePair(Of String, Variable))
        For Each a In pr.Parameters
            Dim v As New Variable With {.TypeName = "nvarchar"}
            If TypeOf a.ParameterValue Is VariableReference Then
                Dim src = FindVar(DirectCast(a.ParameterValue, VariableReference).Name, f)
                v.TypeName = src.TypeName
                v.Value = src.Value
            ElseIf TypeOf a.ParameterValue Is IntegerLiteral Then
                v.TypeName = "int"
                v.Value = Evaluate(a.ParameterValue, "int", f)
            ElseIf TypeOf a.ParameterValue Is ColumnReferenceExpression AndAlso DirectCast(a.ParameterValue, ColumnReferenceExpression).ColumnType = ColumnType.Regular Then
                ' EXEC p default / bare word: T-SQL takes an unquoted word as a string.
                v.Value = DirectCast(a.ParameterValue, ColumnReferenceExpression).MultiPartIdentifier.Identifiers(0).Value
            Else
                v.Value = Evaluate(a.ParameterValue, "nvarchar(max)", f)
            End If
            args.Add(New KeyValuePair(Of String, Variable)(If(a.Variable Is Nothing, Nothing, a.Variable.Name.TrimStart("@"c)), v))
        Next
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            RunExecuteSql(args, f)
        Else
            CallProcedure(name, args, f)
        End If
    End Sub

    Private Sub RunExecuteSql(args As List(Of KeyValuePair(Of String, Variable)), f As Frame)
        Dim sql = System.Convert.ToString(args(0).Value.Value, Invariant)
        ' As with EXEC of a string, NoCount is not carried into sp_executesql here, unlike SQL
        ' Server, where the session setting applies.
        Dim inner As New Frame With {.Results = f.Results}
        If args.Count > 1 Then
            Dim decl = System.Convert.ToString(args(1).Value.Value, Invariant)
            Dim names As New List(Of String)
            For Each m As Match In Regex.Matches(decl, "@(\w+)\s+(\w+(\s*\([^)]*\))?)")
                Dim n = m.Groups(1).Value
                names.Add(n)
                inner.Vars(n) = New Variable With {.Name = n, .TypeName = m.Groups(2).Value.ToLowerInvariant()}
            Next
            Dim pos = 0
            For Each a In args.Skip(2)
                Dim n = If(a.Key, If(pos < names.Count, names(pos), Nothing))
                pos += 1
                Dim v As Variable = Nothing
                If n IsNot Nothing AndAlso inner.Vars.TryGetValue(n, v) Then v.Value = CoerceValue(a.Value.Value, v.TypeName)
            Next
        End If
        For Each b In Parse(sql).Batches
            RunList(b.Statements, inner)
        Next
    End Sub

    Private Sub CallProcedure(name As String, args As List(Of KeyValuePair(Of String, Variable)), f As Frame)
        Dim proc = eng.FindProcedure(name, conn)
        Dim inner As New Frame With {.Results = f.Results, .NoCount = f.NoCount}
        Dim ps = proc.Parameters
        For i = 0 To ps.Count - 1
            Dim n = ps(i).VariableName.Value.TrimStart("@"c)
            Dim v As New Variable With {.Name = n, .TypeName = TypeText(ps(i).DataType)}
            Dim given As Variable = Nothing
            For Each a In args
                If a.Key IsNot Nothing AndAlso a.Key.Equals(n, StringComparison.OrdinalIgnoreCase) Then given = a.Value
            Next
            If given Is Nothing AndAlso i < args.Count AndAlso args(i).Key Is Nothing Then given = args(i).Value
            If given IsNot Nothing Then
                v.Value = CoerceValue(given.Value, v.TypeName)
            ElseIf ps(i).Value IsNot Nothing Then
                v.Value = Evaluate(ps(i).Value, v.TypeName, inner)
            Else
                Throw New EngineException("Procedure or function '" & name & "' expects parameter '@" & n & "', which was not supplied.", 201)
            End If
            ' The value lives only in the inner frame, so OUTPUT parameters give nothing back to
            ' the caller in this stub. SQL Server copies them back into the caller's variables.
            inner.Vars(n) = v
        Next
        ' #temp tables made by the procedure go when it ends, as in T-SQL.
        Dim before As New HashSet(Of String)(temps.Keys)
        Try
            If proc.StatementList IsNot Nothing Then RunList(proc.StatementList.Statements, inner)
        Finally
            For Each n In temps.Keys.Where(Function(k) Not before.Contains(k)).ToList()
                Try
                    Exec("DROP TABLE IF EXISTS """ & n.Replace("""", """""") & """", New List(Of Variable), False)
                Catch
                End Try
                temps.Remove(n)
            Next
        End Try
    End Sub
End Class
