' Stand-in for SQL Server (stubs/): runs T-SQL batches on a SQLite database. ScriptDom parses each
' batch; DECLARE, SET, IF, WHILE, BEGIN...END and cursors run here, and every expression, condition and
' data statement runs on SQLite as SQL made by TSqlGen.vb. Not part of the library.
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class Engine
    Private ReadOnly dbPath As String
    Private ReadOnly sync As New Object
    Private ReadOnly columnCache As New Dictionary(Of String, List(Of ColInfo))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The declared type of each IDENTITY column ("TABLE.COLUMN"), which SQLite keeps as INTEGER.</summary>
    Private ReadOnly identities As New Dictionary(Of String, TType)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(path As String)
        dbPath = path
        For Each f As String In {path, path & "-wal", path & "-shm", path & "-journal"}
            If File.Exists(f) Then File.Delete(f)
        Next
        Using c = Open(), cmd = c.CreateCommand()
            cmd.CommandText = "PRAGMA journal_mode=WAL"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function Open() As SqliteConnection
        Dim cs As New SqliteConnectionStringBuilder With {.DataSource = dbPath, .Pooling = False, .DefaultTimeout = 30}
        Dim c As New SqliteConnection(cs.ToString())
        c.Open()
        RegisterFunctions(c)
        Using cmd = c.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=10000"
            cmd.ExecuteNonQuery()
        End Using
        Return c
    End Function

    Public Function OpenSession() As Session
        Return New Session(Me, Open())
    End Function

    Friend Function Columns(conn As SqliteConnection, table As String) As List(Of ColInfo)
        SyncLock sync
            Dim cols As List(Of ColInfo) = Nothing
            If columnCache.TryGetValue(table, cols) Then Return cols
            cols = New List(Of ColInfo)
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT name, type FROM pragma_table_info(@t, 'main')"
                cmd.Parameters.AddWithValue("@t", table)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim idType As TType = Nothing
                        Dim found = identities.TryGetValue(table & "." & r.GetString(0), idType)
                        cols.Add(New ColInfo With {.Name = r.GetString(0), .Type = If(found, idType, TType.FromDecl(r.GetString(1))), .Identity = found})
                    End While
                End Using
            End Using
            If cols.Count = 0 Then Throw New TSqlException("Invalid object name '" & table & "'.")
            columnCache(table) = cols
            Return cols
        End SyncLock
    End Function

    Friend Sub TableCreated(table As String, identityColumn As String, identityType As TType)
        SyncLock sync
            columnCache.Remove(table)
            If identityColumn IsNot Nothing Then identities(table & "." & identityColumn) = identityType
        End SyncLock
    End Sub
End Class

Friend Class VarInfo
    Public Type As TType
    Public Value As Object
End Class

Friend Class CursorInfo
    Public Query As QueryExpression
    Public Rows As List(Of Object())
    Public Types As List(Of TType)
    Public Pos As Integer
End Class

