' Stand-in for SQL Server, used only to run the library's tests and example here.
' Turns one T-SQL statement (a ScriptDom tree) into SQLite SQL text, binding variables and parameters as SQLite parameters.

Imports SqlServerStandIn.EngineFunctions

''' <summary>A column of a table the schema created, with its declared SQL Server type.</summary>
Friend Class EngineColumn
    Public Name As String
    Public Decl As String
    Public Type As SqlType?
    Public IsIdentity As Boolean
    ''' <summary>A default added by ALTER TABLE (SQLite cannot add one): the engine puts it into INSERTs itself.</summary>
    Public DefaultSql As String
End Class

Friend Class EngineTable
    Public Name As String
    Public Columns As New List(Of EngineColumn)
    Public Function Find(name As String) As EngineColumn
        Return Columns.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function
    Public ReadOnly Property Identity As EngineColumn
        Get
            Return Columns.FirstOrDefault(Function(c) c.IsIdentity)
        End Get
    End Property
End Class

''' <summary>A T-SQL variable or parameter: its value in SQLite's form and its SQL Server type when known.</summary>
Friend Class EngineVariable
    Public Value As Object
    Public Type As SqlType?
    Public Sub New(value As Object, type As SqlType?)
        Me.Value = value
        Me.Type = type
    End Sub
End Class

''' <summary>What the select list says of one result column: its name ("" for none) and type when known.</summary>
Friend Class EngineColumnHint
    Public Name As String
    Public Type As SqlType?
End Class

