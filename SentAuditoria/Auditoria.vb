Imports System.Data.SqlClient

''' <summary>
''' Writes the audit trail of the stock movements.
''' </summary>
Public Class Auditoria

    ''' <summary>
    ''' Writes one AUDITORIA row through the caller's command, so the row belongs to the caller's
    ''' transaction and goes with its commit or rollback. The command's text and parameters are
    ''' replaced; nothing is committed here.
    ''' </summary>
    Public Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal comprobante As String, _
                                  ByVal numero As String, ByVal moneda As String, ByVal cotizacion1 As String, _
                                  ByVal cotizacion2 As String, ByVal fechaDocumento As String, ByVal fechaMovimiento As String, _
                                  ByVal descripcion As String, ByVal importe As String, ByVal lineas As Long, _
                                  ByVal inserto As Integer, ByVal modifico As Integer, ByVal anulo As Integer, _
                                  ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)
        ' CommandText is replaced, but cmd keeps the Connection and Transaction its caller set,
        ' and that is what puts this row inside the caller's transaction. FECGRA comes from the
        ' server clock through GETDATE() rather than from a parameter.
        cmd.CommandText = "INSERT INTO AUDITORIA(MODULO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, COTIZACION1, COTIZACION2, " & _
                          "FECHADOCUMENTO, FECHAMOVIMIENTO, DESCRIPCION, IMPORTE, LINEAS, INSERTO, MODIFICO, ANULO, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                          "VALUES (@MODULO, @SUCURSAL, @COMPROBANTE, @NUMERO, @MONEDA, @COTIZACION1, @COTIZACION2, " & _
                          "@FECHADOCUMENTO, @FECHAMOVIMIENTO, @DESCRIPCION, @IMPORTE, @LINEAS, @INSERTO, @MODIFICO, @ANULO, @CODUSUARIO, @CODEMPRESA, GETDATE())"
        ' The caller's cmd still holds the parameters of its previous statement, so they are
        ' cleared first; otherwise they would be sent along with these.
        cmd.Parameters.Clear()
        ' Each text argument of Nothing is sent as an empty string, because a parameter whose
        ' value is Nothing would be rejected as not supplied when the command runs.
        cmd.Parameters.AddWithValue("@MODULO", If(modulo, ""))
        cmd.Parameters.AddWithValue("@SUCURSAL", If(sucursal, ""))
        cmd.Parameters.AddWithValue("@COMPROBANTE", If(comprobante, ""))
        cmd.Parameters.AddWithValue("@NUMERO", If(numero, ""))
        cmd.Parameters.AddWithValue("@MONEDA", If(moneda, ""))
        cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
        cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
        cmd.Parameters.AddWithValue("@FECHADOCUMENTO", If(fechaDocumento, ""))
        cmd.Parameters.AddWithValue("@FECHAMOVIMIENTO", If(fechaMovimiento, ""))
        cmd.Parameters.AddWithValue("@DESCRIPCION", If(descripcion, ""))
        cmd.Parameters.AddWithValue("@IMPORTE", If(importe, ""))
        cmd.Parameters.AddWithValue("@LINEAS", lineas)
        ' The three flags tell the kind of movement: Insertar passes 1, 0, 0 and anular passes 0,
        ' 0, 1.
        cmd.Parameters.AddWithValue("@INSERTO", inserto)
        cmd.Parameters.AddWithValue("@MODIFICO", modifico)
        cmd.Parameters.AddWithValue("@ANULO", anulo)
        cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
        cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
        ' An exception here is not caught in this method, so it reaches the caller's Catch, which
        ' rolls back the whole transaction including this row.
        cmd.ExecuteNonQuery()
        ' Clearing again hands cmd back with no parameters left for the caller's next statement.
        cmd.Parameters.Clear()
    End Sub

End Class
