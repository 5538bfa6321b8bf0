' Stand-in for SQL Server (stubs/): the types that the TDS listener (Tds.vb) and the T-SQL
' engine (Engine.vb) hand each other. Not part of the library.

''' <summary>How a result column goes back over TDS.</summary>
Public Enum ColumnKind
    Int       ' whole numbers: INT columns and variables, COUNT; values are Long
    Dec       ' NUMERIC/DECIMAL columns and variables, and other non-integral numbers; values are Decimal
    Float     ' values are Double
    Text      ' values are String
    DateTime  ' DATETIME columns and GETDATE(); values are Date
End Enum

Public Class ResultColumn
    Public Name As String
    Public Kind As ColumnKind
    ''' <summary>Digits after the point, for Dec.</summary>
    Public Scale As Integer
End Class

''' <summary>What one statement of a batch gives back.</summary>
Public Class StatementResult
    ''' <summary>Nothing for a statement that returns no rows (INSERT, UPDATE, DELETE).</summary>
    Public Columns As List(Of ResultColumn)
    ''' <summary>Values: Long, Decimal, Double, String, Date, or DBNull.Value.</summary>
    Public Rows As List(Of Object())
    ''' <summary>Rows affected or returned.</summary>
    Public RowCount As Long
End Class

Public Class BatchOutcome
    Public Results As New List(Of StatementResult)
    ''' <summary>Nothing when the batch ran to its end; else the message of the statement that failed,
    ''' after which nothing more of the batch ran.</summary>
    Public ErrorMessage As String
End Class