Friend Class EngineTranslator
    Private ReadOnly _tables As Dictionary(Of String, EngineTable)
    Private ReadOnly _vars As Dictionary(Of String, EngineVariable)
    ''' <summary>SQLite parameter name -> value, for the text built so far.</summary>
    Public ReadOnly Binds As New Dictionary(Of String, Object)
    Private ReadOnly _byVar As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Tables in scope, innermost last: (alias or name, table or Nothing for a derived table).</summary>
    Private ReadOnly _scopes As New List(Of List(Of KeyValuePair(Of String, EngineTable)))
    Private _unnamed As Integer

    Public Sub New(tables As Dictionary(Of String, EngineTable), vars As Dictionary(Of String, EngineVariable))
        _tables = tables
        _vars = vars
    End Sub

    Public Shared Function Q(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Private Shared Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Private Shared Function NotSupported(what As String) As Exception
        Return New SqlErrorException(50000, "The SQL Server stand-in does not support " & what & ".")
    End Function

    Public Function Table(name As String) As EngineTable
        Dim t As EngineTable = Nothing
        _tables.TryGetValue(name, t)
        Return t
    End Function

    Public Function GetVariable(name As String) As EngineVariable
        Dim v As EngineVariable = Nothing
        If Not _vars.TryGetValue(name, v) Then
            If name.StartsWith("@@") Then Throw NotSupported(name)
            Throw New SqlErrorException(137, "Must declare the scalar variable """ & name & """.", 15)
        End If
        Return v
    End Function

    Private Function Bind(varName As String) As String
        Dim p As String = Nothing
        If Not _byVar.TryGetValue(varName, p) Then
            Dim v = GetVariable(varName)
            p = "@p" & Binds.Count
            Binds(p) = v.Value
            _byVar(varName) = p
        End If
        Return p
    End Function

    ' ---------------------------------------------------------------- scopes and column types

    Private Sub PushScope(from As FromClause, Optional extra As KeyValuePair(Of String, EngineTable)? = Nothing)
        Dim s As New List(Of KeyValuePair(Of String, EngineTable))
        If extra.HasValue Then s.Add(extra.Value)
        If from IsNot Nothing Then
            For Each r In from.TableReferences
                AddRefs(r, s)
            Next
        End If
        _scopes.Add(s)
    End Sub

    Private Sub PopScope()
        _scopes.RemoveAt(_scopes.Count - 1)
    End Sub

    Private Sub AddRefs(r As TableReference, s As List(Of KeyValuePair(Of String, EngineTable)))
        If TypeOf r Is NamedTableReference Then
            Dim n = CType(r, NamedTableReference)
            Dim name = n.SchemaObject.BaseIdentifier.Value
            s.Add(New KeyValuePair(Of String, EngineTable)(If(n.Alias?.Value, name), Table(name)))
        ElseIf TypeOf r Is JoinTableReference Then
            AddRefs(CType(r, JoinTableReference).FirstTableReference, s)
            AddRefs(CType(r, JoinTableReference).SecondTableReference, s)
        ElseIf TypeOf r Is JoinParenthesisTableReference Then
            AddRefs(CType(r, JoinParenthesisTableReference).Join, s)
        ElseIf TypeOf r Is TableReferenceWithAlias Then
            Dim a = CType(r, TableReferenceWithAlias).Alias
            If a IsNot Nothing Then s.Add(New KeyValuePair(Of String, EngineTable)(a.Value, Nothing))
        End If
    End Sub

    Private Function ResolveColumn(c As ColumnReferenceExpression) As EngineColumn
        If c.ColumnType <> ColumnType.Regular OrElse c.MultiPartIdentifier Is Nothing Then Return Nothing
        Dim ids = c.MultiPartIdentifier.Identifiers
        Dim col = ids(ids.Count - 1).Value
        Dim qual = If(ids.Count >= 2, ids(ids.Count - 2).Value, Nothing)
        For i = _scopes.Count - 1 To 0 Step -1
            For Each kv In _scopes(i)
                If qual IsNot Nothing Then
                    If String.Equals(kv.Key, qual, StringComparison.OrdinalIgnoreCase) Then Return kv.Value?.Find(col)
                ElseIf kv.Value IsNot Nothing Then
                    Dim f = kv.Value.Find(col)
                    If f IsNot Nothing Then Return f
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>The SQL Server type an expression is known to have without running it, or Nothing.</summary>
    Public Function StaticType(e As ScalarExpression) As SqlType?
        Select Case True
            Case TypeOf e Is ParenthesisExpression : Return StaticType(CType(e, ParenthesisExpression).Expression)
            Case TypeOf e Is StringLiteral : Return SqlType.NVarChar
            Case TypeOf e Is IntegerLiteral : Return SqlType.Int
            Case TypeOf e Is NumericLiteral, TypeOf e Is MoneyLiteral : Return SqlType.Decimal
            Case TypeOf e Is RealLiteral : Return SqlType.Float
            Case TypeOf e Is ColumnReferenceExpression : Return ResolveColumn(CType(e, ColumnReferenceExpression))?.Type
            Case TypeOf e Is VariableReference : Return GetVariable(CType(e, VariableReference).Name).Type
            Case TypeOf e Is GlobalVariableExpression : Return GetVariable(CType(e, GlobalVariableExpression).Name).Type
            Case TypeOf e Is CastCall : Return TypeOfDecl(DeclText(CType(e, CastCall).DataType))
            Case TypeOf e Is ConvertCall : Return TypeOfDecl(DeclText(CType(e, ConvertCall).DataType))
            Case TypeOf e Is LeftFunctionCall, TypeOf e Is RightFunctionCall : Return SqlType.NVarChar
            Case TypeOf e Is CoalesceExpression : Return StaticType(CType(e, CoalesceExpression).Expressions(0))
            Case TypeOf e Is UnaryExpression : Return StaticType(CType(e, UnaryExpression).Expression)
            Case TypeOf e Is BinaryExpression
                Dim b = CType(e, BinaryExpression)
                Dim t1 = StaticType(b.FirstExpression), t2 = StaticType(b.SecondExpression)
                If b.BinaryExpressionType = BinaryExpressionType.Add AndAlso (t1 = SqlType.NVarChar OrElse t2 = SqlType.NVarChar) Then Return SqlType.NVarChar
                If IsNumber(t1) AndAlso IsNumber(t2) Then
                    If t1 = SqlType.Float OrElse t2 = SqlType.Float Then Return SqlType.Float
                    If t1 = SqlType.Decimal OrElse t2 = SqlType.Decimal Then Return SqlType.Decimal
                    If t1 = SqlType.BigInt OrElse t2 = SqlType.BigInt Then Return SqlType.BigInt
                    Return SqlType.Int
                End If
                Return Nothing
            Case TypeOf e Is FunctionCall
                Dim f = CType(e, FunctionCall)
                Select Case f.FunctionName.Value.ToUpperInvariant()
                    Case "COUNT", "LEN", "CHARINDEX", "YEAR", "MONTH", "DAY", "DATEDIFF", "DATEPART", "ISNUMERIC", "DATALENGTH"
                        Return SqlType.Int
                    Case "COUNT_BIG" : Return SqlType.BigInt
                    Case "SCOPE_IDENTITY" : Return SqlType.Decimal
                    Case "GETDATE", "GETUTCDATE", "SYSDATETIME", "DATEADD" : Return SqlType.DateTime
                    Case "SUBSTRING", "LTRIM", "RTRIM", "TRIM", "UPPER", "LOWER", "REPLACE", "REPLICATE", "NEWID", "STR", "SPACE", "CONCAT"
                        Return SqlType.NVarChar
                    Case "ISNULL", "MAX", "MIN", "SUM", "ABS", "ROUND", "FLOOR", "CEILING"
                        If f.Parameters.Count > 0 Then Return StaticType(f.Parameters(0))
                End Select
        End Select
        Return Nothing
    End Function

    Private Shared Function IsNumber(t As SqlType?) As Boolean
        Return t.HasValue AndAlso (t.Value = SqlType.Int OrElse t.Value = SqlType.BigInt OrElse t.Value = SqlType.Float OrElse t.Value = SqlType.Decimal OrElse t.Value = SqlType.Bit)
    End Function

    Public Shared Function DeclText(dt As DataTypeReference) As String
        Dim name = dt.Name.BaseIdentifier.Value.ToUpperInvariant()
        Dim p = TryCast(dt, ParameterizedDataTypeReference)
        If p IsNot Nothing AndAlso p.Parameters.Count > 0 Then
            name &= "(" & String.Join(",", p.Parameters.Select(Function(l) l.Value.ToUpperInvariant())) & ")"
        End If
        Return name
    End Function

    ' ---------------------------------------------------------------- expressions

    Public Function Expr(e As ScalarExpression) As String
        Select Case True
            Case TypeOf e Is ColumnReferenceExpression
                Dim c = CType(e, ColumnReferenceExpression)
                If c.ColumnType = ColumnType.Wildcard Then
                    If c.MultiPartIdentifier Is Nothing Then Return "*"
                    Return String.Join(".", c.MultiPartIdentifier.Identifiers.Select(Function(i) Q(i.Value))) & ".*"
                End If
                If c.MultiPartIdentifier Is Nothing Then Throw NotSupported("this column reference")
                Dim ids = c.MultiPartIdentifier.Identifiers
                ' Only the last two name parts are kept, so a reference such as dbo.Orders.Id
                ' becomes "Orders"."Id". SQL Server resolves the database and schema parts of
                ' three- and four-part names, but this stub drops them.
                Return String.Join(".", ids.Skip(Math.Max(0, ids.Count - 2)).Select(Function(i) Q(i.Value)))
            Case TypeOf e Is IntegerLiteral, TypeOf e Is NumericLiteral, TypeOf e Is RealLiteral
                Return CType(e, Literal).Value
            Case TypeOf e Is MoneyLiteral
                Return CType(e, Literal).Value.TrimStart("$"c)
            Case TypeOf e Is StringLiteral
                Return Lit(CType(e, StringLiteral).Value)
            Case TypeOf e Is NullLiteral
                Return "NULL"
            Case TypeOf e Is BinaryLiteral
                Dim v = CType(e, BinaryLiteral).Value
                If v.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then v = v.Substring(2)
                If v.Length Mod 2 = 1 Then v = "0" & v
                Return "X'" & v & "'"
            Case TypeOf e Is VariableReference
                Return Bind(CType(e, VariableReference).Name)
            Case TypeOf e Is GlobalVariableExpression
                Return Bind(CType(e, GlobalVariableExpression).Name)
            Case TypeOf e Is ParenthesisExpression
                Return "(" & Expr(CType(e, ParenthesisExpression).Expression) & ")"
            Case TypeOf e Is UnaryExpression
                Dim u = CType(e, UnaryExpression)
                Select Case u.UnaryExpressionType
                    Case UnaryExpressionType.Negative : Return "(-" & Expr(u.Expression) & ")"
                    Case UnaryExpressionType.Positive : Return Expr(u.Expression)
                    Case Else : Return "(~" & Expr(u.Expression) & ")"
                End Select
            Case TypeOf e Is BinaryExpression
                Return Binary(CType(e, BinaryExpression))
            Case TypeOf e Is FunctionCall
                Return FunctionSql(CType(e, FunctionCall))
            Case TypeOf e Is LeftFunctionCall
                Dim f = CType(e, LeftFunctionCall)
                Return "substr(" & Expr(f.Parameters(0)) & ", 1, " & Expr(f.Parameters(1)) & ")"
            Case TypeOf e Is RightFunctionCall
                Dim f = CType(e, RightFunctionCall)
                Return "tsql_right(" & Expr(f.Parameters(0)) & ", " & Expr(f.Parameters(1)) & ")"
            Case TypeOf e Is CastCall
                Dim c = CType(e, CastCall)
                Return CastSql(Expr(c.Parameter), c.DataType, Nothing)
            ' TRY_CAST and TRY_CONVERT are translated exactly like CAST and CONVERT here. SQL
            ' Server returns NULL when the conversion fails; this stub gives whatever SQLite's
            ' conversion yields.
            Case TypeOf e Is TryCastCall
                Dim c = CType(e, TryCastCall)
                Return CastSql(Expr(c.Parameter), c.DataType, Nothing)
            Case TypeOf e Is ConvertCall
                Dim c = CType(e, ConvertCall)
                Return CastSql(Expr(c.Parameter), c.DataType, c.Style)
            Case TypeOf e Is TryConvertCall
                Dim c = CType(e, TryConvertCall)
                Return CastSql(Expr(c.Parameter), c.DataType, c.Style)
            Case TypeOf e Is CoalesceExpression
                Return "coalesce(" & String.Join(", ", CType(e, CoalesceExpression).Expressions.Select(AddressOf Expr)) & ")"
            Case TypeOf e Is NullIfExpression
                Dim n = CType(e, NullIfExpression)
                Return "nullif(" & Expr(n.FirstExpression) & ", " & Expr(n.SecondExpression) & ")"
            Case TypeOf e Is IIfCall
                Dim i = CType(e, IIfCall)
                Return "(CASE WHEN " & Bool(i.Predicate) & " THEN " & Expr(i.ThenExpression) & " ELSE " & Expr(i.ElseExpression) & " END)"
            Case TypeOf e Is SearchedCaseExpression
                Dim c = CType(e, SearchedCaseExpression)
                Dim sb As New StringBuilder("(CASE")
                For Each w In c.WhenClauses
                    sb.Append(" WHEN ").Append(Bool(w.WhenExpression)).Append(" THEN ").Append(Expr(w.ThenExpression))
                Next
                If c.ElseExpression IsNot Nothing Then sb.Append(" ELSE ").Append(Expr(c.ElseExpression))
                Return sb.Append(" END)").ToString()
            Case TypeOf e Is SimpleCaseExpression
                Dim c = CType(e, SimpleCaseExpression)
                Dim sb As New StringBuilder("(CASE " & Expr(c.InputExpression) & " COLLATE " & Collation)
                For Each w In c.WhenClauses
                    sb.Append(" WHEN ").Append(Expr(w.WhenExpression)).Append(" THEN ").Append(Expr(w.ThenExpression))
                Next
                If c.ElseExpression IsNot Nothing Then sb.Append(" ELSE ").Append(Expr(c.ElseExpression))
                Return sb.Append(" END)").ToString()
            Case TypeOf e Is ScalarSubquery
                Return "(" & Query(CType(e, ScalarSubquery).QueryExpression) & ")"
            Case TypeOf e Is ParameterlessCall
                Dim p = CType(e, ParameterlessCall)
                If p.ParameterlessCallType = ParameterlessCallType.CurrentTimestamp Then Return "tsql_getdate()"
                ' Every parameterless call except CURRENT_TIMESTAMP yields the fixed text 'dbo'.
                ' In SQL Server, CURRENT_USER, SESSION_USER, SYSTEM_USER and USER return the
                ' actual login or user name.
                Return "'dbo'"
        End Select
        Throw NotSupported("the expression " & e.GetType().Name)
    End Function

    Private Function Binary(b As BinaryExpression) As String
        Dim a = Expr(b.FirstExpression), c = Expr(b.SecondExpression)
        Select Case b.BinaryExpressionType
            Case BinaryExpressionType.Add
                Dim t1 = StaticType(b.FirstExpression), t2 = StaticType(b.SecondExpression)
                If t1 = SqlType.NVarChar OrElse t2 = SqlType.NVarChar Then Return "(" & a & " || " & c & ")"
                If IsNumber(t1) AndAlso IsNumber(t2) Then Return "(" & a & " + " & c & ")"
                Return "tsql_add(" & a & ", " & c & ")"
            Case BinaryExpressionType.Subtract : Return "(" & a & " - " & c & ")"
            Case BinaryExpressionType.Multiply : Return "(" & a & " * " & c & ")"
            ' In SQLite, division by zero and modulo by zero give NULL. SQL Server raises a
            ' divide-by-zero error instead.
            Case BinaryExpressionType.Divide : Return "(" & a & " / " & c & ")"
            Case BinaryExpressionType.Modulo : Return "(" & a & " % " & c & ")"
            Case BinaryExpressionType.BitwiseAnd : Return "(" & a & " & " & c & ")"
            Case BinaryExpressionType.BitwiseOr : Return "(" & a & " | " & c & ")"
            Case Else : Return "((" & a & " | " & c & ") - (" & a & " & " & c & "))"
        End Select
    End Function

    Private Shared Function PartArg(e As ScalarExpression) As String
        If TypeOf e Is ColumnReferenceExpression Then
            Dim ids = CType(e, ColumnReferenceExpression).MultiPartIdentifier.Identifiers
            Return Lit(ids(ids.Count - 1).Value)
        End If
        If TypeOf e Is StringLiteral OrElse TypeOf e Is IdentifierLiteral Then Return Lit(CType(e, Literal).Value)
        Throw NotSupported("this date part (" & e.GetType().Name & ")")
    End Function

    Private Function FunctionSql(f As FunctionCall) As String
        Dim name = f.FunctionName.Value.ToUpperInvariant()
        Dim args = f.Parameters
        Dim a = Function(i As Integer) Expr(args(i))
        Dim all = Function() String.Join(", ", args.Select(AddressOf Expr))
        Select Case name
            Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP" : Return "tsql_getdate()"
            Case "GETUTCDATE", "SYSUTCDATETIME" : Return "tsql_getutcdate()"
            Case "ISNULL" : Return "ifnull(" & a(0) & ", " & a(1) & ")"
            Case "NEWID" : Return "tsql_newid()"
            Case "LEN" : Return "length(rtrim(" & a(0) & ", ' '))"
            ' This counts the bytes of the value as SQLite holds it. SQL Server counts two bytes
            ' per character for nvarchar, so the results can differ for text.
            Case "DATALENGTH" : Return "length(CAST(" & a(0) & " AS BLOB))"
            Case "CHARINDEX" : Return "tsql_charindex(" & all() & ")"
            Case "SUBSTRING" : Return "substr(" & all() & ")"
            Case "LTRIM" : Return "ltrim(" & a(0) & ", ' ')"
            Case "RTRIM" : Return "rtrim(" & a(0) & ", ' ')"
            Case "TRIM" : Return "trim(" & a(0) & ", ' ')"
            Case "UPPER", "LOWER", "ABS" : Return name.ToLowerInvariant() & "(" & a(0) & ")"
            ' Any third ROUND argument (the truncate flag in SQL Server) is ignored. SQLite treats
            ' a negative length as zero, whereas SQL Server rounds to the left of the decimal
            ' point, so ROUND(125, -1) gives 130 there.
            Case "ROUND" : Return "round(" & a(0) & ", " & a(1) & ")"
            Case "FLOOR" : Return "tsql_floor(" & a(0) & ")"
            Case "CEILING" : Return "tsql_ceiling(" & a(0) & ")"
            Case "REPLACE" : Return "tsql_replace(" & all() & ")"
            Case "REPLICATE" : Return "tsql_replicate(" & all() & ")"
            Case "SPACE" : Return "tsql_replicate(' ', " & a(0) & ")"
            Case "CONCAT" : Return "(" & String.Join(" || ", args.Select(Function(x) "ifnull(tsql_tostr(" & Expr(x) & ", NULL), '')")) & ")"
            Case "ISNUMERIC" : Return "tsql_isnumeric(" & a(0) & ")"
            Case "YEAR", "MONTH", "DAY" : Return "tsql_datepart('" & name.ToLowerInvariant() & "', " & a(0) & ")"
            Case "DATEPART" : Return "tsql_datepart(" & PartArg(args(0)) & ", " & a(1) & ")"
            Case "DATEADD" : Return "tsql_dateadd(" & PartArg(args(0)) & ", " & a(1) & ", " & a(2) & ")"
            Case "DATEDIFF" : Return "tsql_datediff(" & PartArg(args(0)) & ", " & a(1) & ", " & a(2) & ")"
            ' SCOPE_IDENTITY reads the same bound value as @@IDENTITY. In SQL Server the two
            ' differ when a trigger inserts into another identity table, because SCOPE_IDENTITY is
            ' limited to the current scope.
            Case "SCOPE_IDENTITY" : Return Bind("@@IDENTITY")
            Case "OBJECT_ID"
                ' The result is the table's SQLite rowid, not a SQL Server object id. Only the dbo
                ' schema prefix is stripped, only tables and views are found, and any second
                ' (object type) argument is ignored.
                Return "(SELECT rowid FROM sqlite_master WHERE type IN ('table', 'view') AND lower(name) = lower(replace(replace(replace(replace(" & a(0) & ", '[dbo].', ''), 'dbo.', ''), '[', ''), ']', '')))"
            Case "COUNT", "SUM", "MAX", "MIN", "AVG", "COUNT_BIG"
                Dim distinct = If(f.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
                Dim fn = If(name = "COUNT_BIG", "count", name.ToLowerInvariant())
                ' SQLite's avg always returns a floating-point value. In SQL Server, AVG over an
                ' integer column returns an integer, so AVG of 1 and 2 gives 1 there but 1.5 here.
                If name = "AVG" Then Return "avg(" & distinct & a(0) & ")"
                Return fn & "(" & distinct & all() & ")"
        End Select
        Throw New SqlErrorException(195, "'" & f.FunctionName.Value & "' is not a recognized built-in function name.", 15)
    End Function

    ''' <summary>CAST/CONVERT of already translated SQL to a SQL Server type.</summary>
    Public Function CastSql(x As String, dt As DataTypeReference, style As ScalarExpression) As String
        Dim decl = DeclText(dt)
        Dim t = TypeOfDecl(decl)
        ' When TypeOfDecl does not recognize the type, the value passes through unconverted. SQL
        ' Server would either convert it or raise an error.
        If Not t.HasValue Then Return x
        Select Case t.Value
            ' In SQLite, text that is not a number casts to 0 or to its leading numeric part, for
            ' example '12abc' becomes 12. SQL Server raises a conversion error for such text, and
            ' it also raises an overflow error for values outside int.
            Case SqlType.Int, SqlType.BigInt : Return "CAST(" & x & " AS INTEGER)"
            Case SqlType.Bit : Return "tsql_tobit(" & x & ")"
            Case SqlType.Float : Return "CAST(" & x & " AS REAL)"
            Case SqlType.Decimal
                Dim p = TryCast(dt, ParameterizedDataTypeReference)
                Dim scale = If(p IsNot Nothing AndAlso p.Parameters.Count > 1, p.Parameters(1).Value, "0")
                If p Is Nothing OrElse p.Parameters.Count = 0 Then scale = "0"
                ' A decimal is held as a SQLite REAL rounded to its scale, so digits beyond double
                ' precision are lost. The precision parameter is never checked, whereas SQL Server
                ' raises an arithmetic overflow when a value exceeds the declared precision.
                Return "round(CAST(" & x & " AS REAL), " & scale & ")"
            Case SqlType.DateTime
                Return If(decl = "DATE", "tsql_todateonly(", "tsql_todate(") & x & ")"
            Case SqlType.VarBinary : Return "CAST(" & x & " AS BLOB)"
            Case Else
                Dim s = "tsql_tostr(" & x & ", " & If(style Is Nothing, "NULL", Expr(style)) & ")"
                Dim p = TryCast(dt, ParameterizedDataTypeReference)
                ' Text is cut only when a length is given. SQL Server's CAST or CONVERT to varchar
                ' or nvarchar without a length truncates to 30 characters; here the text stays
                ' whole.
                If p IsNot Nothing AndAlso p.Parameters.Count > 0 AndAlso TypeOf p.Parameters(0) Is IntegerLiteral Then
                    s = "substr(" & s & ", 1, " & p.Parameters(0).Value & ")"
                End If
                Return s
        End Select
    End Function

    ' ---------------------------------------------------------------- predicates

    Public Function Bool(b As BooleanExpression) As String
        Select Case True
            Case TypeOf b Is BooleanComparisonExpression
                Dim c = CType(b, BooleanComparisonExpression)
                Dim op As String
                Select Case c.ComparisonType
                    Case BooleanComparisonType.Equals : op = "="
                    Case BooleanComparisonType.GreaterThan : op = ">"
                    Case BooleanComparisonType.LessThan : op = "<"
                    Case BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.NotLessThan : op = ">="
                    Case BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotGreaterThan : op = "<="
                    Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : op = "<>"
                    Case Else : Throw NotSupported("this comparison")
                End Select
                Return "(" & DateSide(c.FirstExpression, c.SecondExpression) & " " & op & " " & DateSide(c.SecondExpression, c.FirstExpression) & " COLLATE " & Collation & ")"
            Case TypeOf b Is BooleanBinaryExpression
                Dim c = CType(b, BooleanBinaryExpression)
                Dim op = If(c.BinaryExpressionType = BooleanBinaryExpressionType.And, " AND ", " OR ")
                Return "(" & Bool(c.FirstExpression) & op & Bool(c.SecondExpression) & ")"
            Case TypeOf b Is BooleanNotExpression
                Return "(NOT " & Bool(CType(b, BooleanNotExpression).Expression) & ")"
            Case TypeOf b Is BooleanParenthesisExpression
                Return "(" & Bool(CType(b, BooleanParenthesisExpression).Expression) & ")"
            Case TypeOf b Is BooleanIsNullExpression
                Dim c = CType(b, BooleanIsNullExpression)
                Return "(" & Expr(c.Expression) & If(c.IsNot, " IS NOT NULL)", " IS NULL)")
            Case TypeOf b Is InPredicate
                Dim c = CType(b, InPredicate)
                Dim inner = If(c.Subquery IsNot Nothing, Query(c.Subquery.QueryExpression), String.Join(", ", c.Values.Select(AddressOf Expr)))
                Return "(" & Expr(c.Expression) & If(c.NotDefined, " NOT IN (", " IN (") & inner & "))"
            Case TypeOf b Is LikePredicate
                Dim c = CType(b, LikePredicate)
                ' SQLite's LIKE has no [abc] or [^abc] character classes. SQL Server honours them,
                ' so a pattern such as '[AB]%' matches here only text that literally begins with
                ' "[AB]".
                Dim s = "(" & Expr(c.FirstExpression) & If(c.NotDefined, " NOT LIKE ", " LIKE ") & Expr(c.SecondExpression)
                If c.EscapeExpression IsNot Nothing Then s &= " ESCAPE " & Expr(c.EscapeExpression)
                Return s & ")"
            Case TypeOf b Is ExistsPredicate
                Return "(EXISTS (" & Query(CType(b, ExistsPredicate).Subquery.QueryExpression) & "))"
            Case TypeOf b Is BooleanTernaryExpression
                Dim c = CType(b, BooleanTernaryExpression)
                Dim op = If(c.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, " NOT BETWEEN ", " BETWEEN ")
                Return "(" & Expr(c.FirstExpression) & op & DateSide(c.SecondExpression, c.FirstExpression) & " AND " & DateSide(c.ThirdExpression, c.FirstExpression) & ")"
        End Select
        Throw NotSupported("the condition " & b.GetType().Name)
    End Function

    ''' <summary>An operand compared with a datetime: text (a literal or a string parameter) is converted to the stored date form.</summary>
    Private Function DateSide(e As ScalarExpression, other As ScalarExpression) As String
        Dim x = Expr(e)
        If StaticType(other) = SqlType.DateTime AndAlso StaticType(e) = SqlType.NVarChar AndAlso
           (TypeOf e Is StringLiteral OrElse TypeOf e Is VariableReference) Then Return "tsql_todate(" & x & ")"
        Return x
    End Function

    ' ---------------------------------------------------------------- queries

    Public Function Ctes(w As WithCtesAndXmlNamespaces) As String
        If w Is Nothing OrElse w.CommonTableExpressions.Count = 0 Then Return ""
        Return "WITH " & String.Join(", ", w.CommonTableExpressions.Select(Function(c)
                                                                             Dim cols = If(c.Columns.Count > 0, " (" & String.Join(", ", c.Columns.Select(Function(i) Q(i.Value))) & ")", "")
                                                                             Return Q(c.ExpressionName.Value) & cols & " AS (" & Query(c.QueryExpression) & ")"
                                                                         End Function)) & " "
    End Function

    ''' <summary>A query. hints (top level only) receives what the select list says of each column before any *;
    ''' wraps (INSERT ... SELECT) names a function to put around each select-list expression.</summary>
    Public Function Query(q As QueryExpression, Optional hints As List(Of EngineColumnHint) = Nothing, Optional wraps As IList(Of String) = Nothing) As String
        Dim sql As String
        If TypeOf q Is QuerySpecification Then
            Return Spec(CType(q, QuerySpecification), hints, wraps)
        ElseIf TypeOf q Is QueryParenthesisExpression Then
            sql = "SELECT * FROM (" & Query(CType(q, QueryParenthesisExpression).QueryExpression, hints, wraps) & ")"
        ElseIf TypeOf q Is BinaryQueryExpression Then
            Dim b = CType(q, BinaryQueryExpression)
            Dim op As String
            Select Case b.BinaryQueryExpressionType
                Case BinaryQueryExpressionType.Union : op = " UNION "
                Case BinaryQueryExpressionType.Except : op = " EXCEPT "
                Case Else : op = " INTERSECT "
            End Select
            If b.All Then op &= "ALL "
            sql = Branch(b.FirstQueryExpression, hints, wraps) & op & Branch(b.SecondQueryExpression, Nothing, wraps)
        Else
            Throw NotSupported("the query " & q.GetType().Name)
        End If
        Return sql & OrderBy(q.OrderByClause) & Offset(q)
    End Function

    ''' <summary>One side of UNION: SQLite allows neither ORDER BY nor LIMIT there, so such a side is wrapped.</summary>
    Private Function Branch(q As QueryExpression, hints As List(Of EngineColumnHint), wraps As IList(Of String)) As String
        Dim s = Query(q, hints, wraps)
        Dim spec = TryCast(q, QuerySpecification)
        If spec IsNot Nothing AndAlso spec.TopRowFilter Is Nothing AndAlso spec.OrderByClause Is Nothing AndAlso spec.OffsetClause Is Nothing Then Return s
        If TypeOf q Is BinaryQueryExpression AndAlso q.OrderByClause Is Nothing AndAlso q.OffsetClause Is Nothing Then Return s
        If TypeOf q Is QueryParenthesisExpression Then Return s
        Return "SELECT * FROM (" & s & ")"
    End Function

    Private Function OrderBy(o As OrderByClause) As String
        If o Is Nothing Then Return ""
        Return " ORDER BY " & String.Join(", ", o.OrderByElements.Select(Function(x)
                                                                            Dim s = Expr(x.Expression)
                                                                            If Not TypeOf x.Expression Is IntegerLiteral Then s &= " COLLATE " & Collation
                                                                            Return s & If(x.SortOrder = SortOrder.Descending, " DESC", "")
                                                                        End Function))
    End Function

    Private Function Offset(q As QueryExpression) As String
        If q.OffsetClause Is Nothing Then Return ""
        Dim lim = If(q.OffsetClause.FetchExpression Is Nothing, "-1", Expr(q.OffsetClause.FetchExpression))
        Return " LIMIT " & lim & " OFFSET " & Expr(q.OffsetClause.OffsetExpression)
    End Function

    Private Function Spec(s As QuerySpecification, hints As List(Of EngineColumnHint), wraps As IList(Of String)) As String
        PushScope(s.FromClause)
        Try
            Dim sb As New StringBuilder("SELECT ")
            If s.UniqueRowFilter = UniqueRowFilter.Distinct Then sb.Append("DISTINCT ")
            Dim starSeen = False
            If s.SelectElements.Any(Function(el) TypeOf el Is SelectStarExpression) Then wraps = Nothing
            Dim items As New List(Of String)
            For i = 0 To s.SelectElements.Count - 1
                Dim el = s.SelectElements(i)
                If TypeOf el Is SelectStarExpression Then
                    starSeen = True
                    Dim st = CType(el, SelectStarExpression)
                    If st.Qualifier Is Nothing Then
                        items.Add("*")
                    Else
                        items.Add(Q(st.Qualifier.Identifiers.Last().Value) & ".*")
                    End If
                ElseIf TypeOf el Is SelectScalarExpression Then
                    Dim sc = CType(el, SelectScalarExpression)
                    Dim name = sc.ColumnName?.Value
                    Dim cr = TryCast(sc.Expression, ColumnReferenceExpression)
                    If name Is Nothing AndAlso cr IsNot Nothing AndAlso cr.ColumnType = ColumnType.Regular AndAlso cr.MultiPartIdentifier IsNot Nothing Then
                        name = cr.MultiPartIdentifier.Identifiers.Last().Value
                    End If
                    Dim x = Expr(sc.Expression)
                    If wraps IsNot Nothing AndAlso i < wraps.Count AndAlso wraps(i) IsNot Nothing Then x = wraps(i) & "(" & x & ")"
                    ' A select-list item with no name gets a generated "__c" alias followed by a
                    ' running counter in the SQLite text. SQL Server leaves such a column unnamed;
                    ' the hint records "" for it.
                    Dim alias_ = If(String.IsNullOrEmpty(name), "__c" & _unnamed, name)
                    _unnamed += 1
                    items.Add(x & " AS " & Q(alias_))
                    If hints IsNot Nothing AndAlso Not starSeen Then hints.Add(New EngineColumnHint With {.Name = If(name, ""), .Type = StaticType(sc.Expression)})
                Else
                    Throw NotSupported("assigning variables in a SELECT that also returns rows")
                End If
            Next
            sb.Append(String.Join(", ", items))
            If s.FromClause IsNot Nothing Then sb.Append(" FROM ").Append(FromSql(s.FromClause))
            If s.WhereClause IsNot Nothing Then sb.Append(" WHERE ").Append(Bool(s.WhereClause.SearchCondition))
            If s.GroupByClause IsNot Nothing Then
                sb.Append(" GROUP BY ").Append(String.Join(", ", s.GroupByClause.GroupingSpecifications.Select(Function(g)
                                                                                                                  Dim eg = TryCast(g, ExpressionGroupingSpecification)
                                                                                                                  If eg Is Nothing Then Throw NotSupported("this GROUP BY")
                                                                                                                  Return Expr(eg.Expression)
                                                                                                              End Function)))
            End If
            If s.HavingClause IsNot Nothing Then sb.Append(" HAVING ").Append(Bool(s.HavingClause.SearchCondition))
            sb.Append(OrderBy(s.OrderByClause))
            If s.TopRowFilter IsNot Nothing Then
                ' TOP n becomes LIMIT n. Any PERCENT or WITH TIES option on the TOP clause is
                ' ignored, so TOP 10 PERCENT returns 10 rows here.
                sb.Append(" LIMIT ").Append(Expr(s.TopRowFilter.Expression))
            ElseIf s.OffsetClause IsNot Nothing Then
                sb.Append(Offset(s))
            End If
            Return sb.ToString()
        Finally
            PopScope()
        End Try
    End Function

    Public Function FromSql(f As FromClause) As String
        Return String.Join(", ", f.TableReferences.Select(AddressOf TableRefSql))
    End Function

    Private Function TableRefSql(r As TableReference) As String
        Select Case True
            Case TypeOf r Is NamedTableReference
                Dim n = CType(r, NamedTableReference)
                Dim s = Q(n.SchemaObject.BaseIdentifier.Value)
                If n.Alias IsNot Nothing Then s &= " AS " & Q(n.Alias.Value)
                Return s
            Case TypeOf r Is QualifiedJoin
                Dim j = CType(r, QualifiedJoin)
                Dim kind As String
                Select Case j.QualifiedJoinType
                    Case QualifiedJoinType.Inner : kind = " JOIN "
                    Case QualifiedJoinType.LeftOuter : kind = " LEFT JOIN "
                    Case QualifiedJoinType.RightOuter : kind = " RIGHT JOIN "
                    Case Else : kind = " FULL JOIN "
                End Select
                Return TableRefSql(j.FirstTableReference) & kind & TableRefSql(j.SecondTableReference) & " ON " & Bool(j.SearchCondition)
            Case TypeOf r Is UnqualifiedJoin
                Dim j = CType(r, UnqualifiedJoin)
                If j.UnqualifiedJoinType <> UnqualifiedJoinType.CrossJoin Then Throw NotSupported("APPLY")
                Return TableRefSql(j.FirstTableReference) & " CROSS JOIN " & TableRefSql(j.SecondTableReference)
            Case TypeOf r Is JoinParenthesisTableReference
                Return "(" & TableRefSql(CType(r, JoinParenthesisTableReference).Join) & ")"
            Case TypeOf r Is QueryDerivedTable
                Dim d = CType(r, QueryDerivedTable)
                Dim s = "(" & Query(d.QueryExpression) & ")"
                If d.Alias IsNot Nothing Then s &= " AS " & Q(d.Alias.Value)
                If d.Columns.Count > 0 Then Throw NotSupported("column lists on derived tables")
                Return s
        End Select
        Throw NotSupported("the table reference " & r.GetType().Name)
    End Function

    ' ---------------------------------------------------------------- statements

    ''' <summary>The function that stores a value in a column of this type the way the engine keeps it.</summary>
    Private Shared Function StoreWrap(c As EngineColumn) As String
        If c Is Nothing OrElse Not c.Type.HasValue Then Return Nothing
        If c.Type.Value = SqlType.DateTime Then Return If(c.Decl.StartsWith("DATE") AndAlso Not c.Decl.StartsWith("DATETIME"), "tsql_todateonly", "tsql_todate")
        If c.Type.Value = SqlType.Bit Then Return "tsql_tobit"
        Return Nothing
    End Function

    Private Shared Function Wrapped(w As String, x As String) As String
        Return If(w Is Nothing, x, w & "(" & x & ")")
    End Function

    Private Shared Function TargetName(t As TableReference) As String
        Dim n = TryCast(t, NamedTableReference)
        If n Is Nothing Then Throw NotSupported("this target table")
        Return n.SchemaObject.BaseIdentifier.Value
    End Function

    Public Function InsertSql(s As InsertStatement, ByRef target As EngineTable) As String
        Dim spec = s.InsertSpecification
        Dim name = TargetName(spec.Target)
        target = Table(name)
        Dim cols As List(Of String)
        If TypeOf spec.InsertSource Is ValuesInsertSource AndAlso CType(spec.InsertSource, ValuesInsertSource).IsDefaultValues Then
            cols = New List(Of String)
        ElseIf spec.Columns.Count > 0 Then
            ' An explicit column list may name the identity column, and its value is then inserted
            ' as given. SQL Server rejects this unless IDENTITY_INSERT is ON for the table.
            cols = spec.Columns.Select(Function(c) c.MultiPartIdentifier.Identifiers.Last().Value).ToList()
        ElseIf target IsNot Nothing Then
            cols = target.Columns.Where(Function(c) Not c.IsIdentity).Select(Function(c) c.Name).ToList()
        Else
            cols = Nothing
        End If
        Dim ti = target
        Dim wraps = If(cols Is Nothing, New List(Of String), cols.Select(Function(c) StoreWrap(ti?.Find(c))).ToList())
        Dim extra As New List(Of EngineColumn)
        If target IsNot Nothing AndAlso cols IsNot Nothing Then
            extra = target.Columns.Where(Function(c) c.DefaultSql IsNot Nothing AndAlso Not cols.Contains(c.Name, StringComparer.OrdinalIgnoreCase)).ToList()
            cols.AddRange(extra.Select(Function(c) c.Name))
        End If
        Dim extraSql = String.Concat(extra.Select(Function(c) ", " & c.DefaultSql))
        Dim sb As New StringBuilder(Ctes(s.WithCtesAndXmlNamespaces) & "INSERT INTO " & Q(name))
        If cols IsNot Nothing Then sb.Append(" (").Append(String.Join(", ", cols.Select(AddressOf Q))).Append(")")
        Select Case True
            Case TypeOf spec.InsertSource Is ValuesInsertSource
                Dim v = CType(spec.InsertSource, ValuesInsertSource)
                If v.IsDefaultValues Then
                    If extra.Count = 0 Then Return "INSERT INTO " & Q(name) & " DEFAULT VALUES"
                    Return sb.Append(" VALUES (").Append(extraSql.Substring(2)).Append(")").ToString()
                End If
                sb.Append(" VALUES ")
                sb.Append(String.Join(", ", v.RowValues.Select(Function(r) "(" & String.Join(", ", r.ColumnValues.Select(Function(x, i) Wrapped(If(i < wraps.Count, wraps(i), Nothing), Expr(x)))) & extraSql & ")")))
            Case TypeOf spec.InsertSource Is SelectInsertSource
                Dim q = Query(CType(spec.InsertSource, SelectInsertSource).Select, Nothing, wraps)
                If extra.Count > 0 Then q = "SELECT *" & extraSql & " FROM (" & q & ")"
                sb.Append(" ").Append(q)
            Case Else
                Throw NotSupported("INSERT ... EXEC")
        End Select
        Return sb.ToString()
    End Function

    ''' <summary>Finds the FROM-clause table that an UPDATE/DELETE target names: (name in FROM, table name).</summary>
    Private Shared Function FindTarget(r As TableReference, target As String) As KeyValuePair(Of String, String)?
        If TypeOf r Is NamedTableReference Then
            Dim n = CType(r, NamedTableReference)
            Dim tn = n.SchemaObject.BaseIdentifier.Value
            Dim refName = If(n.Alias?.Value, tn)
            If String.Equals(refName, target, StringComparison.OrdinalIgnoreCase) OrElse
               (n.Alias Is Nothing AndAlso String.Equals(tn, target, StringComparison.OrdinalIgnoreCase)) Then
                Return New KeyValuePair(Of String, String)(refName, tn)
            End If
        ElseIf TypeOf r Is JoinTableReference Then
            Dim j = CType(r, JoinTableReference)
            Return If(FindTarget(j.FirstTableReference, target), FindTarget(j.SecondTableReference, target))
        ElseIf TypeOf r Is JoinParenthesisTableReference Then
            Return FindTarget(CType(r, JoinParenthesisTableReference).Join, target)
        End If
        Return Nothing
    End Function

    Private Function FindTargetIn(f As FromClause, target As String) As KeyValuePair(Of String, String)?
        For Each r In f.TableReferences
            Dim t = FindTarget(r, target)
            If t.HasValue Then Return t
        Next
        Return Nothing
    End Function

    Public Function UpdateSql(s As UpdateStatement) As String
        Dim spec = s.UpdateSpecification
        If spec.TopRowFilter IsNot Nothing Then Throw NotSupported("UPDATE TOP")
        Dim name = TargetName(spec.Target)
        Dim sets As New List(Of KeyValuePair(Of EngineColumn, AssignmentSetClause))
        Dim where = If(spec.WhereClause Is Nothing, Nothing, spec.WhereClause.SearchCondition)
        Dim found = If(spec.FromClause Is Nothing, Nothing, FindTargetIn(spec.FromClause, name))
        Dim realName = If(found.HasValue, found.Value.Value, name)
        Dim ti = Table(realName)
        Dim cte = Ctes(s.WithCtesAndXmlNamespaces)
        Dim setText = Function(c As SetClause, valueOf As Func(Of String, String)) As String
                          Dim a = TryCast(c, AssignmentSetClause)
                          If a Is Nothing OrElse a.Column Is Nothing Then Throw NotSupported("this SET clause")
                          Dim col = a.Column.MultiPartIdentifier.Identifiers.Last().Value
                          Dim x = Expr(a.NewValue)
                          Select Case a.AssignmentKind
                              Case AssignmentKind.Equals
                              Case AssignmentKind.AddEquals : x = "tsql_add(" & Q(col) & ", " & x & ")"
                              Case AssignmentKind.SubtractEquals : x = "(" & Q(col) & " - " & x & ")"
                              Case Else : Throw NotSupported("this SET operator")
                          End Select
                          Return Q(col) & " = " & valueOf(Wrapped(StoreWrap(ti?.Find(col)), x))
                      End Function
        If spec.FromClause Is Nothing Then
            PushScope(Nothing, New KeyValuePair(Of String, EngineTable)(name, ti))
            Try
                Dim sql = cte & "UPDATE " & Q(name) & " SET " & String.Join(", ", spec.SetClauses.Select(Function(c) setText(c, Function(x) x)))
                If where IsNot Nothing Then sql &= " WHERE " & Bool(where)
                Return sql
            Finally
                PopScope()
            End Try
        End If
        If Not found.HasValue Then
            ' SQLite's own UPDATE ... FROM (the target is not repeated in FROM).
            PushScope(spec.FromClause, New KeyValuePair(Of String, EngineTable)(name, ti))
            Try
                Dim sql = cte & "UPDATE " & Q(name) & " SET " & String.Join(", ", spec.SetClauses.Select(Function(c) setText(c, Function(x) x))) & " FROM " & FromSql(spec.FromClause)
                If where IsNot Nothing Then sql &= " WHERE " & Bool(where)
                Return sql
            Finally
                PopScope()
            End Try
        End If
        ' The target is in FROM: each SET value becomes a subquery over FROM, matched on rowid.
        Dim inner = Q(found.Value.Key) & ".rowid"
        PushScope(spec.FromClause)
        Try
            Dim fromText = FromSql(spec.FromClause)
            Dim whereText = If(where Is Nothing, "", " AND " & Bool(where))
            Dim sql = cte & "UPDATE " & Q(realName) & " AS ""__upd"" SET " &
                String.Join(", ", spec.SetClauses.Select(Function(c) setText(c, Function(x) "(SELECT " & x & " FROM " & fromText & " WHERE " & inner & " = ""__upd"".rowid" & whereText & " LIMIT 1)")))
            sql &= " WHERE ""__upd"".rowid IN (SELECT " & inner & " FROM " & fromText & If(where Is Nothing, "", " WHERE " & Bool(where)) & ")"
            Return sql
        Finally
            PopScope()
        End Try
    End Function

    Public Function DeleteSql(s As DeleteStatement) As String
        Dim spec = s.DeleteSpecification
        If spec.TopRowFilter IsNot Nothing Then Throw NotSupported("DELETE TOP")
        Dim name = TargetName(spec.Target)
        Dim where = If(spec.WhereClause Is Nothing, Nothing, spec.WhereClause.SearchCondition)
        Dim cte = Ctes(s.WithCtesAndXmlNamespaces)
        If spec.FromClause Is Nothing Then
            PushScope(Nothing, New KeyValuePair(Of String, EngineTable)(name, Table(name)))
            Try
                Return cte & "DELETE FROM " & Q(name) & If(where Is Nothing, "", " WHERE " & Bool(where))
            Finally
                PopScope()
            End Try
        End If
        Dim found = FindTargetIn(spec.FromClause, name)
        Dim realName = If(found.HasValue, found.Value.Value, name)
        Dim extra As KeyValuePair(Of String, EngineTable)? = Nothing
        If Not found.HasValue Then extra = New KeyValuePair(Of String, EngineTable)(name, Table(name))
        PushScope(spec.FromClause, extra)
        Try
            Dim fromText = FromSql(spec.FromClause)
            If Not found.HasValue Then fromText = Q(name) & ", " & fromText
            Dim inner = Q(If(found.HasValue, found.Value.Key, name)) & ".rowid"
            Return cte & "DELETE FROM " & Q(realName) & " WHERE rowid IN (SELECT " & inner & " FROM " & fromText & If(where Is Nothing, "", " WHERE " & Bool(where)) & ")"
        Finally
            PopScope()
        End Try
    End Function

    ''' <summary>CREATE TABLE: identity becomes the rowid, the SQL Server type name stays the declared type, text compares case-insensitively.</summary>
    Public Function CreateTableSql(s As CreateTableStatement, info As EngineTable) As String
        info.Name = s.SchemaObjectName.BaseIdentifier.Value
        Dim parts As New List(Of String)
        Dim identityCol As String = Nothing
        For Each c In s.Definition.ColumnDefinitions
            Dim ci As New EngineColumn With {.Name = c.ColumnIdentifier.Value}
            If c.DataType Is Nothing Then Throw NotSupported("computed columns")
            ci.Decl = DeclText(c.DataType)
            ci.Type = TypeOfDecl(ci.Decl)
            ci.IsIdentity = c.IdentityOptions IsNot Nothing
            info.Columns.Add(ci)
            Dim sb As New StringBuilder(Q(ci.Name))
            If ci.IsIdentity Then
                identityCol = ci.Name
                ' The identity's seed and increment are not used. SQLite numbers rows from 1 in
                ' steps of 1, so IDENTITY(100, 5) still yields 1, 2, 3 here, where SQL Server
                ' yields 100, 105, 110.
                sb.Append(" INTEGER PRIMARY KEY AUTOINCREMENT")
            Else
                sb.Append(" ").Append(ci.Decl.Replace("(MAX)", " MAX"))
                If ci.Type = SqlType.NVarChar Then sb.Append(" COLLATE ").Append(Collation)
                ' Only nullability, UNIQUE and PRIMARY KEY column constraints are carried over.
                ' CHECK and FOREIGN KEY constraints are dropped, so they are not enforced as they
                ' are in SQL Server.
                For Each k In c.Constraints
                    If TypeOf k Is NullableConstraintDefinition Then
                        If Not CType(k, NullableConstraintDefinition).Nullable Then sb.Append(" NOT NULL")
                    ElseIf TypeOf k Is UniqueConstraintDefinition Then
                        sb.Append(If(CType(k, UniqueConstraintDefinition).IsPrimaryKey, " PRIMARY KEY", " UNIQUE"))
                    End If
                Next
                If c.DefaultConstraint IsNot Nothing Then
                    sb.Append(" DEFAULT (").Append(Wrapped(StoreWrap(ci), Expr(c.DefaultConstraint.Expression))).Append(")")
                End If
            End If
            parts.Add(sb.ToString())
        Next
        For Each k In s.Definition.TableConstraints
            Dim u = TryCast(k, UniqueConstraintDefinition)
            ' Only UNIQUE and PRIMARY KEY table constraints are kept; checks and foreign keys are
            ' skipped. A table-level primary key on a table that also has a separate identity
            ' column becomes a UNIQUE constraint here, unlike SQL Server.
            If u Is Nothing Then Continue For
            Dim cols = u.Columns.Select(Function(c) c.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList()
            If identityCol IsNot Nothing AndAlso cols.Count = 1 AndAlso String.Equals(cols(0), identityCol, StringComparison.OrdinalIgnoreCase) Then Continue For
            parts.Add(If(u.IsPrimaryKey AndAlso identityCol Is Nothing, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", cols.Select(AddressOf Q)) & ")")
        Next
        Return "CREATE TABLE " & Q(info.Name) & " (" & String.Join(", ", parts) & ")"
    End Function

    ''' <summary>ALTER TABLE ... ADD: a column, or a DEFAULT kept by the engine; other constraints are ignored (Nothing).</summary>
    Public Function AlterTableSql(s As AlterTableAddTableElementStatement) As String
        Dim info = Table(s.SchemaObjectName.BaseIdentifier.Value)
        If info Is Nothing Then Throw New SqlErrorException(4902, "Cannot find the object """ & s.SchemaObjectName.BaseIdentifier.Value & """.")
        For Each k In s.Definition.TableConstraints
            Dim d = TryCast(k, DefaultConstraintDefinition)
            If d Is Nothing OrElse d.Column Is Nothing Then Continue For
            Dim c = info.Find(d.Column.Value)
            If c Is Nothing Then Throw New SqlErrorException(1752, "Column '" & d.Column.Value & "' in table '" & info.Name & "' is invalid for creating a default constraint.")
            c.DefaultSql = Wrapped(StoreWrap(c), Expr(d.Expression))
        Next
        If s.Definition.ColumnDefinitions.Count = 0 Then Return Nothing
        If s.Definition.ColumnDefinitions.Count > 1 Then Throw NotSupported("adding several columns in one ALTER TABLE")
        Dim tmp As New EngineTable
        Dim create As New CreateTableStatement With {.SchemaObjectName = s.SchemaObjectName, .Definition = New TableDefinition}
        create.Definition.ColumnDefinitions.Add(s.Definition.ColumnDefinitions(0))
        Dim sql = CreateTableSql(create, tmp)
        info.Columns.Add(tmp.Columns(0))
        Return "ALTER TABLE " & Q(info.Name) & " ADD COLUMN " & sql.Substring(sql.IndexOf("(") + 1).TrimEnd(")"c)
    End Function

    Public Function CreateIndexSql(s As CreateIndexStatement) As String
        Dim tn = s.OnName.BaseIdentifier.Value
        ' The table name is put in front of the index name because SQLite index names must be
        ' unique across the database, while SQL Server only requires them to be unique per table.
        ' The DESC order of key columns, INCLUDE columns and a WHERE filter are all dropped.
        Return "CREATE " & If(s.Unique, "UNIQUE ", "") & "INDEX " & Q(tn & "_" & s.Name.Value) & " ON " & Q(tn) & " (" &
            String.Join(", ", s.Columns.Select(Function(c) Q(c.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")"
    End Function

End Class
