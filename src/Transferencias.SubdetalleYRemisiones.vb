Imports System.Data.SqlClient
Imports System.Data

Partial Public Class Transferencias

    ''' <summary>
    ''' Counts, for one product in one transfer's subdetail, how many stock units are in ESTADO 0
    ''' and how many there are in all. opcion 0 looks at TPYSTOCK units matched by CODTPY; any other
    ''' value looks at EQUIPOSSTOCK units matched by CODEQUIPO. The result has two rows: CANTIDAD
    ''' with ORDEN 1 is the state-0 count, and CANTIDAD with ORDEN 2 is the total. For example, 5
    ''' units of the product in the transfer, 2 of them in state 0, give (2, 1) and (5, 2). On error
    ''' the message is shown and an empty table comes back.
    ''' </summary>
    Function VerificarDisponibilidadParaEliminar(codproducto As Long, Codtransferencia As Long, opcion As Integer) As DataTable
        ' This method opens its own connection and command, so it leaves the class-level sqlc and
        ' cmd alone; the shared sql and da are still overwritten.
        Dim sqlc As New SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim DT As DataTable
        ser.Abrir(sqlc)

        cmd = New SqlCommand
        cmd.Connection = sqlc
        DT = New DataTable
        DT.Rows.Clear()

        Try
            If opcion = 0 Then
                sql = ""

                ' Each half is an aggregate with no GROUP BY, so it yields one row even when
                ' nothing matches, with a count of 0, and the table always has two rows. The
                ' constant ORDEN makes the two rows differ even when both counts are equal, so
                ' UNION keeps both. ORDER BY ORDEN puts the state-0 count first.
                sql = " SELECT COUNT(T.CODTPY) AS CANTIDAD, 1 AS ORDEN " & vbCrLf _
                    & " FROM TPYSTOCK T " & vbCrLf _
                    & " INNER JOIN TRANSFERENCIASUBDETALLE SB ON T.CODTPY = SB.CODTPY " & vbCrLf _
                    & " WHERE SB.CODTRANSFERENCIA = " & Codtransferencia & " " & vbCrLf _
                    & " AND T.CODPRODUCTO = " & codproducto & " " & vbCrLf _
                    & " AND T.ESTADO = 0 " & vbCrLf _
                    & " UNION " & vbCrLf _
                    & " SELECT COUNT(SB.CODTPY) AS CANTIDAD, 2 AS ORDEN " & vbCrLf _
                    & " FROM TPYSTOCK T " & vbCrLf _
                    & " INNER JOIN TRANSFERENCIASUBDETALLE SB ON T.CODTPY = SB.CODTPY " & vbCrLf _
                    & " WHERE SB.CODTRANSFERENCIA = " & Codtransferencia & " " & vbCrLf _
                    & " AND T.CODPRODUCTO = " & codproducto & " " & vbCrLf _
                    & " ORDER BY ORDEN "

            Else
                ' Same pair of counts over equipment units; UNION ALL keeps both rows whatever
                ' their values.
                sql = " SELECT COUNT(T.CODEQUIPO) AS CANTIDAD, 1 AS ORDEN " & vbCrLf _
                    & " FROM EQUIPOSSTOCK t " & vbCrLf _
                    & " INNER JOIN TRANSFERENCIASUBDETALLE SB ON T.CODEQUIPO = SB.CODEQUIPO " & vbCrLf _
                    & " WHERE SB.CODTRANSFERENCIA = " & Codtransferencia & " " & vbCrLf _
                    & " AND T.CODPRODUCTO = " & codproducto & " " & vbCrLf _
                    & " AND T.ESTADO = 0 " & vbCrLf _
                    & " UNION ALL " & vbCrLf _
                    & " SELECT COUNT(T.CODEQUIPO) AS CANTIDAD, 2 AS ORDEN " & vbCrLf _
                    & " FROM EQUIPOSSTOCK t " & vbCrLf _
                    & " INNER JOIN TRANSFERENCIASUBDETALLE SB ON T.CODEQUIPO = SB.CODEQUIPO " & vbCrLf _
                    & " WHERE SB.CODTRANSFERENCIA = " & Codtransferencia & " " & vbCrLf _
                    & " AND T.CODPRODUCTO = " & codproducto & " " & vbCrLf _
                    & " ORDER BY ORDEN "

            End If


            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(DT)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' Runs on success and on error, so the private connection is always passed back to
            ' ser.Cerrar.
            ser.Cerrar(sqlc)
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Lists the ranges stored for one transfer, one row per TRANSFERENCIASDETALLERANGOS row,
    ''' joined to its detail line and product and ordered by barcode. All joins are inner, so a
    ''' detail line with no range rows does not appear.
    ''' </summary>
    Function CargarRangosGenerados(ByVal codigo As Long, Optional ByVal Tipo As Integer = 0) As DataTable
        Dim DT As New DataTable("Rangos")
        DT.Rows.Clear()
        ' Uses the class-level sqlc and cmd: cmd gets its connection here and its text further
        ' down, before the adapter runs it.
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            ' Tipo 0 gives the plain list; any other value adds the CANTIDADTOTAL column.
            If Tipo = 0 Then
                sql = "SELECT T.NUMTRANSFERENCIA AS NUMTRANSFERENCIA, P.CODIGOBARRA AS CODIGOBARRA, P.CODPRODUCTO AS CODPRODUCTO, " & vbCrLf _
                        & "TDD.RANGO1 AS RANGO1, TDD.RANGO2 AS RANGO2, TDD.CANTIDAD AS CANTIDAD " & vbCrLf _
                        & "FROM TRANFERENCIA T, TRANSFERENCIASDETALLE TD,PRODUCTOS P, TRANSFERENCIASDETALLERANGOS TDD " & vbCrLf _
                        & "WHERE T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA And TD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                        & "AND TD.CODPRODUCTO = TDD.CODPRODUCTO  AND TD.CODTRANSFERENCIA = TDD.CODTRANSFERENCIA AND T.CODTRANSFERENCIA =" & codigo & " " & vbCrLf _
                        & "ORDER BY P.CODIGOBARRA "
            Else
                ' CANTIDADTOTAL sums CANTIDAD over every range row of the transfer, across all
                ' products, and repeats that one figure on each row. For example, ranges of 10 and
                ' 5 units give 15 on both rows. ISNULL turns a sum over only null quantities into
                ' 0.
                sql = "SELECT T.NUMTRANSFERENCIA AS NUMTRANSFERENCIA, P.CODIGOBARRA AS CODIGOBARRA, P.CODPRODUCTO AS CODPRODUCTO, " & vbCrLf _
                   & "TDD.RANGO1 AS RANGO1, TDD.RANGO2 AS RANGO2, TDD.CANTIDAD AS CANTIDAD,  " & vbCrLf _
                   & "ISNULL((SELECT SUM(TR.CANTIDAD) FROM TRANSFERENCIASDETALLERANGOS TR " & vbCrLf _
                   & "WHERE TR.CODTRANSFERENCIA = T.CODTRANSFERENCIA),0) AS CANTIDADTOTAL " & vbCrLf _
                   & "FROM TRANFERENCIA T, TRANSFERENCIASDETALLE TD,PRODUCTOS P, TRANSFERENCIASDETALLERANGOS TDD " & vbCrLf _
                   & "WHERE T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA And TD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf _
                   & "AND TD.CODPRODUCTO = TDD.CODPRODUCTO  AND TD.CODTRANSFERENCIA = TDD.CODTRANSFERENCIA AND T.CODTRANSFERENCIA =" & codigo & " " & vbCrLf _
                    & "ORDER BY P.CODIGOBARRA "
            End If
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(DT)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' On error the table still comes back, empty and named "Rangos", rather than Nothing.
        Return DT
    End Function

    ''' <summary>
    ''' Gives one row per TPY unit in the transfer's subdetail. CANTIDAD is fixed at 1, so summing
    ''' it gives the unit count. Entries whose CODTPY is null or matches no TPYSTOCK row drop out of
    ''' the inner join. On error the table comes back empty.
    ''' </summary>
    Public Function CargarSubdetalle(ByVal codigo As Long) As DataTable
        Dim DT As New DataTable("SUBDETALLE")
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT ISNULL(TD.CODTPY,0) AS CODIGO, ISNULL(TD.CODPRODUCTO,0) AS CODPRODUCTO, " & vbCrLf _
                & " 1 AS CANTIDAD, TS.NUMPTY AS NUMTPY " & vbCrLf _
                & " FROM TRANSFERENCIASUBDETALLE TD " & vbCrLf _
                & " INNER JOIN TPYSTOCK TS ON TD.CODTPY = TS.CODTPY " & vbCrLf _
                & " WHERE TD.CODTRANSFERENCIA = " & codigo & " "

            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(DT)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Returns how many subdetail entries of a transfer have their stock row in ESTADO 0. Tipo 0
    ''' counts TPY units through TPYSTOCK; Tipo 1 counts equipment through EQUIPOSSTOCK. A failed
    ''' query is shown in a MsgBox and returns 0, the same result as a transfer with no such
    ''' entries.
    ''' </summary>
    Function CargarSubdetalleOtro(ByVal codigo As Long, Tipo As Integer) As Decimal
        Dim DT As New DataTable("SUBDETALLE")
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Dim Cantidad As Decimal = 0
        Try
            If Tipo = 0 Then
                sql = ""
                sql = "SELECT COUNT(TD.CODTPY) AS CODIGO " & vbCrLf _
                        & " FROM TRANSFERENCIASUBDETALLE TD " & vbCrLf _
                        & " INNER JOIN TPYSTOCK TS ON TD.CODTPY = TS.CODTPY " & vbCrLf _
                        & " WHERE TD.CODTRANSFERENCIA = " & codigo & " AND ESTADO = 0  "
            ElseIf Tipo = 1 Then
                sql = ""
                sql = "SELECT COUNT(TD.CODEQUIPO) AS CODIGO " & vbCrLf _
                        & " FROM TRANSFERENCIASUBDETALLE TD " & vbCrLf _
                        & " INNER JOIN EQUIPOSSTOCK TS ON TD.CODEQUIPO = TS.CODEQUIPO " & vbCrLf _
                        & " WHERE TD.CODTRANSFERENCIA = " & codigo & " AND ESTADO = 0  "

            End If


            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(DT)
            ' COUNT without GROUP BY always yields exactly one row, so row 0 exists whenever the
            ' query ran; the count is converted to Decimal.
            Cantidad = DT.Rows(0)("CODIGO")
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)

        End Try
        Return Cantidad
    End Function

    ''' <summary>
    ''' Writes one PEDIDONOCUBIERTO row for each row of detNoCubierto inside a single transaction,
    ''' then returns 1 after commit or 0 after rollback. Each new row starts with CANTIDADATENDIDA
    ''' 0, CANTIDADPENDIENTE equal to the requested quantity, and a null CODPEDIDO. The input table
    ''' must have the columns CantidadSolicitada, cantidadSistema, CodProducto, CODACOPIO, Estado,
    ''' Fecha and Observacion.
    ''' </summary>
    Function Insertar_No_Cubiertos(ByVal detNoCubierto As DataTable) As Long
        ser.Abrir(sqlc)
        ' The transaction name given here is the one passed to Rollback below.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "Insertar_no_cubiertos")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            Dim cantidadSistema As String
            Dim cantidadSolicitada As String
            Dim j As Integer
            For j = 0 To detNoCubierto.Rows.Count - 1
                cantidadSolicitada = detNoCubierto.Rows(j)("CantidadSolicitada")
                ' Quantities arrive as text with "." as thousands separator and "," as decimal
                ' mark, and are turned into SQL number literals. For example, "1.234,50" first
                ' loses its dots to give "1234,50", then its comma becomes a dot, giving
                ' "1234.50". The dots must be removed first, or the decimal dot just made would be
                ' removed as well.
                cantidadSolicitada = cantidadSolicitada.Replace(".", "")
                cantidadSolicitada = cantidadSolicitada.Replace(",", ".")
                cantidadSistema = detNoCubierto.Rows(j)("cantidadSistema")
                cantidadSistema = cantidadSistema.Replace(".", "")
                cantidadSistema = cantidadSistema.Replace(",", ".")

                sql = ""

                sql = " INSERT INTO PEDIDONOCUBIERTO(CODPRODUCTO,CODACOPIO,CODPEDIDO,CANTIDADSOLICITADA,CANTIDADSISTEMA,CANTIDADATENDIDA,CANTIDADPENDIENTE,FECHA,ESTADO,OBSERVACION)" & vbCrLf _
                    & " VALUES(" & detNoCubierto.Rows(j)("CodProducto") & "," & detNoCubierto.Rows(j)("CODACOPIO") & ", NULL, " _
                    & vbCrLf & " " & cantidadSolicitada & ", " & cantidadSistema & ", 0, " & cantidadSolicitada & ", @Fecha, " & detNoCubierto.Rows(j)("Estado") & ", @Observacion) "

                ' cmd is shared and reused for every row, so the previous row's @Fecha and
                ' @Observacion must be cleared before they are added again.
                cmd.Parameters.Clear()
                ' The "" prefix makes both values strings, so Fecha reaches the server as text and
                ' is converted to the FECHA column's type when the row is stored.
                cmd.Parameters.AddWithValue("@Fecha", "" & detNoCubierto.Rows(j)("Fecha"))
                cmd.Parameters.AddWithValue("@Observacion", "" & detNoCubierto.Rows(j)("Observacion"))
                cmd.CommandText = sql
                ' The timeout is in seconds and applies to each row's insert separately.
                cmd.CommandTimeout = 15000
                cmd.ExecuteNonQuery()
            Next
            ' Commit comes only after the loop, so if any row fails, no row of this call stays in
            ' the table.
            myTrans.Commit()


            Return 1

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' If the rollback itself throws, that error is swallowed; both branches return 0, so
            ' the caller sees the same result either way.
            Try
                myTrans.Rollback("Insertar_no_cubiertos")
            Catch exx As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return (0)
                End If
            End Try
            Return (0)

        Finally
            ' Finally also runs after the Return statements, so the connection is closed on every
            ' path.
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader over the company's transfers, ordered by NUMTRANSFERENCIA. condicion
    ''' is pasted into the SQL right after the company filter, so it must be empty or a complete
    ''' continuation of the WHERE clause, such as " AND T.CODSUCURSAL = 3". The caller owns the
    ''' reader and must close it, which also closes the connection opened here.
    ''' </summary>
    Function ObtenerTransferencias(ByVal condicion As String, ByVal Empcodigo As Long) As SqlClient.SqlDataReader
        ' A local command and connection are used because the connection must stay open while the
        ' caller reads, even if other methods open and close the shared sqlc meanwhile.
        Dim cmd As New SqlClient.SqlCommand
        Dim sqlc As New SqlClient.SqlConnection
        ser.Abrir(sqlc)
        Try
            sql = ""
            sql = "SELECT T.CODTRANSFERENCIA AS CODTRANSFERENCIA, T.NUMTRANSFERENCIA AS NUMTRANSFERENCIA, " & vbCrLf _
                & "/*ISNULL(V.CODVENDEDOR,0) AS CODVENDEDOR, ISNULL(VEN.NUMVENDEDOR, '') AS NUMVENDEDOR,*/ " & vbCrLf _
                & "T.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf _
                & "T.CODCOMPROBANTE AS CODCOMPROBANTE " & vbCrLf _
                & "/*ISNULL(V.ESTADOIMPRESION, 0) AS ESTADOIMPRESION,*/ " & vbCrLf _
                & "/*V.CODMONEDA AS CODMONEDA*/ " & vbCrLf _
                & "FROM TRANFERENCIA T /*INNER JOIN VENDEDOR VEN ON V.CODVENDEDOR = VEN.CODVENDEDOR*/ " & vbCrLf _
                & "WHERE T.CODEMPRESA = " & Empcodigo & " " & condicion _
                & " ORDER BY T.NUMTRANSFERENCIA "
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Closing the reader closes its own connection.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            ' On failure the connection is closed here, since no reader exists to close it, and
            ' the error is rethrown as a new Exception carrying the full text of the original.
            ser.Cerrar(sqlc)
            Throw New Exception(ex.ToString)
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Sets ESTADO to 1 on the TRANFERENCIA row of cod_transferencia inside a transaction. Returns
    ''' True once committed and False on any failure; unlike most methods in this class, it shows no
    ''' message on error.
    ''' </summary>
    Function Deshabilitar_Reimpresion(ByVal cod_transferencia As Long, ByVal codigo_sucursal As Long,
                                      ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal codusuario As Long) As Boolean
        Dim estadoid As Integer = 1
        ser.Abrir(sqlc)
        ' This myTrans is local to the method, and the rollback below names the same transaction.
        Dim myTrans As SqlClient.SqlTransaction = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "Deshabilitar_Reimpresion")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans


        Try
            sql = ""
            ' estadoid is written inside quotes, so the server receives '1' and converts it to the
            ' column's type.
            sql = "UPDATE TRANFERENCIA SET ESTADO = '" & estadoid & "' WHERE CODTRANSFERENCIA = " _
                      & cod_transferencia & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("Deshabilitar_Reimpresion")
            Catch exx As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return (False)
                End If
            End Try
            Return (False)
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Lists each product code found in any pedido gathered in the given acopio, once each and in
    ''' ascending order. A caller can take Rows.Count as the number of distinct products. An error
    ''' gives an empty table.
    ''' </summary>
    Function ContarRemisiones(ByVal CodAcopio As Long) As DataTable
        Dim DT As New DataTable("SUBDETALLE")
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        sql = " SELECT PD.CODPRODUCTO " & vbCrLf _
            & " FROM ACOPIO A " & vbCrLf _
            & " INNER JOIN ACOPIODETALLE AD ON AD.CODACOPIO = A.CODACOPIO  " & vbCrLf _
            & " INNER JOIN PEDIDO P ON P.CODPEDIDO = AD.CODPEDIDO  " & vbCrLf _
            & " INNER JOIN PEDIDODETALLE PD ON PD.CODPEDIDO = P.CODPEDIDO  " & vbCrLf _
            & " WHERE a.CODACOPIO = " & CodAcopio & " " & vbCrLf _
            & " GROUP BY PD.CODPRODUCTO "

        ' ORDER BY has to come after GROUP BY, which is why it is appended here.
        sql = sql & " ORDER BY PD.CODPRODUCTO "

        Try
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(DT)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Builds one row per product across all pedidos of an acopio. Because the query groups by
    ''' PD.CODPRODUCTO, every other column goes through MAX or SUM. Fields taken from the acopio
    ''' itself (sucursal, chofer, vendedor, comprobante) come out unchanged. Per-pedido fields, such
    ''' as client or pedido number, show the greatest value among the pedidos that include the
    ''' product. CANTIDAD adds CANTIDADPEDIDO over all those pedido lines, so 3 units in one pedido
    ''' and 4 in another give 7.
    ''' </summary>
    Function GenerarRemisiones(CodAcopio As Long) As DataTable
        Dim DT As New DataTable("SUBDETALLE")
        ser.Abrir(sqlc)
        cmd.Connection = sqlc

        ' NUMVENDEDORORDEN left-pads the seller number with zeros to five characters, so "42"
        ' becomes "00042" and text sorting follows numeric order. CANPEDIDOS counts the acopio's
        ' ACOPIODETALLE rows and is the same on every row. VENTAS is a LEFT JOIN, so pedidos
        ' without a sale still appear, with NUMVENTA and MODALIDAD set to ''. Every other join is
        ' inner, so a pedido line missing any joined row (client zone, user, chofer, product,
        ' supplier, packaging unit) is left out.
        sql = " SELECT MAX(A.CODACOPIO) AS CODACOPIO, MAX(RTRIM(A.NUMACOPIO)) AS NUMACOPIO, MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf _
            & " MAX(RTRIM(S.DESSUCURSAL)) AS DESSUCURSAL, max(S.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf _
            & " MAX(RTRIM(SP.CODSUCURSAL)) AS CODSUCURSALPRODUCTO, MAX(RTRIM(SP.NUMSUCURSAL)) AS NUMSUCURSALPRODUCTO, " & vbCrLf _
            & " MAX(RTRIM(SP.DESSUCURSAL)) AS DESSUCURSALPRODUCTO, " & vbCrLf _
            & " MAX(CONVERT(VARCHAR(10),P.FECHAPEDIDO,103)) AS FECHAPEDIDO, " & vbCrLf _
            & " MAX(RTRIM(TC.NUMTIPOCOMPRO)) AS NUMTIPOCOMPRO, " & vbCrLf _
            & " MAX(RTRIM(TC.DESCOMPROBANTE)) AS DESCOMPROBANTE, MAX(P.MODALIDADPAGO) AS MODALIDADPAGO, " & vbCrLf _
            & " MAX(REPLICATE('0',5-LEN(RTRIM(VE.NUMVENDEDOR)))+LTRIM(RTRIM(VE.NUMVENDEDOR))) AS NUMVENDEDORORDEN, " & vbCrLf _
            & " MAX(RTRIM(VE.NUMVENDEDOR)) AS NUMVENDEDOR, MAX(RTRIM(VE.DESVENDEDOR)) AS DESVENDEDOR, " & vbCrLf _
            & " MAX(RTRIM(TCL.NUMTIPOCLIENTE)) AS NUMTIPOCLIENTE, MAX(RTRIM(TCL.DESTIPOCLIENTE)) AS DESTIPOCLIENTE, " & vbCrLf _
            & " MAX(P.NUMPEDIDO) AS NUMPEDIDO, " & vbCrLf _
            & " MAX(RTRIM(CL.NUMCLIENTE)) AS NUMCLIENTE, " & vbCrLf _
            & " MAX(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & vbCrLf _
            & " MAX(RTRIM(CL.TELEFONO)) AS TELEFONO, MAX(Z.NUMZONA) AS NUMZONA, MAX(Z.DESZONA) AS DESZONA, " & vbCrLf _
            & " MAX(RTRIM(PRO.NUMPROVEEDOR)) AS NUMPROVEEDOR, " & vbCrLf _
            & " MAX(RTRIM(PRO.APELLIDO) + ' ' + RTRIM(PRO.NOMBRE)) AS PROVEEDOR, " & vbCrLf _
            & " /* ISNULL(P.TOTALGRAVADA,0) AS TOTALGRAVADA, " & vbCrLf _
            & " ISNULL(P.TOTALGRAVADA*P.COTIZACION1,0) AS TOTALGRAVADAINFORME, " & vbCrLf _
            & " ISNULL(P.TOTALEXENTA,0) AS TOTALEXENTA, " & vbCrLf _
            & " ISNULL(P.TOTALEXENTA*P.COTIZACION1,0) AS TOTALEXENTAINFORME, " & vbCrLf _
            & " ISNULL(P.TOTALDESCUENTO,0) AS TOTALDESCUENTO, " & vbCrLf _
            & " ISNULL(P.TOTALDESCUENTO*P.COTIZACION1,0) AS TOTALDESCUENTOINFORME, " & vbCrLf _
            & " ISNULL(P.TOTALIVA,0) AS TOTALIVA, " & vbCrLf _
            & " ISNULL(P.TOTALIVA*P.COTIZACION1,0) AS TOTALIVAINFORME, " & vbCrLf _
            & " ISNULL(P.TOTALGRAVADA,0) + ISNULL(P.TOTALEXENTA,0)+ ISNULL(P.TOTALIVA,0) - ISNULL(P.TOTALDESCUENTO,0) AS TOTALFACTURA, " & vbCrLf _
            & " ISNULL(P.TOTALGRAVADA*P.COTIZACION1,0) + ISNULL(P.TOTALEXENTA*P.COTIZACION1,0)+ ISNULL(P.TOTALIVA*P.COTIZACION1,0) - ISNULL(P.TOTALDESCUENTO*P.COTIZACION1,0) AS TOTALFACTURAINFORME, */ " & vbCrLf _
            & " MAX(P.CODMONEDA) AS CODMONEDA, MAX(RTRIM(U.DESUSUARIO)) AS DESUSUARIO, MAX(P.ESTADO) AS ESTADO, " & vbCrLf _
            & " MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, MAX(RTRIM(M.DESMONEDA)) AS MONEDA, " & vbCrLf _
            & " MAX(RTRIM(PR.CODIGOBARRA)) AS CODIGO, MAX(RTRIM(PR.DESPRODUCTO)) AS DESCRIPCION, MAX(PD.CODPRODUCTO) AS CODPRODUCTO, MAX(PR.CODLINEA) AS CODLINEA, " & vbCrLf _
            & " MAX(ISNULL(PD.COSTOPROMEDIO,0)) AS COSTOPROMEDIO, MAX(ISNULL(PD.COSTOULTIMO,0)) AS COSTOULTIMO, " & vbCrLf _
            & " /*PD.PRECIOVENTANETO AS PRECIOVENTANETO, (PD.CANTIDADPEDIDO * PD.PRECIOVENTANETO) AS TOTALNETO, PD.PRECIOVENTABRUTO AS PRECIOVENTABRUTO, " & vbCrLf _
            & " (PD.CANTIDADPEDIDO * PD.PRECIOVENTANETO * P.COTIZACION1) AS TOTALNETOINFORME, " & vbCrLf _
            & " (PD.CANTIDADPEDIDO * PD.PRECIOVENTABRUTO * P.COTIZACION1) AS TOTALBRUTOINFORME, " & vbCrLf _
            & " (PD.CANTIDADPEDIDO * PD.PRECIOVENTABRUTO) AS TOTALBRUTO, " & vbCrLf _
            & " ((PD.PRECIOVENTABRUTO * PD.CANTIDADPEDIDO * PD.[DESC]) / 100) AS MONTODESCUENTO, " & vbCrLf _
            & " ((PD.PRECIOVENTABRUTO * PD.CANTIDADPEDIDO * PD.[DESC] * P.COTIZACION1) / 100) AS MONTODESCUENTOINFORME, */ " & vbCrLf _
            & " SUM(PD.CANTIDADPEDIDO) AS CANTIDAD, MAX(ISNULL(PR.UNIDADESTADISTICA,0)) AS UNIDADESTADISTICA, " & vbCrLf _
            & " MAX(RTRIM(UM.NUMMEDIDA)) AS NUMEMBALAJE, MAX(RTRIM(UM.DESMEDIDA)) AS EMBALAJE, MAX(ISNULL(PR.PESOMINIMO,0)) AS PESO, MAX(ISNULL(PR.PESOMAXIMO,0)) AS VOLUMEN, " & vbCrLf _
            & " ISNULL((SELECT COUNT(CODPEDIDO) FROM ACOPIODETALLE WHERE CODACOPIO = MAX(A.CODACOPIO)),0) AS CANPEDIDOS, " & vbCrLf _
            & " MAX(ISNULL(V.NUMVENTA,'')) AS NUMVENTA, MAX(ISNULL(V.MODALIDADPAGO,'')) AS MODALIDAD, " & vbCrLf _
            & " MAX(RTRIM(A.CODCHOFER)) AS CODCHOFER,MAX(RTRIM(CH.NUMCHOFER)) AS NUMCHOFER, MAX(RTRIM(CH.DESCHOFER)) AS DESCHOFER " & vbCrLf _
            & " FROM ACOPIO A " & vbCrLf _
            & " INNER JOIN ACOPIODETALLE AD ON AD.CODACOPIO = A.CODACOPIO  " & vbCrLf _
            & " INNER JOIN PEDIDO P ON P.CODPEDIDO = AD.CODPEDIDO  " & vbCrLf _
            & " LEFT OUTER JOIN VENTAS V ON V.CODPEDIDO = P.CODPEDIDO  " & vbCrLf _
            & " INNER JOIN PEDIDODETALLE PD ON PD.CODPEDIDO = P.CODPEDIDO  " & vbCrLf _
            & "INNER JOIN SUCURSAL S ON A.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf _
            & " INNER JOIN TIPOCOMPROBANTE TC ON  A.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf _
            & " INNER JOIN CLIENTES CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf _
            & " INNER JOIN ZONA Z ON Z.CODZONA = CL.CODZONA " & vbCrLf _
            & " INNER JOIN MONEDA M ON P.CODMONEDA = M.CODMONEDA " & vbCrLf _
            & " INNER JOIN USUARIO U ON U.CODUSUARIO = P.CODUSUARIO " & vbCrLf _
            & " AND U.CODEMPRESA = P.CODEMPRESA " & vbCrLf _
            & " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = A.CODVENDEDOR " & vbCrLf _
            & " INNER JOIN CHOFERES CH ON CH.CODCHOFER = A.CODCHOFER " & vbCrLf _
            & " INNER JOIN SUCURSAL SP ON SP.CODSUCURSAL = VE.CODSUCURSALPRODUCTO " & vbCrLf _
            & " INNER JOIN TIPOCLIENTE TCL ON TCL.CODTIPOCLIENTE = CL.CODTIPOCLIENTE " & vbCrLf _
            & " INNER JOIN PRODUCTOS PR ON PR.CODPRODUCTO = PD.CODPRODUCTO " & vbCrLf _
            & " INNER JOIN PROVEEDOR PRO ON PRO.CODPROVEEDOR = PR.CODPROVEEDOR " & vbCrLf _
            & " INNER JOIN UNIDADMEDIDA UM ON UM.CODMEDIDA = PR.CODEMBALAJE " & vbCrLf _
            & " WHERE a.CODACOPIO = " & CodAcopio & " " & vbCrLf _
            & " GROUP BY PD.CODPRODUCTO "

        ' In a grouped query, ORDER BY may use only grouped columns or aggregates. The product row
        ' is fixed by the grouping key, so MAX(PR.CODIGOBARRA) is just that product's barcode.
        sql = sql & " ORDER BY MAX(PR.CODIGOBARRA) "

        Try
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(DT)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return DT
    End Function


End Class
