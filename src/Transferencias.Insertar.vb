' Saves a stock transfer between two branches as one SQL Server transaction and returns the
' transfer's code, or 0 when anything fails. Insertar first assigns a transfer code and a free
' voucher number and writes the header. It then moves each product's quantity from the origin
' branch to the destination, and moves card ranges, single equipment units and SIM cards,
' recording each unit in TRANSFERENCIASUBDETALLE. Every statement runs through the shared cmd,
' sqlc, dr and myTrans on one connection, so each reader is closed before cmd runs again. A failed
' check raises an exception on purpose and the Catch rolls back all earlier writes; only a full
' pass reaches the audit entry and the commit.
Imports System.Data.SqlClient
Partial Public Class Transferencias
    ''' <summary>
    ''' Returns the new CODTRANSFERENCIA on success and 0 on any failure. Quantities and costs in
    ''' detalles are treated as strings with dot thousands and comma decimals. dettarjeta rows are
    ''' read for DesdeCodigo, HastaCodigo, CodProducto and Cantidad, detEsn rows for CodDsn,
    ''' CodProducto and ESN, and detSimcard rows for CodSimcard, CodProducto and NUMSIMCARD. Nothing
    ''' stays written unless every row of every table is processed.
    ''' </summary>
    Public Function Insertar(ByVal SucursalOrigen As Long, ByVal SucursalDestino As Long, ByVal TipoComprobante As Long, _
                             ByVal NumeroComprobante As String, ByVal Fecha As String, ByVal CodMoneda As Long, _
                             ByVal Cotizacion1 As String, ByVal Cotizacion2 As String, ByVal CodEmpresa As Long, _
                             ByVal CodUsuario As Long, ByVal detalles As DataTable, ByVal ip As String, ByVal dettarjeta As _
                             DataTable, ByVal detEsn As DataTable, ByVal detSimcard As DataTable, ByVal NumeroSugerido As String, ByVal importe As String, ByVal asr As Boolean, Referencia As String) As Long
        Dim CodTabla As Long
        Dim numero As String
        ' The connection opened here is closed in the Finally on every path, including the early
        ' Return in the Catch.
        ser.Abrir(sqlc)
        ' The transaction name is used again by Rollback in the Catch. Every later statement goes
        ' through cmd, so binding cmd to myTrans once puts every write in this transaction, and
        ' the audit call that receives cmd too.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarTransferencias")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Dim valorAsr As Integer
        ' ASR is written as a literal 1 or 0 into the header INSERT below.
        If asr = True Then
            valorAsr = 1
        Else
            valorAsr = 0
        End If
        Dim Estado As Integer
        Dim Contador As Long
        ' dividendo and divisor are set to 100 and 0 so that dividendo / divisor always throws. The
        ' stock checks below use this to abort the transfer.
        Dim dividendo As Decimal
        dividendo = 100
        Dim divisor As Decimal
        divisor = 0
        Dim cociente As Decimal
        Try
            sql = ""
            ' The requested number is only a starting point. The loop steps it up until no
            ' TRANFERENCIA row of this voucher type uses it. For example, if 120 is requested and
            ' 120 and 121 are taken, the transfer gets 122. An empty table makes MAX return 0, so
            ' the first code is 1. DETPC.ULTIMO for this IP, branch and voucher type is updated
            ' only when the number assigned is at or above the suggested one. The maximum code is
            ' read WITH (UPDLOCK, HOLDLOCK), so a transfer saved at the same time waits for this
            ' commit.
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
            "SET @SUGERIDO = @PSUGERIDO " & vbCrLf & _
            "SET @NUMERO = @PNUMERO " & vbCrLf & _
            "SET @NUMORDEN = @PNUMERO " & vbCrLf & _
            "WHILE @CONDICION = 10 " & vbCrLf & _
            "	BEGIN " & vbCrLf & _
            "		SELECT @EXISTE=ISNULL(MAX(CODTRANSFERENCIA),0) FROM TRANFERENCIA " & vbCrLf & _
            "       WHERE NUMTRANSFERENCIA = @NUMORDEN AND CODCOMPROBANTE = " & TipoComprobante & "  " & vbCrLf & _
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
            "FECGRA,CODCOMPROBANTE,CODMONEDA,ASR, ESTADO, REFERENCIA) " & vbCrLf & _
            "VALUES (@CODTRANSFERENCIAS," & CodUsuario & ", " & CodEmpresa & ", " & vbCrLf & _
            SucursalOrigen & ", @NUMEROCOMPROBANTE, @PFECHA, " & vbCrLf & _
            SucursalDestino & ", @PCOTIZACION1, @PCOTIZACION2,GETDATE(), " & vbCrLf & _
            "" & TipoComprobante & ", " & CodMoneda & "," & valorAsr & ", 0,@PREFERENCIA ) " & vbCrLf & _
            "IF @NUMEROCOMPROBANTE >= @SUGERIDO " & vbCrLf & _
            "BEGIN " & vbCrLf & _
            "UPDATE DETPC SET ULTIMO =  @NUMEROCOMPROBANTE " & vbCrLf & _
            "WHERE IP = @PIP AND CODEMPRESA = " & CodEmpresa & " " & vbCrLf & _
            "AND CODSUCURSAL = " & SucursalOrigen & " AND CODCOMPROBANTE = " & TipoComprobante & " " & vbCrLf & _
            "END " & vbCrLf & _
            " " & vbCrLf & _
            "SELECT @CODTRANSFERENCIAS AS CODTRANSFERENCIAS, @NUMEROCOMPROBANTE AS NUMERO "
            ' The batch returns a single row with the new transfer code and the voucher number
            ' actually used, which can be higher than NumeroComprobante.
            cmd.CommandText = sql
            ' CommandTimeout is counted in seconds, so 15000 lets the batch run for roughly four
            ' hours before ADO.NET stops waiting.
            cmd.CommandTimeout = 15000
            cmd.Parameters.Clear()
            ' Each string argument goes through If, so a Nothing is replaced and AddWithValue
            ' always gets a value. SQL Server converts these strings to the declared NUMERIC
            ' types, so @PNUMERO and @PSUGERIDO must hold digits or the batch fails into the
            ' Catch.
            cmd.Parameters.AddWithValue("@PFECHA", If(Fecha, ""))
            cmd.Parameters.AddWithValue("@PREFERENCIA", If(Referencia, ""))
            cmd.Parameters.AddWithValue("@PIP", If(ip, ""))
            cmd.Parameters.AddWithValue("@PSUGERIDO", If(NumeroSugerido, ""))
            cmd.Parameters.AddWithValue("@PNUMERO", If(NumeroComprobante, ""))
            cmd.Parameters.AddWithValue("@PCOTIZACION1", If(Cotizacion1, ""))
            cmd.Parameters.AddWithValue("@PCOTIZACION2", If(Cotizacion2, ""))
            ' Only one row comes back, so the loop leaves CodTabla and numero set from it.
            ' CodTabla is put as a literal into every later batch, and numero goes to the audit
            ' entry. The reader is closed before cmd is reused.
            dr = cmd.ExecuteReader
            While dr.Read
                CodTabla = dr("CODTRANSFERENCIAS")
                numero = dr("NUMERO")
            End While
            dr.Close()
            sql = ""
            sql = " DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
            "DECLARE @CODSUCURSAL NUMERIC(18) " & vbCrLf & _
            "DECLARE @FECHA VARCHAR(10) " & vbCrLf & _
            "DECLARE @CANTIDAD NUMERIC(18,5) " & vbCrLf
            ' Each product row gets its own batch, which writes the detail line and then moves the
            ' stock. A product listed in two rows is subtracted and added twice.
            For i As Integer = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(i)("Cantidad")
                ' Converts a number written with dot thousands and comma decimals into the form
                ' SQL Server parses. For example, 1.234,50 loses its dots to become 1234,50, then
                ' becomes 1234.50. A value already written as 12.5 would turn into 125, so the
                ' rows must use the comma format.
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                costo = detalles.Rows(i)("CostoUltimo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")
                costo_promedio = detalles.Rows(i)("CostoPromedio")
                costo_promedio = costo_promedio.Replace(".", "")
                costo_promedio = costo_promedio.Replace(",", ".")
                ' The origin's CANTIDAD drops by the quantity and the destination's rises by it. A
                ' branch with no PRODUCTOSUCURSAL row for the product gets a new row holding the
                ' signed quantity. For example, moving 5 units from a branch holding 12 to a
                ' branch with no row leaves 7 at the origin and a new row with 5 at the
                ' destination. The origin's stock is not compared with the quantity, so its
                ' CANTIDAD can go below zero.
                sql = "DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
                      "DECLARE @CODSUCURSAL NUMERIC(18) " & vbCrLf & _
                      "DECLARE @FECHA VARCHAR(10) " & vbCrLf & _
                      "DECLARE @CANTIDAD NUMERIC(18,5) " & vbCrLf & _
                      "INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CANTIDADTRANFERENCIA,COSTOPROMEDIO,COSTOULTIMO) " & vbCrLf & _
                      "VALUES (" & CodTabla & ",@PCODPRODUCTO, @PCANTIDADDET, " & vbCrLf & _
                       "@PCOSTOPROMEDIO, @PCOSTO) " & vbCrLf & _
                       "SET @CODPRODUCTO = @PCODPRODUCTO " & vbCrLf & _
                       "SET @CODSUCURSAL = " & SucursalOrigen & " " & vbCrLf & _
                       "SET @FECHA = @PFECHA" & vbCrLf & _
                       "SET @CANTIDAD  = @PAUXILIAR " & vbCrLf & _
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
                       "SET @CODPRODUCTO = @PCODPRODUCTO " & vbCrLf & _
                       "SET @CODSUCURSAL = " & SucursalDestino & " " & vbCrLf & _
                       "SET @FECHA = @PFECHA" & vbCrLf & _
                       "SET @CANTIDAD  = @PAUXILIAR " & vbCrLf & _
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
                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@PFECHA", If(Fecha, ""))
                cmd.Parameters.AddWithValue("@PCODPRODUCTO", detalles.Rows(i)("Codproducto"))
                cmd.Parameters.AddWithValue("@PCANTIDADDET", If(cantidad, ""))
                cmd.Parameters.AddWithValue("@PCOSTOPROMEDIO", If(costo_promedio, ""))
                cmd.Parameters.AddWithValue("@PCOSTO", If(costo, ""))
                ' @PAUXILIAR carries the same converted quantity as @PCANTIDADDET. One fills the
                ' detail line and the other drives both stock movements.
                cmd.Parameters.AddWithValue("@PAUXILIAR", If(cantidad, ""))
                cmd.ExecuteNonQuery()
            Next
            ' First pass over card ranges. Each batch counts the product's available cards (ESTADO
            ' 0) at the origin whose NUMPTY falls in the range and compares the count with the
            ' row's Cantidad. Only on an exact match are the cards listed in
            ' TRANSFERENCIASUBDETALLE and moved to the destination under this transfer's code.
            ' Otherwise CONLOCO is 1 and nothing changes for that range.
            For i As Integer = 0 To dettarjeta.Rows.Count - 1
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
                        " SET @CODTRANSFERENCIA = " & CodTabla & " " & vbCrLf & _
                        " SET @RANGO1 = @PRANGO1" & vbCrLf & _
                        " SET @RANGO2 = @PRANGO2" & vbCrLf & _
                        " SET @CODPRODUCTO = @PCODPRODUCTO" & _
                        " SET @CANTIDAD = @PCANTIDAD" & _
                        " SET @CONTADOR = 0 " & vbCrLf & _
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
                cmd.CommandText = sql
                cmd.CommandTimeout = 30000
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@PRANGO1", "" & dettarjeta.Rows(i)("DesdeCodigo"))
                cmd.Parameters.AddWithValue("@PRANGO2", "" & dettarjeta.Rows(i)("HastaCodigo"))
                cmd.Parameters.AddWithValue("@PCODPRODUCTO", dettarjeta.Rows(i)("CodProducto"))
                cmd.Parameters.AddWithValue("@PCANTIDAD", dettarjeta.Rows(i)("Cantidad"))
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    dr.Read()
                    Estado = dr("CONLOCO")
                    Contador = dr("CONTADOR")
                    dr.Close()
                End If
                ' For example, a range with Cantidad 10 where only 9 matching cards remain at the
                ' origin returns CONLOCO 1 and CONTADOR 9, so the message reports 9 and the
                ' transfer is abandoned. The dialog is modal, and the transaction and its locks
                ' stay open until the user closes it.
                If Estado = 1 Then
                    MsgBox("La cantidad de tpy no corresponde a la cantidad ingresada." & vbCrLf & _
                     "El rango ingresado es : " & dettarjeta.Rows(i)("DesdeCodigo") & " - " & dettarjeta.Rows(i)("HastaCodigo") & " con una cantidad total de " & dettarjeta.Rows(i)("Cantidad") & " unidades " & vbCrLf & _
                     "La cantidad encontrada de tarjetas es de " & Contador & " unidades, por lo tanto abandonará el proceso de transferencia " & vbCrLf & _
                     "Verifique e intente de vuelta..", MsgBoxStyle.Critical, "Grabar")
                    ' The DivideByZeroException from this Decimal division lands in the Catch. The
                    ' Catch rolls back the header, the stock movements and any ranges already
                    ' moved.
                    cociente = dividendo / divisor
                End If
            Next
            ' Second pass, reached only when every range has passed. It writes one
            ' TRANSFERENCIASDETALLERANGOS row per range. Each CODRANGO is the current maximum plus
            ' one, or 1 on an empty table, read under the same kind of lock as the transfer code.
            For i As Integer = 0 To dettarjeta.Rows.Count - 1
                sql = ""
                sql = "DECLARE @COD NUMERIC(25) "
                sql = sql & "SET @COD = (SELECT ISNULL(MAX(CODRANGO),0) + 1 FROM TRANSFERENCIASDETALLERANGOS WITH (UPDLOCK, HOLDLOCK)) " & vbCrLf & _
                        " INSERT INTO TRANSFERENCIASDETALLERANGOS(CODRANGO,CODTRANSFERENCIA,CODPRODUCTO,RANGO1,RANGO2,CANTIDAD)" & vbCrLf & _
                        " VALUES(@COD," & CodTabla & ",@PCODPRODUCTO," & vbCrLf & _
                        "@PRANGO1,@PRANGO2," & vbCrLf & _
                        "@PCANTIDAD) " & vbCrLf
                sql = sql & ""
                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                cmd.Parameters.Clear()
                ' Each range is stored as entered, with the row's Cantidad, which the first pass
                ' already matched against the cards it found.
                cmd.Parameters.AddWithValue("@PRANGO1", "" & dettarjeta.Rows(i)("DesdeCodigo"))
                cmd.Parameters.AddWithValue("@PRANGO2", "" & dettarjeta.Rows(i)("HastaCodigo"))
                cmd.Parameters.AddWithValue("@PCODPRODUCTO", dettarjeta.Rows(i)("CodProducto"))
                cmd.Parameters.AddWithValue("@PCANTIDAD", dettarjeta.Rows(i)("Cantidad"))
                cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()
            ' An equipment unit is moved only if it sits at the origin with ESTADO 0. The batch
            ' then reads the unit back, requiring this transfer's code and the destination branch,
            ' and returns its CODEQUIPO. A unit that is missing or not available returns 0
            ' instead.
            For i As Integer = 0 To detEsn.Rows.Count - 1
                sql = ""
                sql = "DECLARE @COD NUMERIC(25) " & vbCrLf & _
                "DECLARE @CODIGO NUMERIC(25) " & vbCrLf & _
                "IF EXISTS(SELECT CODEQUIPO FROM EQUIPOSSTOCK WHERE CODEQUIPO = @PCODEQUIPO AND ESTADO = 0 AND CODSUCURSAL = " & SucursalOrigen & " )" & vbCrLf & _
                "BEGIN " & vbCrLf & _
                " INSERT INTO TRANSFERENCIASUBDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & vbCrLf & _
                " VALUES(" & CodTabla & ",@PCODPRODUCTO" & _
                ",NULL,@PCODEQUIPO,NULL,GETDATE())" & vbCrLf & _
                " UPDATE EQUIPOSSTOCK SET CODTRANSFERENCIA = " & CodTabla & ", FECHAULTIMOMOV = GETDATE(), CODSUCURSAL = " & SucursalDestino & " " & vbCrLf & _
                " WHERE CODEQUIPO = @PCODEQUIPO " & vbCrLf & _
                "SET @CODIGO = 0 " & vbCrLf & _
                "SET @CODIGO = (SELECT ISNULL(CODEQUIPO,0) FROM EQUIPOSSTOCK WHERE CODTRANSFERENCIA = " & CodTabla & " AND CODSUCURSAL = " & SucursalDestino & " AND CODEQUIPO = @PCODEQUIPO) " & vbCrLf & _
                "END " & vbCrLf & _
                "ELSE " & vbCrLf & _
                "BEGIN " & vbCrLf & _
                "SET @CODIGO = 0 " & vbCrLf & _
                "END " & vbCrLf & _
                "SELECT @CODIGO AS CODIGO "
                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                cmd.Parameters.Clear()
                ' CodDsn supplies the CODEQUIPO key, while the failure message below shows the
                ' row's ESN column.
                cmd.Parameters.AddWithValue("@PCODEQUIPO", detEsn.Rows(i)("CodDsn"))
                cmd.Parameters.AddWithValue("@PCODPRODUCTO", detEsn.Rows(i)("CodProducto"))
                dr = cmd.ExecuteReader
                ' Estado is reset before each read, so a batch that returns no row counts as a
                ' failure rather than reusing the previous unit's result.
                Estado = 0
                If dr.HasRows Then
                    dr.Read()
                    Estado = dr("CODIGO")
                    dr.Close()
                End If
                ' A returned 0 means the unit was not moved. The transfer is then abandoned
                ' through the same division used by the card check, and every write so far is
                ' rolled back.
                If Estado = 0 Then
                    MsgBox("El ESN " & detEsn.Rows(i)("ESN") & " no fue actualizado, por lo tanto abandonará el proceso de Transferencia. " & vbCrLf & _
                                "Verifique e intente de vuelta..", MsgBoxStyle.Critical, "Grabar")
                    cociente = dividendo / divisor
                End If
            Next
            ' Follows the equipment loop's pattern on SIMCCARDSTOCK. A unit is moved only if it is
            ' available at the origin, is read back at the destination under this transfer, and
            ' counts as a failure when 0 comes back.
            For i As Integer = 0 To detSimcard.Rows.Count - 1
                sql = ""
                sql = "DECLARE @COD NUMERIC(25) " & vbCrLf & _
                "DECLARE @CODIGO NUMERIC(25) " & vbCrLf & _
                "IF EXISTS(SELECT CODSIMCARD FROM SIMCCARDSTOCK WHERE CODSIMCARD = @PCODSIMCARD AND ESTADO = 0 AND CODSUCURSAL = " & SucursalOrigen & "  )" & vbCrLf & _
                "BEGIN " & vbCrLf & _
                " INSERT INTO TRANSFERENCIASUBDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & vbCrLf & _
                " VALUES(" & CodTabla & ",@PCODPRODUCTO" & _
                ",NULL,NULL,@PCODSIMCARD,GETDATE()) " & vbCrLf & _
                " UPDATE SIMCCARDSTOCK SET CODTRANSFERENCIA = " & CodTabla & ", FECHAULTIMOMOV = GETDATE(), CODSUCURSAL = " & SucursalDestino & " " & vbCrLf & _
                " WHERE CODSIMCARD = @PCODSIMCARD " & vbCrLf & _
                "SET @CODIGO = 0  " & vbCrLf & _
                "SET @CODIGO = (SELECT ISNULL(CODSIMCARD,0) FROM SIMCCARDSTOCK WHERE CODTRANSFERENCIA  = " & CodTabla & " AND CODSUCURSAL = " & SucursalDestino & " AND CODSIMCARD = @PCODSIMCARD) " & vbCrLf & _
                "END " & vbCrLf & _
                "ELSE " & vbCrLf & _
                "BEGIN " & vbCrLf & _
                "SET @CODIGO = 0 " & vbCrLf & _
                "END " & vbCrLf & _
                "SELECT @CODIGO AS CODIGO "
                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@PCODSIMCARD", detSimcard.Rows(i)("CodSimcard"))
                cmd.Parameters.AddWithValue("@PCODPRODUCTO", detSimcard.Rows(i)("CodProducto"))
                dr = cmd.ExecuteReader
                ' Cleared per unit for the same reason as in the equipment loop.
                Estado = 0
                If dr.HasRows Then
                    dr.Read()
                    Estado = dr("CODIGO")
                    dr.Close()
                End If
                If Estado = 0 Then
                    MsgBox("El Simcard Nº " & detSimcard.Rows(i)("NUMSIMCARD") & " no fue actualizado, por lo tanto abandonará el proceso de Transferencia. " & vbCrLf & _
                                "Verifique e intente de vuelta..", MsgBoxStyle.Critical, "Grabar")
                    cociente = dividendo / divisor
                End If
            Next
            ' Reached only after every row of every table has passed. Each
            ' funcion.Descripcion_Tabla call gets a column, a table, a key column, the key value
            ' and the company. The audit entry gets the voucher number actually assigned, not the
            ' one requested, plus the count of product rows. It is also given cmd, which still
            ' carries myTrans, so whatever it writes through that command commits or rolls back
            ' with the transfer.
            auditoria.InsertarMovimiento("Transferencia", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucursalOrigen, CodEmpresa), _
                                             funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", TipoComprobante, CodEmpresa) & "  ", numero, _
                                             funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", CodMoneda, CodEmpresa), Cotizacion1, Cotizacion2, Fecha, Now.ToShortDateString, _
                                             "SUCURSAL DESTINO " & funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", SucursalDestino, CodEmpresa), importe, detalles.Rows.Count, 1, 0, 0, CodUsuario, CodEmpresa, cmd)
            ' The commit comes last, so a failure anywhere above, including in the audit call,
            ' leaves the database unchanged.
            myTrans.Commit()
            Insertar = CodTabla
        Catch ex As Exception
            Try
                ' Rolling back by the name given to BeginTransaction undoes the whole transaction,
                ' not just part of it.
                myTrans.Rollback("InsertarTransferencias")
            Catch ex2 As Exception
                ' If the rollback itself throws while the transaction still has a connection, the
                ' method returns 0 at once, and the Finally still runs. On every path through the
                ' Catch the result is 0.
                If Not myTrans.Connection Is Nothing Then
                    Insertar = 0
                    Return Insertar
                End If
            End Try
            Insertar = 0
        Finally
            ' Closes the shared connection after a commit, after a rollback, and after the early
            ' Return above.
            ser.Cerrar(sqlc)
        End Try
    End Function

End Class
