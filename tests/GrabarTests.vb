''' <summary>
''' Record, edit, void and close transfers.
''' </summary>
Public Class GrabarTests
    Inherits Prueba

    ''' <summary>
    ''' Passes the injected server straight to Prueba; the test class keeps no state of its own.
    ''' </summary>
    Sub New(servidor As Servidor)
        MyBase.New(servidor)
    End Sub

    <Fact>
    Sub Insertar_graba_cabecera_lineas_stock_series_y_auditoria()
        ' Numbers 120 and 121 are already used in company 1, and codes 1 and 2 are taken.
        Ejecutar("INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, NUMTRANSFERENCIA, CODCOMPROBANTE) VALUES (1, 1, '120', 5)" & vbCrLf &
                 "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODEMPRESA, NUMTRANSFERENCIA, CODCOMPROBANTE) VALUES (2, 1, '121', 5)")

        ' The new transfer gets the next code, 3.
        Assert.Equal(3L, InsertarCompleta())

        ' 120 and 121 are taken, so the transfer gets 122, and DETPC moves on to it.
        Dim cabecera As DataRow = Tabla("SELECT NUMTRANSFERENCIA, CONVERT(VARCHAR(10), FECHATRANSFERENCIA, 103) AS FECHA, CODSUCURSAL, SUCURSALDESTINO, ESTADO, ASR, REFERENCIA FROM TRANFERENCIA WHERE CODTRANSFERENCIA = 3").Rows(0)
        Assert.Equal("122", cabecera("NUMTRANSFERENCIA"))
        Assert.Equal("15/12/2026", cabecera("FECHA"))
        Assert.Equal(New Object() {1D, 2D, 0D, 0D, "REF"}, New Object() {cabecera("CODSUCURSAL"), cabecera("SUCURSALDESTINO"), cabecera("ESTADO"), cabecera("ASR"), cabecera("REFERENCIA")})
        Assert.Equal(122D, CDec(Valor("SELECT ULTIMO FROM DETPC WHERE IP = 'PC1'")))

        ' The lines come back in LINEANUMERO order, matching the order they were passed in.
        Dim lineas As DataTable = Tabla("SELECT CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOULTIMO, COSTOPROMEDIO FROM TRANSFERENCIASDETALLE WHERE CODTRANSFERENCIA = 3 ORDER BY LINEANUMERO")
        Assert.Equal(4, lineas.Rows.Count)
        ' Product 10 moves 12 units: branch 1 goes from 100 to 88 and branch 2 from 5 to 17.
        ' Product 20 moves 3 (5 → 2, 0 → 3), and product 30 moves 1 (0 → −1, new row → 1).
        Assert.Equal(New Object() {10D, 12D, 5000D, 4500.5D}, lineas.Rows(0).ItemArray)

        ' Stock leaves the origin and reaches the destination; a branch without a row gets one,
        ' negative at the origin.
        Assert.Equal(New Decimal() {88, 17, 2, 3, -1, 1}, New Decimal() {Stock(10, 1), Stock(10, 2), Stock(20, 1), Stock(20, 2), Stock(30, 1), Stock(30, 2)})

        ' The three cards of the range 1001–1003 are now at the destination and tagged with
        ' transfer 3.
        Assert.Equal(3L, CLng(Valor("SELECT COUNT(*) FROM TPYSTOCK WHERE CODSUCURSAL = 2 AND CODTRANSFERENCIA = 3")))
        ' Card 1004 is outside the range, so it stays at the origin.
        Assert.Equal(1D, CDec(Valor("SELECT CODSUCURSAL FROM TPYSTOCK WHERE NUMPTY = '1004'")))
        Assert.Equal(2D, CDec(Valor("SELECT CODSUCURSAL FROM EQUIPOSSTOCK WHERE CODEQUIPO = 1 AND CODTRANSFERENCIA = 3")))
        Assert.Equal(2D, CDec(Valor("SELECT CODSUCURSAL FROM SIMCCARDSTOCK WHERE CODSIMCARD = 1 AND CODTRANSFERENCIA = 3")))
        ' Five series are recorded: three cards, one device and one SIM card.
        Assert.Equal(5L, CLng(Valor("SELECT COUNT(*) FROM TRANSFERENCIASUBDETALLE WHERE CODTRANSFERENCIA = 3")))
        Assert.Equal(New Object() {"1001", "1003", 3D}, Tabla("SELECT RANGO1, RANGO2, CANTIDAD FROM TRANSFERENCIASDETALLERANGOS WHERE CODTRANSFERENCIA = 3").Rows(0).ItemArray)

        Dim auditoria As DataTable = Tabla("SELECT SUCURSAL, COMPROBANTE, NUMERO, MONEDA, DESCRIPCION, INSERTO FROM AUDITORIA")
        ' A single audit row is written, marked as an insert. The voucher text keeps its trailing
        ' blanks, and the description names the destination branch.
        Assert.Equal(New Object() {"CENTRAL", "TRANSFERENCIA  ", "122", "GUARANIES", "SUCURSAL DESTINO NORTE", 1D}, auditoria.Rows.Cast(Of DataRow).Single().ItemArray)
    End Sub

    <Fact>
    Sub Insertar_NUEVO_guarda_el_cliente_y_los_rangos()
        ' With the client flag True, client "15" is stored and ASR becomes 1.
        Dim cliente As Long = t.Insertar_NUEVO(1, 2, 5, "1", "15/12/2026", 1, "1", "1", 1, 7, Lineas({20, "3", "9.000", "9.000", 2, "TARJETA"}), "PC1",
                                               Rangos({"1001", "1003", 20, 3}), Equipos(), Simcards(), "1", "27.000", True, "", "15")
        ' With the flag False, no client is stored.
        Dim sinCliente As Long = t.Insertar_NUEVO(1, 2, 5, "1", "15/12/2026", 1, "1", "1", 1, 7, Lineas({10, "1", "5.000", "5.000", 1, "ARROZ"}), "PC1",
                                                  Rangos(), Equipos(), Simcards(), "1", "5.000", False, "", "0")

        ' Numbers are handed out in turn from the DETPC counter, which starts at 0 here: the first
        ' transfer is "1", the second "2".
        Assert.Equal(New Object() {"1", 15D, 1D}, Tabla("SELECT NUMTRANSFERENCIA, CODCLIENTE, ASR FROM TRANFERENCIA WHERE CODTRANSFERENCIA = " & cliente).Rows(0).ItemArray)
        Assert.Equal(New Object() {"2", DBNull.Value}, Tabla("SELECT NUMTRANSFERENCIA, CODCLIENTE FROM TRANFERENCIA WHERE CODTRANSFERENCIA = " & sinCliente).Rows(0).ItemArray)
        Assert.Equal("1001", t.CargarRangosGenerados(cliente).Rows(0)("RANGO1"))
        ' Product 20: 5 − 3 = 2 at the origin, 3 at the destination. Product 10: 100 − 1 = 99 and
        ' 5 + 1 = 6.
        Assert.Equal(New Decimal() {2, 3, 99, 6}, New Decimal() {Stock(20, 1), Stock(20, 2), Stock(10, 1), Stock(10, 2)})
        ' Each call writes its own audit row.
        Assert.Equal(2L, CLng(Valor("SELECT COUNT(*) FROM AUDITORIA")))
    End Sub

    ''' <summary>A card range whose count differs, a device or a SIM card not free: nothing is kept.</summary>
    <Theory>
    <InlineData("rango")>
    <InlineData("equipo")>
    <InlineData("simcard")>
    Sub Insertar_no_guarda_nada_si_una_serie_no_corresponde(falla As String)
        ' Range 1001–1005 holds five cards, so a declared count of 4 is the mismatch for the
        ' "rango" case.
        Dim rango As DataTable = Rangos({"1001", "1005", 20, If(falla = "rango", 4, 5)})
        ' The "equipo" case marks the device taken, and the "simcard" case moves the SIM card to
        ' branch 3. Other cases leave both free at branch 1.
        Ejecutar("UPDATE EQUIPOSSTOCK SET ESTADO = " & If(falla = "equipo", 1, 0) & vbCrLf &
                 "UPDATE SIMCCARDSTOCK SET CODSUCURSAL = " & If(falla = "simcard", 3, 1))

        ' A refused transfer returns 0 instead of a code.
        Assert.Equal(0L, t.Insertar(1, 2, 5, "1", "15/12/2026", 1, "1", "1", 1, 7, Lineas({10, "12", "5.000", "5.000", 1, "ARROZ"}), "PC1",
                                    rango, Equipos({1, 30, "ESN-A"}), Simcards({1, 40, "0981000001"}), "1", "0", False, ""))

        ' Every table that an insert writes to is summed, so any single leftover row makes the
        ' total non-zero.
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM TRANFERENCIA") + Valor("SELECT COUNT(*) FROM TRANSFERENCIASDETALLE") +
                        Valor("SELECT COUNT(*) FROM TRANSFERENCIASUBDETALLE") + Valor("SELECT COUNT(*) FROM TRANSFERENCIASDETALLERANGOS") +
                        Valor("SELECT COUNT(*) FROM AUDITORIA") + Valor("SELECT COUNT(*) FROM TPYSTOCK WHERE CODSUCURSAL <> 1") +
                        Valor("SELECT COUNT(*) FROM EQUIPOSSTOCK WHERE CODSUCURSAL <> 1")))
        Assert.Equal(100D, Stock(10, 1))
        ' The number counter did not advance either.
        Assert.Equal(0D, CDec(Valor("SELECT ULTIMO FROM DETPC")))
    End Sub

    <Fact>
    Sub Modificar_revierte_las_lineas_viejas_y_mueve_las_nuevas()
        Dim codigo As Long = InsertarCompleta()

        ' Now to branch 3, which has no stock row yet: one is created there.
        Assert.True(t.Modificar(codigo, 1, 7, 1, 1, 3, 5, "120", "16/12/2026", "1", "1", "100.000", Lineas({10, "20", "5.000", "4.500,50", 1, "ARROZ"})))

        Assert.Equal(New Object() {10D, 20D, 5000D, 4500.5D}, Tabla("SELECT CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOULTIMO, COSTOPROMEDIO FROM TRANSFERENCIASDETALLE").Rows.Cast(Of DataRow).Single().ItemArray)
        Assert.Equal("16/12/2026", Valor("SELECT CONVERT(VARCHAR(10), FECHATRANSFERENCIA, 103) FROM TRANFERENCIA"))
        Assert.Equal(New Decimal() {80, 5, 20, 5, 0, 0, 0}, New Decimal() {Stock(10, 1), Stock(10, 2), Stock(10, 3), Stock(20, 1), Stock(20, 2), Stock(30, 1), Stock(30, 2)})
    End Sub

    <Fact>
    Sub Modificar_deshace_todo_si_falla()
        Dim codigo As Long = InsertarCompleta()

        ' The date is no date: the batch fails after the reversal, and the rollback undoes it. The
        ' message box then throws, since there is no display.
        Assert.ThrowsAny(Of Exception)(Function() t.Modificar(codigo, 1, 7, 1, 1, 2, 5, "120", "31/02/2026", "1", "1", "0", Lineas({10, "20", "5.000", "5.000", 1, "ARROZ"})))

        ' The four original lines remain and stock is back at 88 and 17, so the reversal of the
        ' old lines was rolled back as well.
        Assert.Equal(4L, CLng(Valor("SELECT COUNT(*) FROM TRANSFERENCIASDETALLE")))
        Assert.Equal(New Decimal() {88, 17}, New Decimal() {Stock(10, 1), Stock(10, 2)})
    End Sub

    ''' <summary>
    ''' Rebuilds the complete transfer with a chosen rice quantity, device and number of cards. Card
    ''' codes 1 to n go in tpy and the range 1001 to 100n goes in Rangos; because of the string
    ''' concatenation the range only works for n up to 9. The empty Rangos() and Equipos() tables go
    ''' in the positions after the SIM cards.
    ''' </summary>
    Private Function ModificarOtro(codigo As Long, cantidadArroz As String, equipo As Integer, Optional tarjetas As Integer = 3) As Boolean
        Dim tpy As New DataTable
        tpy.Columns.Add("CodProducto", GetType(Integer))
        tpy.Columns.Add("Cantidad", GetType(Integer))
        tpy.Columns.Add("CODTPY", GetType(Integer))
        ' In the seeded stock, card codes 1 to 5 are numbers 1001 to 1005. So each row here stands
        ' for card 1000 + c, one unit each.
        For c As Integer = 1 To tarjetas
            tpy.Rows.Add(20, 1, c)
        Next
        Return t.ModificarOtro(codigo, 1, 7, 1, 1, 2, 5, "120", "15/12/2026", "1", "1", "0",
                               Lineas({10, cantidadArroz, "5.000", "4.500", 1, "ARROZ"}, {20, CStr(tarjetas), "9.000", "9.000", 2, "TARJETA"},
                                      {30, "1", "300.000", "300.000", 3, "TELEFONO"}, {40, "1", "1.000", "1.000", 4, "CHIP"}),
                               Rangos({"1001", "100" & tarjetas, 20, tarjetas}), Equipos({equipo, 30, "ESN"}), Simcards({1, 40, "0981000001"}), Rangos(), Equipos(), tpy,
                               999, 2, 4, 3, "OTRA")
    End Function

    <Fact>
    Sub ModificarOtro_reconstruye_series_stock_y_rangos()
        Dim codigo As Long = InsertarCompleta()
        ' InsertarCompleta leaves product 30 at −1 at the origin; this sets it to 4 before the
        ' devices move.
        Ejecutar("UPDATE PRODUCTOSUCURSAL SET CANTIDAD = 4 WHERE CODPRODUCTO = 30 AND CODSUCURSAL = 1")

        ' Device 1 is dropped for device 2; the cards and the SIM card stay.
        Assert.True(ModificarOtro(codigo, "20", 2))

        ' Rice goes from 12 to 20: 100 − 20 = 80 at the origin and 5 + 20 = 25 at the destination.
        ' The cards are unchanged at 2 and 3.
        Assert.Equal(New Decimal() {80, 25, 2, 3}, New Decimal() {Stock(10, 1), Stock(10, 2), Stock(20, 1), Stock(20, 2)})
        ' The dropped device is back at the origin with its transfer link cleared.
        Assert.Equal(New Object() {1D, DBNull.Value}, Tabla("SELECT CODSUCURSAL, CODTRANSFERENCIA FROM EQUIPOSSTOCK WHERE CODEQUIPO = 1").Rows(0).ItemArray)
        Assert.Equal(New Object() {2D, CDec(codigo)}, Tabla("SELECT CODSUCURSAL, CODTRANSFERENCIA FROM EQUIPOSSTOCK WHERE CODEQUIPO = 2").Rows(0).ItemArray)
        Assert.Equal(3L, CLng(Valor("SELECT COUNT(*) FROM TPYSTOCK WHERE CODSUCURSAL = 2 AND CODTRANSFERENCIA = " & codigo)))
        ' Still five series, because the device swap keeps the count at one.
        Assert.Equal(5L, CLng(Valor("SELECT COUNT(*) FROM TRANSFERENCIASUBDETALLE WHERE CODTRANSFERENCIA = " & codigo)))
        Assert.Equal(New Object() {"1001", "1003", 3D}, Tabla("SELECT RANGO1, RANGO2, CANTIDAD FROM TRANSFERENCIASDETALLERANGOS").Rows.Cast(Of DataRow).Single().ItemArray)
        ' The header takes the new reference, and the audit row that is not an insert is marked as
        ' a modification.
        Assert.Equal(New Object() {"OTRA", 1D}, Tabla("SELECT T.REFERENCIA, A.MODIFICO FROM TRANFERENCIA T, AUDITORIA A WHERE A.INSERTO = 0").Rows(0).ItemArray)
    End Sub

    ''' <summary>Fewer cards than before return the rest to the origin; more cards take them from it.</summary>
    <Theory>
    <InlineData(2)>
    <InlineData(4)>
    Sub ModificarOtro_con_otra_cantidad_de_tarjetas(tarjetas As Integer)
        Dim codigo As Long = InsertarCompleta()
        Ejecutar("UPDATE PRODUCTOSUCURSAL SET CANTIDAD = 4 WHERE CODPRODUCTO = 30 AND CODSUCURSAL = 1")

        ' Rice stays at 12, so only the cards change.
        Assert.True(ModificarOtro(codigo, "12", 1, tarjetas))

        Dim enDestino As DataTable = Tabla("SELECT NUMPTY FROM TPYSTOCK WHERE CODSUCURSAL = 2 AND CODTRANSFERENCIA = " & codigo & " ORDER BY NUMPTY")
        Assert.Equal(Enumerable.Range(1001, tarjetas).Select(Function(n) CObj(CStr(n))), enDestino.Rows.Cast(Of DataRow).Select(Function(f) f(0)))
        ' For 2 cards, 1001–1002 go to the destination and 5 − 2 = 3 are free at the origin. For 4
        ' cards, 1001–1004 go and 1 stays free.
        Assert.Equal(5L - tarjetas, CLng(Valor("SELECT COUNT(*) FROM TPYSTOCK WHERE CODSUCURSAL = 1 AND CODTRANSFERENCIA IS NULL")))
        Assert.Equal(New Object() {"1001", "100" & tarjetas, CDec(tarjetas)}, Tabla("SELECT RANGO1, RANGO2, CANTIDAD FROM TRANSFERENCIASDETALLERANGOS").Rows.Cast(Of DataRow).Single().ItemArray)
        ' Product 20 stock follows the card count: 3 and 2, or 1 and 4.
        Assert.Equal(New Decimal() {5 - tarjetas, tarjetas}, New Decimal() {Stock(20, 1), Stock(20, 2)})
    End Sub

    <Fact>
    Sub ModificarOtro_con_dos_productos_de_tarjetas_y_de_equipos()
        ' A second card product, 21 (cards 2001 and 2002, codes 6 and 7), and a second phone, 31
        ' (device 3), each get enough origin stock for one transfer.
        Ejecutar("INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIGOBARRA, CODLINEA) VALUES (21, 1, 'TARJETA 2', '7840005', 2)" & vbCrLf &
                 "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIGOBARRA, CODLINEA) VALUES (31, 1, 'TELEFONO 2', '7840006', 3)" & vbCrLf &
                 "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (21, 1, 2)" & vbCrLf &
                 "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (30, 1, 1)" & vbCrLf &
                 "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (31, 1, 1)" & vbCrLf &
                 "INSERT INTO TPYSTOCK VALUES (6, 21, '2001', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO TPYSTOCK VALUES (7, 21, '2002', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO EQUIPOSSTOCK VALUES (3, 31, 'ESN-C', 0, 1, NULL, NULL)")
        Dim detalles As DataTable = Lineas({20, "3", "9.000", "9.000", 2, "TARJETA"}, {21, "2", "9.000", "9.000", 2, "TARJETA 2"},
                                           {30, "1", "300.000", "300.000", 3, "TELEFONO"}, {31, "1", "300.000", "300.000", 3, "TELEFONO 2"})
        Dim tarjetas As DataTable = Rangos({"1001", "1003", 20, 3}, {"2001", "2002", 21, 2})
        Dim codigo As Long = t.Insertar(1, 2, 5, "1", "15/12/2026", 1, "1", "1", 1, 7, detalles, "PC1", tarjetas,
                                        Equipos({1, 30, "ESN-A"}, {3, 31, "ESN-C"}), Simcards(), "1", "0", False, "")
        ' The tpy rows list all five cards by code, three of product 20 and two of product 21.
        Dim tpy As DataTable = Grilla("CodProducto,Cantidad,CODTPY", {20, 1, 1}, {20, 1, 2}, {20, 1, 3}, {21, 1, 6}, {21, 1, 7})

        ' The modification resends the same lines and series, so the result must match the first
        ' recording.
        Assert.True(t.ModificarOtro(codigo, 1, 7, 1, 1, 2, 5, "1", "15/12/2026", "1", "1", "0", detalles, tarjetas,
                                    Equipos({1, 30, "ESN-A"}, {3, 31, "ESN-C"}), Simcards(), Rangos(), Equipos(), tpy, 999, 2, 4, 3, ""))

        ' Each card product gets the range of its own cards; both devices stay at the destination.
        Dim rangosGrabados As DataRowCollection = Tabla("SELECT CODPRODUCTO, RANGO1, RANGO2, CANTIDAD FROM TRANSFERENCIASDETALLERANGOS ORDER BY CODPRODUCTO").Rows
        Assert.Equal(2, rangosGrabados.Count)
        Assert.Equal(New Object() {20D, "1001", "1003", 3D}, rangosGrabados(0).ItemArray)
        Assert.Equal(New Object() {21D, "2001", "2002", 2D}, rangosGrabados(1).ItemArray)
        Assert.Equal(2L, CLng(Valor("SELECT COUNT(*) FROM EQUIPOSSTOCK WHERE CODSUCURSAL = 2 AND CODTRANSFERENCIA = " & codigo)))
    End Sub

    <Fact>
    Sub ModificarOtro_no_guarda_nada_si_falta_stock()
        Dim codigo As Long = InsertarCompleta()

        ' 500 units of rice exceed the 100 the origin held, so the modification is refused.
        Assert.False(ModificarOtro(codigo, "500", 1))

        Assert.Equal(New Decimal() {88, 17}, New Decimal() {Stock(10, 1), Stock(10, 2)})
        ' The line keeps its original 12 units.
        Assert.Equal(12D, CDec(Valor("SELECT CANTIDADTRANFERENCIA FROM TRANSFERENCIASDETALLE WHERE CODPRODUCTO = 10")))
        Assert.Equal(5L, CLng(Valor("SELECT COUNT(*) FROM TRANSFERENCIASUBDETALLE")))
        ' Only the audit row from the insert exists; the refused change wrote none.
        Assert.Equal(1L, CLng(Valor("SELECT COUNT(*) FROM AUDITORIA")))
    End Sub

    <Fact>
    Sub Anular_devuelve_stock_y_series_al_origen()
        Dim codigo As Long = InsertarCompleta()

        ' Annulling passes the lines back in, and each one is reversed.
        Assert.True(t.anular(codigo, 1, Lineas({10, "12", "5.000", "4.500", 1, "ARROZ"}, {20, "3", "9.000", "9.000", 2, "TARJETA"},
                                               {30, "1", "300.000", "300.000", 3, "TELEFONO"}, {40, "1", "1.000", "1.000", 4, "CHIP"}),
                             5, 1, "120", 1, "1", "1", "15/12/2026", "2.000.000", 7, 2))

        ' Product 10 returns to 100 and 5, product 20 to 5 and 0, and product 30 to 0 at both
        ' branches.
        Assert.Equal(New Decimal() {100, 5, 5, 0, 0, 0}, New Decimal() {Stock(10, 1), Stock(10, 2), Stock(20, 1), Stock(20, 2), Stock(30, 1), Stock(30, 2)})
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM TPYSTOCK WHERE CODSUCURSAL <> 1 OR CODTRANSFERENCIA IS NOT NULL") +
                        Valor("SELECT COUNT(*) FROM EQUIPOSSTOCK WHERE CODSUCURSAL <> 1 OR CODTRANSFERENCIA IS NOT NULL") +
                        Valor("SELECT COUNT(*) FROM SIMCCARDSTOCK WHERE CODSUCURSAL <> 1 OR CODTRANSFERENCIA IS NOT NULL")))
        Assert.Equal(1D, CDec(Valor("SELECT ESTADO FROM TRANFERENCIA")))
        ' The audit text carries the number passed as argument, 120.
        Assert.Equal("ANULACIÓN DE TRANSFERENCIA DEL NUMERO : 120", Valor("SELECT DESCRIPCION FROM AUDITORIA WHERE ANULO = 1"))
    End Sub

    <Fact>
    Sub Deshabilitar_Reimpresion_cierra_la_transferencia()
        Dim codigo As Long = InsertarCompleta()

        ' Closing for reprint returns True and sets the same ESTADO 1 that annulling does.
        Assert.True(t.Deshabilitar_Reimpresion(codigo, 1, 5, 1, 7))

        Assert.Equal(1D, CDec(Valor("SELECT ESTADO FROM TRANFERENCIA")))
    End Sub
End Class
