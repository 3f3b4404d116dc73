' Stand-in for SQL Server (the real product can't be had here): turns the T-SQL syntax tree into PostgreSQL SQL.

Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>
''' Builds PostgreSQL SQL text from a parsed T-SQL tree instead of running the statement as SQL
''' Server does. Query, QuerySpec and TableRef render statements, Cond renders predicates, and Expr
''' and FunctionSql render values. ClassOf guesses a type class that Coerce and Cond use to add
''' casts. Each variable use becomes a new $n parameter in Binds. Many constructs SQL Server runs
''' raise error 40000 through Fail.
''' </summary>
Friend Class Variable
    Public Name As String
    ' T-SQL type as declared, lower case, e.g. "int", "nvarchar", "datetime".
    Public TypeName As String
    Public Value As Object = DBNull.Value
End Class

Partial Friend Class Translator
    Private ReadOnly eng As Engine
    Private ReadOnly vars As Dictionary(Of String, Variable)
    ' Positional parameters ($1, $2, ...) in the order of first use.
    Public ReadOnly Binds As New List(Of Variable)
    ' Lower-case name -> name as written, to give result columns their written case back.
    Public ReadOnly NameMap As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ' Names of the top-level select list ("" for an unnamed expression); Nothing when not known.
    Public OutputNames As List(Of String)
    ' Variables assigned by SELECT @v = ... in the top-level select list.
    Public Assignments As List(Of String)
    ' In a PL/pgSQL function body, variables are names (v_x) instead of parameters.
    Public FunctionVars As Dictionary(Of String, String)
    Private ReadOnly scopes As New List(Of Dictionary(Of String, String))

    Public Sub New(engine As Engine, variables As Dictionary(Of String, Variable))
        eng = engine
        vars = variables
    End Sub

    Public Shared Function Fail(what As String) As Exception
        Return New EngineException("The stand-in does not support " & what & ".", 40000)
    End Function

    ' ---------- names ----------

    Public Function Q(name As String) As String
        Dim low = name.ToLowerInvariant()
        If Not NameMap.ContainsKey(low) Then NameMap(low) = name
        Return """" & low.Replace("""", """""") & """"
    End Function

    Public Shared Function BaseName(obj As SchemaObjectName) As String
        Return obj.BaseIdentifier.Value
    End Function

    ' #temp tables this statement creates or drops.
    Public ReadOnly TempTables As New List(Of String)
    Public Temps As Dictionary(Of String, Dictionary(Of String, String))

    Public Function TableName(obj As SchemaObjectName) As String
        ' Only the base name is kept, so a schema or database prefix such as other.T is dropped,
        ' whereas SQL Server uses the named schema and database.
        Return Q(BaseName(obj))
    End Function

    Private Function TempName(n As String) As String
        If n.StartsWith("#") Then TempTables.Add(n.ToLowerInvariant())
        Return n
    End Function

    Friend Function TableColumnClass(table As String, column As String) As String
        If table.StartsWith("#") Then
            Dim cols As Dictionary(Of String, String) = Nothing
            Dim c As String = Nothing
            If Temps IsNot Nothing AndAlso Temps.TryGetValue(table, cols) AndAlso cols.TryGetValue(column, c) Then Return c
            Return Nothing
        End If
        Return eng.ColumnClass(table, column)
    End Function

    Friend Function TableColumns(table As String) As List(Of String)
        If table.StartsWith("#") Then
            Dim cols As Dictionary(Of String, String) = Nothing
            If Temps IsNot Nothing AndAlso Temps.TryGetValue(table, cols) Then Return cols.Keys.ToList()
            Return Nothing
        End If
        Return eng.ColumnsOf(table)
    End Function

    ' ---------- types ----------

    ' Class of a T-SQL type name: datetime, date, money, numeric, bit, text, int, float, binary.
    Public Shared Function ClassOfType(t As String) As String
        Select Case t.ToLowerInvariant()
            Case "datetime", "smalldatetime", "datetime2" : Return "datetime"
            Case "date" : Return "date"
            Case "money", "smallmoney" : Return "money"
            Case "decimal", "numeric" : Return "numeric"
            Case "bit" : Return "bit"
            Case "int", "bigint", "smallint", "tinyint" : Return "int"
            Case "float", "real" : Return "float"
            Case "varbinary", "binary", "image" : Return "binary"
            Case Else : Return "text"
        End Select
    End Function

    Public Shared Function TypeNameOf(dt As DataTypeReference) As String
        If TypeOf dt Is SqlDataTypeReference Then Return DirectCast(dt, SqlDataTypeReference).SqlDataTypeOption.ToString().ToLowerInvariant()
        Dim p = TryCast(dt, ParameterizedDataTypeReference)
        If p IsNot Nothing AndAlso p.Name IsNot Nothing Then Return p.Name.BaseIdentifier.Value.ToLowerInvariant()
        Return "nvarchar"
    End Function

    Private Shared Function TypeParams(dt As DataTypeReference) As IList(Of Literal)
        Dim p = TryCast(dt, ParameterizedDataTypeReference)
        If p Is Nothing Then Return New List(Of Literal)
        Return p.Parameters
    End Function

    Public Shared Function PgType(dt As DataTypeReference) As String
        Dim t = TypeNameOf(dt)
        Dim ps = TypeParams(dt)
        Select Case t
            Case "int" : Return "integer"
            Case "bigint" : Return "bigint"
            ' tinyint becomes smallint, so negative values and values above 255, which SQL Server
            ' rejects for tinyint, are stored here.
            Case "smallint", "tinyint" : Return "smallint"
            ' SQL Server treats bit as a number that can be compared with 1 or used in arithmetic,
            ' which PostgreSQL's boolean does not allow without a cast.
            Case "bit" : Return "boolean"
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            Case "decimal", "numeric"
                If ps.Count = 0 Then Return "numeric(18,0)"
                If ps.Count = 1 Then Return "numeric(" & ps(0).Value & ",0)"
                Return "numeric(" & ps(0).Value & "," & ps(1).Value & ")"
            ' The precision is ignored: SQL Server stores float(1) to float(24) as a four-byte
            ' real, but here every float is double precision.
            Case "float" : Return "double precision"
            Case "real" : Return "real"
            ' All three become millisecond timestamps, so datetime2 loses the digits past three
            ' that SQL Server keeps (seven by default), and smalldatetime keeps the seconds that
            ' SQL Server rounds away.
            Case "datetime", "smalldatetime", "datetime2" : Return "timestamp(3)"
            Case "date" : Return "date"
            Case "varbinary", "binary", "image" : Return "bytea"
            Case "uniqueidentifier" : Return "uuid"
            ' Every other type, varchar(10) included, becomes citext with its length dropped. A
            ' longer value is stored whole, where SQL Server raises a truncation error.
            Case Else : Return "citext"
        End Select
    End Function

    Private Shared Function IsDateClass(c As String) As Boolean
        Return c = "datetime" OrElse c = "date"
    End Function

    Private Shared Function IsStringClass(c As String) As Boolean
        Return c = "text" OrElse c = "literal"
    End Function

    Private Function VarClass(name As String) As String
        Dim key = name.TrimStart("@"c)
        If FunctionVars IsNot Nothing AndAlso FunctionVarTypes.ContainsKey(key) Then Return ClassOfType(FunctionVarTypes(key))
        Dim v As Variable = Nothing
        If vars IsNot Nothing AndAlso vars.TryGetValue(key, v) Then Return ClassOfType(BaseType(v.TypeName))
        Return ""
    End Function

    Public ReadOnly FunctionVarTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function BaseType(t As String) As String
        If t Is Nothing Then Return "nvarchar"
        Dim i = t.IndexOf("("c)
        Return If(i >= 0, t.Substring(0, i), t).Trim().ToLowerInvariant()
    End Function

    Private Function ColumnClass(ids As IList(Of Identifier)) As String
        Dim col = ids(ids.Count - 1).Value.ToLowerInvariant()
        If ids.Count >= 2 Then
            Dim qual = ids(ids.Count - 2).Value.ToLowerInvariant()
            For i = scopes.Count - 1 To 0 Step -1
                Dim tbl As String = Nothing
                If scopes(i).TryGetValue(qual, tbl) Then
                    Dim c = TableColumnClass(tbl, col)
                    If c IsNot Nothing Then Return c
                    Exit For
                End If
            Next
        Else
            For i = scopes.Count - 1 To 0 Step -1
                For Each tbl In scopes(i).Values
                    Dim c = TableColumnClass(tbl, col)
                    If c IsNot Nothing Then Return c
                Next
            Next
        End If
        Return eng.AnyColumnClass(col)
    End Function

    ' The class of what an expression gives ("literal" for a string literal, "" when unknown).
    Public Function ClassOf(e As ScalarExpression) As String
        Select Case True
            Case TypeOf e Is StringLiteral : Return "literal"
            Case TypeOf e Is IntegerLiteral : Return "int"
            Case TypeOf e Is NumericLiteral : Return "numeric"
            Case TypeOf e Is MoneyLiteral : Return "money"
            Case TypeOf e Is RealLiteral : Return "float"
            Case TypeOf e Is NullLiteral : Return "null"
            Case TypeOf e Is VariableReference : Return VarClass(DirectCast(e, VariableReference).Name)
            Case TypeOf e Is ColumnReferenceExpression
                Dim c = DirectCast(e, ColumnReferenceExpression)
                If c.MultiPartIdentifier Is Nothing Then Return ""
                Return ColumnClass(c.MultiPartIdentifier.Identifiers)
            Case TypeOf e Is ParenthesisExpression : Return ClassOf(DirectCast(e, ParenthesisExpression).Expression)
            Case TypeOf e Is UnaryExpression : Return ClassOf(DirectCast(e, UnaryExpression).Expression)
            Case TypeOf e Is ConvertCall : Return ClassOfType(TypeNameOf(DirectCast(e, ConvertCall).DataType))
            Case TypeOf e Is CastCall : Return ClassOfType(TypeNameOf(DirectCast(e, CastCall).DataType))
            Case TypeOf e Is LeftFunctionCall, TypeOf e Is RightFunctionCall : Return "text"
            Case TypeOf e Is CoalesceExpression : Return ClassOf(DirectCast(e, CoalesceExpression).Expressions(0))
            Case TypeOf e Is SearchedCaseExpression : Return ClassOf(DirectCast(e, SearchedCaseExpression).WhenClauses(0).ThenExpression)
            Case TypeOf e Is SimpleCaseExpression : Return ClassOf(DirectCast(e, SimpleCaseExpression).WhenClauses(0).ThenExpression)
            Case TypeOf e Is ParameterlessCall : Return "datetime"
            Case TypeOf e Is BinaryExpression
                Dim b = DirectCast(e, BinaryExpression)
                Dim l = ClassOf(b.FirstExpression), r = ClassOf(b.SecondExpression)
                If IsStringClass(l) AndAlso IsStringClass(r) Then Return "text"
                If IsDateClass(l) OrElse IsDateClass(r) Then Return "datetime"
                If l = "" OrElse l = "literal" OrElse l = "null" Then Return r
                Return l
            Case TypeOf e Is FunctionCall
                Dim f = DirectCast(e, FunctionCall)
                If f.CallTarget IsNot Nothing Then Return ""
                Select Case f.FunctionName.Value.ToLowerInvariant()
                    Case "getdate", "getutcdate", "dateadd", "sysdatetime" : Return "datetime"
                    Case "datepart", "datediff", "isdate", "len", "datalength", "count", "charindex", "year", "month", "day", "col_length" : Return "int"
                    Case "replace", "substring", "upper", "lower", "ltrim", "rtrim", "str" : Return "text"
                    Case "isnull", "max", "min", "sum", "avg", "abs", "round"
                        If f.Parameters.Count > 0 Then Return ClassOf(f.Parameters(0))
                End Select
        End Select
        Return ""
    End Function

    ' The expression converted as T-SQL converts it implicitly to a column or value of class target.
    Public Function Coerce(target As String, e As ScalarExpression) As String
        Dim s = Expr(e)
        Dim c = ClassOf(e)
        If (target = "int" OrElse target = "float") AndAlso TypeOf e Is StringLiteral AndAlso DirectCast(e, StringLiteral).Value.Trim() = "" Then Return "0"
        If IsDateClass(target) AndAlso IsStringClass(c) Then Return "tsql.dt(" & s & ")"
        If (target = "money" OrElse target = "numeric") AndAlso IsStringClass(c) Then Return "tsql.money(" & s & ")"
        If target = "bit" AndAlso c = "text" Then Return "tsql.bit(" & s & ")"
        If target = "int" AndAlso c = "text" Then Return "tsql.int(" & s & ")"
        Return s
    End Function

    ' ---------- statements ----------

    Public Function SelectStatementSql(s As SelectStatement, Optional top As Boolean = True) As String
        Dim sql = Query(s.QueryExpression, top)
        If s.Into IsNot Nothing Then
            Dim n = TempName(BaseName(s.Into))
            sql = "CREATE " & If(n.StartsWith("#"), "TEMP ", "") & "TABLE " & Q(n) & " AS " & sql
        End If
        Return sql
    End Function

    Public Function Query(qe As QueryExpression, Optional top As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim limit As String = Nothing
        Select Case True
            Case TypeOf qe Is QuerySpecification
                sb.Append(QuerySpec(DirectCast(qe, QuerySpecification), top, limit))
                Return sb.ToString()
            Case TypeOf qe Is BinaryQueryExpression
                Dim b = DirectCast(qe, BinaryQueryExpression)
                sb.Append("(").Append(Query(b.FirstQueryExpression, top)).Append(")")
                Select Case b.BinaryQueryExpressionType
                    Case BinaryQueryExpressionType.Union : sb.Append(" UNION ")
                    Case BinaryQueryExpressionType.Except : sb.Append(" EXCEPT ")
                    Case Else : sb.Append(" INTERSECT ")
                End Select
                If b.All Then sb.Append("ALL ")
                sb.Append("(").Append(Query(b.SecondQueryExpression, False)).Append(")")
            Case TypeOf qe Is QueryParenthesisExpression
                sb.Append("(").Append(Query(DirectCast(qe, QueryParenthesisExpression).QueryExpression, top)).Append(")")
            Case Else
                Throw Fail(qe.GetType().Name)
        End Select
        If qe.OrderByClause IsNot Nothing Then sb.Append(OrderBy(qe.OrderByClause))
        Return sb.ToString()
    End Function

    Private Function OrderBy(o As OrderByClause) As String
        Dim parts As New List(Of String)
        For Each el In o.OrderByElements
            ' T-SQL sorts NULL as the lowest value.
            parts.Add(Expr(el.Expression) & If(el.SortOrder = SortOrder.Descending, " DESC NULLS LAST", " NULLS FIRST"))
        Next
        ' OFFSET ... FETCH is never read, so all rows come back where SQL Server returns one page.
        Return " ORDER BY " & String.Join(", ", parts)
    End Function

    Private Function QuerySpec(qs As QuerySpecification, top As Boolean, ByRef limit As String) As String
        Dim sb As New StringBuilder("SELECT ")
        Dim scope As New Dictionary(Of String, String)(StringComparer.Ordinal)
        If qs.FromClause IsNot Nothing Then
            For Each t In qs.FromClause.TableReferences
                CollectAliases(t, scope)
            Next
        End If
        scopes.Add(scope)
        Try
            If qs.UniqueRowFilter = UniqueRowFilter.Distinct Then sb.Append("DISTINCT ")
            Dim items As New List(Of String)
            Dim names As New List(Of String)
            Dim n = 0
            For Each el In qs.SelectElements
                n += 1
                Select Case True
                    Case TypeOf el Is SelectScalarExpression
                        Dim se = DirectCast(el, SelectScalarExpression)
                        Dim item = Expr(se.Expression)
                        If se.ColumnName IsNot Nothing Then
                            item &= " AS " & Q(se.ColumnName.Value)
                            If names IsNot Nothing Then names.Add(se.ColumnName.Value)
                        ElseIf TypeOf se.Expression Is ColumnReferenceExpression Then
                            Dim ids = DirectCast(se.Expression, ColumnReferenceExpression).MultiPartIdentifier.Identifiers
                            If names IsNot Nothing Then names.Add(ids(ids.Count - 1).Value)
                        Else
                            If names IsNot Nothing Then names.Add("")
                            ' T-SQL leaves such a column without a name.
                            If top Then item &= " AS ""__noname" & n & """"
                        End If
                        items.Add(item)
                    Case TypeOf el Is SelectStarExpression
                        Dim st = DirectCast(el, SelectStarExpression)
                        items.Add(If(st.Qualifier Is Nothing, "*", String.Join(".", st.Qualifier.Identifiers.Select(Function(i) Q(i.Value))) & ".*"))
                        names = Nothing
                    Case TypeOf el Is SelectSetVariable
                        Dim sv = DirectCast(el, SelectSetVariable)
                        If Not top Then Throw Fail("variable assignment in a subquery")
                        If Assignments Is Nothing Then Assignments = New List(Of String)
                        Assignments.Add(sv.Variable.Name.TrimStart("@"c))
                        items.Add(Expr(sv.Expression))
                        names = Nothing
                    Case Else
                        Throw Fail(el.GetType().Name)
                End Select
            Next
            If top Then OutputNames = names
            sb.Append(String.Join(", ", items))
            If qs.FromClause IsNot Nothing Then
                sb.Append(" FROM ").Append(String.Join(", ", qs.FromClause.TableReferences.Select(Function(t) TableRef(t))))
            End If
            If qs.WhereClause IsNot Nothing Then sb.Append(" WHERE ").Append(Cond(qs.WhereClause.SearchCondition))
            If qs.GroupByClause IsNot Nothing Then
                Dim gs As New List(Of String)
                For Each g In qs.GroupByClause.GroupingSpecifications
                    Dim eg = TryCast(g, ExpressionGroupingSpecification)
                    ' ROLLUP, CUBE and GROUPING SETS, which SQL Server supports, fail here.
                    If eg Is Nothing Then Throw Fail(g.GetType().Name)
                    gs.Add(Expr(eg.Expression))
                Next
                sb.Append(" GROUP BY ").Append(String.Join(", ", gs))
            End If
            If qs.HavingClause IsNot Nothing Then sb.Append(" HAVING ").Append(Cond(qs.HavingClause.SearchCondition))
            ' ORDER BY is kept in subqueries and derived tables too, where SQL Server rejects it
            ' unless TOP, OFFSET or FOR XML is given.
            If qs.OrderByClause IsNot Nothing Then sb.Append(OrderBy(qs.OrderByClause))
            If qs.TopRowFilter IsNot Nothing Then
                Dim tf = qs.TopRowFilter
                If tf.Percent Then
                    Dim lit = TryCast(StripParens(tf.Expression), Literal)
                    ' SQL Server returns that share of the rows. Here only 100 or more is
                    ' accepted, and then no limit is added.
                    If lit Is Nothing OrElse Val(lit.Value) < 100 Then Throw Fail("TOP n PERCENT below 100")
                Else
                    ' WITH TIES is never read, so rows tied with the last one are cut off where
                    ' SQL Server returns them.
                    sb.Append(" LIMIT ").Append(Expr(tf.Expression))
                End If
            End If
        Finally
            scopes.RemoveAt(scopes.Count - 1)
        End Try
        Return sb.ToString()
    End Function

    Private Shared Function StripParens(e As ScalarExpression) As ScalarExpression
        While TypeOf e Is ParenthesisExpression
            e = DirectCast(e, ParenthesisExpression).Expression
        End While
        Return e
    End Function

    Private Sub CollectAliases(t As TableReference, scope As Dictionary(Of String, String))
        Select Case True
            Case TypeOf t Is NamedTableReference
                Dim nt = DirectCast(t, NamedTableReference)
                Dim tbl = BaseName(nt.SchemaObject).ToLowerInvariant()
                scope(If(nt.Alias Is Nothing, tbl, nt.Alias.Value.ToLowerInvariant())) = tbl
            Case TypeOf t Is JoinTableReference
                Dim j = DirectCast(t, JoinTableReference)
                CollectAliases(j.FirstTableReference, scope)
                CollectAliases(j.SecondTableReference, scope)
            Case TypeOf t Is JoinParenthesisTableReference
                CollectAliases(DirectCast(t, JoinParenthesisTableReference).Join, scope)
        End Select
    End Sub

    Public Function TableRef(t As TableReference) As String
        Select Case True
            Case TypeOf t Is NamedTableReference
                Dim nt = DirectCast(t, NamedTableReference)
                Dim s = TableName(nt.SchemaObject)
                If nt.Alias IsNot Nothing Then s &= " AS " & Q(nt.Alias.Value)
                Return s
            Case TypeOf t Is QualifiedJoin
                Dim j = DirectCast(t, QualifiedJoin)
                Dim kind As String
                Select Case j.QualifiedJoinType
                    Case QualifiedJoinType.LeftOuter : kind = " LEFT JOIN "
                    Case QualifiedJoinType.RightOuter : kind = " RIGHT JOIN "
                    Case QualifiedJoinType.FullOuter : kind = " FULL JOIN "
                    Case Else : kind = " INNER JOIN "
                End Select
                ' Aliases of the joined tables are visible in the ON condition.
                Dim scope As New Dictionary(Of String, String)(StringComparer.Ordinal)
                CollectAliases(j, scope)
                scopes.Add(scope)
                Try
                    Dim second = TableRef(j.SecondTableReference)
                    If TypeOf j.SecondTableReference Is JoinTableReference Then second = "(" & second & ")"
                    Return TableRef(j.FirstTableReference) & kind & second & " ON " & Cond(j.SearchCondition)
                Finally
                    scopes.RemoveAt(scopes.Count - 1)
                End Try
            Case TypeOf t Is UnqualifiedJoin
                Dim j = DirectCast(t, UnqualifiedJoin)
                ' CROSS APPLY and OUTER APPLY, which SQL Server runs, fail here.
                If j.UnqualifiedJoinType <> UnqualifiedJoinType.CrossJoin Then Throw Fail("APPLY")
                Return TableRef(j.FirstTableReference) & " CROSS JOIN " & TableRef(j.SecondTableReference)
            Case TypeOf t Is JoinParenthesisTableReference
                Return "(" & TableRef(DirectCast(t, JoinParenthesisTableReference).Join) & ")"
            Case TypeOf t Is QueryDerivedTable
                Dim d = DirectCast(t, QueryDerivedTable)
                Dim s = "(" & Query(d.QueryExpression) & ")"
                ' SQL Server requires an alias on a derived table, but this stub accepts one
                ' without and names it __d.
                s &= " AS " & Q(If(d.Alias Is Nothing, "__d", d.Alias.Value))
                If d.Columns IsNot Nothing AndAlso d.Columns.Count > 0 Then s &= " (" & String.Join(", ", d.Columns.Select(Function(c) Q(c.Value))) & ")"
                Return s
            Case Else
                Throw Fail(t.GetType().Name)
        End Select
    End Function

    ' ---------- conditions ----------

    Public Function Cond(b As BooleanExpression) As String
        Select Case True
            Case TypeOf b Is BooleanComparisonExpression
                Dim c = DirectCast(b, BooleanComparisonExpression)
                Dim op As String
                Select Case c.ComparisonType
                    Case BooleanComparisonType.Equals : op = " = "
                    Case BooleanComparisonType.GreaterThan : op = " > "
                    Case BooleanComparisonType.LessThan : op = " < "
                    Case BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.NotLessThan : op = " >= "
                    Case BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotGreaterThan : op = " <= "
                    Case Else : op = " <> "
                End Select
                Dim l = ClassOf(c.FirstExpression), r = ClassOf(c.SecondExpression)
                ' Two string literals, as in 'a' = 'A', take the plain path below and compare
                ' case-sensitively. SQL Server's default case-insensitive collation finds them
                ' equal.
                If IsStringClass(l) AndAlso IsStringClass(r) AndAlso (l = "text" OrElse r = "text") Then
                    ' Text against text: case-insensitive, and = / <> ignore trailing spaces, as SQL Server's default collation does.
                    Dim x = Expr(c.FirstExpression), y = Expr(c.SecondExpression)
                    If op = " = " OrElse op = " <> " Then
                        x = "rtrim(" & x & ")"
                        y = "rtrim(" & y & ")"
                    End If
                    Return "((" & x & ")::citext" & op & "(" & y & ")::citext)"
                End If
                Return "(" & Coerce(r, c.FirstExpression) & op & Coerce(l, c.SecondExpression) & ")"
            Case TypeOf b Is BooleanBinaryExpression
                Dim bb = DirectCast(b, BooleanBinaryExpression)
                Return "(" & Cond(bb.FirstExpression) & If(bb.BinaryExpressionType = BooleanBinaryExpressionType.And, " AND ", " OR ") & Cond(bb.SecondExpression) & ")"
            Case TypeOf b Is BooleanNotExpression
                Return "(NOT " & Cond(DirectCast(b, BooleanNotExpression).Expression) & ")"
            Case TypeOf b Is BooleanParenthesisExpression
                Return Cond(DirectCast(b, BooleanParenthesisExpression).Expression)
            Case TypeOf b Is BooleanIsNullExpression
                Dim n = DirectCast(b, BooleanIsNullExpression)
                Dim s = Expr(n.Expression)
                If TypeOf n.Expression Is VariableReference AndAlso FunctionVars Is Nothing Then s &= "::" & BindPgType(VarClass(DirectCast(n.Expression, VariableReference).Name))
                Return "(" & s & If(n.IsNot, " IS NOT NULL)", " IS NULL)")
            Case TypeOf b Is LikePredicate
                Dim lp = DirectCast(b, LikePredicate)
                Dim s = Expr(lp.FirstExpression)
                If Not IsStringClass(ClassOf(lp.FirstExpression)) Then s = "tsql.str(" & s & ")"
                ' ILIKE knows only % and _, so SQL Server's [a-c] and [^a] classes in a pattern
                ' are matched as literal characters here.
                s &= If(lp.NotDefined, " NOT ILIKE ", " ILIKE ") & Expr(lp.SecondExpression)
                If lp.EscapeExpression IsNot Nothing Then s &= " ESCAPE " & Expr(lp.EscapeExpression)
                Return "(" & s & ")"
            Case TypeOf b Is InPredicate
                Dim ip = DirectCast(b, InPredicate)
                Dim s = Expr(ip.Expression) & If(ip.NotDefined, " NOT IN (", " IN (")
                If ip.Subquery IsNot Nothing Then
                    s &= Query(ip.Subquery.QueryExpression)
                Else
                    Dim l = ClassOf(ip.Expression)
                    If IsStringClass(l) AndAlso ip.Values.All(Function(v) IsStringClass(ClassOf(v))) Then
                        ' Text in a list of text: case-insensitive and blind to trailing spaces, as with =.
                        s = "rtrim(" & Expr(ip.Expression) & ")::citext" & If(ip.NotDefined, " NOT IN (", " IN (")
                        s &= String.Join(", ", ip.Values.Select(Function(v) "rtrim(" & Expr(v) & ")::citext"))
                    Else
                        s &= String.Join(", ", ip.Values.Select(Function(v) Coerce(l, v)))
                    End If
                End If
                Return "(" & s & "))"
            Case TypeOf b Is ExistsPredicate
                Return "(EXISTS (" & Query(DirectCast(b, ExistsPredicate).Subquery.QueryExpression) & "))"
            Case TypeOf b Is BooleanTernaryExpression
                Dim t = DirectCast(b, BooleanTernaryExpression)
                Dim c1 = ClassOf(t.FirstExpression)
                Dim c2 = ClassOf(t.SecondExpression)
                Return "(" & Coerce(c2, t.FirstExpression) & If(t.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, " NOT BETWEEN ", " BETWEEN ") &
                    Coerce(c1, t.SecondExpression) & " AND " & Coerce(c1, t.ThirdExpression) & ")"
            Case Else
                Throw Fail(b.GetType().Name)
        End Select
    End Function

    Public Shared Function BindPgType(c As String) As String
        Select Case c
            Case "datetime" : Return "timestamp"
            Case "date" : Return "date"
            Case "money", "numeric" : Return "numeric"
            Case "bit" : Return "boolean"
            Case "int" : Return "integer"
            Case "float" : Return "double precision"
            Case "binary" : Return "bytea"
            Case Else : Return "text"
        End Select
    End Function

    ' ---------- expressions ----------

    Private Function Bind(name As String) As String
        Dim key = name.TrimStart("@"c)
        If FunctionVars IsNot Nothing Then
            Dim fv As String = Nothing
            If FunctionVars.TryGetValue(key, fv) Then Return fv
            Throw New EngineException("Must declare the scalar variable ""@" & key & """.", 137)
        End If
        ' Each use is a parameter of its own: PostgreSQL deduces the type of an untyped parameter from
        ' where it stands, and two uses (e.g. a citext column and rtrim()) would disagree.
        Dim v As Variable = Nothing
        If vars Is Nothing OrElse Not vars.TryGetValue(key, v) Then Throw New EngineException("Must declare the scalar variable ""@" & key & """.", 137)
        Binds.Add(v)
        Return "$" & Binds.Count
    End Function

    Public Shared Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Public Function Expr(e As ScalarExpression) As String
        Select Case True
            Case TypeOf e Is StringLiteral
                Return Lit(DirectCast(e, StringLiteral).Value)
            Case TypeOf e Is IntegerLiteral, TypeOf e Is NumericLiteral
                Return DirectCast(e, Literal).Value
            Case TypeOf e Is MoneyLiteral
                Return "tsql.money(" & Lit(DirectCast(e, Literal).Value) & ")"
            Case TypeOf e Is RealLiteral
                Return DirectCast(e, Literal).Value & "::double precision"
            Case TypeOf e Is NullLiteral
                Return "NULL"
            Case TypeOf e Is BinaryLiteral
                Dim v = DirectCast(e, Literal).Value
                Return "'\x" & v.Substring(2) & "'::bytea"
            Case TypeOf e Is VariableReference
                Return Bind(DirectCast(e, VariableReference).Name)
            Case TypeOf e Is GlobalVariableExpression
                Dim g = DirectCast(e, GlobalVariableExpression).Name.ToLowerInvariant()
                Select Case g
                    Case "@@rowcount", "@@error", "@@trancount", "@@identity", "@@fetch_status" : Return Bind(g)
                    ' Other global variables, such as @@VERSION or @@SPID, fail here though SQL
                    ' Server has them.
                    Case Else : Throw Fail(g)
                End Select
            Case TypeOf e Is ColumnReferenceExpression
                Dim c = DirectCast(e, ColumnReferenceExpression)
                If c.ColumnType = ColumnType.Wildcard Then Return "*"
                If c.MultiPartIdentifier Is Nothing Then Throw Fail("column " & c.ColumnType.ToString())
                Dim ids = c.MultiPartIdentifier.Identifiers
                Dim parts = ids.Skip(Math.Max(0, ids.Count - 2)).Select(Function(i) Q(i.Value))
                Return String.Join(".", parts)
            Case TypeOf e Is ParenthesisExpression
                Return "(" & Expr(DirectCast(e, ParenthesisExpression).Expression) & ")"
            Case TypeOf e Is UnaryExpression
                Dim u = DirectCast(e, UnaryExpression)
                Select Case u.UnaryExpressionType
                    Case UnaryExpressionType.Negative : Return "(-" & Expr(u.Expression) & ")"
                    Case UnaryExpressionType.Positive : Return Expr(u.Expression)
                    Case Else : Return "(~" & Expr(u.Expression) & ")"
                End Select
            Case TypeOf e Is BinaryExpression
                Dim b = DirectCast(e, BinaryExpression)
                Dim op As String
                Select Case b.BinaryExpressionType
                    Case BinaryExpressionType.Add : op = " + "
                    Case BinaryExpressionType.Subtract : op = " - "
                    Case BinaryExpressionType.Multiply : op = " * "
                    Case BinaryExpressionType.Divide : op = " / "
                    Case BinaryExpressionType.Modulo : op = " % "
                    Case BinaryExpressionType.BitwiseAnd : op = " & "
                    Case BinaryExpressionType.BitwiseOr : op = " | "
                    Case Else : op = " # "
                End Select
                Dim l = ClassOf(b.FirstExpression), r = ClassOf(b.SecondExpression)
                Dim ls = Expr(b.FirstExpression), rs = Expr(b.SecondExpression)
                If op = " + " AndAlso IsStringClass(l) AndAlso IsStringClass(r) Then Return "(" & ls & " || " & rs & ")"
                If (l = "money" OrElse l = "numeric") AndAlso r = "literal" Then rs = "tsql.money(" & rs & ")"
                If (r = "money" OrElse r = "numeric") AndAlso l = "literal" Then ls = "tsql.money(" & ls & ")"
                Return "(" & ls & op & rs & ")"
            Case TypeOf e Is ConvertCall
                Dim c = DirectCast(e, ConvertCall)
                Return Convert(c.DataType, c.Parameter, c.Style)
            Case TypeOf e Is CastCall
                Dim c = DirectCast(e, CastCall)
                Return Convert(c.DataType, c.Parameter, Nothing)
            Case TypeOf e Is TryConvertCall
                Dim c = DirectCast(e, TryConvertCall)
                ' TRY_CONVERT is rendered exactly as CONVERT, with nothing added to give NULL on a
                ' failed conversion as SQL Server does.
                Return Convert(c.DataType, c.Parameter, c.Style)
            Case TypeOf e Is LeftFunctionCall
                Dim f = DirectCast(e, LeftFunctionCall)
                Return "left(" & Str(f.Parameters(0)) & ", " & Expr(f.Parameters(1)) & ")"
            Case TypeOf e Is RightFunctionCall
                Dim f = DirectCast(e, RightFunctionCall)
                Return "right(" & Str(f.Parameters(0)) & ", " & Expr(f.Parameters(1)) & ")"
            Case TypeOf e Is CoalesceExpression
                Dim c = DirectCast(e, CoalesceExpression)
                Return Coalesce(c.Expressions)
            Case TypeOf e Is NullIfExpression
                Dim n = DirectCast(e, NullIfExpression)
                Return "NULLIF(" & Expr(n.FirstExpression) & ", " & Coerce(ClassOf(n.FirstExpression), n.SecondExpression) & ")"
            Case TypeOf e Is IIfCall
                Dim i = DirectCast(e, IIfCall)
                Return "(CASE WHEN " & Cond(i.Predicate) & " THEN " & Expr(i.ThenExpression) & " ELSE " & Expr(i.ElseExpression) & " END)"
            Case TypeOf e Is SearchedCaseExpression
                Dim c = DirectCast(e, SearchedCaseExpression)
                Dim sb As New StringBuilder("(CASE")
                For Each w In c.WhenClauses
                    sb.Append(" WHEN ").Append(Cond(w.WhenExpression)).Append(" THEN ").Append(Expr(w.ThenExpression))
                Next
                If c.ElseExpression IsNot Nothing Then sb.Append(" ELSE ").Append(Expr(c.ElseExpression))
                Return sb.Append(" END)").ToString()
            Case TypeOf e Is SimpleCaseExpression
                Dim c = DirectCast(e, SimpleCaseExpression)
                Dim ic = ClassOf(c.InputExpression)
                Dim sb As New StringBuilder("(CASE ")
                sb.Append(Expr(c.InputExpression))
                For Each w In c.WhenClauses
                    sb.Append(" WHEN ").Append(Coerce(ic, w.WhenExpression)).Append(" THEN ").Append(Expr(w.ThenExpression))
                Next
                If c.ElseExpression IsNot Nothing Then sb.Append(" ELSE ").Append(Expr(c.ElseExpression))
                Return sb.Append(" END)").ToString()
            Case TypeOf e Is ScalarSubquery
                Return "(" & Query(DirectCast(e, ScalarSubquery).QueryExpression) & ")"
            Case TypeOf e Is ParameterlessCall
                Dim p = DirectCast(e, ParameterlessCall)
                If p.ParameterlessCallType = ParameterlessCallType.CurrentTimestamp Then Return "tsql.getdate()"
                Return "current_user"
            Case TypeOf e Is FunctionCall
                Return FunctionSql(DirectCast(e, FunctionCall))
            Case Else
                Throw Fail(e.GetType().Name)
        End Select
    End Function

    ' An argument that T-SQL would turn into a string.
    Private Function Str(e As ScalarExpression) As String
        Dim c = ClassOf(e)
        If IsStringClass(c) Then Return Expr(e)
        Return "tsql.str(" & Expr(e) & ")"
    End Function

    Private Function Coalesce(args As IList(Of ScalarExpression)) As String
        Dim c = ClassOf(args(0))
        Dim parts As New List(Of String) From {Expr(args(0))}
        For i = 1 To args.Count - 1
            parts.Add(Coerce(c, args(i)))
        Next
        Return "COALESCE(" & String.Join(", ", parts) & ")"
    End Function

    Private Function Convert(dt As DataTypeReference, arg As ScalarExpression, style As ScalarExpression) As String
        Dim t = TypeNameOf(dt)
        Dim x = Expr(arg)
        Select Case t
            Case "varchar", "nvarchar", "char", "nchar", "text", "ntext", "sysname"
                Dim ps = TypeParams(dt)
                Dim len = "30"
                If ps.Count > 0 Then len = If(TypeOf ps(0) Is MaxLiteral, "-1", ps(0).Value)
                If t = "text" OrElse t = "ntext" Then len = "-1"
                ' money turns into text with two decimals.
                If ClassOf(arg) = "money" Then x = "round(" & x & ", 2)"
                Return "tsql.varchar(" & x & ", " & If(style Is Nothing, "0", Expr(style)) & ", " & len & ")"
            Case "date" : Return "tsql.dt(" & x & ")::date"
            Case "datetime", "smalldatetime", "datetime2" : Return "tsql.dt(" & x & ")"
            Case "money", "smallmoney", "decimal", "numeric"
                Return "CAST(tsql.money(" & x & ") AS " & PgType(dt) & ")"
            Case "bit" : Return "tsql.bit(" & x & ")"
            Case Else
                If IsStringClass(ClassOf(arg)) AndAlso ClassOfType(t) = "int" Then x = "btrim(" & x & ")"
                Return "CAST(" & x & " AS " & PgType(dt) & ")"
        End Select
    End Function

    Private Function DatePartName(e As ScalarExpression) As String
        Dim c = TryCast(e, ColumnReferenceExpression)
        If c IsNot Nothing Then Return Lit(c.MultiPartIdentifier.Identifiers(0).Value.ToLowerInvariant())
        If TypeOf e Is IdentifierLiteral Then Return Lit(DirectCast(e, IdentifierLiteral).Value.ToLowerInvariant())
        Return Expr(e)
    End Function

    Private Function FunctionSql(f As FunctionCall) As String
        Dim name = f.FunctionName.Value.ToLowerInvariant()
        Dim ps = f.Parameters
        If TypeOf f.CallTarget Is ExpressionCallTarget Then
            ' The XML idiom for base64: CAST('' AS xml).value('xs:base64Binary(sql:variable("@v"))', 'varchar(max)').
            Dim lit = If(ps.Count > 0, TryCast(ps(0), StringLiteral), Nothing)
            Dim m = If(lit Is Nothing, Nothing, System.Text.RegularExpressions.Regex.Match(lit.Value, "^\s*xs:base64Binary\(\s*sql:variable\(\s*""(@\w+)""\s*\)\s*\)\s*$"))
            If name = "value" AndAlso m IsNot Nothing AndAlso m.Success Then
                Return "translate(encode(" & Bind(m.Groups(1).Value) & ", 'base64'), E'
', '')"
            End If
            Throw Fail("the XML method " & f.FunctionName.Value)
        End If
        ' Whatever schema the call names, dbo is used, so other.F(x) becomes dbo."f"(x).
        If f.CallTarget IsNot Nothing Then
            ' dbo.F(...): a user function in the dbo schema.
            Return "dbo." & Q(f.FunctionName.Value) & "(" & String.Join(", ", ps.Select(Function(p) Expr(p))) & ")"
        End If
        Dim args = Function() String.Join(", ", ps.Select(Function(p) Expr(p)))
        Select Case name
            Case "getdate", "sysdatetime" : Return "tsql.getdate()"
            Case "getutcdate" : Return "(now() AT TIME ZONE 'UTC')"
            Case "isnull" : Return Coalesce(ps)
            Case "dateadd"
                Dim n = Expr(ps(1))
                If {"numeric", "money", "float"}.Contains(ClassOf(ps(1))) Then n = "trunc(" & n & ")::integer"
                Return "tsql.dateadd(" & DatePartName(ps(0)) & ", " & n & ", " & Expr(ps(2)) & ")"
            Case "datepart" : Return "tsql.datepart(" & DatePartName(ps(0)) & ", " & Expr(ps(1)) & ")"
            Case "datediff" : Return "tsql.datediff(" & DatePartName(ps(0)) & ", " & Expr(ps(1)) & ", " & Expr(ps(2)) & ")"
            Case "year", "month", "day" : Return "tsql.datepart('" & name & "', " & Expr(ps(0)) & ")"
            Case "len" : Return "length(rtrim(" & Str(ps(0)) & "))"
            ' octet_length counts UTF-8 bytes, so DATALENGTH(N'abc') gives 3 here but 6 in SQL
            ' Server, which stores nvarchar in two bytes per character.
            Case "datalength" : Return "octet_length(" & Expr(ps(0)) & ")"
            Case "replace" : Return "replace(" & Str(ps(0)) & ", " & Expr(ps(1)) & ", " & Expr(ps(2)) & ")"
            Case "substring" : Return "substr(" & Str(ps(0)) & ", " & Expr(ps(1)) & ", " & Expr(ps(2)) & ")"
            Case "upper", "lower", "ltrim", "rtrim" : Return name & "(" & Str(ps(0)) & ")"
            Case "charindex"
                ' CHARINDEX's optional third argument, the start position, is ignored, so the
                ' search always begins at the first character.
                Dim s = "strpos(lower(" & Str(ps(1)) & "), lower(" & Str(ps(0)) & "))"
                Return s
            Case "ceiling" : Return "ceil(" & args() & ")"
            Case "abs", "floor", "round", "sum", "avg", "max", "min"
                Dim d = If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
                ' PostgreSQL's avg of integers gives numeric, so AVG over 1 and 2 is 1.5 here but
                ' 1 in SQL Server. Its sum of integers gives bigint, not int.
                Return name & "(" & d & args() & ")"
            Case "count"
                Dim d = If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
                Return "count(" & d & args() & ")::integer"
            ' DISTINCT is not read, so COUNT_BIG(DISTINCT x) counts every non-null x, unlike SQL
            ' Server.
            Case "count_big" : Return "count(" & args() & ")"
            Case "col_length" : Return "tsql.col_length(" & args() & ")"
            Case "isdate" : Return "tsql.isdate(" & Str(ps(0)) & ")"
            Case "object_id" : Return "tsql.object_id(" & Expr(ps(0)) & ")"
            Case "newid" : Return "gen_random_uuid()"
            ' The table named in IDENT_CURRENT is ignored. lastval() gives this session's last
            ' sequence value for any table, while SQL Server gives the named table's last identity
            ' from any session.
            Case "scope_identity", "ident_current" : Return "lastval()::numeric"
            Case Else
                ' Functions not listed, such as CONCAT, DATENAME or FORMAT, fail here though SQL
                ' Server has them.
                Throw Fail("the function " & f.FunctionName.Value)
        End Select
    End Function
End Class
