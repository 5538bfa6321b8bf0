' Stand-in for SQL Server (stubs/): turns the ScriptDom tree of one T-SQL expression, condition or data
' statement into SQLite SQL, with the batch's variables as SQLite parameters. Not part of the library.
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class TSqlException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Friend Class ColInfo
    Public Name As String
    Public Type As TType
    Public Identity As Boolean
End Class

''' <summary>A table in a FROM clause or the target of INSERT/UPDATE/DELETE.</summary>
Friend Class TableSource
    Public AliasName As String
    Public SqlName As String
    Public Cols As List(Of ColInfo)
End Class

''' <summary>SQLite SQL text and the T-SQL type it has (Nothing when unknown, e.g. NULL).</summary>
Friend Class Typed
    Public Sql As String
    Public T As TType
    Public Sub New(sql As String, t As TType)
        Me.Sql = sql : Me.T = t
    End Sub
End Class

Friend Class QResult
    Public Sql As String
    Public Names As New List(Of String)
    Public Types As New List(Of TType)
    ''' <summary>For SELECT @v = ...: the variable of each column; Nothing for a returned column.</summary>
    Public Assigns As New List(Of String)
End Class

Friend Class SqlGen
    Private ReadOnly S As Session
    Public ReadOnly Params As New List(Of Object)
    Private ReadOnly Scopes As New List(Of List(Of TableSource))
    Private Shared ReadOnly Reserved As New HashSet(Of String)(("ABORT ACTION ADD ALL ALTER AND AS ASC BETWEEN BY CASE CAST CHECK COLLATE COLUMN CONSTRAINT CREATE CROSS " &
        "DEFAULT DELETE DESC DISTINCT DROP ELSE END ESCAPE EXCEPT EXISTS FILTER FROM FULL GLOB GROUP GROUPS HAVING IN INDEX INNER INSERT " &
        "INTERSECT INTO IS ISNULL JOIN KEY LEFT LIKE LIMIT MATCH NATURAL NO NOT NOTHING NOTNULL NULL OF OFFSET ON OR ORDER OUTER OVER " &
        "PRIMARY RANGE REFERENCES REGEXP REPLACE RIGHT ROW ROWS SELECT SET TABLE TEMP THEN TO TRANSACTION UNION UNIQUE UPDATE USING " &
        "VALUES WHEN WHERE WINDOW WITH").Split(" "c), StringComparer.OrdinalIgnoreCase)

    Public Sub New(session As Session)
        S = session
    End Sub

    Public Shared Function Q(name As String) As String
        If Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]*$") AndAlso Not Reserved.Contains(name) Then Return name
        Return """" & name.Replace("""", """""") & """"
    End Function

    Private Function Param(v As Object) As String
        Params.Add(ToSqlite(v))
        Return "@p" & (Params.Count - 1)
    End Function

    Public Shared Function TypeFromRef(dt As DataTypeReference, defaultLength As Integer) As TType
        Dim sd = TryCast(dt, SqlDataTypeReference)
        If sd Is Nothing Then Throw New TSqlException("Column, parameter, or variable: cannot find data type " & dt.Name.BaseIdentifier.Value & ".")
        Dim p = sd.Parameters.Select(Function(l) If(TypeOf l Is MaxLiteral, -1, CInt(l.Value))).ToList()
        Select Case sd.SqlDataTypeOption
            ' TINYINT, SMALLINT, INT, BIGINT and BIT all become one integer kind with no range
            ' check, whereas SQL Server rejects values outside each type's range and stores BIT as
            ' 0 or 1 only.
            Case SqlDataTypeOption.Int, SqlDataTypeOption.BigInt, SqlDataTypeOption.SmallInt, SqlDataTypeOption.TinyInt, SqlDataTypeOption.Bit
                Return TType.Make(ColumnKind.Int)
            Case SqlDataTypeOption.Decimal, SqlDataTypeOption.Numeric
                Return New TType With {.Kind = ColumnKind.Dec, .Precision = If(p.Count > 0, p(0), 18), .Scale = If(p.Count > 1, p(1), 0)}
            Case SqlDataTypeOption.Float, SqlDataTypeOption.Real
                Return TType.Make(ColumnKind.Float)
            ' CHAR and NCHAR are handled like VARCHAR here, so values are not padded with spaces
            ' to the declared length as SQL Server pads CHAR.
            Case SqlDataTypeOption.Char, SqlDataTypeOption.VarChar, SqlDataTypeOption.NChar, SqlDataTypeOption.NVarChar
                Return TType.Make(ColumnKind.Text, 0, If(p.Count > 0, p(0), defaultLength))
            ' DATE, SMALLDATETIME and DATETIME2 get the same type as DATETIME, whereas in SQL
            ' Server they differ in range and precision and DATE holds no time of day.
            Case SqlDataTypeOption.DateTime, SqlDataTypeOption.SmallDateTime, SqlDataTypeOption.Date, SqlDataTypeOption.DateTime2
                Return TType.Make(ColumnKind.DateTime)
        End Select
        Throw New TSqlException("The stand-in does not support the type " & sd.SqlDataTypeOption.ToString() & ".")
    End Function

    Private Shared Function IsText(t As TType) As Boolean
        Return t IsNot Nothing AndAlso t.Kind = ColumnKind.Text
    End Function

    Private Shared Function IsNum(t As TType) As Boolean
        Return t IsNot Nothing AndAlso t.IsNumber
    End Function

    Private Shared Function IsDate(t As TType) As Boolean
        Return t IsNot Nothing AndAlso t.Kind = ColumnKind.DateTime
    End Function

    ''' <summary>SQL that converts x to type t as CAST does, or as storing into a column of type t does.</summary>
    Public Shared Function ConvertSql(x As Typed, t As TType) As String
        If x.Sql = "NULL" OrElse t Is Nothing Then Return x.Sql
        Dim same = x.T IsNot Nothing AndAlso x.T.Kind = t.Kind AndAlso (t.Kind <> ColumnKind.Dec OrElse x.T.Scale <= t.Scale)
        Select Case t.Kind
            Case ColumnKind.Text
                ' Text going into a shorter text type is cut silently by substr. SQL Server does
                ' that for CAST, but storing an over-long string into a column raises a truncation
                ' error there by default.
                If IsText(x.T) Then Return If(t.Length > 0, "substr(" & x.Sql & ", 1, " & t.Length & ")", x.Sql)
                Return "tsql_str(" & x.Sql & ", " & t.Length & ", " & If(x.T IsNot Nothing AndAlso x.T.Kind = ColumnKind.Dec, x.T.Scale, -1) & ")"
            Case ColumnKind.Dec
                Return If(same AndAlso t.Scale = 0, x.Sql, "tsql_num(" & x.Sql & ", " & t.Scale & ", 1)")
            Case ColumnKind.Int
                Return If(same, x.Sql, "tsql_num(" & x.Sql & ", -2, 1)")
            Case ColumnKind.Float
                Return If(same, x.Sql, "tsql_num(" & x.Sql & ", -1, 1)")
            Case Else
                Return If(same, x.Sql, "tsql_dt(" & x.Sql & ")")
        End Select
    End Function

    ''' <summary>Text of x as SQL Server converts it to VARCHAR.</summary>
    Private Shared Function AsText(x As Typed) As String
        Return ConvertSql(x, TType.Make(ColumnKind.Text))
    End Function

    ''' <summary>SQL Server's implicit conversions between the operands of a comparison: against a
    ''' DATETIME the other side becomes a date; between a number and text the text becomes a number.</summary>
    Private Shared Sub Coerce(items As List(Of Typed))
        If items.Any(Function(i) IsDate(i.T)) Then
            For Each i As Typed In items
                If Not IsDate(i.T) AndAlso i.Sql <> "NULL" Then i.Sql = "tsql_dt(" & i.Sql & ")"
            Next
        ElseIf items.Any(Function(i) IsNum(i.T)) AndAlso items.Any(Function(i) IsText(i.T)) Then
            For Each i As Typed In items
                If IsText(i.T) Then i.Sql = "tsql_num(" & i.Sql & ", -1, 0)"
            Next
        End If
    End Sub

    ''' <summary>Text against text compares as SQL Server's default collation does: case and trailing spaces do not count.</summary>
    Private Shared Sub TextCompare(items As List(Of Typed))
        If Not items.Any(Function(i) IsText(i.T)) OrElse Not items.All(Function(i) i.T Is Nothing OrElse IsText(i.T)) Then Return
        For Each i As Typed In items
            If i.Sql <> "NULL" Then i.Sql = "rtrim(" & i.Sql & ")"
        Next
        ' SQLite's NOCASE folds only ASCII letters, so accented letters still compare
        ' case-sensitively here, unlike under SQL Server's default case-insensitive collation.
        items(0).Sql &= " COLLATE NOCASE"
    End Sub

    Private Shared Function FirstType(types As IEnumerable(Of TType)) As TType
        Return types.FirstOrDefault(Function(t) t IsNot Nothing)
    End Function

    ' ---------------------------------------------------------------- expressions

    Public Function Expr(e As ScalarExpression) As Typed
        If TypeOf e Is ColumnReferenceExpression Then Return Column(DirectCast(e, ColumnReferenceExpression))
        If TypeOf e Is VariableReference Then
            Dim v = S.GetVar(DirectCast(e, VariableReference).Name)
            Return New Typed(Param(v?.Value), v?.Type)
        End If
        If TypeOf e Is GlobalVariableExpression Then
            Dim name = DirectCast(e, GlobalVariableExpression).Name
            ' @@FETCH_STATUS is the only global variable given a value here; any other one throws,
            ' where SQL Server would return its value.
            If name.Equals("@@FETCH_STATUS", StringComparison.OrdinalIgnoreCase) Then Return New Typed(Param(S.FetchStatus), TType.Make(ColumnKind.Int))
            Throw New TSqlException("The stand-in does not support " & name & ".")
        End If
        If TypeOf e Is IntegerLiteral Then Return New Typed(DirectCast(e, Literal).Value, TType.Make(ColumnKind.Int))
        If TypeOf e Is NumericLiteral Then
            Dim t = DirectCast(e, Literal).Value
            ' A decimal literal gets precision 38 here, whereas SQL Server gives it a precision
            ' equal to its digit count: 12.50 has scale 2 in both, but precision 4 in SQL Server.
            Return New Typed(t, New TType With {.Kind = ColumnKind.Dec, .Precision = 38, .Scale = If(t.Contains("."), t.Length - t.IndexOf("."c) - 1, 0)})
        End If
        If TypeOf e Is StringLiteral Then
            Dim t = DirectCast(e, Literal).Value
            Return New Typed("'" & t.Replace("'", "''") & "'", TType.Make(ColumnKind.Text, 0, t.Length))
        End If
        If TypeOf e Is NullLiteral Then Return New Typed("NULL", Nothing)
        If TypeOf e Is UnaryExpression Then
            Dim u = DirectCast(e, UnaryExpression)
            Dim x = Expr(u.Expression)
            If u.UnaryExpressionType = UnaryExpressionType.Negative Then Return New Typed("(-" & x.Sql & ")", x.T)
            If u.UnaryExpressionType = UnaryExpressionType.Positive Then Return x
        End If
        If TypeOf e Is ParenthesisExpression Then
            Dim x = Expr(DirectCast(e, ParenthesisExpression).Expression)
            Return New Typed("(" & x.Sql & ")", x.T)
        End If
        If TypeOf e Is BinaryExpression Then Return Binary(DirectCast(e, BinaryExpression))
        If TypeOf e Is FunctionCall Then Return FunctionSql(DirectCast(e, FunctionCall))
        If TypeOf e Is CastCall Then
            Dim c = DirectCast(e, CastCall)
            Dim t = TypeFromRef(c.DataType, 30)
            Return New Typed(ConvertSql(Expr(c.Parameter), t), t)
        End If
        If TypeOf e Is ConvertCall Then
            Dim c = DirectCast(e, ConvertCall)
            Dim t = TypeFromRef(c.DataType, 30)
            Dim x = Expr(c.Parameter)
            If c.Style IsNot Nothing AndAlso t.Kind = ColumnKind.Text AndAlso (x.T Is Nothing OrElse IsDate(x.T)) Then
                ' Only style 103 is accepted here; SQL Server has many other CONVERT styles.
                If Expr(c.Style).Sql <> "103" Then Throw New TSqlException("The stand-in supports CONVERT style 103 only.")
                Return New Typed(ConvertSql(New Typed("tsql_c103(" & x.Sql & ")", TType.Make(ColumnKind.Text)), t), t)
            End If
            Return New Typed(ConvertSql(x, t), t)
        End If
        If TypeOf e Is ScalarSubquery Then
            Dim r = Query(DirectCast(e, ScalarSubquery).QueryExpression)
            Return New Typed("(" & r.Sql & ")", r.Types(0))
        End If
        If TypeOf e Is SearchedCaseExpression Then
            Dim c = DirectCast(e, SearchedCaseExpression)
            Dim sb As New Text.StringBuilder("CASE")
            Dim types As New List(Of TType)
            For Each w As SearchedWhenClause In c.WhenClauses
                Dim th = Expr(w.ThenExpression)
                sb.Append(" WHEN " & Cond(w.WhenExpression) & " THEN " & th.Sql)
                types.Add(th.T)
            Next
            If c.ElseExpression IsNot Nothing Then
                Dim x = Expr(c.ElseExpression)
                sb.Append(" ELSE " & x.Sql)
                types.Add(x.T)
            End If
            ' The CASE result takes the first known branch type, whereas SQL Server takes the
            ' branch type of highest precedence. For example, THEN 1 ELSE 2.5 is DECIMAL there but
            ' INT here.
            Return New Typed(sb.Append(" END").ToString(), FirstType(types))
        End If
        Throw New TSqlException("The stand-in does not support the expression " & e.GetType().Name & ".")
    End Function

    Private Function Column(c As ColumnReferenceExpression) As Typed
        If c.ColumnType = ColumnType.Wildcard Then Return New Typed("*", Nothing)
        Dim ids = c.MultiPartIdentifier.Identifiers
        Dim name = ids(ids.Count - 1).Value
        Dim qual = If(ids.Count >= 2, ids(ids.Count - 2).Value, Nothing)
        For i As Integer = Scopes.Count - 1 To 0 Step -1
            For Each src As TableSource In Scopes(i)
                If qual IsNot Nothing AndAlso Not qual.Equals(src.AliasName, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim col = src.Cols.Find(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                If col IsNot Nothing Then Return New Typed(Q(src.AliasName) & "." & Q(col.Name), col.Type)
                If qual IsNot Nothing Then Throw New TSqlException("Invalid column name '" & name & "'.")
            Next
        Next
        If qual IsNot Nothing Then Throw New TSqlException("The multi-part identifier """ & qual & "." & name & """ could not be bound.")
        ' An unknown unqualified column passes through as a bare name, so only SQLite can reject
        ' it. SQL Server reports Invalid column name at once, except for select-list aliases in
        ' ORDER BY.
        Return New Typed(Q(name), Nothing) ' a column alias of the select list (ORDER BY)
    End Function

    Private Function Binary(b As BinaryExpression) As Typed
        Dim a = Expr(b.FirstExpression), c = Expr(b.SecondExpression)
        Dim op As String
        Select Case b.BinaryExpressionType
            Case BinaryExpressionType.Add
                If (IsText(a.T) OrElse IsText(c.T)) AndAlso Not IsNum(a.T) AndAlso Not IsNum(c.T) Then
                    Dim len = If(a.T IsNot Nothing AndAlso c.T IsNot Nothing AndAlso a.T.Length > 0 AndAlso c.T.Length > 0, a.T.Length + c.T.Length, -1)
                    Return New Typed("(" & a.Sql & " || " & c.Sql & ")", TType.Make(ColumnKind.Text, 0, len))
                End If
                op = "+"
            Case BinaryExpressionType.Subtract : op = "-"
            Case BinaryExpressionType.Multiply : op = "*"
            Case BinaryExpressionType.Divide : op = "/"
            Case Else : Throw New TSqlException("The stand-in does not support the operator " & b.BinaryExpressionType.ToString() & ".")
        End Select
        ' text and a number: SQL Server makes the text a number
        If IsText(a.T) AndAlso IsNum(c.T) Then a = New Typed("tsql_num(" & a.Sql & ", -1, 1)", TType.Make(ColumnKind.Float))
        ' SQL Server converts the text to the number's own type, so '2' + 1 is INT 3 there. Here
        ' the text becomes FLOAT, and the result is typed FLOAT.
        If IsText(c.T) AndAlso IsNum(a.T) Then c = New Typed("tsql_num(" & c.Sql & ", -1, 1)", TType.Make(ColumnKind.Float))
        Dim t As TType
        If a.T Is Nothing OrElse c.T Is Nothing Then
            t = If(a.T, c.T)
        ElseIf a.T.Kind = ColumnKind.Float OrElse c.T.Kind = ColumnKind.Float Then
            t = TType.Make(ColumnKind.Float)
        ElseIf a.T.Kind = ColumnKind.Dec OrElse c.T.Kind = ColumnKind.Dec Then
            Dim sa = If(a.T.Kind = ColumnKind.Dec, a.T.Scale, 0), sc = If(c.T.Kind = ColumnKind.Dec, c.T.Scale, 0)
            ' SQL Server gives a product scale of s1+s2 and a quotient scale of max(6, s1+p2+1),
            ' reduced only past precision 38. Here the product scale is capped at 10 and the
            ' quotient scale is max(6, left scale). So DECIMAL(10,2) / DECIMAL(5,2) has scale 6
            ' here but 8 there.
            Dim sc2 = If(op = "*", Math.Min(sa + sc, 10), If(op = "/", Math.Max(6, sa), Math.Max(sa, sc)))
            t = New TType With {.Kind = ColumnKind.Dec, .Precision = 38, .Scale = sc2}
        Else
            t = a.T
        End If
        ' SQLite divides integers as integers; SQL Server does so only for INT, not for NUMERIC
        If op = "/" AndAlso t IsNot Nothing AndAlso (t.Kind = ColumnKind.Dec OrElse t.Kind = ColumnKind.Float) Then
            ' The quotient is computed in SQLite floating point, so a decimal division can lose
            ' digits that SQL Server's exact decimal arithmetic keeps.
            Return New Typed("(CAST(" & a.Sql & " AS REAL) / " & c.Sql & ")", t)
        End If
        Return New Typed("(" & a.Sql & " " & op & " " & c.Sql & ")", t)
    End Function

    Private Function FunctionSql(f As FunctionCall) As Typed
        Dim name = f.FunctionName.Value.ToUpperInvariant()
        Dim args = f.Parameters.Select(Function(p) Expr(p)).ToList()
        If f.UniqueRowFilter <> UniqueRowFilter.NotSpecified Then Throw New TSqlException("The stand-in does not support DISTINCT in " & name & ".")
        Select Case name & "/" & args.Count
            Case "ISNULL/2"
                Dim b = args(1)
                If args(0).T IsNot Nothing AndAlso b.T IsNot Nothing AndAlso b.T.Kind <> args(0).T.Kind Then b = New Typed(ConvertSql(b, args(0).T), args(0).T)
                Return New Typed("IFNULL(" & args(0).Sql & ", " & b.Sql & ")", If(args(0).T, b.T))
            Case "GETDATE/0" : Return New Typed("tsql_getdate()", TType.Make(ColumnKind.DateTime))
            Case "RTRIM/1", "LTRIM/1"
                Return New Typed(name.ToLowerInvariant() & "(" & AsText(args(0)) & ")", TType.Make(ColumnKind.Text, 0, If(IsText(args(0).T), args(0).T.Length, -1)))
            Case "LEN/1" : Return New Typed("tsql_len(" & args(0).Sql & ")", TType.Make(ColumnKind.Int))
            Case "REPLICATE/2" : Return New Typed("tsql_replicate(" & args(0).Sql & ", " & args(1).Sql & ")", TType.Make(ColumnKind.Text))
            Case "MAX/1", "MIN/1", "SUM/1"
                Return New Typed(name.ToLowerInvariant() & "(" & args(0).Sql & ")", args(0).T)
            Case "COUNT/1" : Return New Typed("count(" & args(0).Sql & ")", TType.Make(ColumnKind.Int))
        End Select
        Throw New TSqlException("'" & f.FunctionName.Value & "' is not a recognized built-in function name (in the stand-in).")
    End Function

    ' ---------------------------------------------------------------- conditions

    Public Function Cond(b As BooleanExpression) As String
        If TypeOf b Is BooleanComparisonExpression Then
            Dim c = DirectCast(b, BooleanComparisonExpression)
            Dim items As New List(Of Typed) From {Expr(c.FirstExpression), Expr(c.SecondExpression)}
            Coerce(items)
            TextCompare(items)
            Dim op As String
            Select Case c.ComparisonType
                Case BooleanComparisonType.Equals : op = "="
                Case BooleanComparisonType.GreaterThan : op = ">"
                Case BooleanComparisonType.LessThan : op = "<"
                Case BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.NotLessThan : op = ">="
                Case BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotGreaterThan : op = "<="
                Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : op = "<>"
                Case Else : Throw New TSqlException("The stand-in does not support the comparison " & c.ComparisonType.ToString() & ".")
            End Select
            Return "(" & items(0).Sql & " " & op & " " & items(1).Sql & ")"
        End If
        If TypeOf b Is BooleanBinaryExpression Then
            Dim c = DirectCast(b, BooleanBinaryExpression)
            Return "(" & Cond(c.FirstExpression) & If(c.BinaryExpressionType = BooleanBinaryExpressionType.And, " AND ", " OR ") & Cond(c.SecondExpression) & ")"
        End If
        If TypeOf b Is BooleanNotExpression Then Return "(NOT " & Cond(DirectCast(b, BooleanNotExpression).Expression) & ")"
        If TypeOf b Is BooleanParenthesisExpression Then Return "(" & Cond(DirectCast(b, BooleanParenthesisExpression).Expression) & ")"
        If TypeOf b Is BooleanIsNullExpression Then
            Dim c = DirectCast(b, BooleanIsNullExpression)
            Return "(" & Expr(c.Expression).Sql & If(c.IsNot, " IS NOT NULL)", " IS NULL)")
        End If
        If TypeOf b Is BooleanTernaryExpression Then
            Dim c = DirectCast(b, BooleanTernaryExpression)
            Dim items As New List(Of Typed) From {Expr(c.FirstExpression), Expr(c.SecondExpression), Expr(c.ThirdExpression)}
            Coerce(items)
            TextCompare(items)
            Return "(" & items(0).Sql & If(c.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, " NOT", "") & " BETWEEN " & items(1).Sql & " AND " & items(2).Sql & ")"
        End If
        If TypeOf b Is ExistsPredicate Then Return "EXISTS (" & Query(DirectCast(b, ExistsPredicate).Subquery.QueryExpression).Sql & ")"
        If TypeOf b Is InPredicate Then
            Dim c = DirectCast(b, InPredicate)
            Dim x = Expr(c.Expression)
            ' IN with a literal list, which SQL Server accepts, throws here; only a subquery is
            ' translated.
            If c.Subquery Is Nothing Then Throw New TSqlException("The stand-in supports IN (subquery) only.")
            Return "(" & x.Sql & If(c.NotDefined, " NOT IN (", " IN (") & Query(c.Subquery.QueryExpression).Sql & "))"
        End If
        Throw New TSqlException("The stand-in does not support the condition " & b.GetType().Name & ".")
    End Function

    ' ---------------------------------------------------------------- queries

    ''' <summary>A SELECT; targets, when given, are the types of the columns an INSERT ... SELECT fills.</summary>
    Public Function Query(qe As QueryExpression, Optional targets As List(Of TType) = Nothing) As QResult
        If TypeOf qe Is QueryParenthesisExpression Then Return Query(DirectCast(qe, QueryParenthesisExpression).QueryExpression, targets)
        If TypeOf qe Is BinaryQueryExpression Then
            Dim bq = DirectCast(qe, BinaryQueryExpression)
            Dim a = Query(bq.FirstQueryExpression, targets), c = Query(bq.SecondQueryExpression, targets)
            If a.Names.Count <> c.Names.Count Then Throw New TSqlException("All queries combined using a UNION, INTERSECT or EXCEPT operator must have an equal number of expressions in their target lists.")
            Dim op = bq.BinaryQueryExpressionType.ToString().ToUpperInvariant() & If(bq.All, " ALL", "")
            a.Sql = a.Sql & " " & op & " " & c.Sql & OrderBy(bq.OrderByClause)
            For i As Integer = 0 To a.Types.Count - 1
                ' Column types of a UNION, INTERSECT or EXCEPT come from the first query, and the
                ' second fills only the unknown ones. SQL Server instead takes the
                ' higher-precedence type of each column pair.
                If a.Types(i) Is Nothing Then a.Types(i) = c.Types(i)
            Next
            Return a
        End If
        Dim qs = DirectCast(qe, QuerySpecification)
        If qs.TopRowFilter IsNot Nothing OrElse qs.UniqueRowFilter <> UniqueRowFilter.NotSpecified OrElse qs.HavingClause IsNot Nothing OrElse qs.OffsetClause IsNot Nothing OrElse qs.ForClause IsNot Nothing Then
            Throw New TSqlException("The stand-in does not support TOP, DISTINCT, HAVING, OFFSET or FOR in a SELECT.")
        End If
        Dim r As New QResult
        Scopes.Add(New List(Of TableSource))
        Try
            Dim from = ""
            If qs.FromClause IsNot Nothing Then from = " FROM " & String.Join(", ", qs.FromClause.TableReferences.Select(Function(t) TableRef(t)))
            Dim items As New List(Of String)
            For Each el As SelectElement In qs.SelectElements
                If TypeOf el Is SelectStarExpression Then
                    Dim qual = DirectCast(el, SelectStarExpression).Qualifier
                    For Each src As TableSource In Scopes(Scopes.Count - 1)
                        If qual IsNot Nothing AndAlso Not qual.Identifiers.Last().Value.Equals(src.AliasName, StringComparison.OrdinalIgnoreCase) Then Continue For
                        For Each col As ColInfo In src.Cols
                            items.Add(Q(src.AliasName) & "." & Q(col.Name))
                            r.Names.Add(col.Name) : r.Types.Add(col.Type) : r.Assigns.Add(Nothing)
                        Next
                    Next
                ElseIf TypeOf el Is SelectSetVariable Then
                    Dim sv = DirectCast(el, SelectSetVariable)
                    If sv.AssignmentKind <> AssignmentKind.Equals Then Throw New TSqlException("The stand-in supports only = in SELECT @v = ....")
                    Dim x = Expr(sv.Expression)
                    items.Add(x.Sql)
                    r.Names.Add("") : r.Types.Add(x.T) : r.Assigns.Add(sv.Variable.Name)
                Else
                    Dim se = DirectCast(el, SelectScalarExpression)
                    Dim x = Expr(se.Expression)
                    Dim name = If(se.ColumnName?.Value, "")
                    If se.ColumnName Is Nothing AndAlso TypeOf se.Expression Is ColumnReferenceExpression Then
                        name = DirectCast(se.Expression, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value
                    End If
                    Dim sql = x.Sql
                    If targets IsNot Nothing AndAlso items.Count < targets.Count Then sql = ConvertSql(x, targets(items.Count))
                    items.Add(sql & If(se.ColumnName Is Nothing, "", " AS " & Q(name)))
                    r.Names.Add(name) : r.Types.Add(x.T) : r.Assigns.Add(Nothing)
                End If
            Next
            Dim sb As New Text.StringBuilder("SELECT ")
            sb.Append(String.Join(", ", items)).Append(from)
            If qs.WhereClause IsNot Nothing Then sb.Append(" WHERE " & Cond(qs.WhereClause.SearchCondition))
            If qs.GroupByClause IsNot Nothing Then
                sb.Append(" GROUP BY " & String.Join(", ", qs.GroupByClause.GroupingSpecifications.Select(
                    Function(g) Expr(DirectCast(g, ExpressionGroupingSpecification).Expression).Sql)))
            End If
            sb.Append(OrderBy(qs.OrderByClause))
            r.Sql = sb.ToString()
        Finally
            Scopes.RemoveAt(Scopes.Count - 1)
        End Try
        Return r
    End Function

    Private Function OrderBy(o As OrderByClause) As String
        If o Is Nothing Then Return ""
        Return " ORDER BY " & String.Join(", ", o.OrderByElements.Select(
            Function(e) Expr(e.Expression).Sql & If(e.SortOrder = SortOrder.Descending, " DESC", "")))
    End Function

    Private Function TableRef(t As TableReference) As String
        If TypeOf t Is QualifiedJoin Then
            Dim j = DirectCast(t, QualifiedJoin)
            Dim a = TableRef(j.FirstTableReference), b = TableRef(j.SecondTableReference)
            If j.QualifiedJoinType <> QualifiedJoinType.Inner AndAlso j.QualifiedJoinType <> QualifiedJoinType.LeftOuter Then Throw New TSqlException("The stand-in supports INNER and LEFT OUTER JOIN only.")
            Dim kind = If(j.QualifiedJoinType = QualifiedJoinType.Inner, "INNER JOIN", "LEFT JOIN")
            Return a & " " & kind & " " & b & " ON " & Cond(j.SearchCondition)
        End If
        Dim src = Target(t)
        Dim al = If(TypeOf t Is NamedTableReference, DirectCast(t, NamedTableReference).Alias, DirectCast(t, VariableTableReference).Alias)
        If al IsNot Nothing Then src.AliasName = al.Value
        Scopes(Scopes.Count - 1).Add(src)
        Return src.SqlName & If(src.AliasName = src.SqlName, "", " AS " & Q(src.AliasName))
    End Function

    ''' <summary>A table by name, or a table variable.</summary>
    Private Function Target(t As TableReference) As TableSource
        If TypeOf t Is NamedTableReference Then
            Dim name = DirectCast(t, NamedTableReference).SchemaObject.BaseIdentifier.Value
            Return New TableSource With {.AliasName = name, .SqlName = Q(name), .Cols = S.Columns(name)}
        End If
        If TypeOf t Is VariableTableReference Then
            Dim tv = S.TableVar(DirectCast(t, VariableTableReference).Variable.Name)
            Return New TableSource With {.AliasName = tv.SqlName, .SqlName = tv.SqlName, .Cols = tv.Cols}
        End If
        Throw New TSqlException("The stand-in does not support the table reference " & t.GetType().Name & ".")
    End Function

    ' ---------------------------------------------------------------- data statements

    Private Shared Function FindCol(src As TableSource, c As ColumnReferenceExpression) As ColInfo
        Dim name = c.MultiPartIdentifier.Identifiers.Last().Value
        Dim col = src.Cols.Find(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        If col Is Nothing Then Throw New TSqlException("Invalid column name '" & name & "'.")
        Return col
    End Function

    Public Function Insert(spec As InsertSpecification) As String
        Dim tgt = Target(spec.Target)
        Dim cols = If(spec.Columns.Count > 0, spec.Columns.Select(Function(c) FindCol(tgt, c)).ToList(), tgt.Cols.Where(Function(c) Not c.Identity).ToList())
        Dim head = "INSERT INTO " & tgt.SqlName & " (" & String.Join(", ", cols.Select(Function(c) Q(c.Name))) & ") "
        Const Mismatch = "Column name or number of supplied values does not match table definition."
        If TypeOf spec.InsertSource Is ValuesInsertSource Then
            Dim rows As New List(Of String)
            For Each rv As RowValue In DirectCast(spec.InsertSource, ValuesInsertSource).RowValues
                If rv.ColumnValues.Count <> cols.Count Then Throw New TSqlException(Mismatch)
                rows.Add("(" & String.Join(", ", rv.ColumnValues.Select(Function(v, i) ConvertSql(Expr(v), cols(i).Type))) & ")")
            Next
            Return head & "VALUES " & String.Join(", ", rows)
        End If
        If TypeOf spec.InsertSource Is SelectInsertSource Then
            Dim r = Query(DirectCast(spec.InsertSource, SelectInsertSource).Select, cols.Select(Function(c) c.Type).ToList())
            If r.Names.Count <> cols.Count Then Throw New TSqlException(Mismatch)
            Return head & r.Sql
        End If
        Throw New TSqlException("The stand-in does not support this INSERT.")
    End Function

    Public Function Update(spec As UpdateSpecification) As String
        If spec.FromClause IsNot Nothing OrElse spec.TopRowFilter IsNot Nothing Then Throw New TSqlException("The stand-in does not support UPDATE with FROM or TOP.")
        Dim tgt = Target(spec.Target)
        Scopes.Add(New List(Of TableSource) From {tgt})
        Try
            Dim sets As New List(Of String)
            For Each sc As SetClause In spec.SetClauses
                Dim a = TryCast(sc, AssignmentSetClause)
                If a Is Nothing OrElse a.Column Is Nothing OrElse a.AssignmentKind <> AssignmentKind.Equals Then Throw New TSqlException("The stand-in supports only SET column = value in UPDATE.")
                Dim col = FindCol(tgt, a.Column)
                sets.Add(Q(col.Name) & " = " & ConvertSql(Expr(a.NewValue), col.Type))
            Next
            Return "UPDATE " & tgt.SqlName & " SET " & String.Join(", ", sets) & Where(spec.WhereClause)
        Finally
            Scopes.RemoveAt(Scopes.Count - 1)
        End Try
    End Function

    Public Function Delete(spec As DeleteSpecification) As String
        If spec.FromClause IsNot Nothing OrElse spec.TopRowFilter IsNot Nothing Then Throw New TSqlException("The stand-in does not support DELETE with FROM or TOP.")
        Dim tgt = Target(spec.Target)
        Scopes.Add(New List(Of TableSource) From {tgt})
        Try
            Return "DELETE FROM " & tgt.SqlName & Where(spec.WhereClause)
        Finally
            Scopes.RemoveAt(Scopes.Count - 1)
        End Try
    End Function

    Private Function Where(w As WhereClause) As String
        If w Is Nothing Then Return ""
        If w.SearchCondition Is Nothing Then Throw New TSqlException("The stand-in does not support WHERE CURRENT OF.")
        Return " WHERE " & Cond(w.SearchCondition)
    End Function
End Class
