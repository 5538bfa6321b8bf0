Imports System.Data.SqlClient

''' <summary>
''' Read transfers, their lines and series, products and stock; cash remittances, collection
''' remissions and order lines not covered.
''' </summary>
Public Class ConsultarTests
    Inherits Prueba

    ''' <summary>
    ''' Passes the injected server straight to Prueba; the test class keeps no state of its own.
    ''' </summary>
    Sub New(servidor As Servidor)
        MyBase.New(servidor)
    End Sub

    ''' <summary>
    ''' Reads every row of the reader into a table and then closes the reader. Because the tests
    ''' compare ConexionesAbiertas before and after, the close must come right after Load: a reader
    ''' left open would hold its connection and move the count.
    ''' </summary>
    Private Shared Function Filas(dr As SqlDataReader) As DataTable
        Dim dt As New DataTable
        dt.Load(dr)
        dr.Close()
        Return dt
    End Function

    <Fact>
    Sub Recorre_las_transferencias_de_la_empresa()
        ' The transfer recorded here carries number 130, as the header check at the end of this
        ' test expects.
        Dim codigo As Long = InsertarCompleta("130")
        ' Transfer 5 shares company 1 with the complete one, while transfer 6 belongs to company
        ' 2, so it must be left out of both company-1 queries below.
        Ejecutar("INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, NUMTRANSFERENCIA) VALUES (5, 1, 1, '125')" & vbCrLf &
                 "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, NUMTRANSFERENCIA) VALUES (6, 2, 1, '110')")

        ' The codes are sorted before comparing because only membership is checked here, not the
        ' order DsRecorrerCodigo returns.
        Assert.Equal(New Decimal() {codigo, 5}, t.DsRecorrerCodigo(1).Rows.Cast(Of DataRow).Select(Function(f) CDec(f(0))).OrderBy(Function(c) c).ToArray())
        ' ObtenerTransferencias opens a connection of its own, which closing its reader closes.
        Dim abiertas As Integer = ConexionesAbiertas()
        ' The extra text is appended to the query's filter. Rows are compared unsorted, so this
        ' also fixes the order by number: 125 before 130.
        Assert.Equal(New Object() {"125", "130"}, Filas(t.ObtenerTransferencias(" AND T.CODSUCURSAL = 1", 1)).Rows.Cast(Of DataRow).Select(Function(f) f("NUMTRANSFERENCIA")).ToArray())
        ' Filas closed the reader, and with it the connection ObtenerTransferencias opened, so the
        ' count is back where it was.
        Assert.Equal(abiertas, ConexionesAbiertas())

        ' Company 1 with the complete transfer's code gives one header row with the branch,
        ' currency, voucher and user descriptions joined in.
        Dim cabecera As DataRow = t.DsRecorrerDescripcion(codigo, 1).Rows(0)
        ' The missing client and driver come back as empty text and zero rather than null, since
        ' "" and 0D would not match DBNull. The date is text in day/month/year form.
        Assert.Equal(New Object() {"15/12/2026", "130", "CENTRAL", "NORTE", "GUARANIES", "TRANSFERENCIA", "ADMIN", "", "", 0D, "REF"},
                     New Object() {cabecera("FECHATRANSFERENCIA"), cabecera("NUMTRANSFERENCIA"), cabecera("DESSUCURSAL"), cabecera("DESSUCURSALDES"), cabecera("DESMONEDA"),
                                   cabecera("DESCOMPROBANTE"), cabecera("DESUSUARIO"), cabecera("NOMBRE"), cabecera("DESCHOFER"), CDec(cabecera("CODCLIENTE")), cabecera("REFERENCIA")})
    End Sub

    <Fact>
    Sub Lee_las_lineas_en_su_orden()
        Dim codigo As Long = InsertarCompleta()

        ' The first line of the complete transfer: 12 units at last cost 5000 give TOTAL 12 × 5000
        ' = 60000; the average cost keeps its decimals, 4500.5.
        Dim dt As DataTable = t.dtDetalle(codigo)
        Assert.Equal(New Object() {10D, "7840001", "ARROZ", 12D, 5000D, 4500.5D, 60000D},
                     New Object() {dt.Rows(0)("CODPRODUCTO"), dt.Rows(0)("CODIGO"), dt.Rows(0)("DESCRIPCION"), dt.Rows(0)("CANTIDAD"), dt.Rows(0)("COSTOULTIMO"), CDec(dt.Rows(0)("COSTOPROMEDIO")), CDec(dt.Rows(0)("TOTAL"))})
        Dim lineas As DataTable = Filas(t.drDetalle(codigo))
        ' The reader version returns the four lines in product order 10, 20, 30, 40.
        Assert.Equal(New Object() {10D, 20D, 30D, 40D}, lineas.Rows.Cast(Of DataRow).Select(Function(f) f("CODPRODUCTO")).ToArray())
        ' The fourth line, the SIM product, has an empty expiry string rather than null.
        Assert.Equal(New Object() {"CHIP", "", 1D}, New Object() {lineas.Rows(3)("DESCRIPCION"), lineas.Rows(3)("VENCIMIENTO"), lineas.Rows(3)("CANTIDAD")})
    End Sub

    <Fact>
    Sub Lee_las_tarjetas_de_la_transferencia()
        Dim codigo As Long = InsertarCompleta()
        ' Taking card 1003 out of the free state lets the counts below tell free cards from
        ' recorded ones.
        Ejecutar("UPDATE TPYSTOCK SET ESTADO = 1 WHERE NUMPTY = '1003'")

        ' Only the cards inside the asked bounds 1001–1002 come back. They are sorted first
        ' because the method's order is not checked.
        Assert.Equal(New Object() {"1001", "1002"}, t.CargarRangos(codigo, 20, "1001", "1002").Rows.Cast(Of DataRow).Select(Function(f) f("NUMTPY")).OrderBy(Function(n) n).ToArray())
        ' The stored range still reads 1001 to 1003 with 3 cards, even though 1003 was just marked
        ' taken. The first three columns are not checked.
        Assert.Equal(New Object() {"1001", "1003", 3D}, t.CargarRangosGenerados(codigo).Rows(0).ItemArray.Skip(3).ToArray())
        ' The overload with a second argument gives the total card count as CANTIDADTOTAL.
        Assert.Equal(3D, CDec(t.CargarRangosGenerados(codigo, 1).Rows(0)("CANTIDADTOTAL")))
        ' All three recorded cards come back, taken or not.
        Assert.Equal(3, t.CargarSubdetalle(codigo).Rows.Count)
        ' Kind 0 counts the cards: 3 recorded minus 1003, now with ESTADO 1, leaves 2.
        Assert.Equal(2D, t.CargarSubdetalleOtro(codigo, 0))
    End Sub

    <Fact>
    Sub Lee_los_equipos_y_simcards_de_la_transferencia()
        Dim codigo As Long = InsertarCompleta()

        ' The transfer has exactly one device, ESN-A of product 30.
        Assert.Equal(New Object() {30D, 1D, "ESN-A", 1L, 0D}, t.CargarDsn(codigo).Rows.Cast(Of DataRow).Single().ItemArray)
        Assert.Equal("0981000001", t.CargarSimCard(codigo).Rows.Cast(Of DataRow).Single()("NUMSIMCARD"))
        ' Marking every device taken should bring the device count below from 1 to 0.
        Ejecutar("UPDATE EQUIPOSSTOCK SET ESTADO = 1")
        ' Kind 1 counts the devices; with ESN-A no longer free it gives 0.
        Assert.Equal(0D, t.CargarSubdetalleOtro(codigo, 1))
    End Sub

    <Fact>
    Sub Verifica_lo_libre_y_lo_total_para_eliminar()
        Dim codigo As Long = InsertarCompleta()
        ' One of the three recorded cards and the only device are marked taken.
        Ejecutar("UPDATE TPYSTOCK SET ESTADO = 1 WHERE NUMPTY = '1001'" & vbCrLf & "UPDATE EQUIPOSSTOCK SET ESTADO = 1")

        Dim abiertas As Integer = ConexionesAbiertas()
        ' For cards, the first row is what is still free (3 − 1 = 2) and the second is the total
        ' recorded (3).
        Assert.Equal(New Object() {2L, 3L}, t.VerificarDisponibilidadParaEliminar(20, codigo, 0).Rows.Cast(Of DataRow).Select(Function(f) f("CANTIDAD")).ToArray())
        ' For the device: 0 free out of 1 recorded.
        Assert.Equal(New Object() {0L, 1L}, t.VerificarDisponibilidadParaEliminar(30, codigo, 1).Rows.Cast(Of DataRow).Select(Function(f) f("CANTIDAD")).ToArray())
        ' The method returns a table, so it must have released whatever connection it used.
        Assert.Equal(abiertas, ConexionesAbiertas())
    End Sub

    <Fact>
    Sub Lee_el_producto_y_su_stock()
        ' Product 20 gets its own branch costs at branch 1. The two lots of product 10 go in later
        ' date first, so the order checked below comes from the query, not from insertion.
        Ejecutar("UPDATE PRODUCTOSUCURSAL SET ULTIMOCOSTOSUC = 8500, COSTOPPSUC = 8000 WHERE CODPRODUCTO = 20 AND CODSUCURSAL = 1" & vbCrLf &
                 "INSERT INTO PRODUCTOSUCURSALVENCIMIENTO VALUES (10, 1, 40, '01/03/2027', 'L2')" & vbCrLf &
                 "INSERT INTO PRODUCTOSUCURSALVENCIMIENTO VALUES (10, 1, 60, '15/01/2027', 'L1')")

        ' Business line 2 takes its costs from the branch that branch 3 belongs to.
        Dim tarjeta As DataRow = t.Productos_Datos(20, 1, 3).Rows(0)
        Assert.Equal(New Object() {"TARJETA", 8500D, 8000D, 5D}, New Object() {tarjeta("DESPRODUCTO"), CDec(tarjeta("ULTIMOCOSTO")), CDec(tarjeta("COSTOPP")), CDec(tarjeta("STOCKACTUAL"))})
        ' A separately constructed Transferencias answers the same query for product 10.
        Dim arroz As DataRow = New Transferencias().Productos_Datos(10, 1, 3).Rows(0)
        Assert.Equal(New Object() {5000D, 4500D, 105D}, New Object() {CDec(arroz("ULTIMOCOSTO")), CDec(arroz("COSTOPP")), CDec(arroz("STOCKACTUAL"))})

        ' Branch 1 starts with 100 units of product 10.
        Assert.Equal(100D, CDec(Filas(t.Producto_Sucursal(10, 1)).Rows(0)("CANTIDAD")))
        Dim vencimientos As DataTable = Filas(t.Producto_Sucursal_Vencimientos(10, 1))
        ' The lot with the earlier expiry, 15/01/2027 (L1, 60 units), comes first even though it
        ' was inserted second.
        Assert.Equal(New Object() {"15/01/2027", "L1", 60D}, New Object() {vencimientos.Rows(0)("fechavcto"), vencimientos.Rows(0)("lote"), CDec(vencimientos.Rows(0)("CANTIDAD"))})
        Assert.Equal("01/03/2027", vencimientos.Rows(1)("fechavcto"))

        ' A reader of the instance left open makes the next query on its connection fail: the
        ' error reaches the caller.
        Dim abierto As SqlDataReader = t.Producto_Sucursal(10, 1)
        ' Both calls fail with the reader still open, which shows Productos_Datos runs on the same
        ' instance connection as Producto_Sucursal.
        Assert.ThrowsAny(Of InvalidOperationException)(Function() t.Producto_Sucursal(10, 1))
        Assert.ThrowsAny(Of InvalidOperationException)(Function() t.Productos_Datos(10, 1, 1))
        ' The expiry reader taken here is left open in turn, so repeating the same call must fail
        ' the same way.
        abierto = t.Producto_Sucursal_Vencimientos(10, 1)
        Assert.ThrowsAny(Of InvalidOperationException)(Function() t.Producto_Sucursal_Vencimientos(10, 1))
    End Sub

    <Fact>
    Sub Busca_las_tarjetas_libres_de_un_rango()
        ' Card 1002 becomes taken and card 1003 moves to branch 2, leaving 1001 and 1004 free at
        ' branch 1 within 1001–1004.
        Ejecutar("UPDATE TPYSTOCK SET ESTADO = 1 WHERE NUMPTY = '1002'" & vbCrLf & "UPDATE TPYSTOCK SET CODSUCURSAL = 2 WHERE NUMPTY = '1003'")

        ' With last argument 0 the free cards themselves are listed, sorted here because order is
        ' not checked.
        Assert.Equal(New Object() {"1001", "1004"}, Filas(t.CargarTarjetas(20, "1001", "1004", 1, 0)).Rows.Cast(Of DataRow).Select(Function(f) f("NUMTPY")).OrderBy(Function(n) n).ToArray())
        ' With last argument 1 the same search returns only the count, 2.
        Assert.Equal(2L, CLng(Filas(t.CargarTarjetas(20, "1001", "1004", 1, 1)).Rows(0)("CANTIDAD")))
        Dim abiertas As Integer = ConexionesAbiertas()
        ' The validated search over 1001–1005 counts 1001, 1004 and 1005: 3 free at branch 1.
        Assert.Equal(3L, CLng(Filas(t.CargarTarjetasValidadas(20, "1001", "1005", 1)).Rows(0)("CANTIDAD")))
        ' CargarTarjetasValidadas hands back a reader that Filas closed, and the count shows the
        ' connection went with it.
        Assert.Equal(abiertas, ConexionesAbiertas())
    End Sub

    <Fact>
    Sub Giros_lista_vincula_y_recupera()
        ' Company 2 sells CASH at branch 1 from the seller's deposit 3; transfer 9 leaves deposit 3.
        Ejecutar("INSERT INTO SUCURSAL VALUES (11, 2, '011', 'ESTE', 0)" & vbCrLf &
                 "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIGOBARRA, ULTIMOCOSTO, COSTOPP, PORCENCOMI) VALUES (999, 2, 'GIRO', 'CASH', 1, 1, 10)" & vbCrLf &
                 "INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, ESTADO) VALUES (1, 2, 11, 5, 1, 0)" & vbCrLf &
                 "INSERT INTO VENTAS(CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, ESTADO) VALUES (2, 2, 11, 5, 1, 0)" & vbCrLf &
                 "INSERT INTO VENTASDETALLE VALUES (1, 999, 3, 50000)" & vbCrLf &
                 "INSERT INTO VENTASDETALLE VALUES (2, 999, 3, 30000)" & vbCrLf &
                 "INSERT INTO VENDEDOR(CODVENDEDOR, NUMVENDEDOR, CODSUCURSALPRODUCTO, CODSUCURSALPERTENECE) VALUES (1, '12', 3, 1)" & vbCrLf &
                 "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, NUMTRANSFERENCIA, CODCOMPROBANTE, FECHATRANSFERENCIA) VALUES (9, 2, 3, 1, '9', 5, '10/12/2026')" & vbCrLf &
                 "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, NUMTRANSFERENCIA, CODCOMPROBANTE, FECHATRANSFERENCIA) VALUES (8, 2, 3, 1, '8', 5, '20/11/2026')" & vbCrLf &
                 "INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOPROMEDIO, COSTOULTIMO) VALUES (9, 999, 8000, 1, 1)" & vbCrLf &
                 "INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOPROMEDIO, COSTOULTIMO) VALUES (8, 999, 100, 1, 1)")

        ' Every reader below is closed by Filas, so the count taken here must match the one at the
        ' end.
        Dim abiertas As Integer = ConexionesAbiertas()
        ' One row for branch 11 of company 2. CANTIDADTOTAL adds the two CASH sale lines, 50000 +
        ' 30000 = 80000, and CANTIDAD is the 8000 on transfer 9.
        Dim giro As DataRow = Filas(t.ObtenerGiros(11, "", 2)).Rows.Cast(Of DataRow).Single()
        Assert.Equal(New Object() {80000D, 8000D}, New Object() {CDec(giro("CANTIDADTOTAL")), CDec(giro("CANTIDAD"))})

        ' Linking transfer 9 to the sales of branch 11 returns True.
        Assert.True(t.ActualizarCodigo(11, "", 9, 3, 2))
        ' Both CASH sales now point at transfer 9.
        Assert.Equal(2L, CLng(Valor("SELECT COUNT(*) FROM VENTAS WHERE CODTRANSFERENCIA = 9")))

        ' The December window keeps transfer 9, dated 10/12, and drops transfer 8, dated 20/11.
        ' Note the key column comes back as CODTRANSFERENCIAS.
        Dim giros As DataTable = Filas(t.RecuperarGiros(1, 1, "01/12/2026", "31/12/2026", 5))
        Assert.Equal(New Object() {9D, "9", 8000D}, New Object() {giros.Rows(0)("CODTRANSFERENCIAS"), giros.Rows(0)("NUMTRANSFERENCIA"), CDec(giros.Rows(0)("CANTIDAD"))})
        Assert.Equal(1, giros.Rows.Count)

        ' Closing each reader closes the connection of its own that it was read on.
        Assert.Equal(abiertas, ConexionesAbiertas())
    End Sub

    <Fact>
    Sub Remisiones_del_acopio()
        ' Collection 4 gathers orders 1 and 2 of client 1, both with product 10, and order 2 also product 20.
        Ejecutar("INSERT INTO ACOPIO VALUES (4, 'A-4', 1, 5, 1, 1)" & vbCrLf &
                 "INSERT INTO ACOPIODETALLE VALUES (4, 1)" & vbCrLf &
                 "INSERT INTO ACOPIODETALLE VALUES (4, 2)" & vbCrLf &
                 "INSERT INTO PEDIDO VALUES (1, 1, 'P-1', '14/12/2026', 1, 1, 7, 'CONTADO', 0)" & vbCrLf &
                 "INSERT INTO PEDIDO VALUES (2, 1, 'P-2', '14/12/2026', 1, 1, 7, 'CONTADO', 0)" & vbCrLf &
                 "INSERT INTO PEDIDODETALLE VALUES (1, 10, 4, 4500, 5000)" & vbCrLf &
                 "INSERT INTO PEDIDODETALLE VALUES (2, 10, 6, 4500, 5000)" & vbCrLf &
                 "INSERT INTO PEDIDODETALLE VALUES (2, 20, 1, 9000, 9000)" & vbCrLf &
                 "INSERT INTO CLIENTES VALUES (1, 'C1', 'PEREZ ', 'ANA', '021', 1, 1)" & vbCrLf &
                 "INSERT INTO ZONA VALUES (1, 'Z1', 'CENTRO')" & vbCrLf &
                 "INSERT INTO TIPOCLIENTE VALUES (1, 'T1', 'MINORISTA')" & vbCrLf &
                 "INSERT INTO VENDEDOR VALUES (1, '12', 'LUIS', 2, 1)" & vbCrLf &
                 "INSERT INTO CHOFERES VALUES (1, 'CH1', 'PEDRO')" & vbCrLf &
                 "INSERT INTO PROVEEDOR VALUES (1, 'PR1', 'GOMEZ', 'JUAN')" & vbCrLf &
                 "INSERT INTO UNIDADMEDIDA VALUES (1, 1, 'CJ', 'CAJA')" & vbCrLf &
                 "UPDATE PRODUCTOS SET CODPROVEEDOR = 1, CODEMBALAJE = 1" & vbCrLf &
                 "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, CODACOPIO) VALUES (21, 1, 4)")

        ' Collection 4 yields one remission per distinct product across its orders: 10 and 20.
        Assert.Equal(New Object() {10D, 20D}, t.ContarRemisiones(4).Rows.Cast(Of DataRow).Select(Function(f) f("CODPRODUCTO")).ToArray())

        ' The first row is product 10, summed over both orders: 4 + 6 = 10 units, from CANPEDIDOS
        ' = 2 orders. The client's surname, stored with a trailing space, and first name come out
        ' as "PEREZ ANA". The seller number '12' comes out padded to "00012". NORTE is the
        ' seller's product branch 2.
        Dim remision As DataRow = t.GenerarRemisiones(4).Rows(0)
        Assert.Equal(New Object() {"7840001", 10D, "PEREZ ANA", "00012", "NORTE", "14/12/2026", "CAJA", "GOMEZ JUAN", "PEDRO", 2D},
                     New Object() {remision("CODIGO"), CDec(remision("CANTIDAD")), remision("CLIENTE"), remision("NUMVENDEDORORDEN"), remision("DESSUCURSALPRODUCTO"),
                                   remision("FECHAPEDIDO"), remision("EMBALAJE"), remision("PROVEEDOR"), remision("DESCHOFER"), CDec(remision("CANPEDIDOS"))})

        ' The remission list for collection 4 finds transfer 21 through its CODACOPIO.
        Assert.Equal(21D, CDec(Filas(t.CargarRemisionesAcopio(4)).Rows.Cast(Of DataRow).Single()("CODTRANSFERENCIA")))
    End Sub

    <Fact>
    Sub Insertar_No_Cubiertos_graba_cada_linea_o_ninguna()
        ' Quantities are text in dot-thousands, comma-decimal form, so "1.200,50" must be stored
        ' as 1200.5.
        Dim pedidos As DataTable = Grilla("CodProducto,CODACOPIO,CantidadSolicitada,cantidadSistema,Fecha,Estado,Observacion",
                                         {10, 4, "1.200,50", "1.000", "15/12/2026", "0", "SIN STOCK"}, {20, 4, "5", "0", "15/12/2026", "0", ""})

        ' The call returns 1 after both rows are recorded; the table later holds 2.
        Assert.Equal(1L, t.Insertar_No_Cubiertos(pedidos))
        ' For product 10, nothing is served yet (0), so the pending amount equals the requested
        ' 1200.5.
        Assert.Equal(New Object() {10D, 1200.5D, 1000D, 0D, 1200.5D, "15/12/2026", "SIN STOCK"},
                     Tabla("SELECT CODPRODUCTO, CANTIDADSOLICITADA, CANTIDADSISTEMA, CANTIDADATENDIDA, CANTIDADPENDIENTE, CONVERT(VARCHAR(10), FECHA, 103), OBSERVACION FROM PEDIDONOCUBIERTO ORDER BY CODPRODUCTO").Rows(0).ItemArray)

        ' A row that SQL Server refuses undoes the rows before it; the message box then throws.
        pedidos.Rows(1)("Estado") = "X"
        ' The "X" in the second row's state makes that row fail.
        Assert.ThrowsAny(Of Exception)(Function() t.Insertar_No_Cubiertos(pedidos))
        ' Only the two rows of the first call remain, so the second call's first row was undone
        ' too.
        Assert.Equal(2L, CLng(Valor("SELECT COUNT(*) FROM PEDIDONOCUBIERTO")))
    End Sub
End Class
