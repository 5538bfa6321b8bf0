Imports System.Data.SqlClient

''' <summary>
''' Reads single values of the company's tables, each through a connection of its own, so a
''' caller's open transaction is not touched.
''' </summary>
Public Class Funcion
    Dim ser As New BD.ABD

    ''' <summary>
    ''' The trimmed text of campo in the row of tabla whose campoCodigo is codigo, for the company;
    ''' "" when there is none.
    ''' </summary>
    Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Long, ByVal codEmpresa As Long) As String
        Dim sqlc As New SqlConnection
        Dim cmd As New SqlCommand("SELECT RTRIM(" & campo & ") FROM " & tabla & " WHERE " & campoCodigo & " = @codigo AND CODEMPRESA = @codEmpresa", sqlc)
        cmd.Parameters.AddWithValue("@codigo", codigo)
        cmd.Parameters.AddWithValue("@codEmpresa", codEmpresa)
        ser.Abrir(sqlc)
        Try
            Dim valor As Object = cmd.ExecuteScalar()
            If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
            Return valor.ToString()
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' 0 when no row of tabla has campoCondicion = 'valor' for the company, else how many do.
    ''' valor goes inside the quotes as given, all on one line: a caller may close the quote itself
    ''' and comment out the rest of the line.
    ''' </summary>
    Public Function Validar_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCondicion As String, ByVal valor As String, ByVal codEmpresa As Long) As Integer
        Dim sqlc As New SqlConnection
        Dim cmd As New SqlCommand("SELECT COUNT(" & campo & ") FROM " & tabla & " WHERE " & campoCondicion & " = '" & valor & "' AND CODEMPRESA = @codEmpresa", sqlc)
        cmd.Parameters.AddWithValue("@codEmpresa", codEmpresa)
        ser.Abrir(sqlc)
        Try
            Return CInt(cmd.ExecuteScalar())
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

End Class
