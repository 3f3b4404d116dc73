' Stand-in for SQL Server (the real product can't be had here): INSERT/UPDATE/DELETE and DDL in PostgreSQL form.

Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Friend Class Translator

    ' ---------- INSERT / UPDATE / DELETE ----------

    ' SQL to run after the INSERT (moves an identity sequence), or Nothing.
    Public AfterInsert As String

    Public Function DmlSql(s As TSqlStatement) As String
        Select Case True
            Case TypeOf s Is InsertStatement : Return InsertSql(DirectCast(s, InsertStatement).InsertSpecification)
            Case TypeOf s Is UpdateStatement : Return UpdateSql(DirectCast(s, UpdateStatement).UpdateSpecification)
            Case Else : Return DeleteSql(DirectCast(s, DeleteStatement).DeleteSpecification)
        End Select
    End Function

    Private Function TargetTable(t As TableReference) As NamedTableReference
        Dim nt = TryCast(t, NamedTableReference)
        If nt Is Nothing Then Throw Fail("this target of INSERT/UPDATE/DELETE (" & t.GetType().Name & ")")
        Return nt
    End Function

    Private Function InsertSql(spec As InsertSpecification) As String
        Dim target = TargetTable(spec.Target)
        Dim tbl = BaseName(target.SchemaObject).ToLowerInvariant()
        Dim cols As New List(Of String)
        If spec.Columns.Count > 0 Then
            For Each c In spec.Columns
                Dim ids = c.MultiPartIdentifier.Identifiers
                cols.Add(ids(ids.Count - 1).Value)
            Next
        Else
            ' Without a column list T-SQL fills every column but the IDENTITY one.
            Dim known = TableColumns(tbl)
            Dim identity = If(tbl.StartsWith("#"), Nothing, eng.IdentityOf(tbl))
            If known IsNot Nothing Then cols.AddRange(known.Where(Function(c) c <> identity))
        End If
        ' An explicit value for an IDENTITY column moves its sequence on, as SQL Server does.
        Dim ident = If(tbl.StartsWith("#"), Nothing, eng.IdentityOf(tbl))
        If ident IsNot Nothing AndAlso cols.Any(Function(c) c.Equals(ident, StringComparison.OrdinalIgnoreCase)) Then
            ' Unlike SQL Server, this stub accepts an explicit IDENTITY value without SET
            ' IDENTITY_INSERT ON. It then sets the sequence to the column's largest value, which
            ' can move it back below values already handed out once rows were deleted. SQL Server
            ' only moves the identity forward.
            AfterInsert = "SELECT setval(pg_get_serial_sequence(" & Lit(Q(tbl)) & ", " & Lit(ident) & "), m) FROM (SELECT max(" & Q(ident) & ") AS m FROM " & Q(tbl) & ") x WHERE m IS NOT NULL"
        End If
        Dim sb As New StringBuilder("INSERT INTO ")
        sb.Append(TableName(target.SchemaObject))
        If cols.Count > 0 Then sb.Append(" (").Append(String.Join(", ", cols.Select(Function(c) Q(c)))).Append(")")
        scopes.Add(New Dictionary(Of String, String) From {{tbl, tbl}})
        Try
            Select Case True
                Case TypeOf spec.InsertSource Is ValuesInsertSource
                    Dim rows As New List(Of String)
                    For Each rv In DirectCast(spec.InsertSource, ValuesInsertSource).RowValues
                        Dim vals As New List(Of String)
                        For i = 0 To rv.ColumnValues.Count - 1
                            Dim v = rv.ColumnValues(i)
                            If TypeOf v Is DefaultLiteral Then
                                vals.Add("DEFAULT")
                            Else
                                Dim cls = If(i < cols.Count, TableColumnClass(tbl, cols(i).ToLowerInvariant()), Nothing)
                                vals.Add(Coerce(If(cls, ""), v))
                            End If
                        Next
                        rows.Add("(" & String.Join(", ", vals) & ")")
                    Next
                    sb.Append(" VALUES ").Append(String.Join(", ", rows))
                Case TypeOf spec.InsertSource Is SelectInsertSource
                    sb.Append(" ").Append(Query(DirectCast(spec.InsertSource, SelectInsertSource).Select))
                Case Else
                    ' INSERT ... EXEC fails in this stub, whereas SQL Server runs the procedure
                    ' and inserts the rows it returns.
                    Throw Fail("INSERT ... EXEC")
            End Select
        Finally
            scopes.RemoveAt(scopes.Count - 1)
        End Try
        Return sb.ToString()
    End Function

    ' Flattens a FROM list of inner joins into tables and join conditions; False when an outer join is in it.
    Private Function Flatten(t As TableReference, refs As List(Of TableReference), conds As List(Of BooleanExpression)) As Boolean
        Select Case True
            Case TypeOf t Is QualifiedJoin
                Dim j = DirectCast(t, QualifiedJoin)
                If j.QualifiedJoinType <> QualifiedJoinType.Inner Then Return False
                conds.Add(j.SearchCondition)
                Return Flatten(j.FirstTableReference, refs, conds) AndAlso Flatten(j.SecondTableReference, refs, conds)
            Case TypeOf t Is JoinParenthesisTableReference
                Return Flatten(DirectCast(t, JoinParenthesisTableReference).Join, refs, conds)
            Case TypeOf t Is UnqualifiedJoin
                Dim j = DirectCast(t, UnqualifiedJoin)
                If j.UnqualifiedJoinType <> UnqualifiedJoinType.CrossJoin Then Return False
                Return Flatten(j.FirstTableReference, refs, conds) AndAlso Flatten(j.SecondTableReference, refs, conds)
            Case Else
                refs.Add(t)
                Return True
        End Select
    End Function

    ' UPDATE/DELETE with a FROM clause: the target table with its alias, the other tables and the conditions.
    Private Function SplitFrom(targetName As String, from As FromClause, ByRef table As NamedTableReference, ByRef rest As String, ByRef conds As List(Of String)) As Boolean
        Dim refs As New List(Of TableReference)
        Dim cs As New List(Of BooleanExpression)
        For Each t In from.TableReferences
            If Not Flatten(t, refs, cs) Then Return False
        Next
        For Each r In refs
            Dim nt = TryCast(r, NamedTableReference)
            If nt Is Nothing Then Continue For
            Dim key = If(nt.Alias Is Nothing, BaseName(nt.SchemaObject), nt.Alias.Value)
            If key.Equals(targetName, StringComparison.OrdinalIgnoreCase) Then
                table = nt
                Exit For
            End If
        Next
        If table IsNot Nothing Then refs.Remove(table)
        rest = String.Join(", ", refs.Select(Function(r) TableRef(r)))
        conds = cs.Select(Function(c) Cond(c)).ToList()
        Return True
    End Function

    Private Function UpdateSql(spec As UpdateSpecification) As String
        Dim target = TargetTable(spec.Target)
        Dim targetName = BaseName(target.SchemaObject)
        Dim scope As New Dictionary(Of String, String)(StringComparer.Ordinal)
        If spec.FromClause IsNot Nothing Then
            For Each t In spec.FromClause.TableReferences
                CollectAliases(t, scope)
            Next
        End If
        Dim tbl As String = Nothing
        If Not scope.TryGetValue(targetName.ToLowerInvariant(), tbl) Then tbl = targetName.ToLowerInvariant()
        If Not scope.ContainsKey(tbl) AndAlso Not scope.ContainsKey(targetName.ToLowerInvariant()) Then scope(tbl) = tbl
        scopes.Add(scope)
        Try
            Dim head As String
            Dim from As String = Nothing
            Dim conds As New List(Of String)
            If spec.FromClause Is Nothing Then
                head = "UPDATE " & TableName(target.SchemaObject)
            Else
                Dim table As NamedTableReference = Nothing
                Dim rest As String = Nothing
                ' An UPDATE or DELETE whose FROM holds an outer join fails in this stub, whereas
                ' SQL Server runs it.
                If Not SplitFrom(targetName, spec.FromClause, table, rest, conds) Then Throw Fail("UPDATE ... FROM with outer joins")
                If table Is Nothing Then
                    head = "UPDATE " & TableName(target.SchemaObject)
                Else
                    head = "UPDATE " & TableRef(table)
                End If
                If rest <> "" Then from = rest
            End If
            Dim sets As New List(Of String)
            For Each c In spec.SetClauses
                Dim a = TryCast(c, AssignmentSetClause)
                If a Is Nothing OrElse a.Column Is Nothing Then Throw Fail("this SET clause")
                Dim ids = a.Column.MultiPartIdentifier.Identifiers
                Dim col = ids(ids.Count - 1).Value
                Dim cls = TableColumnClass(tbl, col.ToLowerInvariant())
                Dim v = Coerce(If(cls, ""), a.NewValue)
                ' Only += and -= are honoured. SQL Server's *=, /=, %=, &=, |= and ^= fall through
                ' and are written as a plain assignment of the right-hand value.
                If a.AssignmentKind = AssignmentKind.AddEquals Then v = Q(col) & " + " & v
                If a.AssignmentKind = AssignmentKind.SubtractEquals Then v = Q(col) & " - " & v
                sets.Add(Q(col) & " = " & v)
            Next
            Dim sql = head & " SET " & String.Join(", ", sets)
            If from IsNot Nothing Then sql &= " FROM " & from
            If spec.WhereClause IsNot Nothing Then conds.Add(Cond(spec.WhereClause.SearchCondition))
            If conds.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", conds)
            Return sql
        Finally
            scopes.RemoveAt(scopes.Count - 1)
        End Try
    End Function

    Private Function DeleteSql(spec As DeleteSpecification) As String
        Dim target = TargetTable(spec.Target)
        Dim targetName = BaseName(target.SchemaObject)
        Dim scope As New Dictionary(Of String, String)(StringComparer.Ordinal)
        If spec.FromClause IsNot Nothing Then
            For Each t In spec.FromClause.TableReferences
                CollectAliases(t, scope)
            Next
        End If
        If Not scope.ContainsKey(targetName.ToLowerInvariant()) Then scope(targetName.ToLowerInvariant()) = targetName.ToLowerInvariant()
        scopes.Add(scope)
        Try
            Dim sql As String
            Dim conds As New List(Of String)
            If spec.FromClause Is Nothing Then
                sql = "DELETE FROM " & TableRef(target)
            Else
                Dim table As NamedTableReference = Nothing
                Dim rest As String = Nothing
                If Not SplitFrom(targetName, spec.FromClause, table, rest, conds) Then Throw Fail("DELETE ... FROM with outer joins")
                sql = "DELETE FROM " & If(table Is Nothing, TableRef(target), TableRef(table))
                If rest <> "" Then sql &= " USING " & rest
            End If
            If spec.WhereClause IsNot Nothing Then conds.Add(Cond(spec.WhereClause.SearchCondition))
            If conds.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", conds)
            Return sql
        Finally
            scopes.RemoveAt(scopes.Count - 1)
        End Try
    End Function

    ' ---------- DDL ----------

    Private Shared Function NameRow(orig As String, kind As String) As String
        Return "INSERT INTO tsql.names (lname, orig, kind) VALUES (" & Lit(orig.ToLowerInvariant()) & ", " & Lit(orig) & ", '" & kind & "') ON CONFLICT (lname) DO NOTHING;"
    End Function

    ' The PostgreSQL for a DDL statement; Nothing when there is nothing to do.
    Public Function DdlSql(s As TSqlStatement) As String
        Select Case True
            Case TypeOf s Is CreateTableStatement
                Dim c = DirectCast(s, CreateTableStatement)
                Dim name = TempName(BaseName(c.SchemaObjectName))
                Dim parts As New List(Of String)
                Dim names As New StringBuilder(NameRow(name, "T"))
                For Each cd In c.Definition.ColumnDefinitions
                    parts.Add(ColumnSql(cd))
                    names.Append(NameRow(cd.ColumnIdentifier.Value, "C"))
                Next
                ' Only PRIMARY KEY and UNIQUE table constraints are kept. FOREIGN KEY and CHECK
                ' table constraints are dropped without error, whereas SQL Server enforces them.
                For Each tc In c.Definition.TableConstraints
                    Dim u = TryCast(tc, UniqueConstraintDefinition)
                    If u IsNot Nothing Then
                        parts.Add(If(u.IsPrimaryKey, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", u.Columns.Select(Function(x) Q(x.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")")
                    End If
                Next
                Return "CREATE " & If(name.StartsWith("#"), "TEMP ", "") & "TABLE " & Q(name) & " (" & String.Join(", ", parts) & ");" & names.ToString()
            Case TypeOf s Is AlterTableAddTableElementStatement
                Dim a = DirectCast(s, AlterTableAddTableElementStatement)
                If a.Definition.ColumnDefinitions.Count = 0 Then Return Nothing
                Dim names As New StringBuilder
                Dim parts As New List(Of String)
                For Each cd In a.Definition.ColumnDefinitions
                    parts.Add("ADD COLUMN " & ColumnSql(cd))
                    names.Append(NameRow(cd.ColumnIdentifier.Value, "C"))
                Next
                Return "ALTER TABLE " & TableName(a.SchemaObjectName) & " " & String.Join(", ", parts) & ";" & names.ToString()
            Case TypeOf s Is ViewStatementBody
                Dim v = DirectCast(s, ViewStatementBody)
                Dim name = BaseName(v.SchemaObjectName)
                Dim cols = ""
                If v.Columns IsNot Nothing AndAlso v.Columns.Count > 0 Then cols = " (" & String.Join(", ", v.Columns.Select(Function(c) Q(c.Value))) & ")"
                Dim body = Query(v.SelectStatement.QueryExpression)
                ' The view's column names keep their written case.
                Dim colNames = String.Concat(NameMap.Values.Select(Function(n) NameRow(n, "C")))
                Return "CREATE OR REPLACE VIEW " & Q(name) & cols & " AS " & body & ";" & NameRow(name, "T") & colNames
            Case TypeOf s Is FunctionStatementBody
                Return FunctionDdl(DirectCast(s, FunctionStatementBody))
            Case TypeOf s Is CreateIndexStatement
                Dim ci = DirectCast(s, CreateIndexStatement)
                ' The sort direction and INCLUDE columns of the index are not written, so every
                ' key column is ascending in this stub.
                Return "CREATE " & If(ci.Unique, "UNIQUE ", "") & "INDEX " & Q(ci.Name.Value) & " ON " & TableName(ci.OnName) & " (" &
                    String.Join(", ", ci.Columns.Select(Function(c) Q(c.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")"
            Case TypeOf s Is DropTableStatement
                ' With IF EXISTS, dropping a missing table, view or function succeeds silently,
                ' whereas SQL Server's plain DROP fails on a missing object. Deleting a missing
                ' procedure's row likewise succeeds.
                Return String.Join(";", DirectCast(s, DropTableStatement).Objects.Select(Function(o) "DROP TABLE IF EXISTS " & Q(TempName(BaseName(o)))))
            Case TypeOf s Is DropViewStatement
                Return String.Join(";", DirectCast(s, DropViewStatement).Objects.Select(Function(o) "DROP VIEW IF EXISTS " & TableName(o)))
            Case TypeOf s Is DropFunctionStatement
                Return String.Join(";", DirectCast(s, DropFunctionStatement).Objects.Select(Function(o) "DROP FUNCTION IF EXISTS dbo." & Q(BaseName(o))))
            Case TypeOf s Is DropProcedureStatement
                Return String.Join(";", DirectCast(s, DropProcedureStatement).Objects.Select(Function(o) "DELETE FROM tsql.procs WHERE name = " & Lit(BaseName(o))))
            Case TypeOf s Is TruncateTableStatement
                Return "TRUNCATE TABLE " & TableName(DirectCast(s, TruncateTableStatement).TableName)
            ' These statements do nothing in this stub, whereas SQL Server applies the constraint
            ' change, the table option or the database switch.
            Case TypeOf s Is AlterTableConstraintModificationStatement, TypeOf s Is AlterTableSetStatement, TypeOf s Is UseStatement
                Return Nothing
            Case Else
                Throw Fail("the statement " & s.GetType().Name)
        End Select
    End Function

    Private Function ColumnSql(cd As ColumnDefinition) As String
        If cd.DataType Is Nothing Then Throw Fail("computed columns")
        Dim cls = ClassOfType(TypeNameOf(cd.DataType))
        Dim sb As New StringBuilder(Q(cd.ColumnIdentifier.Value) & " " & PgType(cd.DataType))
        If cd.IdentityOptions IsNot Nothing Then
            sb.Append(" GENERATED BY DEFAULT AS IDENTITY")
            If cd.IdentityOptions.IdentitySeed IsNot Nothing Then
                sb.Append(" (START WITH ").Append(Expr(cd.IdentityOptions.IdentitySeed))
                If cd.IdentityOptions.IdentityIncrement IsNot Nothing Then sb.Append(" INCREMENT BY ").Append(Expr(cd.IdentityOptions.IdentityIncrement))
                sb.Append(")")
            End If
        End If
        If cd.DefaultConstraint IsNot Nothing Then sb.Append(" DEFAULT ").Append(Coerce(cls, cd.DefaultConstraint.Expression))
        ' Column constraints other than NULL, NOT NULL, PRIMARY KEY and UNIQUE, such as CHECK or a
        ' foreign key, are skipped without error.
        For Each c In cd.Constraints
            Select Case True
                Case TypeOf c Is NullableConstraintDefinition
                    sb.Append(If(DirectCast(c, NullableConstraintDefinition).Nullable, " NULL", " NOT NULL"))
                Case TypeOf c Is UniqueConstraintDefinition
                    sb.Append(If(DirectCast(c, UniqueConstraintDefinition).IsPrimaryKey, " PRIMARY KEY", " UNIQUE"))
            End Select
        Next
        Return sb.ToString()
    End Function

    ' A scalar function: a SQL function when its body is one RETURN, PL/pgSQL otherwise.
    Private Function FunctionDdl(cf As FunctionStatementBody) As String
        Dim name = cf.Name.BaseIdentifier.Value
        Dim rt = TryCast(cf.ReturnType, ScalarFunctionReturnType)
        If rt Is Nothing Then Throw Fail("table-valued functions")
        FunctionVars = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim ps As New List(Of String)
        For Each p In cf.Parameters
            Dim n = p.VariableName.Value.TrimStart("@"c)
            FunctionVars(n) = "v_" & n.ToLowerInvariant()
            FunctionVarTypes(n) = TypeNameOf(p.DataType)
            ps.Add("v_" & n.ToLowerInvariant() & " " & PgType(p.DataType))
        Next
        Dim head = "CREATE OR REPLACE FUNCTION dbo." & Q(name) & "(" & String.Join(", ", ps) & ") RETURNS " & PgType(rt.DataType)
        Dim stmts As IList(Of TSqlStatement) = cf.StatementList.Statements
        While stmts.Count = 1 AndAlso TypeOf stmts(0) Is BeginEndBlockStatement
            stmts = DirectCast(stmts(0), BeginEndBlockStatement).StatementList.Statements
        End While
        Dim body As String
        If stmts.Count = 1 AndAlso TypeOf stmts(0) Is ReturnStatement Then
            body = " LANGUAGE sql STABLE AS $fn$ SELECT " & Expr(DirectCast(stmts(0), ReturnStatement).Expression) & " $fn$;"
        Else
            Dim decls As New StringBuilder
            DeclareAll(stmts, decls)
            Dim code As New StringBuilder
            For Each st In stmts
                code.Append(PlStatement(st))
            Next
            body = " LANGUAGE plpgsql STABLE AS $fn$ DECLARE " & decls.ToString() & " BEGIN " & code.ToString() & " END $fn$;"
        End If
        Return head & body & NameRow(name, "F")
    End Function

    Private Sub DeclareAll(stmts As IEnumerable(Of TSqlStatement), sb As StringBuilder)
        For Each st In stmts
            Select Case True
                Case TypeOf st Is DeclareVariableStatement
                    For Each d In DirectCast(st, DeclareVariableStatement).Declarations
                        Dim n = d.VariableName.Value.TrimStart("@"c)
                        FunctionVars(n) = "v_" & n.ToLowerInvariant()
                        FunctionVarTypes(n) = TypeNameOf(d.DataType)
                        sb.Append("v_").Append(n.ToLowerInvariant()).Append(" ").Append(PgType(d.DataType)).Append("; ")
                    Next
                Case TypeOf st Is BeginEndBlockStatement
                    DeclareAll(DirectCast(st, BeginEndBlockStatement).StatementList.Statements, sb)
                Case TypeOf st Is IfStatement
                    Dim i = DirectCast(st, IfStatement)
                    DeclareAll({i.ThenStatement}, sb)
                    If i.ElseStatement IsNot Nothing Then DeclareAll({i.ElseStatement}, sb)
                Case TypeOf st Is WhileStatement
                    DeclareAll({DirectCast(st, WhileStatement).Statement}, sb)
            End Select
        Next
    End Sub

    Private Function Assign(name As String, e As ScalarExpression) As String
        Dim n = name.TrimStart("@"c)
        Return FunctionVars(n) & " := " & Coerce(ClassOfType(FunctionVarTypes(n)), e) & "; "
    End Function

    Private Function PlStatement(st As TSqlStatement) As String
        Select Case True
            Case TypeOf st Is DeclareVariableStatement
                Dim sb As New StringBuilder
                For Each d In DirectCast(st, DeclareVariableStatement).Declarations
                    If d.Value IsNot Nothing Then sb.Append(Assign(d.VariableName.Value, d.Value))
                Next
                Return sb.ToString()
            Case TypeOf st Is SetVariableStatement
                Dim sv = DirectCast(st, SetVariableStatement)
                Return Assign(sv.Variable.Name, sv.Expression)
            Case TypeOf st Is IfStatement
                Dim i = DirectCast(st, IfStatement)
                Return "IF " & Cond(i.Predicate) & " THEN " & PlStatement(i.ThenStatement) &
                    If(i.ElseStatement Is Nothing, "", " ELSE " & PlStatement(i.ElseStatement)) & " END IF; "
            Case TypeOf st Is WhileStatement
                Dim w = DirectCast(st, WhileStatement)
                Return "WHILE " & Cond(w.Predicate) & " LOOP " & PlStatement(w.Statement) & " END LOOP; "
            Case TypeOf st Is BeginEndBlockStatement
                Return String.Concat(DirectCast(st, BeginEndBlockStatement).StatementList.Statements.Select(Function(x) PlStatement(x)))
            Case TypeOf st Is ReturnStatement
                Return "RETURN " & Expr(DirectCast(st, ReturnStatement).Expression) & "; "
            Case TypeOf st Is SelectStatement
                Dim sel = DirectCast(st, SelectStatement)
                Dim qs = TryCast(sel.QueryExpression, QuerySpecification)
                If qs Is Nothing Then Throw Fail("this SELECT in a function")
                Dim sb As New StringBuilder
                For Each el In qs.SelectElements
                    Dim sv = TryCast(el, SelectSetVariable)
                    If sv Is Nothing Then Throw Fail("a SELECT without assignment in a function")
                    Dim one As New QuerySpecification With {.FromClause = qs.FromClause, .WhereClause = qs.WhereClause, .GroupByClause = qs.GroupByClause, .HavingClause = qs.HavingClause}
                    one.SelectElements.Add(New SelectScalarExpression With {.Expression = sv.Expression})
                    Dim n = sv.Variable.Name.TrimStart("@"c)
                    ' Unlike SQL Server, a query that finds no row sets the variable to NULL
                    ' instead of leaving it unchanged. With several rows, LIMIT 1 takes an
                    ' unordered row, whereas SQL Server assigns from the last row processed.
                    sb.Append(FunctionVars(n)).Append(" := (").Append(Query(one)).Append(" LIMIT 1); ")
                Next
                Return sb.ToString()
            Case Else
                Throw Fail("the statement " & st.GetType().Name & " in a function")
        End Select
    End Function
End Class
