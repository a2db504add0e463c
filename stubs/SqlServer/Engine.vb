' Stand-in for SQL Server, used only to run the library's tests and example here.
' The T-SQL engine: parses each batch with ScriptDom, runs its control flow itself and each statement on SQLite.

Imports SqlServerStandIn.EngineFunctions

Public Class Engine
    Private ReadOnly _connectionString As String
    Friend ReadOnly Tables As New Dictionary(Of String, EngineTable)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The session whose transaction holds SQLite's write lock, if any.</summary>
    Friend WriteOwner As Session

    ''' <summary>Creates a fresh database file (WAL) and runs the T-SQL schema file on it.</summary>
    Public Sub New(databaseFile As String, schemaFile As String)
        For Each f In {databaseFile, databaseFile & "-wal", databaseFile & "-shm", databaseFile & "-journal"}
            If File.Exists(f) Then File.Delete(f)
        Next
        _connectionString = New SqliteConnectionStringBuilder With {.DataSource = databaseFile, .Pooling = False}.ToString()
        Using s = OpenSession()
            s.Exec("PRAGMA journal_mode=WAL")
            Dim script = Parse(File.ReadAllText(schemaFile))
            For Each batch In script.Batches
                For Each st In batch.Statements
                    Try
                        s.Execute(st, New List(Of StatementResult))
                    Catch ex As Exception
                        Dim text = st.ScriptTokenStream.Skip(st.FirstTokenIndex).Take(Math.Min(12, st.LastTokenIndex - st.FirstTokenIndex + 1)).Select(Function(t) t.Text)
                        Throw New SqlErrorException(If(TypeOf ex Is SqlErrorException, CType(ex, SqlErrorException).Number, 50000),
                            "Schema statement at line " & st.StartLine & " (" & String.Concat(text).Trim() & " ...) failed: " & ex.Message)
                    End Try
                Next
            Next
        End Using
    End Sub

    Public Function OpenSession() As Session
        Return New Session(Me, OpenConnection())
    End Function

    Friend Function OpenConnection() As SqliteConnection
        Dim c As New SqliteConnection(_connectionString)
        c.Open()
        EngineFunctions.Register(c)
        Using cmd = c.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=2000; PRAGMA synchronous=OFF;"
            cmd.ExecuteNonQuery()
        End Using
        Return c
    End Function

    Friend Shared Function Parse(sql As String) As TSqlScript
        Dim parser As New TSql160Parser(True)
        Dim errors As IList(Of ParseError) = Nothing
        Dim frag = parser.Parse(New StringReader(sql), errors)
        If errors IsNot Nothing AndAlso errors.Count > 0 Then
            ' Every parse error becomes error 102 here, where SQL Server also uses other numbers,
            ' such as 156 for a misplaced keyword.
            Throw New SqlErrorException(102, errors(0).Message, 15)
        End If
        Return CType(frag, TSqlScript)
    End Function
End Class

''' <summary>One client connection: its own SQLite connection, variables, @@IDENTITY and transaction.</summary>
Public Class Session
    Implements IDisposable

    Private ReadOnly _engine As Engine
    Private ReadOnly _conn As SqliteConnection
    Private _inTran As Boolean
    ''' <summary>True once BEGIN IMMEDIATE ran: the transaction is started lazily at its first write.</summary>
    Private _txStarted As Boolean
    Private _identity As Object = DBNull.Value
    Private _rowCount As Long
    Private _vars As Dictionary(Of String, EngineVariable)
    Private _runConn As SqliteConnection
    Private _returned As Boolean

    Friend Sub New(engine As Engine, conn As SqliteConnection)
        _engine = engine
        _conn = conn
    End Sub

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return _inTran
        End Get
    End Property

    Public Sub BeginTransaction()
        _inTran = True
    End Sub

    Public Sub Commit()
        EndTransaction("COMMIT")
    End Sub

    Public Sub Rollback()
        EndTransaction("ROLLBACK")
    End Sub

    ''' <summary>
    ''' A COMMIT or ROLLBACK with no open transaction does nothing here; SQL Server raises error
    ''' 3902 or 3903.
    ''' </summary>
    Private Sub EndTransaction(verb As String)
        If _txStarted Then
            _txStarted = False
            If _engine.WriteOwner Is Me Then _engine.WriteOwner = Nothing
            Try
                Exec(verb)
            Catch ex As SqliteException
                Throw MapError(ex)
            End Try
        End If
        _inTran = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If _inTran Then Rollback()
        Finally
            _conn.Dispose()
        End Try
    End Sub

    Friend Sub Exec(sql As String)
        Using cmd = _conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs one batch (with the parameters of an sp_executesql request).</summary>
    Public Function Execute(sql As String, params As IList(Of SqlParam)) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        Try
            If params Is Nothing Then params = New List(Of SqlParam)
            Dim missing = params.FirstOrDefault(Function(p) Not p.Supplied)
            If missing IsNot Nothing Then
                Dim decl = String.Join(",", params.Select(Function(p) AtName(p.Name) & " " & p.Type.ToString().ToLowerInvariant()))
                If decl.Length > 100 Then decl = decl.Substring(0, 100)
                Throw New SqlErrorException(8178, "The parameterized query '(" & decl & "' expects the parameter '" & AtName(missing.Name) & "', which was not supplied.")
            End If
            Dim script = Engine.Parse(sql)
            _vars = New Dictionary(Of String, EngineVariable)(StringComparer.OrdinalIgnoreCase)
            For Each p In params
                _vars(AtName(p.Name)) = New EngineVariable(ToSqliteValue(p.Value), p.Type)
            Next
            Dim w As New WriteFinder
            script.Accept(w)
            _runConn = PickConnection(w.Found)
            _returned = False
            For Each batch In script.Batches
                For Each st In batch.Statements
                    Run(st, results)
                    If _returned Then Exit For
                Next
            Next
            Return results
        Catch ex As SqlErrorException
            ex.PartialResults = results
            Throw
        Catch ex As SqliteException
            Dim e = MapError(ex)
            e.PartialResults = results
            Throw e
        Catch ex As Exception
            Dim e = New SqlErrorException(50000, ex.Message)
            e.PartialResults = results
            Throw e
        End Try
    End Function

    ''' <summary>Runs one schema statement (no parameters) on this session.</summary>
    Friend Sub Execute(st As TSqlStatement, results As List(Of StatementResult))
        _vars = New Dictionary(Of String, EngineVariable)(StringComparer.OrdinalIgnoreCase)
        _runConn = _conn
        Try
            Run(st, results)
        Catch ex As SqliteException
            Throw MapError(ex)
        End Try
    End Sub

    Private Shared Function AtName(n As String) As String
        Return If(n.StartsWith("@"), n, "@" & n)
    End Function

    ''' <summary>Reads go through this session's connection (committed data only); a write while another session's
    ''' transaction holds the write lock runs on that session's connection instead of waiting.</summary>
    Private Function PickConnection(writes As Boolean) As SqliteConnection
        If Not writes Then Return _conn
        Dim owner = _engine.WriteOwner
        ' The write then commits or rolls back with that other session's transaction. In SQL
        ' Server, a write belongs only to the session that sent it.
        If owner IsNot Nothing AndAlso owner IsNot Me Then Return owner._conn
        If _inTran AndAlso Not _txStarted Then
            Exec("BEGIN IMMEDIATE")
            _txStarted = True
            _engine.WriteOwner = Me
        End If
        Return _conn
    End Function

    Private Class WriteFinder
        Inherits TSqlFragmentVisitor
        Public Found As Boolean
        Public Overrides Sub Visit(node As InsertStatement)
            Found = True
        End Sub
        Public Overrides Sub Visit(node As UpdateStatement)
            Found = True
        End Sub
        Public Overrides Sub Visit(node As DeleteStatement)
            Found = True
        End Sub
        Public Overrides Sub Visit(node As CreateTableStatement)
            Found = True
        End Sub
        Public Overrides Sub Visit(node As CreateIndexStatement)
            Found = True
        End Sub
    End Class

    Private Function NewTranslator() As EngineTranslator
        _vars("@@ROWCOUNT") = New EngineVariable(_rowCount, SqlType.Int)
        _vars("@@IDENTITY") = New EngineVariable(_identity, SqlType.Decimal)
        _vars("@@TRANCOUNT") = New EngineVariable(If(_inTran, 1L, 0L), SqlType.Int)
        ' @@ERROR is always 0 here. In SQL Server it holds the last statement's error number, but
        ' here any error ends the batch by throwing.
        _vars("@@ERROR") = New EngineVariable(0L, SqlType.Int)
        Return New EngineTranslator(_engine.Tables, _vars)
    End Function

    Private Function NewCommand(sql As String, tr As EngineTranslator) As SqliteCommand
        Dim cmd = _runConn.CreateCommand()
        cmd.CommandText = sql
        cmd.CommandTimeout = 5
        For Each kv In tr.Binds
            cmd.Parameters.AddWithValue(kv.Key, If(kv.Value, DBNull.Value))
        Next
        Return cmd
    End Function

    Private Function NonQuery(sql As String, tr As EngineTranslator) As Integer
        Using cmd = NewCommand(sql, tr)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function Scalar(sql As String, tr As EngineTranslator) As Object
        Using cmd = NewCommand(sql, tr)
            Return If(cmd.ExecuteScalar(), DBNull.Value)
        End Using
    End Function

    Private Sub Run(st As TSqlStatement, results As List(Of StatementResult))
        If _returned Then Return
        Select Case True
            Case TypeOf st Is SelectStatement
                Dim s = CType(st, SelectStatement)
                If s.Into IsNot Nothing Then Throw New SqlErrorException(50000, "The SQL Server stand-in does not support SELECT INTO.")
                Dim spec = TryCast(s.QueryExpression, QuerySpecification)
                If spec IsNot Nothing AndAlso spec.SelectElements.Any(Function(e) TypeOf e Is SelectSetVariable) Then
                    AssignSelect(spec)
                    Return
                End If
                Dim tr = NewTranslator()
                Dim hints As New List(Of EngineColumnHint)
                Dim sql = tr.Ctes(s.WithCtesAndXmlNamespaces) & tr.Query(s.QueryExpression, hints)
                Dim rs = Query(sql, tr, hints)
                _rowCount = rs.Rows.Count
                results.Add(New StatementResult With {.Results = rs, .RowCount = rs.Rows.Count})
            Case TypeOf st Is InsertStatement
                Dim tr = NewTranslator()
                Dim target As EngineTable = Nothing
                Dim sql = tr.InsertSql(CType(st, InsertStatement), target)
                Dim n = NonQuery(sql, tr)
                _rowCount = n
                If target IsNot Nothing AndAlso target.Identity IsNot Nothing AndAlso n > 0 Then
                    Dim id = Scalar("SELECT last_insert_rowid()", tr)
                    _identity = CLng(id)
                Else
                    _identity = DBNull.Value
                End If
                results.Add(New StatementResult With {.RowCount = n})
            Case TypeOf st Is UpdateStatement
                Dim tr = NewTranslator()
                Dim n = NonQuery(tr.UpdateSql(CType(st, UpdateStatement)), tr)
                _rowCount = n
                results.Add(New StatementResult With {.RowCount = n})
            Case TypeOf st Is DeleteStatement
                Dim tr = NewTranslator()
                Dim n = NonQuery(tr.DeleteSql(CType(st, DeleteStatement)), tr)
                _rowCount = n
                results.Add(New StatementResult With {.RowCount = n})
            Case TypeOf st Is IfStatement
                Dim i = CType(st, IfStatement)
                If EvalBool(i.Predicate) Then
                    Run(i.ThenStatement, results)
                ElseIf i.ElseStatement IsNot Nothing Then
                    Run(i.ElseStatement, results)
                End If
            Case TypeOf st Is WhileStatement
                Dim w = CType(st, WhileStatement)
                Dim guard = 0
                While Not _returned AndAlso EvalBool(w.Predicate)
                    guard += 1
                    ' SQL Server puts no cap on WHILE loops. Here the body runs at most 100000
                    ' times, and the next pass throws error 50000.
                    If guard > 100000 Then Throw New SqlErrorException(50000, "WHILE loop ran too long in the SQL Server stand-in.")
                    Run(w.Statement, results)
                End While
            Case TypeOf st Is BeginEndBlockStatement
                For Each s In CType(st, BeginEndBlockStatement).StatementList.Statements
                    Run(s, results)
                Next
            Case TypeOf st Is DeclareVariableStatement
                For Each d In CType(st, DeclareVariableStatement).Declarations
                    Dim t = TypeOfDecl(EngineTranslator.DeclText(d.DataType))
                    Dim v As Object = DBNull.Value
                    If d.Value IsNot Nothing Then v = EvalScalar(d.Value, t)
                    _vars(d.VariableName.Value) = New EngineVariable(v, t)
                Next
            Case TypeOf st Is SetVariableStatement
                Dim s = CType(st, SetVariableStatement)
                If s.Expression Is Nothing OrElse s.AssignmentKind <> AssignmentKind.Equals Then Throw New SqlErrorException(50000, "The SQL Server stand-in does not support this SET.")
                Dim tr = NewTranslator()
                Dim v = tr.GetVariable(s.Variable.Name)
                v.Value = EvalScalar(s.Expression, v.Type)
                _rowCount = 1
            Case TypeOf st Is ReturnStatement
                _returned = True
            Case TypeOf st Is BeginTransactionStatement
                BeginTransaction()
            Case TypeOf st Is CommitTransactionStatement
                Commit()
            Case TypeOf st Is RollbackTransactionStatement
                Rollback()
            Case TypeOf st Is CreateTableStatement
                Dim tr = NewTranslator()
                Dim info As New EngineTable
                Dim sql = tr.CreateTableSql(CType(st, CreateTableStatement), info)
                NonQuery(sql, tr)
                _engine.Tables(info.Name) = info
            Case TypeOf st Is AlterTableAddTableElementStatement
                Dim tr = NewTranslator()
                Dim sql = tr.AlterTableSql(CType(st, AlterTableAddTableElementStatement))
                If sql IsNot Nothing Then NonQuery(sql, tr)
            Case TypeOf st Is CreateIndexStatement
                Dim tr = NewTranslator()
                NonQuery(tr.CreateIndexSql(CType(st, CreateIndexStatement)), tr)
            Case TypeOf st Is DropTableStatement
                For Each o In CType(st, DropTableStatement).Objects
                    Dim tr = NewTranslator()
                    ' IF EXISTS makes dropping a missing table succeed silently; SQL Server's
                    ' plain DROP TABLE raises error 3701.
                    NonQuery("DROP TABLE IF EXISTS " & EngineTranslator.Q(o.BaseIdentifier.Value), tr)
                    _engine.Tables.Remove(o.BaseIdentifier.Value)
                Next
            ' These are accepted and ignored, as are the SET options below. SQL Server acts on
            ' them: PRINT sends a message to the client, USE changes the database, DROP INDEX
            ' removes the index, and SET DATEFORMAT changes how date text is read.
            Case TypeOf st Is PredicateSetStatement, TypeOf st Is SetIdentityInsertStatement, TypeOf st Is PrintStatement,
                 TypeOf st Is SetTransactionIsolationLevelStatement, TypeOf st Is UseStatement, TypeOf st Is AlterTableConstraintModificationStatement,
                 TypeOf st Is DropIndexStatement
                ' Nothing to do here.
            Case st.GetType().Name.StartsWith("Set") AndAlso st.GetType().Name.EndsWith("Statement")
                ' SET options (TEXTSIZE, DATEFORMAT, ...): nothing to do here.
            Case TypeOf st Is ExecuteStatement
                ' Every EXEC fails with error 2812 here, where SQL Server runs an existing
                ' procedure. CREATE PROCEDURE also reaches Case Else, so no procedure can exist.
                Throw New SqlErrorException(2812, "Could not find stored procedure '" & st.ScriptTokenStream(st.FirstTokenIndex).Text & "'.")
            Case Else
                Throw New SqlErrorException(50000, "The SQL Server stand-in does not support the statement " & st.GetType().Name & ".")
        End Select
    End Sub

    Private Function EvalBool(b As BooleanExpression) As Boolean
        Dim tr = NewTranslator()
        Dim v = Scalar("SELECT CASE WHEN " & tr.Bool(b) & " THEN 1 ELSE 0 END", tr)
        Return CLng(v) = 1
    End Function

    Private Function EvalScalar(e As ScalarExpression, t As SqlType?) As Object
        Dim tr = NewTranslator()
        Return Coerce(Scalar("SELECT " & tr.Expr(e), tr), t)
    End Function

    ''' <summary>A value stored in a typed variable, kept in SQLite's form.</summary>
    Private Shared Function Coerce(v As Object, t As SqlType?) As Object
        If IsNull(v) OrElse Not t.HasValue Then Return If(v, DBNull.Value)
        Dim r As Object = Nothing
        If Not TryConvert(v, t.Value, r) Then Throw New SqlErrorException(245, "Conversion failed when converting the value to data type " & t.Value.ToString().ToLowerInvariant() & ".")
        Return ToSqliteValue(r)
    End Function

    Private Sub AssignSelect(spec As QuerySpecification)
        Dim tr = NewTranslator()
        Dim targets As New List(Of EngineVariable)
        Dim items As New List(Of ScalarExpression)
        For Each el In spec.SelectElements
            Dim sv = TryCast(el, SelectSetVariable)
            If sv Is Nothing OrElse sv.AssignmentKind <> AssignmentKind.Equals Then Throw New SqlErrorException(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.")
            targets.Add(tr.GetVariable(sv.Variable.Name))
            items.Add(sv.Expression)
        Next
        Dim clone As New QuerySpecification With {.FromClause = spec.FromClause, .WhereClause = spec.WhereClause, .GroupByClause = spec.GroupByClause,
            .HavingClause = spec.HavingClause, .OrderByClause = spec.OrderByClause, .TopRowFilter = spec.TopRowFilter, .UniqueRowFilter = spec.UniqueRowFilter}
        For Each x In items
            clone.SelectElements.Add(New SelectScalarExpression With {.Expression = x})
        Next
        Dim rs = Query(tr.Query(clone), tr, Nothing, raw:=True)
        For Each row In rs.Rows
            For i = 0 To targets.Count - 1
                targets(i).Value = Coerce(row(i), targets(i).Type)
            Next
        Next
        _rowCount = rs.Rows.Count
    End Sub

    ''' <summary>Runs a query and types its columns: the select list's hint, else the declared column type, else the values.</summary>
    Private Function Query(sql As String, tr As EngineTranslator, hints As List(Of EngineColumnHint), Optional raw As Boolean = False) As ResultSet
        Dim rs As New ResultSet
        Dim names As New List(Of String), decls As New List(Of String)
        Using cmd = NewCommand(sql, tr)
            Using r = cmd.ExecuteReader()
                Dim n = r.FieldCount
                For i = 0 To n - 1
                    names.Add(r.GetName(i))
                    decls.Add(DeclType(r, i))
                Next
                While r.Read()
                    Dim row(n - 1) As Object
                    For i = 0 To n - 1
                        row(i) = r.GetValue(i)
                    Next
                    rs.Rows.Add(row)
                End While
            End Using
        End Using
        If raw Then Return rs
        For i = 0 To names.Count - 1
            Dim hint = If(hints IsNot Nothing AndAlso i < hints.Count, hints(i), Nothing)
            Dim name = If(hint IsNot Nothing, hint.Name, names(i))
            If name.StartsWith("__c") Then name = ""
            Dim t = If(hint?.Type, TypeOfDecl(decls(i)))
            Dim col = i
            Dim values = rs.Rows.Select(Function(row) row(col))
            Dim converted As List(Of Object) = Nothing
            If t.HasValue Then
                converted = ConvertAll(values, t.Value)
                If converted Is Nothing AndAlso t.Value = SqlType.Int Then
                    t = SqlType.BigInt
                    converted = ConvertAll(values, t.Value)
                End If
            End If
            If converted Is Nothing Then
                t = TypeOfValues(values)
                converted = ConvertAll(values, t.Value)
                If converted Is Nothing Then
                    t = SqlType.NVarChar
                    converted = ConvertAll(values, t.Value)
                End If
            End If
            For j = 0 To rs.Rows.Count - 1
                rs.Rows(j)(i) = converted(j)
            Next
            rs.Columns.Add(New ResultColumn(name, t.Value))
        Next
        Return rs
    End Function

    Private Shared Function ConvertAll(values As IEnumerable(Of Object), t As SqlType) As List(Of Object)
        Dim list As New List(Of Object)
        For Each v In values
            Dim r As Object = Nothing
            If Not TryConvert(v, t, r) Then Return Nothing
            list.Add(r)
        Next
        Return list
    End Function

    ''' <summary>The declared type of a result column when it is a table column (SQLite's own type names mean "an expression").</summary>
    Private Shared Function DeclType(r As SqliteDataReader, i As Integer) As String
        Try
            Dim d = r.GetDataTypeName(i)
            Select Case d.ToUpperInvariant()
                Case "INTEGER", "REAL", "TEXT", "BLOB", "" : Return Nothing
            End Select
            Return d
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>A SQLite error as the SQL Server error the client would get.</summary>
    Friend Shared Function MapError(ex As SqliteException) As SqlErrorException
        Dim msg = ex.Message
        Dim m = Regex.Match(msg, "^SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline)
        If m.Success Then msg = m.Groups(1).Value
        m = Regex.Match(msg, "#(\d+)#(.*)", RegexOptions.Singleline)
        If m.Success Then Return New SqlErrorException(CInt(m.Groups(1).Value), m.Groups(2).Value)
        m = Regex.Match(msg, "no such table: (?:main\.)?(.+)")
        If m.Success Then Return New SqlErrorException(208, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "no such column: ""?([^"" ]+)")
        If m.Success Then Return New SqlErrorException(207, "Invalid column name '" & m.Groups(1).Value.Split("."c).Last() & "'.")
        m = Regex.Match(msg, "ambiguous column name: (.+)")
        If m.Success Then Return New SqlErrorException(209, "Ambiguous column name '" & m.Groups(1).Value.Split("."c).Last() & "'.")
        m = Regex.Match(msg, "(?:UNIQUE|PRIMARY KEY) constraint failed: (\w+)\.")
        ' Every UNIQUE failure is reported as a primary key named PK_ plus the table. SQL Server
        ' names the real constraint, says UNIQUE KEY for a unique constraint and uses error 2601
        ' for a unique index.
        If m.Success Then Return New SqlErrorException(2627, "Violation of PRIMARY KEY constraint 'PK_" & m.Groups(1).Value & "'. Cannot insert duplicate key in object 'dbo." & m.Groups(1).Value & "'.", 14)
        m = Regex.Match(msg, "NOT NULL constraint failed: (\w+)\.(\w+)")
        If m.Success Then Return New SqlErrorException(515, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table 'dbo." & m.Groups(1).Value & "'; column does not allow nulls. INSERT fails.")
        m = Regex.Match(msg, "table (\w+) has (\d+) columns but (\d+) values were supplied|(\d+) values for (\d+) columns|has no column named (\w+)")
        If m.Success Then
            If m.Groups(6).Success Then Return New SqlErrorException(207, "Invalid column name '" & m.Groups(6).Value & "'.")
            ' Too few and too many values both give error 110 here; SQL Server uses 109 when the
            ' values are fewer than the columns.
            Return New SqlErrorException(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause.")
        End If
        If msg.Contains("syntax error") Then Return New SqlErrorException(102, "Incorrect syntax (SQL Server stand-in): " & msg)
        Return New SqlErrorException(50000, msg)
    End Function
End Class
