' Records a stock transfer between two branches as one database transaction. It writes a header
' row with a free voucher number, then one detail row per product, taking stock from the origin
' branch and adding it to the destination. After that it moves the individually tracked items
' (card ranges, equipment and SIM cards) to the destination branch. Insertar_NUEVO opens the
' connection, starts a named transaction and attaches it to cmd, and every later batch reuses cmd,
' so all writes belong to that transaction. The steps must run in this order, because every batch
' after the first embeds the transfer code that the first one returns. A failed item check shows a
' message and then divides by zero, which throws and leads to a rollback and a return value of 0;
' otherwise an audit entry is written, the transaction commits and the new transfer code is
' returned.
Imports System.Data.SqlClient

Partial Public Class Transferencias

#Region "Transferencias"

    ''' <summary>
    ''' Returns the new transfer code on success and 0 on any failure. detalles needs the columns
    ''' Cantidad, CostoUltimo, CostoPromedio and Codproducto, with amounts as text using dots for
    ''' thousands and a comma for decimals. dettarjeta needs DesdeCodigo, HastaCodigo, CodProducto
    ''' and Cantidad. detEsn needs CodDsn, CodProducto and ESN. detSimcard needs CodSimcard,
    ''' CodProducto and NUMSIMCARD.
    ''' </summary>
    Public Function Insertar_NUEVO(ByVal SucursalOrigen As Long, ByVal SucursalDestino As Long, _
                              ByVal TipoComprobante As Long, ByVal NumeroComprobante As String, ByVal Fecha As String, _
                              ByVal CodMoneda As Long, ByVal Cotizacion1 As String, ByVal Cotizacion2 As String, ByVal CodEmpresa As Long, _
                              ByVal CodUsuario As Long, ByVal detalles As DataTable, ByVal ip As String, _
                              ByVal dettarjeta As DataTable, ByVal detEsn As DataTable, ByVal detSimcard As DataTable, ByVal NumeroSugerido As String, ByVal importe As String, ByVal asr As Boolean, ByVal Referencia As String, Optional ByVal codigo As String = "0") As Long
        ' sqlc must be open before BeginTransaction. The transaction name given here is the one
        ' Rollback uses in the Catch block, and ser.Cerrar in Finally closes the connection on
        ' every path.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarTransferencias")
        cmd.Connection = sqlc
        ' Assigning the transaction to cmd is required, because SqlClient refuses to run a command
        ' on a connection with a pending local transaction unless the command carries it. Every
        ' batch below, and the audit call, goes through this same cmd.
        cmd.Transaction = myTrans

        ' divisor stays 0, so dividendo / divisor throws a DivideByZeroException for Decimal. The
        ' item checks use this to leave the Try block and reach the rollback.
        Dim dividendo As Decimal = 100
        Dim divisor As Decimal = 0
        Dim contador As Long
        Dim estado As Integer
        Dim CodTransferencia As Long
        Dim i As Integer
        Dim cociente As Decimal
        Dim numcomprobante As String

        Dim valorAsr As Integer

        ' ASR is stored as 1 or 0, and that number is concatenated directly into the header
        ' INSERT.
        If asr = True Then
            valorAsr = 1
        Else
            valorAsr = 0
        End If

        ' In VB, a string compared with = Nothing is also true when the string is empty. So "0",
        ' "" and Nothing all become the marker "NULL", which the @pCodigo parameter below turns
        ' into DBNull for CODCLIENTE.
        If codigo = "0" Or codigo = Nothing Then
            codigo = "NULL"
        End If

        Try
            sql = ""
            ' The transfer code is one more than the highest existing code, or 1 on an empty
            ' table. The voucher number starts at the requested number and goes up until no
            ' transfer of this voucher type uses it. For example, if 120 and 121 exist, 122 is
            ' taken. DETPC.ULTIMO for this PC, company, branch and voucher type only moves forward
            ' when the number given is at least the suggested one. The maximum code is read WITH
            ' (UPDLOCK, HOLDLOCK), so a transfer saved at the same time waits for this commit.
            sql = "DECLARE @EXISTE INTEGER, " & vbCrLf & _
                  "@CONDICION INTEGER, " & vbCrLf & _
                  "@NUMEROCOMPROBANTE NUMERIC(18), " & vbCrLf & _
                  "@SUGERIDO NUMERIC(18), " & vbCrLf & _
                  "@NUMERO NUMERIC(18), " & vbCrLf & _
                  "@NUMORDEN NUMERIC(18), " & vbCrLf & _
                  "@CODIGO AS NUMERIC(18) " & vbCrLf & _
                  "DECLARE @CODTRANSFERENCIAS NUMERIC(18,5) " & vbCrLf & _
                  "SET @CODTRANSFERENCIAS = (SELECT ISNULL(MAX(CODTRANSFERENCIA),0) + 1 FROM TRANFERENCIA WITH (UPDLOCK, HOLDLOCK))" & vbCrLf & _
                  "SET @CODIGO = (SELECT ISNULL(MAX(CODTRANSFERENCIA), 0) + 1 FROM TRANFERENCIA) " & vbCrLf & _
                  "SET  @CONDICION = 10 " & vbCrLf & _
                  "SET @SUGERIDO =  @pSugerido " & vbCrLf & _
                  "SET @NUMERO = @pNumero " & vbCrLf & _
                  "SET @NUMORDEN = @pNumero " & vbCrLf & _
                  "WHILE @CONDICION = 10 " & vbCrLf & _
                  "	BEGIN " & vbCrLf & _
                  "		SELECT @EXISTE=ISNULL(MAX(CODTRANSFERENCIA),0) FROM TRANFERENCIA " & vbCrLf & _
                  "       WHERE NUMTRANSFERENCIA = CAST (@NUMORDEN AS VARCHAR(25)) AND CODCOMPROBANTE = " & TipoComprobante & "  " & vbCrLf & _
                  "		IF @EXISTE = 0 " & vbCrLf & _
                  "			BEGIN " & vbCrLf & _
                  "				SET @NUMEROCOMPROBANTE = @NUMORDEN " & vbCrLf & _
                  "				SET @CONDICION=20 " & vbCrLf & _
                  "			END " & vbCrLf & _
                  "		ELSE " & vbCrLf & _
                  "			BEGIN " & vbCrLf & _
                  "				SET @NUMORDEN=@NUMORDEN + 1 " & vbCrLf & _
                  "			END " & vbCrLf & _
                  "		END " & vbCrLf & _
                  "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & vbCrLf & _
                  "NUMTRANSFERENCIA, FECHATRANSFERENCIA, SUCURSALDESTINO,COTIZACION1,COTIZACION2, " & vbCrLf & _
                  "FECGRA,CODCOMPROBANTE,CODMONEDA,ASR, ESTADO, REFERENCIA,CODCLIENTE) " & vbCrLf & _
                  "VALUES (@CODTRANSFERENCIAS," & CodUsuario & ", " & CodEmpresa & ", " & vbCrLf & _
                  SucursalOrigen & ", @NUMEROCOMPROBANTE, @pFecha, " & vbCrLf & _
                  SucursalDestino & ", @pCotizacion1, @pCotizacion2,GETDATE(), " & vbCrLf & _
                  TipoComprobante & ", " & CodMoneda & "," & valorAsr & ", 0,@pReferencia,@pCodigo) " & vbCrLf & _
                  "IF @NUMEROCOMPROBANTE >= @SUGERIDO " & vbCrLf & _
                  "BEGIN " & vbCrLf & _
                  "UPDATE DETPC SET ULTIMO =  @NUMEROCOMPROBANTE " & vbCrLf & _
                  "WHERE IP = @pIp AND CODEMPRESA = " & CodEmpresa & " " & vbCrLf & _
                  "AND CODSUCURSAL = " & SucursalOrigen & " AND CODCOMPROBANTE = " & TipoComprobante & " " & vbCrLf & _
                  "END " & vbCrLf & _
                  " " & vbCrLf & _
                  "SELECT @CODTRANSFERENCIAS AS CODTRANSFERENCIAS, @NUMEROCOMPROBANTE AS NUMERO "

            ' Parameters are cleared before every batch because cmd is reused, and names left over
            ' from an earlier batch would otherwise be sent again. Each Nothing string is sent as
            ' an empty string.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@pSugerido", If(NumeroSugerido, ""))
            cmd.Parameters.AddWithValue("@pNumero", If(NumeroComprobante, ""))
            cmd.Parameters.AddWithValue("@pFecha", If(Fecha, ""))
            cmd.Parameters.AddWithValue("@pCotizacion1", If(Cotizacion1, ""))
            cmd.Parameters.AddWithValue("@pCotizacion2", If(Cotizacion2, ""))
            cmd.Parameters.AddWithValue("@pReferencia", If(Referencia, ""))
            cmd.Parameters.AddWithValue("@pCodigo", If(codigo = "NULL", CObj(DBNull.Value), CObj(codigo)))
            cmd.Parameters.AddWithValue("@pIp", If(ip, ""))
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds, so this batch may wait a very long time, for
            ' example on the locks taken on TRANFERENCIA.
            cmd.CommandTimeout = 15000
            ' The batch ends with a single SELECT, so the loop reads one row. CodTransferencia
            ' feeds every later batch, and numcomprobante, the number actually used, goes to the
            ' audit entry.
            dr = cmd.ExecuteReader
            While dr.Read
                CodTransferencia = dr.Item("CODTRANSFERENCIAS")
                numcomprobante = dr.Item("NUMERO")
            End While
            dr.Close()
            sql = ""
            sql = " DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
                "DECLARE @CODSUCURSAL NUMERIC(18) " & vbCrLf & _
                "DECLARE @FECHA VARCHAR(10) " & vbCrLf & _
                "DECLARE @CANTIDAD NUMERIC(18,5) " & vbCrLf

            ' One batch runs per product row. The text conversion below turns "1.234,50" into
            ' "1234,50" and then into "1234.50", which the server converts to a number. A value
            ' with no dot or comma, such as "12", passes through unchanged.
            For i = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                costo = detalles.Rows(i).Item("CostoUltimo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")
                costo_promedio = detalles.Rows(i).Item("CostoPromedio")
                costo_promedio = costo_promedio.Replace(".", "")
                costo_promedio = costo_promedio.Replace(",", ".")

                ' The origin branch's PRODUCTOSUCURSAL quantity goes down and the destination's
                ' goes up by the same amount. A branch with no row for the product gets a new row
                ' holding that signed quantity. For example, transferring 5 of a product the
                ' origin never held leaves the origin at -5 and the destination at 5.
                sql = "DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
                "DECLARE @CODSUCURSAL NUMERIC(18) " & vbCrLf & _
                "DECLARE @FECHA VARCHAR(10) " & vbCrLf & _
                "DECLARE @CANTIDAD NUMERIC(18,5) " & vbCrLf & _
                "INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CANTIDADTRANFERENCIA,COSTOPROMEDIO,COSTOULTIMO) " & vbCrLf & _
                "VALUES (" & CodTransferencia & ",@pCodProducto, @pCantidad, " & vbCrLf & _
                "@pCostoPromedio, @pCosto) " & vbCrLf & _
                "SET @CODPRODUCTO = @pCodProducto " & vbCrLf & _
                "SET @CODSUCURSAL = " & SucursalOrigen & " " & vbCrLf & _
                "SET @FECHA = @pFecha" & vbCrLf & _
                "SET @CANTIDAD  = @pCantidadDvd " & vbCrLf & _
                "IF EXISTS(SELECT CODPRODUCTO " & vbCrLf & _
                "         FROM PRODUCTOSUCURSAL " & vbCrLf & _
                "         WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
                "BEGIN " & vbCrLf & _
                "	        UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " & vbCrLf & _
                "	        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                "END " & vbCrLf & _
                "ELSE " & vbCrLf & _
                "BEGIN " & vbCrLf & _
                "	        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, " & vbCrLf & _
                "                                        ULTIMOINVENTARIO,UBICACION,FECGRA,COSTOPPALCIERRE,CANTIDADLIMITE) " & vbCrLf & _
                "	        VALUES(@CODPRODUCTO,@CODSUCURSAL,- @CANTIDAD,0,'01/01/1900',NULL,GETDATE(),0,NULL)  " & vbCrLf & _
                "END " & vbCrLf & _
                "SET @CODPRODUCTO = @pCodProducto " & vbCrLf & _
                "SET @CODSUCURSAL = " & SucursalDestino & " " & vbCrLf & _
                "SET @FECHA = @pFecha" & vbCrLf & _
                "SET @CANTIDAD  = @pCantidadDvd " & vbCrLf & _
                "IF EXISTS(SELECT CODPRODUCTO " & vbCrLf & _
                "          FROM PRODUCTOSUCURSAL " & vbCrLf & _
                "          WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
                "BEGIN " & vbCrLf & _
                "	        UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " & vbCrLf & _
                "	        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                "END " & vbCrLf & _
                "ELSE " & vbCrLf & _
                "BEGIN " & vbCrLf & _
                "	        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, " & vbCrLf & _
                "                                      ULTIMOINVENTARIO,UBICACION,FECGRA,COSTOPPALCIERRE,CANTIDADLIMITE) " & vbCrLf & _
                "	        VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,0,'01/01/1900',NULL,GETDATE(),0,NULL)  " & vbCrLf & _
                "END "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@pCodProducto", detalles.Rows(i).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@pCantidad", cantidad)
                cmd.Parameters.AddWithValue("@pCostoPromedio", costo_promedio)
                cmd.Parameters.AddWithValue("@pCosto", costo)
                cmd.Parameters.AddWithValue("@pFecha", If(Fecha, ""))
                ' @pCantidad and @pCantidadDvd carry the same converted value: one is stored in
                ' the detail row and the other moves the stock.
                cmd.Parameters.AddWithValue("@pCantidadDvd", cantidad)
                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                cmd.ExecuteNonQuery()
            Next

            ' Each card range is checked and moved here before any range is recorded in the next
            ' loop. The batch counts available cards (ESTADO 0) of the product at the origin whose
            ' number falls in the range. Only when that count equals the requested quantity are
            ' the cards linked to the transfer and moved to the destination; otherwise CONLOCO
            ' comes back as 1. For example, a range of 1000 to 1009 with Cantidad 10 but only 9
            ' cards found returns CONLOCO 1 and CONTADOR 9.
            For i = 0 To dettarjeta.Rows.Count - 1
                sql = ""
                sql = " DECLARE @RANGO1 VARCHAR(25) " & vbCrLf & _
                      " DECLARE @RANGO2 VARCHAR(25) " & vbCrLf & _
                      " DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
                      " DECLARE @CODTPY NUMERIC(18) " & vbCrLf & _
                      " DECLARE @CODIGO NUMERIC(18) " & vbCrLf & _
                      " DECLARE @CODTRANSFERENCIA NUMERIC(18) " & vbCrLf & _
                      " DECLARE @CANTIDAD NUMERIC(18,0) " & vbCrLf & _
                      " DECLARE @CONTADOR NUMERIC(18,0) " & vbCrLf & _
                      " DECLARE @CONLOCO INTEGER " & vbCrLf & _
                      " SET @CONLOCO = 0 " & vbCrLf & _
                      " SET @CODTRANSFERENCIA = " & CodTransferencia & " " & vbCrLf & _
                      " SET @RANGO1 = @pRango1" & vbCrLf & _
                      " SET @RANGO2 = @pRango2" & vbCrLf & _
                      " SET @CODPRODUCTO = @pCodProducto SET @CANTIDAD = @pCantidad SET @CONTADOR = 0 " & vbCrLf & _
                      " SET @CONTADOR = (SELECT COUNT(*) FROM TPYSTOCK WHERE NUMPTY BETWEEN @RANGO1 AND @RANGO2 " & vbCrLf & _
                      " AND CODPRODUCTO = @CODPRODUCTO AND ESTADO = 0 " & vbCrLf & _
                      " AND CODSUCURSAL = " & SucursalOrigen & ") " & vbCrLf & _
                      " IF @CONTADOR IS NULL " & vbCrLf & _
                      " BEGIN " & vbCrLf & _
                      " SET @CONTADOR = 0 " & vbCrLf & _
                      " SET @CONLOCO = 1 " & vbCrLf & _
                      " END " & vbCrLf & _
                      " ELSE " & vbCrLf & _
                      " BEGIN " & vbCrLf & _
                      " IF @CANTIDAD <> @CONTADOR " & vbCrLf & _
                      " BEGIN " & vbCrLf & _
                      " SET @CONLOCO = 1 " & vbCrLf & _
                      " END " & vbCrLf & _
                      " ELSE " & vbCrLf & _
                      " BEGIN " & vbCrLf & _
                      " INSERT INTO TRANSFERENCIASUBDETALLE  " & vbCrLf & _
                      " SELECT @CODTRANSFERENCIA, @CODPRODUCTO,CODTPY, NULL,NULL,GETDATE() " & vbCrLf & _
                      " FROM TPYSTOCK WHERE NUMPTY BETWEEN @RANGO1 AND @RANGO2 " & vbCrLf & _
                      " AND CODPRODUCTO = @CODPRODUCTO AND ESTADO = 0 " & vbCrLf & _
                      " AND CODSUCURSAL = " & SucursalOrigen & " " & vbCrLf & _
                      " UPDATE TPYSTOCK SET CODSUCURSAL = " & SucursalDestino & " , FECHAULTIMOMOV = GETDATE(), CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                      " WHERE NUMPTY BETWEEN @RANGO1 AND @RANGO2 " & vbCrLf & _
                      " AND CODPRODUCTO = @CODPRODUCTO AND ESTADO = 0 " & vbCrLf & _
                      " AND CODSUCURSAL = " & SucursalOrigen & " " & vbCrLf & _
                      " END " & vbCrLf & _
                      " END " & vbCrLf & _
                      " SELECT @CONLOCO AS CONLOCO, @CONTADOR AS CONTADOR "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@pRango1", dettarjeta.Rows(i).Item("DesdeCodigo"))
                cmd.Parameters.AddWithValue("@pRango2", dettarjeta.Rows(i).Item("HastaCodigo"))
                cmd.Parameters.AddWithValue("@pCodProducto", dettarjeta.Rows(i).Item("CodProducto"))
                cmd.Parameters.AddWithValue("@pCantidad", dettarjeta.Rows(i).Item("Cantidad"))
                cmd.CommandText = sql
                cmd.CommandTimeout = 30000
                dr = cmd.ExecuteReader
                If dr.HasRows = True Then
                    dr.Read()
                    estado = dr.Item("CONLOCO")
                    contador = dr.Item("CONTADOR")
                    dr.Close()
                End If

                ' A mismatch shows the range, the requested quantity and the count found. The
                ' division by zero then throws, so the Catch block undoes the header, the product
                ' rows and any ranges already moved.
                If estado = 1 Then
                    MsgBox("La cantidad de tpy no corresponde a la cantidad ingresada." & vbCrLf & _
                           "El rango ingresado es : " & dettarjeta.Rows(i).Item("DesdeCodigo") & " - " & dettarjeta.Rows(i).Item("HastaCodigo") & " con una cantidad total de " & dettarjeta.Rows(i).Item("Cantidad") & " unidades " & vbCrLf & _
                           "La cantidad encontrada de tarjetas es de " & contador & " unidades, por lo tanto abandonará el proceso de transferencia " & vbCrLf & _
                           "Verifique e intente de vuelta..", MsgBoxStyle.Critical, "Grabar")
                    cociente = dividendo / divisor
                End If
            Next

            ' This loop is reached only after every range has passed its check. It stores each
            ' requested range, with its product and quantity, against this transfer.
            For i = 0 To dettarjeta.Rows.Count - 1
                sql = ""
                sql = "DECLARE @COD NUMERIC(25) "
                ' CODRANGO is one more than the highest existing code, computed separately for
                ' each row, under the same kind of lock as the transfer code.
                sql = sql & "SET @COD = (SELECT ISNULL(MAX(CODRANGO),0) + 1 FROM TRANSFERENCIASDETALLERANGOS WITH (UPDLOCK, HOLDLOCK)) " & vbCrLf & _
                        " INSERT INTO TRANSFERENCIASDETALLERANGOS(CODRANGO,CODTRANSFERENCIA,CODPRODUCTO,RANGO1,RANGO2,CANTIDAD)" & vbCrLf & _
                        " VALUES(@COD," & CodTransferencia & ",@pCodProducto," & vbCrLf & _
                        "@pRango1,@pRango2," & vbCrLf & _
                        "@pCantidad) " & vbCrLf
                sql = sql & ""
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@pCodProducto", dettarjeta.Rows(i).Item("CodProducto"))
                cmd.Parameters.AddWithValue("@pRango1", "" & dettarjeta.Rows(i).Item("DesdeCodigo"))
                cmd.Parameters.AddWithValue("@pRango2", dettarjeta.Rows(i).Item("HastaCodigo"))
                cmd.Parameters.AddWithValue("@pCantidad", dettarjeta.Rows(i).Item("Cantidad"))
                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                cmd.ExecuteNonQuery()
            Next

            ' An equipment unit is moved only if it is available (ESTADO 0) at the origin branch.
            ' The batch then reads it back by transfer, destination and code and returns that
            ' code, or 0 when the unit was not at the origin, so a nonzero CODIGO confirms the
            ' move.
            For i = 0 To detEsn.Rows.Count - 1
                sql = ""
                sql = "DECLARE @COD NUMERIC(25) " & vbCrLf & _
                      "DECLARE @CODIGO NUMERIC(25) " & vbCrLf & _
                      "IF EXISTS(SELECT CODEQUIPO FROM EQUIPOSSTOCK WHERE CODEQUIPO = @pCodEquipo AND ESTADO = 0 AND CODSUCURSAL = " & SucursalOrigen & " )" & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      " INSERT INTO TRANSFERENCIASUBDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & vbCrLf & _
                      " VALUES(" & CodTransferencia & ",@pCodProducto," & "NULL," & "@pCodEquipo," & "NULL,GETDATE())" & vbCrLf & _
                      " UPDATE EQUIPOSSTOCK SET CODTRANSFERENCIA = " & CodTransferencia & ", FECHAULTIMOMOV = GETDATE(), CODSUCURSAL = " & SucursalDestino & " " & vbCrLf & _
                      " WHERE CODEQUIPO = @pCodEquipo " & vbCrLf & _
                      "SET @CODIGO = 0 " & vbCrLf & _
                      "SET @CODIGO = (SELECT ISNULL(CODEQUIPO,0) FROM EQUIPOSSTOCK WHERE CODTRANSFERENCIA = " & CodTransferencia & " AND CODSUCURSAL = " & SucursalDestino & " AND CODEQUIPO = @pCodEquipo) " & vbCrLf & _
                      "END " & vbCrLf & _
                      "ELSE " & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      "SET @CODIGO = 0 " & vbCrLf & _
                      "END " & vbCrLf & _
                      "SELECT @CODIGO AS CODIGO "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@pCodEquipo", detEsn.Rows(i).Item("CodDsn"))
                cmd.Parameters.AddWithValue("@pCodProducto", detEsn.Rows(i).Item("CodProducto"))
                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                dr = cmd.ExecuteReader
                ' estado is reset so that an empty result counts as not moved.
                estado = 0
                If dr.HasRows = True Then
                    dr.Read()
                    estado = dr.Item("CODIGO")
                    dr.Close()
                End If
                ' The message shows the ESN column, while the lookup used CodDsn. The division by
                ' zero after the message aborts the whole transfer and rolls it back.
                If estado = 0 Then
                    MsgBox("El ESN " & detEsn.Rows(i).Item("ESN") & " no fue actualizado, por lo tanto abandonará el proceso de Transferencia. " & vbCrLf & _
                           "Verifique e intente de vuelta..", MsgBoxStyle.Critical, "Grabar")
                    cociente = dividendo / divisor
                End If
            Next

            ' Same flow as the equipment loop, run against SIMCCARDSTOCK using the CodSimcard
            ' column.
            For i = 0 To detSimcard.Rows.Count - 1
                sql = ""
                sql = "DECLARE @COD NUMERIC(25) " & vbCrLf & _
                      "DECLARE @CODIGO NUMERIC(25) " & vbCrLf & _
                      "IF EXISTS(SELECT CODSIMCARD FROM SIMCCARDSTOCK WHERE CODSIMCARD = @pCodSimcard AND ESTADO = 0 AND CODSUCURSAL = " & SucursalOrigen & "  )" & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      " INSERT INTO TRANSFERENCIASUBDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & vbCrLf & _
                      " VALUES(" & CodTransferencia & ",@pCodProducto," & "NULL," & "NULL," & "@pCodSimcard,GETDATE()) " & vbCrLf & _
                      " UPDATE SIMCCARDSTOCK SET CODTRANSFERENCIA = " & CodTransferencia & ", FECHAULTIMOMOV = GETDATE(), CODSUCURSAL = " & SucursalDestino & " " & vbCrLf & _
                      " WHERE CODSIMCARD = @pCodSimcard " & vbCrLf & _
                      "SET @CODIGO = 0  " & vbCrLf & _
                      "SET @CODIGO = (SELECT ISNULL(CODSIMCARD,0) FROM SIMCCARDSTOCK WHERE CODTRANSFERENCIA  = " & CodTransferencia & " AND CODSUCURSAL = " & SucursalDestino & " AND CODSIMCARD = @pCodSimcard) " & vbCrLf & _
                      "END " & vbCrLf & _
                      "ELSE " & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      "SET @CODIGO = 0 " & vbCrLf & _
                      "END " & vbCrLf & _
                      "SELECT @CODIGO AS CODIGO "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@pCodSimcard", detSimcard.Rows(i).Item("CodSimcard"))
                cmd.Parameters.AddWithValue("@pCodProducto", detSimcard.Rows(i).Item("CodProducto"))
                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                dr = cmd.ExecuteReader
                ' estado is reset so that an empty result counts as not moved.
                estado = 0
                If dr.HasRows = True Then
                    dr.Read()
                    estado = dr.Item("CODIGO")
                    dr.Close()
                End If
                ' A 0 means the SIM card was not available at the origin, and the whole transfer
                ' is rolled back the same way.
                If estado = 0 Then
                    MsgBox("El Simcard Nº " & detSimcard.Rows(i).Item("NUMSIMCARD") & " no fue actualizado, por lo tanto abandonará el proceso de Transferencia. " & vbCrLf & _
                           "Verifique e intente de vuelta..", MsgBoxStyle.Critical, "Grabar")
                    cociente = dividendo / divisor
                End If
            Next
            ' The parameter list is cleared so the audit call starts with an empty list on cmd,
            ' which still carries the connection and transaction set at the start.
            cmd.Parameters.Clear()
            ' The audit entry records the origin branch, the voucher type and the voucher number
            ' actually assigned, which may be higher than requested. It also records the currency,
            ' both rates, the transfer date and today's date, the destination branch, the amount
            ' and the count of product rows.
            auditoria.InsertarMovimiento("Transferencia", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucursalOrigen, CodEmpresa), _
                                         funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", TipoComprobante, CodEmpresa) & "  ", _
                                         numcomprobante, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", CodMoneda, CodEmpresa), Cotizacion1, Cotizacion2, Fecha, Now.ToShortDateString, "SUCURSAL DESTINO " & funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucursalDestino, CodEmpresa), importe, _
                                             detalles.Rows.Count, 1, 0, 0, CodUsuario, CodEmpresa, cmd)
            ' The commit happens only here, after every batch and the audit call have succeeded,
            ' so an exception at any earlier point leaves nothing written.
            myTrans.Commit()

            Return CodTransferencia
        Catch ex As Exception
            ' Shows the full exception text. After a failed item check, this is the
            ' DivideByZeroException that follows the specific message.
            MsgBox(ex.ToString)
            Try
                ' Rolls back using the name given to BeginTransaction. If the rollback itself
                ' fails, the inner Catch absorbs the error and the method still returns 0.
                myTrans.Rollback("InsertarTransferencias")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then

                    Return 0
                End If
            End Try
            Return 0
        Finally
            ' Runs after either Return, so the connection is closed on success and on failure
            ' alike.
            ser.Cerrar(sqlc)
        End Try
    End Function

#End Region


End Class