Public Class Session
    Private ReadOnly eng As Engine
    Private ReadOnly conn As SqliteConnection
    Private inTx As Boolean
    Private vars As New Dictionary(Of String, VarInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly cursors As New Dictionary(Of String, CursorInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly tableVars As New Dictionary(Of String, TableSource)(StringComparer.OrdinalIgnoreCase)
    Private outcome As BatchOutcome
    Private tableVarCount As Integer
    Friend FetchStatus As Long = -1

    Friend Sub New(engine As Engine, connection As SqliteConnection)
        eng = engine
        conn = connection
    End Sub

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return inTx
        End Get
    End Property

    Public Sub BeginTransaction()
        If inTx Then Throw New InvalidOperationException("A transaction is already open on this connection.")
        ' BEGIN IMMEDIATE takes SQLite's write lock on the whole database file. While one session
        ' holds a transaction, another session's writes wait up to busy_timeout and then fail. In
        ' SQL Server, a transaction at READ COMMITTED locks only the rows it touches.
        Exec("BEGIN IMMEDIATE")
        inTx = True
    End Sub

    Public Sub Commit()
        If Not inTx Then Throw New InvalidOperationException("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        Exec("COMMIT")
        inTx = False
    End Sub

    Public Sub Rollback()
        If Not inTx Then Throw New InvalidOperationException("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        inTx = False
        Exec("ROLLBACK")
    End Sub

    Public Sub Close()
        Try
            If inTx Then Rollback()
        Catch
        End Try
        conn.Dispose()
    End Sub

    Public Function Execute(sql As String, parameters As IDictionary(Of String, Object)) As BatchOutcome
        Dim result As New BatchOutcome
        outcome = result
        ' Variables are reset once per call, not per batch, so a variable declared before a GO
        ' separator is still visible after it; SQL Server discards variables at the end of each
        ' batch.
        vars = New Dictionary(Of String, VarInfo)(StringComparer.OrdinalIgnoreCase)
        If parameters IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, Object) In parameters
                Dim v = Normalize(kv.Value)
                vars(If(kv.Key.StartsWith("@"), kv.Key, "@" & kv.Key)) = New VarInfo With {.Type = TypeOfValue(v), .Value = v}
            Next
        End If
        Try
            Dim errors As IList(Of ParseError) = Nothing
            Dim script = New TSql160Parser(False).Parse(New StringReader(sql), errors)
            If errors.Count > 0 Then
                result.ErrorMessage = errors(0).Message & " (line " & errors(0).Line & ")"
                Return result
            End If
            For Each b As TSqlBatch In DirectCast(script, TSqlScript).Batches
                For Each st As TSqlStatement In b.Statements
                    Run(st)
                Next
            Next
        Catch ex As Exception
            ' Any error stops the whole call, including later statements of the same batch. SQL
            ' Server lets many statement-level errors, such as a key violation, end only that
            ' statement and go on with the batch.
            result.ErrorMessage = Text.RegularExpressions.Regex.Replace(ex.Message, "^SQLite Error \d+: '(.*)'\.$", "$1", Text.RegularExpressions.RegexOptions.Singleline)
        Finally
            For Each tv As TableSource In tableVars.Values
                Try
                    Exec("DROP TABLE IF EXISTS temp." & tv.SqlName)
                Catch
                End Try
            Next
            tableVars.Clear()
        End Try
        Return result
    End Function

    ' ---------------------------------------------------------------- what the generator asks for

    Friend Function GetVar(name As String) As VarInfo
        Dim v As VarInfo = Nothing
        vars.TryGetValue(name, v)
        Return v
    End Function

    Friend Function Columns(table As String) As List(Of ColInfo)
        Return eng.Columns(conn, table)
    End Function

    Friend Function TableVar(name As String) As TableSource
        Dim tv As TableSource = Nothing
        If Not tableVars.TryGetValue(name, tv) Then Throw New TSqlException("Must declare the table variable """ & name & """.")
        Return tv
    End Function

    ' ---------------------------------------------------------------- statements

    Private Sub Run(st As TSqlStatement)
        If TypeOf st Is BeginEndBlockStatement Then
            For Each s As TSqlStatement In DirectCast(st, BeginEndBlockStatement).StatementList.Statements
                Run(s)
            Next
        ElseIf TypeOf st Is DeclareVariableStatement Then
            For Each d As DeclareVariableElement In DirectCast(st, DeclareVariableStatement).Declarations
                vars(d.VariableName.Value) = New VarInfo With {.Type = SqlGen.TypeFromRef(d.DataType, 1)}
                If d.Value IsNot Nothing Then Assign(d.VariableName.Value, Eval(d.Value))
            Next
        ElseIf TypeOf st Is SetVariableStatement Then
            Dim s = DirectCast(st, SetVariableStatement)
            If s.Expression Is Nothing OrElse s.AssignmentKind <> AssignmentKind.Equals Then Throw New TSqlException("The stand-in supports only SET @v = expression.")
            Assign(s.Variable.Name, Eval(s.Expression))
        ElseIf TypeOf st Is IfStatement Then
            Dim s = DirectCast(st, IfStatement)
            If Test(s.Predicate) Then
                Run(s.ThenStatement)
            ElseIf s.ElseStatement IsNot Nothing Then
                Run(s.ElseStatement)
            End If
        ElseIf TypeOf st Is WhileStatement Then
            Dim s = DirectCast(st, WhileStatement)
            While Test(s.Predicate)
                Run(s.Statement)
            End While
        ElseIf TypeOf st Is SelectStatement Then
            RunSelect(DirectCast(st, SelectStatement))
        ElseIf TypeOf st Is InsertStatement Then
            Dim g As New SqlGen(Me)
            NonQuery(g.Insert(DirectCast(st, InsertStatement).InsertSpecification), g)
        ElseIf TypeOf st Is UpdateStatement Then
            Dim g As New SqlGen(Me)
            NonQuery(g.Update(DirectCast(st, UpdateStatement).UpdateSpecification), g)
        ElseIf TypeOf st Is DeleteStatement Then
            Dim g As New SqlGen(Me)
            NonQuery(g.Delete(DirectCast(st, DeleteStatement).DeleteSpecification), g)
        ElseIf TypeOf st Is DeclareTableVariableStatement Then
            Dim body = DirectCast(st, DeclareTableVariableStatement).Body
            tableVarCount += 1
            Dim tv As New TableSource With {.SqlName = "tv_" & tableVarCount & "_" & Text.RegularExpressions.Regex.Replace(body.VariableName.Value, "\W", ""), .Cols = New List(Of ColInfo)}
            For Each cd As ColumnDefinition In body.Definition.ColumnDefinitions
                tv.Cols.Add(New ColInfo With {.Name = cd.ColumnIdentifier.Value, .Type = SqlGen.TypeFromRef(cd.DataType, 1)})
            Next
            Exec("CREATE TEMP TABLE " & tv.SqlName & " (" & String.Join(", ", tv.Cols.Select(Function(c) SqlGen.Q(c.Name) & " " & c.Type.SqliteDecl())) & ")")
            tableVars(body.VariableName.Value) = tv
        ElseIf TypeOf st Is DeclareCursorStatement Then
            Dim s = DirectCast(st, DeclareCursorStatement)
            cursors(s.Name.Value) = New CursorInfo With {.Query = s.CursorDefinition.Select.QueryExpression}
        ElseIf TypeOf st Is OpenCursorStatement Then
            Dim c = Cursor(DirectCast(st, OpenCursorStatement).Cursor)
            Dim g As New SqlGen(Me)
            Dim q = g.Query(c.Query)
            c.Rows = ReadRows(q.Sql, g)
            c.Types = q.Types
            c.Pos = 0
        ElseIf TypeOf st Is FetchCursorStatement Then
            Dim s = DirectCast(st, FetchCursorStatement)
            Dim c = Cursor(s.Cursor)
            ' Only FETCH NEXT is accepted here, while SQL Server also offers PRIOR, FIRST, LAST,
            ' ABSOLUTE and RELATIVE for scrollable cursors.
            If s.FetchType IsNot Nothing AndAlso s.FetchType.Orientation <> FetchOrientation.Next AndAlso s.FetchType.Orientation <> FetchOrientation.None Then Throw New TSqlException("The stand-in supports only FETCH NEXT.")
            If c.Rows Is Nothing Then Throw New TSqlException("The cursor is not open.")
            If c.Pos < c.Rows.Count Then
                For i As Integer = 0 To s.IntoVariables.Count - 1
                    Assign(s.IntoVariables(i).Name, New VarInfo With {.Value = c.Rows(c.Pos)(i), .Type = c.Types(i)})
                Next
                c.Pos += 1
                FetchStatus = 0
            Else
                FetchStatus = -1
            End If
        ElseIf TypeOf st Is CloseCursorStatement Then
            Cursor(DirectCast(st, CloseCursorStatement).Cursor).Rows = Nothing
        ElseIf TypeOf st Is DeallocateCursorStatement Then
            Dim id = DirectCast(st, DeallocateCursorStatement).Cursor
            Cursor(id)
            cursors.Remove(id.Name.Value)
        ElseIf TypeOf st Is CreateTableStatement Then
            CreateTable(DirectCast(st, CreateTableStatement))
        Else
            Throw New TSqlException("The stand-in does not run " & st.GetType().Name & ".")
        End If
    End Sub

    Private Function Cursor(id As CursorId) As CursorInfo
        Dim c As CursorInfo = Nothing
        If Not cursors.TryGetValue(id.Name.Value, c) Then Throw New TSqlException("A cursor with the name '" & id.Name.Value & "' does not exist.")
        Return c
    End Function

    ''' <summary>The value of an expression (on SQLite, unless it is a plain variable or literal) and its type.</summary>
    Private Function Eval(e As ScalarExpression) As VarInfo
        If TypeOf e Is VariableReference Then
            Dim v = GetVar(DirectCast(e, VariableReference).Name)
            Return If(v, New VarInfo)
        End If
        If TypeOf e Is NullLiteral Then Return New VarInfo
        If TypeOf e Is IntegerLiteral Then Return New VarInfo With {.Value = CLng(DirectCast(e, Literal).Value), .Type = TType.Make(ColumnKind.Int)}
        If TypeOf e Is StringLiteral Then Return New VarInfo With {.Value = DirectCast(e, Literal).Value, .Type = TType.Make(ColumnKind.Text)}
        Dim g As New SqlGen(Me)
        Dim x = g.Expr(e)
        Return New VarInfo With {.Value = ReadRows("SELECT " & x.Sql, g)(0)(0), .Type = x.T}
    End Function

    Private Function Test(b As BooleanExpression) As Boolean
        Dim g As New SqlGen(Me)
        Return CLng(ReadRows("SELECT CASE WHEN " & g.Cond(b) & " THEN 1 ELSE 0 END", g)(0)(0)) = 1
    End Function

    ''' <summary>A variable takes its declared type; an undeclared one is made with the value's type.</summary>
    Private Sub Assign(name As String, src As VarInfo)
        Dim v = GetVar(name)
        If v Is Nothing OrElse v.Type Is Nothing Then
            vars(name) = New VarInfo With {.Type = If(src.Type, TypeOfValue(src.Value)), .Value = src.Value}
        Else
            v.Value = ConvertTo(src.Value, v.Type, If(src.Type IsNot Nothing AndAlso src.Type.Kind = ColumnKind.Dec, src.Type.Scale, -1))
        End If
    End Sub

    Private Sub RunSelect(st As SelectStatement)
        ' SELECT INTO is refused here, though SQL Server runs it.
        If st.Into IsNot Nothing Then Throw New TSqlException("The stand-in does not support SELECT INTO.")
        Dim g As New SqlGen(Me)
        Dim q = g.Query(st.QueryExpression)
        Dim rows = ReadRows(q.Sql, g)
        If q.Assigns.Any(Function(a) a IsNot Nothing) Then
            For Each row As Object() In rows
                For i As Integer = 0 To row.Length - 1
                    Assign(q.Assigns(i), New VarInfo With {.Value = row(i), .Type = q.Types(i)})
                Next
            Next
            Return
        End If
        Dim res As New StatementResult With {.Columns = New List(Of ResultColumn), .Rows = New List(Of Object()), .RowCount = rows.Count}
        Dim types As New List(Of TType)
        For i As Integer = 0 To q.Names.Count - 1
            Dim k = i
            ' Result column types are taken partly from the values read. An Int column holding
            ' non-numeric text goes back as Text, and one holding fractions goes back as Dec with
            ' scale 10. SQL Server fixes each result column's type from the query alone.
            Dim t = FinalType(q.Types(i), rows.Select(Function(r) r(k)).Where(Function(v) v IsNot Nothing).ToList())
            types.Add(t)
            res.Columns.Add(New ResultColumn With {.Name = q.Names(i), .Kind = t.Kind, .Scale = If(t.Kind = ColumnKind.Dec, t.Scale, 0)})
        Next
        For Each row As Object() In rows
            res.Rows.Add(row.Select(Function(v, i) If(v Is Nothing, DBNull.Value, ConvertTo(v, types(i)))).ToArray())
        Next
        outcome.Results.Add(res)
    End Sub

    ''' <summary>The type a result column goes back with: the one the SQL says, unless the values cannot
    ''' have it; else from the values (text → Text, a fraction → Dec scale 10, else Int).</summary>
    Private Shared Function FinalType(t As TType, vals As List(Of Object)) As TType
        Dim d As Decimal
        Dim notNumber = vals.Any(Function(v) TypeOf v Is String AndAlso Not Decimal.TryParse(CStr(v).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d))
        Dim fraction = vals.Any(Function(v) TypeOf v Is Double AndAlso CDbl(v) <> Math.Truncate(CDbl(v)))
        Dim dec10 = New TType With {.Kind = ColumnKind.Dec, .Precision = 38, .Scale = 10}
        If t Is Nothing Then
            If vals.Any(Function(v) TypeOf v Is String) Then Return TType.Make(ColumnKind.Text)
            Return If(fraction, dec10, TType.Make(ColumnKind.Int))
        End If
        Select Case t.Kind
            Case ColumnKind.Int
                If notNumber Then Return TType.Make(ColumnKind.Text)
                If fraction Then Return dec10
            Case ColumnKind.Dec, ColumnKind.Float
                If notNumber Then Return TType.Make(ColumnKind.Text)
            Case ColumnKind.DateTime
                For Each v As Object In vals
                    Try
                        ToDate(v)
                    Catch ex As InvalidCastException
                        Return TType.Make(ColumnKind.Text)
                    End Try
                Next
        End Select
        Return t
    End Function

    Private Sub CreateTable(ct As CreateTableStatement)
        Dim name = ct.SchemaObjectName.BaseIdentifier.Value
        Dim parts As New List(Of String)
        Dim idCol As String = Nothing, idType As TType = Nothing
        For Each cd As ColumnDefinition In ct.Definition.ColumnDefinitions
            Dim t = SqlGen.TypeFromRef(cd.DataType, 1)
            If cd.IdentityOptions IsNot Nothing Then
                idCol = cd.ColumnIdentifier.Value : idType = t
                parts.Add(SqlGen.Q(idCol) & " INTEGER PRIMARY KEY AUTOINCREMENT")
                Continue For
            End If
            ' Column constraints and defaults are refused here, as are table constraints below,
            ' though SQL Server accepts them in CREATE TABLE.
            If cd.Constraints.Count > 0 OrElse cd.DefaultConstraint IsNot Nothing Then Throw New TSqlException("The stand-in does not support column constraints.")
            parts.Add(SqlGen.Q(cd.ColumnIdentifier.Value) & " " & t.SqliteDecl())
        Next
        If ct.Definition.TableConstraints.Count > 0 Then Throw New TSqlException("The stand-in does not support table constraints.")
        Exec("CREATE TABLE " & SqlGen.Q(name) & " (" & String.Join(", ", parts) & ")")
        eng.TableCreated(name, idCol, idType)
    End Sub

    ' ---------------------------------------------------------------- SQLite

    Private Function Command(sql As String, g As SqlGen) As SqliteCommand
        Dim cmd = conn.CreateCommand()
        cmd.CommandText = sql
        cmd.CommandTimeout = 30
        If g IsNot Nothing Then
            For i As Integer = 0 To g.Params.Count - 1
                cmd.Parameters.AddWithValue("@p" & i, g.Params(i))
            Next
        End If
        Return cmd
    End Function

    Private Sub Exec(sql As String)
        Using cmd = Command(sql, Nothing)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub NonQuery(sql As String, g As SqlGen)
        Using cmd = Command(sql, g)
            outcome.Results.Add(New StatementResult With {.RowCount = cmd.ExecuteNonQuery()})
        End Using
    End Sub

    Private Function ReadRows(sql As String, g As SqlGen) As List(Of Object())
        Dim rows As New List(Of Object())
        Using cmd = Command(sql, g), r = cmd.ExecuteReader()
            While r.Read()
                Dim row(r.FieldCount - 1) As Object
                For i As Integer = 0 To r.FieldCount - 1
                    row(i) = Normalize(r.GetValue(i))
                Next
                rows.Add(row)
            End While
        End Using
        Return rows
    End Function
End Class
