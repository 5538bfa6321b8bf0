Imports BD
Imports Funcion
Imports System.Data
Imports System.Data.SqlClient
Imports SentAuditoria


Partial Public Class Transferencias

#Region "Declaraciones Globales"
#End Region


#Region " Metodos GRE"
    ''' <summary>
    ''' Stamps codtransferencias on each sale that matches all of these: it belongs to branch
    ''' Sucursal and the company, is active (ESTADO = 0), has no transfer yet, and has a detail line
    ''' in branch DepositoVendedor for a product whose barcode is 'CASH'. condicion is appended as
    ''' is after the branch test, so it must be empty or start with AND. With no As clause the
    ''' result is an Object holding True after the commit, or False on any failure.
    ''' </summary>
    Public Function ActualizarCodigo(ByVal Sucursal As Long, ByVal condicion As String, ByVal codtransferencias As Long, ByVal DepositoVendedor As Long, ByVal CodEmpresa As Long)

        ser.Abrir(sqlc)
        ' The name given here is the one Rollback uses below, and cmd is bound to this transaction
        ' before any statement runs.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ActualizarCodigos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            ' The inner query groups by CODVENTA, so each sale appears once however many lines
            ' match. The join to TRANFERENCIA keeps only sales whose detail branch is the origin
            ' branch of some transfer.
            sql = "UPDATE VENTAS  SET CODTRANSFERENCIA =  " & codtransferencias & "  " & vbCrLf & _
                    " WHERE CODVENTA IN (SELECT V.CODVENTA FROM VENTAS V INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " & vbCrLf & _
                    " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                    " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                    " INNER JOIN TIPOCOMPROBANTE C ON V.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf & _
                    " INNER JOIN TRANFERENCIA TR ON TR.CODSUCURSAL = VD.CODSUCURSAL " & vbCrLf & _
                    " WHERE V.CODEMPRESA = " & CodEmpresa & " AND V.ESTADO = 0 AND V.CODTRANSFERENCIA IS NULL " & vbCrLf & _
                    " AND VD.CODSUCURSAL = " & DepositoVendedor & " " & vbCrLf & _
                    " AND P.CODIGOBARRA = 'CASH'" & "AND V.CODSUCURSAL = " & Sucursal & " " & condicion & "  " & vbCrLf & _
                    " GROUP BY V.CODVENTA)"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            ActualizarCodigo = True
        Catch ex As Exception
            ' Whether the rollback succeeds or throws, the method returns False; the Connection
            ' test does not change the result.
            Try
                myTrans.Rollback("ActualizarCodigos")
            Catch exc As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Runs on every path, including the Returns inside Catch, so the connection is closed
            ' each time.
            ser.Cerrar(sqlc)
        End Try



    End Function
    ''' <summary>
    ''' Reverses a transfer inside one transaction. Quantities go back to the origin branch and come
    ''' off the destination branch. Every card, device and SIM card listed for the transfer returns
    ''' to the origin with no transfer set, and the header gets ESTADO = 1. Returns True after the
    ''' commit, or False when any step fails, in which case everything is rolled back.
    ''' </summary>
    Public Function anular(ByVal codTransferencias As Long, _
                           ByVal sucursalorigen As Long, _
                           ByVal detalles As DataTable, _
                           ByVal codcomprobante As Long, _
                           ByVal codempresa As Long, _
                           ByVal numero As String, _
                           ByVal codmoneda As Long, _
                           ByVal cotizacion1 As String, _
                           ByVal cotizacion2 As String, _
                           ByVal fecha As String, _
                           ByVal importes As String, _
                           ByVal codusuario As Long, _
                           ByVal sucursaldestino As Long) As Boolean
        ser.Abrir(sqlc)
        ' This local transaction, not the myTrans that ActualizarCodigo uses, is the one committed
        ' and rolled back below, and its name must match the Rollback call.
        Dim myTrans As SqlClient.SqlTransaction = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "AnularTransferencia")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Dim cantidad As String
        Dim fila As Integer
        Try
            sql = ""

            For fila = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(fila)("cantidad")
                ' Thousands dots are removed and the decimal comma becomes a point, so "1.250"
                ' becomes "1250" and "4.500,50" becomes "4500.50" for the invariant-culture parse.
                ' Text that is not a number makes Parse throw, which rolls everything back.
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                '************************************************************************
                'se descuenta de la tabla productosucursal. (stock acopio)
                sql = ""
                ' The origin gets the quantity back, the reverse of Insertar's subtraction. Unlike
                ' Insertar, no PRODUCTOSUCURSAL row is created here: when the branch has no row
                ' for the product, the UPDATE changes nothing.
                sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " + vbCrLf + _
                       "WHERE CODSUCURSAL = " & sucursalorigen & " AND CODPRODUCTO = @CODPRODUCTO"
                cmd.CommandText = sql
                ' Clearing drops the parameters left on cmd by earlier statements, since both
                ' updates reuse the names @CANTIDAD and @CODPRODUCTO.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CANTIDAD", Decimal.Parse(cantidad, Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(fila)("CodProducto"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                sql = ""
                sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " + vbCrLf + _
                       "WHERE CODSUCURSAL = " & sucursaldestino & " AND CODPRODUCTO = @CODPRODUCTO"
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@CANTIDAD", Decimal.Parse(cantidad, Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(fila)("CodProducto"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                '**************************************************************************
            Next
            sql = ""
            ' Each card recorded in TRANSFERENCIASUBDETALLE for this transfer goes back to the
            ' origin branch, with CODTRANSFERENCIA cleared and its movement date refreshed. The
            ' next two batches reuse the cursor name CURSOR_CABECERA, so each batch closes and
            ' deallocates it before it ends; otherwise the next DECLARE of that name would fail.
            sql = "DECLARE @CODTPY NUMERIC(25) " & vbCrLf & _
                  " DECLARE CURSOR_CABECERA CURSOR FOR " & vbCrLf & _
                  " SELECT CODTPY FROM TRANSFERENCIASUBDETALLE WHERE CODTRANSFERENCIA = " & codTransferencias & " AND CODTPY IS NOT NULL " & vbCrLf & _
                  " OPEN CURSOR_CABECERA " & vbCrLf & _
                  " FETCH NEXT FROM CURSOR_CABECERA INTO @CODTPY " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " UPDATE TPYSTOCK SET CODTRANSFERENCIA = NULL, " & vbCrLf & _
                  " CODSUCURSAL = " & sucursalorigen & ", FECHAULTIMOMOV = GETDATE() WHERE CODTPY = @CODTPY " & vbCrLf & _
                  " FETCH NEXT FROM CURSOR_CABECERA INTO @CODTPY " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSOR_CABECERA " & vbCrLf & _
                  " DEALLOCATE CURSOR_CABECERA "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Same walk for devices, returning their EQUIPOSSTOCK rows to the origin branch.
            sql = "DECLARE @CODEQUIPO NUMERIC(25) " & vbCrLf & _
                  " DECLARE CURSOR_CABECERA CURSOR FOR " & vbCrLf & _
                  " SELECT CODEQUIPO FROM TRANSFERENCIASUBDETALLE WHERE CODTRANSFERENCIA = " & codTransferencias & " AND CODEQUIPO IS NOT NULL " & vbCrLf & _
                  " OPEN CURSOR_CABECERA " & vbCrLf & _
                  " FETCH NEXT FROM CURSOR_CABECERA INTO @CODEQUIPO " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " UPDATE EQUIPOSSTOCK SET CODTRANSFERENCIA = NULL, " & vbCrLf & _
                  " CODSUCURSAL = " & sucursalorigen & ", FECHAULTIMOMOV = GETDATE() WHERE CODEQUIPO = @CODEQUIPO " & vbCrLf & _
                  " FETCH NEXT FROM CURSOR_CABECERA INTO @CODEQUIPO " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSOR_CABECERA " & vbCrLf & _
                  " DEALLOCATE CURSOR_CABECERA "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Same walk for SIM cards, returning their SIMCCARDSTOCK rows to the origin branch.
            sql = "DECLARE @CODSIMCARD NUMERIC(25) " & vbCrLf & _
                  " DECLARE CURSOR_CABECERA CURSOR FOR " & vbCrLf & _
                  " SELECT CODSIMCARD FROM TRANSFERENCIASUBDETALLE WHERE CODTRANSFERENCIA = " & codTransferencias & " AND CODSIMCARD IS NOT NULL " & vbCrLf & _
                  " OPEN CURSOR_CABECERA " & vbCrLf & _
                  " FETCH NEXT FROM CURSOR_CABECERA INTO @CODSIMCARD " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " UPDATE SIMCCARDSTOCK SET CODTRANSFERENCIA = NULL, " & vbCrLf & _
                  " CODSUCURSAL = " & sucursalorigen & ", FECHAULTIMOMOV = GETDATE() WHERE CODSIMCARD = @CODSIMCARD " & vbCrLf & _
                  " FETCH NEXT FROM CURSOR_CABECERA INTO @CODSIMCARD " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSOR_CABECERA " & vbCrLf & _
                  " DEALLOCATE CURSOR_CABECERA "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' The header gets ESTADO = 1, where Insertar writes 0, and CODACOPIO is cleared; the
            ' detail and sub-detail rows are left in place.
            sql = "UPDATE TRANFERENCIA SET ESTADO = 1, CODACOPIO = NULL " & vbCrLf & _
                  "WHERE CODTRANSFERENCIA = " & codTransferencias & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'auditoria
            auditoria.InsertarMovimiento("Transferencia", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", sucursalorigen, codempresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " ANULACIÓN DE TRANSFERENCIA. ", numero, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), _
                cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "ANULACIÓN DE TRANSFERENCIA DEL NUMERO : " & numero, importes, detalles.Rows.Count, 0, 0, 1, codusuario, codempresa, cmd)

            ' The audit row was written through cmd, so it belongs to this transaction, while the
            ' Descripcion_Tabla lookups run on connections of their own. Committing last keeps
            ' stock, items, header and audit entry together.
            myTrans.Commit()

            anular = True

        Catch ex As Exception
            Try
                ' The name matches the one given to BeginTransaction.
                myTrans.Rollback("AnularTransferencia")
            Catch exc As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Closes the connection on every path, including both Returns.
            ser.Cerrar(sqlc)
        End Try
    End Function
#End Region

#Region " Metodos LRE"
#End Region


End Class
