Imports System.Data.SqlClient
Partial Public Class Transferencias

    Public Function CargarRemisionesAcopio(ByVal codAcopio As Long) As SqlDataReader
        ser.Abrir(sqlc)
        cmd.Connection = sqlc

        Try
            sql = " SELECT TR.CODTRANSFERENCIA " & vbCrLf & _
                  " FROM TRANFERENCIA TR " & vbCrLf & _
                  " WHERE TR.CODACOPIO = @codAcopio "
            cmd.CommandText = sql
            ' cmd is a shared field, so earlier parameters must be cleared; adding @codAcopio
            ' twice would fail.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codAcopio", codAcopio)
            dr = cmd.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' The error goes on to the caller, so no earlier reader is returned in its place.
            Throw
        Finally
        End Try
        Return dr
    End Function
End Class
