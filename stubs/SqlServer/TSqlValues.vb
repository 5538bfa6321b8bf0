' Stand-in for SQL Server (stubs/): T-SQL types and SQL Server's conversions of values, used by the
' engine (Engine.vb) and registered as functions on each SQLite connection. Not part of the library.
Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>A T-SQL type as far as the stand-in needs it.</summary>
Public Class TType
    Public Kind As ColumnKind
    Public Precision As Integer = 18
    Public Scale As Integer
    ''' <summary>Characters of a text type; -1 for no limit.</summary>
    Public Length As Integer = -1

    Public Shared Function Make(kind As ColumnKind, Optional scale As Integer = 0, Optional length As Integer = -1) As TType
        Return New TType With {.Kind = kind, .Scale = scale, .Length = length}
    End Function

    Public ReadOnly Property IsNumber As Boolean
        Get
            Return Kind = ColumnKind.Int OrElse Kind = ColumnKind.Dec OrElse Kind = ColumnKind.Float
        End Get
    End Property

    ''' <summary>The column type written into SQLite; a NUMERIC with decimals gets REAL affinity.</summary>
    Public Function SqliteDecl() As String
        Select Case Kind
            Case ColumnKind.Int : Return "INT"
            Case ColumnKind.Float : Return "FLOAT"
            Case ColumnKind.DateTime : Return "DATETIME"
            Case ColumnKind.Text : Return If(Length > 0, "VARCHAR(" & Length & ")", "VARCHAR") & " COLLATE NOCASE"
            Case Else
                Return If(Scale > 0, "REAL_NUMERIC(", "NUMERIC(") & Precision & "," & Scale & ")"
        End Select
    End Function

    ''' <summary>Reads back a declared type written by SqliteDecl (or any plain SQL type name).</summary>
    Public Shared Function FromDecl(decl As String) As TType
        Dim d = If(decl, "").ToUpperInvariant()
        Dim nums = Text.RegularExpressions.Regex.Matches(d, "\d+").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) CInt(m.Value)).ToList()
        If d.Contains("NUMERIC") OrElse d.Contains("DECIMAL") Then
            Return New TType With {.Kind = ColumnKind.Dec, .Precision = If(nums.Count > 0, nums(0), 18), .Scale = If(nums.Count > 1, nums(1), 0)}
        ElseIf d.Contains("CHAR") OrElse d.Contains("TEXT") Then
            Return Make(ColumnKind.Text, 0, If(nums.Count > 0, nums(0), -1))
        ElseIf d.Contains("DATE") Then
            Return Make(ColumnKind.DateTime)
        ElseIf d.Contains("INT") OrElse d = "BIT" Then
            Return Make(ColumnKind.Int)
        ElseIf d.Contains("REAL") OrElse d.Contains("FLOA") OrElse d.Contains("DOUB") Then
            Return Make(ColumnKind.Float)
        End If
        Return Nothing
    End Function
End Class

''' <summary>SQL Server's conversions, on values as the engine holds them: Long, Decimal, Double,
''' String, Date, or Nothing for NULL.</summary>
Public Module TSqlValues
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Public Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    ''' <summary>A value handed in from outside (parameter) or read from SQLite, in the engine's form.</summary>
    Public Function Normalize(v As Object) As Object
        If IsNull(v) Then Return Nothing
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Byte, TypeCode.SByte, TypeCode.UInt16, TypeCode.UInt32
                Return CLng(v)
            Case TypeCode.Single : Return CDbl(v)
            Case TypeCode.Boolean : Return If(CBool(v), 1L, 0L)
        End Select
        Return v
    End Function

    ''' <summary>The type that a parameter value gets as a variable of the batch.</summary>
    Public Function TypeOfValue(v As Object) As TType
        If TypeOf v Is String Then Return TType.Make(ColumnKind.Text, 0, 4000)
        If TypeOf v Is Long Then Return TType.Make(ColumnKind.Int)
        If TypeOf v Is Decimal Then Return New TType With {.Kind = ColumnKind.Dec, .Precision = 38, .Scale = (Decimal.GetBits(CDec(v))(3) >> 16) And 255}
        If TypeOf v Is Double Then Return TType.Make(ColumnKind.Float)
        If TypeOf v Is Date Then Return TType.Make(ColumnKind.DateTime)
        Return Nothing
    End Function

    ''' <summary>The value as bound to a SQLite parameter: a whole Decimal as Long, a Date as sortable text.</summary>
    Public Function ToSqlite(v As Object) As Object
        v = Normalize(v)
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Decimal Then
            Dim d = CDec(v)
            If d = Decimal.Truncate(d) AndAlso Math.Abs(d) < 9.0E+18D Then Return CLng(d)
            Return CDbl(d)
        End If
        If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat, Inv)
        Return v
    End Function

    ''' <summary>Converts a value to a T-SQL type, as SET, FETCH INTO and CAST do.</summary>
    Public Function ConvertTo(v As Object, t As TType, Optional srcScale As Integer = -1) As Object
        v = Normalize(v)
        If v Is Nothing OrElse t Is Nothing Then Return v
        Select Case t.Kind
            Case ColumnKind.Int
                Return CLng(Decimal.Truncate(ToDecimal(v, "int", True)))
            Case ColumnKind.Dec
                Return Math.Round(ToDecimal(v, "numeric", False), t.Scale, MidpointRounding.AwayFromZero)
            Case ColumnKind.Float
                Return CDbl(ToDecimal(v, "float", True))
            Case ColumnKind.DateTime
                Return ToDate(v)
            Case Else
                Dim s = ToText(v, srcScale)
                If t.Length > 0 AndAlso s.Length > t.Length Then s = s.Substring(0, t.Length)
                Return s
        End Select
    End Function

    Private Function ToDecimal(v As Object, typeName As String, emptyIsZero As Boolean) As Decimal
        If TypeOf v Is Long Then Return CLng(v)
        If TypeOf v Is Decimal Then Return CDec(v)
        If TypeOf v Is Double Then Return CDec(CDbl(v))
        If TypeOf v Is Date Then Return CDec((CDate(v) - New Date(1900, 1, 1)).TotalDays)
        Dim s = CStr(v).Trim()
        Dim d As Decimal
        If s = "" AndAlso emptyIsZero Then Return 0D
        If Decimal.TryParse(s, NumberStyles.Float, Inv, d) Then Return d
        If typeName = "numeric" Then Throw New InvalidCastException("Error converting data type varchar to numeric.")
        Throw New InvalidCastException("Conversion failed when converting the varchar value '" & s & "' to data type " & typeName & ".")
    End Function

    ''' <summary>A value as SQL Server writes it into text: 122 as '122', a NUMERIC(18,5) as '122.00000'.</summary>
    Public Function ToText(v As Object, scale As Integer) As String
        If TypeOf v Is String Then Return CStr(v)
        If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat, Inv)
        If TypeOf v Is Long Then
            If scale > 0 Then Return CDec(CLng(v)).ToString("F" & scale, Inv)
            Return CLng(v).ToString(Inv)
        End If
        Dim d As Decimal
        If TypeOf v Is Double Then
            Dim x = CDbl(v)
            If Double.IsNaN(x) OrElse Double.IsInfinity(x) OrElse Math.Abs(x) > 1.0E+28 Then Return x.ToString("R", Inv)
            d = CDec(x)
        Else
            d = CDec(v)
        End If
        If scale >= 0 Then Return Math.Round(d, scale, MidpointRounding.AwayFromZero).ToString("F" & scale, Inv)
        Return d.ToString("0.############################", Inv)
    End Function

    ''' <summary>Text to DATETIME as for a Spanish-language login: 'dd/mm/yyyy [hh:mm[:ss[.fff]]]',
    ''' '' as 1900-01-01, and the engine's own 'yyyy-MM-dd HH:mm:ss.fff'.</summary>
    Public Function ToDate(v As Object) As Date
        If TypeOf v Is Date Then Return CDate(v)
        If TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then Return New Date(1900, 1, 1).AddDays(CDbl(v))
        Dim s = CStr(v).Trim()
        If s = "" Then Return New Date(1900, 1, 1)
        Dim m = Text.RegularExpressions.Regex.Match(s, "^(\d{1,4})[/\-.](\d{1,2})[/\-.](\d{1,4})(?:[ T]+(\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:\.(\d{1,7}))?)?)?$")
        If m.Success Then
            Dim a = CInt(m.Groups(1).Value), b = CInt(m.Groups(2).Value), c = CInt(m.Groups(3).Value)
            Dim y, mo, dd As Integer
            If m.Groups(1).Value.Length = 4 Then
                y = a : mo = b : dd = c
            Else
                dd = a : mo = b : y = c
                If y < 100 Then y += If(y < 50, 2000, 1900)
            End If
            Dim h = If(m.Groups(4).Value = "", 0, CInt(m.Groups(4).Value))
            Dim mi = If(m.Groups(5).Value = "", 0, CInt(m.Groups(5).Value))
            Dim se = If(m.Groups(6).Value = "", 0, CInt(m.Groups(6).Value))
            Dim ms = If(m.Groups(7).Value = "", 0, CInt(m.Groups(7).Value.PadRight(3, "0"c).Substring(0, 3)))
            If y >= 1753 AndAlso y <= 9999 AndAlso mo >= 1 AndAlso mo <= 12 AndAlso dd >= 1 AndAlso dd <= Date.DaysInMonth(y, mo) AndAlso h < 24 AndAlso mi < 60 AndAlso se < 60 Then
                Return New Date(y, mo, dd, h, mi, se, ms)
            End If
        End If
        Throw New InvalidCastException("Conversion failed when converting date and/or time from character string.")
    End Function

    ''' <summary>Registers the helper functions that the generated SQLite SQL calls.</summary>
    Public Sub RegisterFunctions(c As SqliteConnection)
        ' tsql_num(x, scale, strict): scale >= 0 rounds (NUMERIC), -1 keeps (FLOAT), -2 truncates (INT);
        ' strict 0 turns text that is no number into NULL instead of an error (for comparisons).
        c.CreateFunction(Of Object, Long, Long, Object)("tsql_num",
            Function(x, scale, strict)
                If IsNull(x) Then Return DBNull.Value
                If scale = -1 AndAlso Not TypeOf x Is String Then Return x
                Dim d As Decimal
                Try
                    d = ToDecimal(Normalize(x), If(scale = -2, "int", If(scale = -1, "float", "numeric")), scale < 0)
                Catch ex As InvalidCastException
                    If strict = 0 Then Return DBNull.Value
                    Throw
                End Try
                If scale = -2 Then d = Decimal.Truncate(d) Else If scale >= 0 Then d = Math.Round(d, CInt(scale), MidpointRounding.AwayFromZero)
                Return ToSqlite(d)
            End Function, True)
        c.CreateFunction(Of Object, Long, Long, Object)("tsql_str",
            Function(x, len, scale)
                If IsNull(x) Then Return DBNull.Value
                Dim s = ToText(x, CInt(scale))
                If len > 0 AndAlso s.Length > len Then s = s.Substring(0, CInt(len))
                Return s
            End Function, True)
        c.CreateFunction(Of Object, Object)("tsql_dt",
            Function(x) If(IsNull(x), DBNull.Value, CObj(ToDate(Normalize(x)).ToString(DateFormat, Inv))), True)
        c.CreateFunction(Of Object, Object)("tsql_c103",
            Function(x) If(IsNull(x), DBNull.Value, CObj(ToDate(Normalize(x)).ToString("dd/MM/yyyy", Inv))), True)
        c.CreateFunction(Of Object, Object)("tsql_len",
            Function(x) If(IsNull(x), DBNull.Value, CObj(CLng(ToText(x, -1).TrimEnd(" "c).Length))), True)
        c.CreateFunction(Of Object, Object, Object)("tsql_replicate",
            Function(s, n)
                If IsNull(s) OrElse IsNull(n) OrElse CLng(ToDecimal(Normalize(n), "int", True)) < 0 Then Return DBNull.Value
                Return String.Concat(Enumerable.Repeat(ToText(s, -1), CInt(ToDecimal(Normalize(n), "int", True))))
            End Function, True)
        c.CreateFunction(Of Object)("tsql_getdate", Function() Date.Now.ToString(DateFormat, Inv), False)
    End Sub
End Module
