' Rewrites a stored stock transfer between branches inside one database transaction on the shared
' connection and command. It first undoes the stock moves of the stored lines and keeps the old
' card and device subdetails in memory. It then deletes the old subdetails, ranges and lines,
' unlinks sales and updates the header. Next it re-applies each new line to branch stock, then
' handles serialized cards and their number ranges, devices and SIM cards, checking each group
' against the requested quantities. Any failed check shows a message and then divides by a zero
' divisor, so the Catch rolls everything back and the function returns False; otherwise it commits
' and returns True.
Option Strict Off
Imports System.Data.SqlClient
Partial Public Class Transferencias

    ''' <summary>
    ''' Returns True only after the commit, and False after any exception, including the forced
    ''' abort. detalles holds the new lines, read by CodProducto, Cantidad, CostoUltimo,
    ''' CostoPromedio, CodLinea and DESCRIPCION. Cards come in detTpy by serial code and in
    ''' dettarjeta by number range. Devices come in detEsn or, when that is empty, in
    ''' detEquipoModificacion. SIM cards come in detSimcard. CargaExpres is a product code that
    ''' skips the origin stock check and card handling. LineaTarjeta and LineaEquipos select the
    ''' lines that get card and device handling.
    ''' </summary>
    Public Function ModificarOtro(ByVal cod_transferencia As Long, _
                               ByVal codigo_moneda As Long, _
                               ByVal codigo_usuario As Long, _
                               ByVal codigo_empresa As Long, _
                               ByVal sucursalorigen As Long, _
                               ByVal sucursaldestino As Long, _
                               ByVal codigo_comprobante As Long, _
                               ByVal numero_transferencia As String, _
                               ByVal fecha_transferencia As String, _
                               ByVal cotizacion1 As String, _
                               ByVal cotizacion2 As String, _
                               ByVal totalcosto As String, _
                               ByVal detalles As DataTable, _
                               ByVal dettarjeta As DataTable, _
                               ByVal detEsn As DataTable, _
                               ByVal detSimcard As DataTable, _
                               ByVal dettarjetaModificacion As DataTable, _
                               ByVal detEquipoModificacion As DataTable, _
                               ByVal detTpy As DataTable, _
                               ByVal CargaExpres As Long, _
                               ByVal LineaTarjeta As Long, _
                               ByVal LineaSimcard As Long, _
                               ByVal LineaEquipos As Long, _
                               ByVal Referencia As String) As Boolean

        ' Holds one stored line quantity as text, rewritten into SQL number form before it is
        ' concatenated into the revert statements.
        Dim cantidad_anterior As String
        ' Reused: first the CONTADOR flag of each stock batch, then the subdetail row count
        ' returned by the card batches.
        Dim resultado As Long
        ' Keeps the stored lines after they are deleted from the database; later it is filtered by
        ' product to give each card line its old quantity.
        Dim detanterior As New DataTable("detanterior")
        ' The stored destination branch. It is set only from detail rows, so it stays 0 when the
        ' stored transfer has no lines.
        Dim sucursal_anterior As Long = 0
        Dim numero_cabecera As String

        Dim TotalCantidadTarjeta As Decimal
        Dim CantidadTarjetasSerie As Decimal
        ' Reused as a counter: cards newly moved, then devices stamped with this transfer, then a
        ' SIM card code.
        Dim HuboTpy As Integer

        ' First holds a card line's old quantity, later the sum of the requested device
        ' quantities.
        Dim CantidadGeneral As Decimal

        ' divisor is never assigned, so it stays 0. Dividing a Decimal by zero throws
        ' DivideByZeroException, and every failed check uses this to jump to the Catch and roll
        ' back. cociente only receives that division.
        Dim dividendo As Decimal = 100
        Dim divisor As Decimal
        Dim cociente As Decimal

        Dim dtSubdetalleTpy As DataTable
        Dim dtSubdetalleEsn As DataTable

        dtSubdetalleTpy = New DataTable("dtSubdetalleTpy")

        ' sqlc, cmd and myTrans are shared fields. The transaction is named so the rollback can
        ' use the same name. Binding cmd to it means every statement below runs inside it, read
        ' committed.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarTransferencias")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""

            ' The join with the header puts origin and destination on every stored line, so each
            ' row carries what is needed to reverse its stock move.
            sql = "SELECT AD.CODTRANSFERENCIA AS CODTRANSFERENCIA, AD.CODPRODUCTO AS CODPRODUCTO, " & vbCrLf & _
                  "AD.CANTIDADTRANFERENCIA AS CANTIDAD, " & vbCrLf & _
                  "A.CODSUCURSAL AS SUCURSALORIGEN, A.SUCURSALDESTINO AS SUCURSALDESTINO " & vbCrLf & _
                  "FROM TRANSFERENCIASDETALLE AD, TRANFERENCIA A WHERE AD.CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf & _
                  "AND AD.CODTRANSFERENCIA = A.CODTRANSFERENCIA"
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)

            'Obtengo detalle anterior para extraer la sucursal anterior y la cantidad de stock
            da.Fill(detanterior)
            sql = ""

            ' Builds one batch that undoes every stored line: the quantity goes back to the origin
            ' and comes off the stored destination. Example: a line of 5 units from branch 1 to
            ' branch 2 yields CANTIDAD + 5 for branch 1 and CANTIDAD - 5 for branch 2. Because the
            ' revert runs first, the new lines are checked against stock that no longer includes
            ' what this transfer took.
            For f As Integer = 0 To detanterior.Rows.Count - 1
                ' All rows come from the same header, so the last assignment leaves the stored
                ' destination.
                sucursal_anterior = detanterior.Rows(f).Item("SUCURSALDESTINO")
                cantidad_anterior = detanterior.Rows(f).Item("CANTIDAD")
                ' Turns "1.234,5" into "1234,5" and then "1234.5", the form SQL reads as a number.
                ' The text is taken to use ',' for decimals and '.' for thousands.
                cantidad_anterior = cantidad_anterior.Replace(".", "")
                cantidad_anterior = cantidad_anterior.Replace(",", ".")
                sql = sql & " " & "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + " & _
                      cantidad_anterior & " " & vbCrLf & _
                      "WHERE CODSUCURSAL = " & detanterior.Rows(f).Item("SUCURSALORIGEN") & " AND CODPRODUCTO = " & detanterior.Rows(f).Item("CODPRODUCTO") & " " & vbCrLf

                sql = sql & " " & "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - " & _
                              cantidad_anterior & " " & vbCrLf & _
                              "WHERE CODSUCURSAL = " & detanterior.Rows(f).Item("SUCURSALDESTINO") & " AND CODPRODUCTO = " & detanterior.Rows(f).Item("CODPRODUCTO") & " " & vbCrLf

            Next

            'Retorna el stock anterior

            cmd.CommandText = sql
            ' A stored transfer without lines has nothing to revert.
            If sql <> "" Then cmd.ExecuteNonQuery()


            ' Old card subdetails, with each card's number and state from TPYSTOCK, must be read
            ' before the subdetail rows are deleted below. The shorter-quantity path uses them to
            ' return cards or keep their rows.
            dtSubdetalleTpy.Rows.Clear()
            sql = ""
            sql = "SELECT TS.CODPRODUCTO AS CODPRODUCTO, TS.CODSUBDETALLE AS CODSUBDETALLE, TS.CODTPY AS CODTPY, TP.NUMPTY AS NUMTPY, TP.ESTADO AS ESTADO  " & vbCrLf & _
                  " FROM TRANSFERENCIASUBDETALLE TS " & vbCrLf & _
                  " INNER JOIN TPYSTOCK TP ON TS.CODTPY = TP.CODTPY " & vbCrLf & _
                  " WHERE TS.CODTPY IS NOT NULL AND TS.CODTRANSFERENCIA = " & cod_transferencia & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtSubdetalleTpy)

            dtSubdetalleEsn = New DataTable

            dtSubdetalleEsn.Rows.Clear()
            sql = ""


            ' Old device subdetails are read before the delete for the same reason. They are used
            ' to return devices that are no longer listed.
            sql = "SELECT CODPRODUCTO, CODSUBDETALLE, CODEQUIPO " & vbCrLf & _
                  " FROM TRANSFERENCIASUBDETALLE WHERE CODEQUIPO IS NOT NULL AND CODTRANSFERENCIA = " & cod_transferencia & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtSubdetalleEsn)

            'Elimina los detalles anteriores

            sql = ""
            ' Subdetails, ranges and lines are all rebuilt from the new data, so the stored ones
            ' are removed first. The stock they moved was already reverted above.
            sql = "DELETE FROM TRANSFERENCIASUBDETALLE WHERE CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM TRANSFERENCIASDETALLERANGOS WHERE CODTRANSFERENCIA =" & cod_transferencia & " " & vbCrLf
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM TRANSFERENCIASDETALLE WHERE CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Sales linked to this transfer are unlinked; nothing in this method links them again.
            sql = "UPDATE VENTAS SET CODTRANSFERENCIA = NULL WHERE CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""


            ' The header keeps its origin branch. Only destination, user, voucher, number, date
            ' and reference change, and FECGRA takes the server clock. Text values go as
            ' parameters, while codes are concatenated as numbers.
            sql = "UPDATE TRANFERENCIA SET CODUSUARIO = " & codigo_usuario & ", " & vbCrLf & _
                  "SUCURSALDESTINO = " & sucursaldestino & ", " & vbCrLf & _
                  "CODCOMPROBANTE = " & codigo_comprobante & ", NUMTRANSFERENCIA = @NUMTRANSFERENCIA, " & vbCrLf & _
                  "FECHATRANSFERENCIA = @FECHATRANSFERENCIA, " & vbCrLf & _
                  "REFERENCIA = @REFERENCIA, " & vbCrLf & _
                  "FECGRA = GETDATE() " & vbCrLf & _
                  "WHERE CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf

            cmd.CommandText = sql
            ' cmd is shared, so its parameters are cleared before and after each parameterized
            ' statement. Adding a name that is still present would declare the same variable twice
            ' in the batch.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMTRANSFERENCIA", If(numero_transferencia, ""))
            cmd.Parameters.AddWithValue("@FECHATRANSFERENCIA", If(fecha_transferencia, ""))
            cmd.Parameters.AddWithValue("@REFERENCIA", If(Referencia, ""))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Re-applies each new line: inserts its detail row and moves its quantity from the
            ' origin to the new destination.
            For i As Integer = 0 To detalles.Rows.Count - 1
                ' Uses the same normalization as the old quantities, so "12,5" becomes "12.5".
                ' cantidad, costo and costo_promedio are then passed as text, and SQL converts
                ' them to numbers.
                cantidad = detalles.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                costo = detalles.Rows(i).Item("CostoUltimo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")

                costo_promedio = detalles.Rows(i).Item("CostoPromedio")
                costo_promedio = costo_promedio.Replace(".", "")
                costo_promedio = costo_promedio.Replace(",", ".")

                sql = ""
                sql = " DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
                      "DECLARE @CODSUCURSAL NUMERIC(18) " & vbCrLf & _
                      "DECLARE @FECHA VARCHAR(10) " & vbCrLf & _
                      "DECLARE @CANTIDAD NUMERIC(18,5) " & vbCrLf

                ' The batch returns CONTADOR. It is 100 when the origin had enough stock, or the
                ' product is CargaExpres, and was reduced. It is 1 when stock fell short, and then
                ' the origin is left unchanged. It is 0 when the origin had no row for the
                ' product, and then a row is created holding the negative quantity. The
                ' destination is always increased, or created with the quantity. Example: origin
                ' holds 3 and the line asks 5; 3 - 5 = -2 < 0, so CONTADOR is 1.
                sql = "DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
                      "DECLARE @CODSUCURSAL NUMERIC(18) " & vbCrLf & _
                      "DECLARE @FECHA VARCHAR(10) " & vbCrLf & _
                      "DECLARE @CONTADOR NUMERIC(18,0) " & vbCrLf & _
                      "DECLARE @CANTIDAD NUMERIC(18,5) " & vbCrLf & _
                      "SET @CONTADOR = 0 " & vbCrLf & _
                      "INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CANTIDADTRANFERENCIA,COSTOPROMEDIO,COSTOULTIMO) " & vbCrLf & _
                      "VALUES (" & cod_transferencia & ",@DETCODPRODUCTO, @DETCANTIDAD, " & vbCrLf & _
                      "@DETCOSTOPROMEDIO, @DETCOSTO) " & vbCrLf & _
                      "SET @CODPRODUCTO = @DETCODPRODUCTO " & vbCrLf & _
                      "SET @CODSUCURSAL = " & sucursalorigen & " " & vbCrLf & _
                      "SET @FECHA = @FECHATRANSFERENCIA" & vbCrLf & _
                      "SET @CANTIDAD  = @DETCANTIDADOTRA " & vbCrLf & _
                      "IF EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      "     IF (ISNULL((SELECT SUM(CANTIDAD) FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL),0) - @CANTIDAD) >= 0 OR @CODPRODUCTO = " & CargaExpres & "  " & vbCrLf & _
                      "     BEGIN " & vbCrLf & _
                      vbTab & "        UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " & vbCrLf & _
                      vbTab & "        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                      "         SET @CONTADOR = 100 " & vbCrLf & _
                      "     END " & vbCrLf & _
                      "     ELSE " & vbCrLf & _
                      "     BEGIN " & vbCrLf & _
                      "         SET @CONTADOR = 1 " & vbCrLf & _
                      "     END " & vbCrLf & _
                      "END " & vbCrLf & _
                      "ELSE " & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      vbTab & "        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, " & vbCrLf & _
                      "         ULTIMOINVENTARIO,UBICACION,FECGRA,COSTOPPALCIERRE,CANTIDADLIMITE) " & vbCrLf & _
                      vbTab & "        VALUES(@CODPRODUCTO,@CODSUCURSAL,- @CANTIDAD,0,'01/01/1900',NULL,GETDATE(),0,NULL)  " & vbCrLf & _
                      "END " & vbCrLf & _
                      "SET @CODPRODUCTO = @DETCODPRODUCTO " & vbCrLf & _
                      "SET @CODSUCURSAL = " & sucursaldestino & " " & vbCrLf & _
                      "SET @FECHA = @FECHATRANSFERENCIA" & vbCrLf & _
                      "SET @CANTIDAD  = @DETCANTIDADOTRA " & vbCrLf & _
                      "IF EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      vbTab & "        UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " & vbCrLf & _
                      vbTab & "        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                      "END " & vbCrLf & _
                      "ELSE " & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      vbTab & "        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, " & vbCrLf & _
                      "         ULTIMOINVENTARIO,UBICACION,FECGRA,COSTOPPALCIERRE,CANTIDADLIMITE) " & vbCrLf & _
                      vbTab & "        VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,0,'01/01/1900',NULL,GETDATE(),0,NULL)  " & vbCrLf & _
                      "END " & vbCrLf & _
                      " SELECT @CONTADOR AS CONTADOR "


                cmd.CommandText = sql
                ' The timeout is in seconds and stays on the shared command for the statements
                ' that follow.
                cmd.CommandTimeout = 15000
                cmd.Parameters.Clear()
                ' @DETCANTIDAD fills the detail row and @DETCANTIDADOTRA drives both stock moves;
                ' both carry the same normalized quantity.
                cmd.Parameters.AddWithValue("@FECHATRANSFERENCIA", If(fecha_transferencia, ""))
                cmd.Parameters.AddWithValue("@DETCODPRODUCTO", detalles.Rows(i).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@DETCANTIDAD", cantidad)
                cmd.Parameters.AddWithValue("@DETCOSTOPROMEDIO", costo_promedio)
                cmd.Parameters.AddWithValue("@DETCOSTO", costo)
                cmd.Parameters.AddWithValue("@DETCANTIDADOTRA", cantidad)
                dr = cmd.ExecuteReader
                ' The batch always ends with a SELECT of a variable, so it returns one row.
                If dr.HasRows Then
                    dr.Read()
                    resultado = dr.Item("CONTADOR")
                End If

                dr.Close()
                cmd.Parameters.Clear()

                ' Only the shortage flag aborts. The message names the product, then the zero
                ' division throws, and the rollback also undoes this line's detail row and
                ' destination increase.
                If resultado = 1 Then
                    MsgBox("El Producto: " & detalles.Rows(i).Item("DESCRIPCION") & vbCrLf & "No tiene suficiente existencia, por lo tanto abandonará el proceso de transferencia " & vbCrLf & _
                           "Verifique e intente de vuelta..", MsgBoxStyle.Critical, "Modificar")
                    cociente = dividendo / divisor
                End If


            Next


            ' Card handling covers lines of the card line code, except the CargaExpres product.
            ' Each such line compares its new quantity with the stored one, takes one of three
            ' paths, and then rebuilds its number ranges.
            TotalCantidadTarjeta = 0
            For i As Integer = 0 To detalles.Rows.Count - 1

                ' Option Strict Off lets these comparisons of row values run late bound.
                If detalles.Rows(i).Item("CodLinea") = LineaTarjeta And detalles.Rows(i).Item("CodProducto") <> CargaExpres Then
                    'busco primero en el detalle de tpy por el producto

                    detTpy.DefaultView.RowFilter = "CODPRODUCTO = " & detalles.Rows(i).Item("CODPRODUCTO")

                    TotalCantidadTarjeta = detalles.Rows(i).Item("CANTIDAD")
                    If IsDBNull(TotalCantidadTarjeta) Then TotalCantidadTarjeta = 0 'si esta vacio, pongo que es un cero

                    ' detanterior still holds the stored lines, so filtering it by product yields
                    ' this line's old quantity.
                    detanterior.DefaultView.RowFilter = "CODPRODUCTO = " & detalles.Rows(i).Item("CODPRODUCTO")

                    numero_cabecera = ""

                    CantidadGeneral = 0
                    ' A product missing from the stored lines uses its new quantity as the old
                    ' one, so it always takes the equal path. This is also why the other two paths
                    ' can read the first filtered row without checking the count. Example: old 8
                    ' and new 8 takes the equal path, new 10 the larger path, and new 5 the
                    ' smaller path.
                    If detanterior.DefaultView.Count = 0 Then 'si no viene cargado, esta enviando sin serie, es otro tipo de producto
                        CantidadGeneral = TotalCantidadTarjeta
                    Else
                        CantidadGeneral = detanterior.DefaultView(0).Item("Cantidad")
                    End If

                    If TotalCantidadTarjeta = CantidadGeneral Then
                        'si mandó todas las tarjetas
                        HuboTpy = 0
                        resultado = 0
                        For q As Integer = 0 To detTpy.DefaultView.Count - 1
                            sql = ""
                            ' For each listed card, the batch checks whether it is available, with
                            ' state 0, for the product. If it is, the card gets a subdetail row,
                            ' is moved to the destination and stamped, and CONLOCO is 1. If it is
                            ' not, its stamp is cleared only when the destination changed, because
                            ' the two branch codes are compared as literals. If the card still
                            ' carries any transfer code afterwards, it gets a subdetail row
                            ' anyway. The SELECT returns the cards stamped with this transfer and
                            ' product, and the subdetail rows for them.
                            sql = " DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
                          " DECLARE @CODTPY NUMERIC(18) " & vbCrLf & _
                          " DECLARE @CODIGO NUMERIC(18) " & vbCrLf & _
                          " DECLARE @CODTRANSFERENCIA NUMERIC(18) " & vbCrLf & _
                          " DECLARE @CANTIDAD NUMERIC(18,0) " & vbCrLf & _
                          " DECLARE @CONTADOR NUMERIC(18,0) " & vbCrLf & _
                          " DECLARE @CONLOCO NUMERIC(18) " & vbCrLf & _
                          " SET @CONLOCO = 0 " & vbCrLf & _
                          " SET @CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf & _
                          " SET @CODPRODUCTO = @TPYCODPRODUCTO" & _
                          " SET @CANTIDAD = @TPYCANTIDAD" & _
                          " SET @CODTPY = @TPYCODTPY " & vbCrLf & _
                          " SET @CONTADOR = 0 " & vbCrLf & _
                          " SET @CONTADOR = (SELECT COUNT(*) FROM TPYSTOCK WHERE CODTPY = @CODTPY AND CODPRODUCTO = @CODPRODUCTO AND ESTADO = 0) " & vbCrLf & _
                          " IF @CONTADOR IS NULL OR @CONTADOR = 0  " & vbCrLf & _
                          " BEGIN " & vbCrLf & _
                          " SET @CONTADOR = 1 " & vbCrLf & _
                          " SET @CONLOCO = 0 " & vbCrLf & _
                          " UPDATE TPYSTOCK SET FECHAULTIMOMOV = GETDATE(), CODTRANSFERENCIA = NULL WHERE CODTPY = @CODTPY AND " & sucursaldestino & " <> " & sucursal_anterior & " " & vbCrLf & _
                          "        IF ISNULL((SELECT ISNULL(CODTRANSFERENCIA,0) FROM TPYSTOCK WHERE CODTPY = @CODTPY ),0) > 0 " & vbCrLf & _
                          "        BEGIN " & vbCrLf & _
                          "            INSERT INTO TRANSFERENCIASUBDETALLE VALUES(@CODTRANSFERENCIA, @CODPRODUCTO,@CODTPY, NULL,NULL,GETDATE()) " & vbCrLf & _
                          "        END " & vbCrLf & _
                          " END " & vbCrLf & _
                          " ELSE " & vbCrLf & _
                          " BEGIN " & vbCrLf & _
                          " SET @CONLOCO =  1 " & vbCrLf & _
                          " INSERT INTO TRANSFERENCIASUBDETALLE VALUES(@CODTRANSFERENCIA, @CODPRODUCTO,@CODTPY, NULL,NULL,GETDATE()) " & vbCrLf & _
                          " UPDATE TPYSTOCK SET CODSUCURSAL = " & sucursaldestino & " , FECHAULTIMOMOV = GETDATE(), CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                          " WHERE CODTPY = @CODTPY AND ESTADO = 0 AND CODPRODUCTO = @CODPRODUCTO  " & vbCrLf & _
                          " END " & vbCrLf & _
                          " SELECT @CONLOCO AS CONLOCO, @CONTADOR AS CONTADOR,  (SELECT COUNT(*) FROM TPYSTOCK WHERE CODTRANSFERENCIA = @CODTRANSFERENCIA AND CODPRODUCTO = @CODPRODUCTO)  AS CANTIDADTPY,  " & vbCrLf & _
                          " (SELECT COUNT(*) FROM TRANSFERENCIASUBDETALLE WHERE CODTRANSFERENCIA = @CODTRANSFERENCIA AND CODPRODUCTO = @CODPRODUCTO)  AS CANTIDADSUB "

                            cmd.CommandText = sql
                            cmd.CommandTimeout = 30000
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@TPYCODPRODUCTO", detTpy.DefaultView(q).Item("CodProducto"))
                            cmd.Parameters.AddWithValue("@TPYCANTIDAD", detTpy.DefaultView(q).Item("Cantidad"))
                            cmd.Parameters.AddWithValue("@TPYCODTPY", detTpy.DefaultView(q).Item("CODTPY"))
                            dr = cmd.ExecuteReader
                            If dr.HasRows Then
                                dr.Read()
                                ' HuboTpy adds up the newly moved cards. resultado and
                                ' CantidadTarjetasSerie keep only the last card's values, which
                                ' already cover the whole product because they are table counts.
                                HuboTpy += dr.Item("CONLOCO")
                                resultado = dr.Item("CANTIDADSUB")
                                CantidadTarjetasSerie = dr.Item("CANTIDADTPY")

                                dr.Close()
                            End If
                            cmd.Parameters.Clear()
                        Next

                        ' Both counts must equal the requested quantity. Example: 10 requested and
                        ' 10 cards attached gives 10 subdetail rows and 10 stamped cards, so the
                        ' check passes. With no card rows for the product, resultado stays 0, so
                        ' any nonzero quantity aborts.
                        If resultado <> TotalCantidadTarjeta Or CantidadTarjetasSerie <> TotalCantidadTarjeta Then
                            'la cantidad almacenada no es la ingresada
                            MsgBox("La cantidad de tpy no corresponde a la cantidad ingresada." & vbCrLf & _
                                   "La cantidad encontrada de tarjetas es de " & CantidadTarjetasSerie & " unidades, por lo tanto abandonará el proceso de transferencia " & vbCrLf & _
                                   "Verifique e intente de vuelta.." _
                                    , MsgBoxStyle.Critical, "Modificar")
                            cociente = dividendo / divisor
                        End If

                    ElseIf TotalCantidadTarjeta > detanterior.DefaultView(0).Item("Cantidad") Then  'si mandó más

                        'Controlo si los tpys ya se habian cargado anteriormente

                        'filtro por la sucursal anterior
                        'ingreso al detalle de subtpy, reviso si la detalla anteriormente 
                        '  ENCUENTRO A ALGUNO : lo cambio de sucursal y lo sumo  a lo que pide
                        ' NO lo encuentro: no hay problema

                        HuboTpy = 0
                        ' Larger path: each listed card gets a subdetail row. An available card is
                        ' also moved, stamped and counted in HuboTpy. A card that is not available
                        ' keeps its current branch and stamp.
                        resultado = 0

                        For q As Integer = 0 To detTpy.DefaultView.Count - 1
                            sql = ""
                            sql = " DECLARE @CODPRODUCTO NUMERIC(18) " & vbCrLf & _
                            " DECLARE @CODTPY NUMERIC(18) " & vbCrLf & _
                            " DECLARE @CODIGO NUMERIC(18) " & vbCrLf & _
                            " DECLARE @CODTRANSFERENCIA NUMERIC(18) " & vbCrLf & _
                            " DECLARE @CANTIDAD NUMERIC(18,0) " & vbCrLf & _
                            " DECLARE @CONTADOR NUMERIC(18,0) " & vbCrLf & _
                            " DECLARE @CONLOCO NUMERIC(18) " & vbCrLf & _
                            " SET @CONLOCO = 0 " & vbCrLf & _
                            " SET @CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf & _
                            " SET @CODPRODUCTO = @TPYCODPRODUCTO" & _
                            " SET @CANTIDAD = @TPYCANTIDAD" & _
                            " SET @CODTPY = @TPYCODTPY " & vbCrLf & _
                            " SET @CONTADOR = 0 " & vbCrLf & _
                            " SET @CANTIDAD = 0 " & vbCrLf & _
                            " SET @CONTADOR = (SELECT COUNT(*) FROM TPYSTOCK WHERE CODTPY = @CODTPY AND CODPRODUCTO = @CODPRODUCTO AND ESTADO = 0) " & vbCrLf & _
                            " IF @CONTADOR IS NULL OR @CONTADOR = 0 " & vbCrLf & _
                            " BEGIN " & vbCrLf & _
                            " SET @CANTIDAD = 1 " & vbCrLf & _
                            " INSERT INTO TRANSFERENCIASUBDETALLE VALUES(@CODTRANSFERENCIA, @CODPRODUCTO,@CODTPY, NULL,NULL,GETDATE()) " & vbCrLf & _
                            " END " & vbCrLf & _
                            " ELSE " & vbCrLf & _
                            " BEGIN " & vbCrLf & _
                            " SET @CONLOCO = 1 " & vbCrLf & _
                            " INSERT INTO TRANSFERENCIASUBDETALLE VALUES(@CODTRANSFERENCIA, @CODPRODUCTO,@CODTPY, NULL,NULL,GETDATE()) " & vbCrLf & _
                            " UPDATE TPYSTOCK SET CODSUCURSAL = " & sucursaldestino & " , FECHAULTIMOMOV = GETDATE(), CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                            " WHERE CODTPY = @CODTPY AND ESTADO = 0 AND CODPRODUCTO = @CODPRODUCTO " & vbCrLf & _
                            " END " & vbCrLf & _
                            " SELECT @CONLOCO AS CONLOCO, @CONTADOR AS CONTADOR, @CANTIDAD AS CANTIDAD, (SELECT COUNT(*) FROM TPYSTOCK WHERE CODTRANSFERENCIA = @CODTRANSFERENCIA AND CODPRODUCTO = @CODPRODUCTO)  AS CANTIDADTPY,  " & vbCrLf & _
                            " (SELECT COUNT(*) FROM TRANSFERENCIASUBDETALLE WHERE CODTRANSFERENCIA = @CODTRANSFERENCIA AND CODPRODUCTO = @CODPRODUCTO)  AS CANTIDADSUB "

                            cmd.CommandText = sql
                            cmd.CommandTimeout = 30000
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@TPYCODPRODUCTO", detTpy.DefaultView(q).Item("CodProducto"))
                            cmd.Parameters.AddWithValue("@TPYCANTIDAD", detTpy.DefaultView(q).Item("Cantidad"))
                            cmd.Parameters.AddWithValue("@TPYCODTPY", detTpy.DefaultView(q).Item("CODTPY"))
                            dr = cmd.ExecuteReader
                            If dr.HasRows Then
                                dr.Read()
                                HuboTpy += dr.Item("CONLOCO")
                                resultado = dr.Item("CANTIDADSUB")
                                CantidadTarjetasSerie = dr.Item("CANTIDADTPY")
                                dr.Close()
                            End If
                            cmd.Parameters.Clear()
                        Next

                        ' Besides the count checks, at least one card must have been newly moved.
                        ' A larger quantity made up only of cards already attached therefore
                        ' aborts.
                        If HuboTpy = 0 Or resultado <> TotalCantidadTarjeta Or CantidadTarjetasSerie <> TotalCantidadTarjeta Then
                            'la cantidad almacenada no es la ingresada
                            MsgBox("La cantidad de tpy no corresponde a la cantidad ingresada." & vbCrLf & _
                                   "La cantidad encontrada de tarjetas es de " & CantidadTarjetasSerie & " unidades, por lo tanto abandonará el proceso de transferencia " & vbCrLf & _
                                   "Verifique e intente de vuelta.." _
                                    , MsgBoxStyle.Critical, "Modificar")
                            cociente = dividendo / divisor
                        End If


                    ElseIf TotalCantidadTarjeta < detanterior.DefaultView(0).Item("Cantidad") Then
                        'si mandó menos
                        'Controlo si los NUMPTY pertenecen a los seriados anteriores
                        HuboTpy = 0
                        ' Smaller path: each old card is first returned or kept, then cards are
                        ' attached again by the number ranges in dettarjeta.
                        resultado = 0

                        'Primero, borro todo el detalle de los esn si no son iguales los pendientes con enviados
                        'luego insertar el detalle con la cantidad restante

                        Dim copiaSubdetalleTpy As DataTable = dtSubdetalleTpy.Copy()

                        ' Iterates a copy of the old card subdetails that were read before the
                        ' delete.
                        For k As Integer = 0 To copiaSubdetalleTpy.Rows.Count - 1

                            dettarjeta.DefaultView.RowFilter = "DESDECODIGO >=  " & copiaSubdetalleTpy.Rows(k).Item("NUMTPY") & " AND HASTACODIGO <= " & copiaSubdetalleTpy.Rows(k).Item("NUMTPY")
                            ' With no matching range row, the card goes back to the origin and
                            ' loses its stamp, but only while its state is 0.
                            If dettarjeta.DefaultView.Count = 0 Then 'no existe en el detalle nuevo => no ingresado, se borra

                                sql = ""
                                sql = " UPDATE TPYSTOCK SET CODSUCURSAL = " & sucursalorigen & " , FECHAULTIMOMOV = GETDATE(), CODTRANSFERENCIA = NULL " & vbCrLf & _
                                      " WHERE CODTPY = " & copiaSubdetalleTpy.Rows(k).Item("CODTPY") & " AND ESTADO = 0 "
                                cmd.CommandText = sql
                                cmd.CommandTimeout = 15000
                                cmd.ExecuteNonQuery()

                            End If

                            ' Clearing the filter lets the range loop below, and later passes, see
                            ' every range row.
                            dettarjeta.DefaultView.RowFilter = ""

                            ' A card in state 1 gets its subdetail row back, so it still counts in
                            ' the subdetail total for this product.
                            If copiaSubdetalleTpy.Rows(k).Item("ESTADO") = 1 Then
                                sql = ""
                                sql = " INSERT INTO TRANSFERENCIASUBDETALLE  " & vbCrLf & _
                                                      " VALUES(" & cod_transferencia & "," & copiaSubdetalleTpy.Rows(k).Item("CODPRODUCTO") & "," _
                                                      & copiaSubdetalleTpy.Rows(k).Item("CODTPY") & ", NULL, NULL, GETDATE())"
                                cmd.CommandText = sql
                                cmd.CommandTimeout = 15000
                                cmd.ExecuteNonQuery()

                            End If
                        Next

                        For j As Integer = 0 To dettarjeta.Rows.Count - 1
                            ' For each range, the batch counts available cards of the product in
                            ' the origin whose number lies between the range ends. When that count
                            ' equals the range quantity, every matching card in the origin gets a
                            ' subdetail row whatever its state, and the available ones are moved
                            ' and stamped. Otherwise nothing is written and CONLOCO is 1. Example:
                            ' a range from 100 to 109 with quantity 10 needs all ten numbers
                            ' available in the origin.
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
                            " SET @CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf & _
                            " SET @RANGO1 = @DESDECODIGO" & vbCrLf & _
                            " SET @RANGO2 = @HASTACODIGO" & vbCrLf & _
                            " SET @CODPRODUCTO = @TARCODPRODUCTO" & _
                            " SET @CANTIDAD = @TARCANTIDAD" & _
                            " SET @CONTADOR = 0 " & vbCrLf & _
                            " SET @CONTADOR = (SELECT COUNT(*) FROM TPYSTOCK WHERE NUMPTY BETWEEN @RANGO1 AND @RANGO2 " & vbCrLf & _
                            " AND CODPRODUCTO = @CODPRODUCTO AND ESTADO = 0 " & vbCrLf & _
                            " AND CODSUCURSAL = " & sucursalorigen & ") " & vbCrLf & _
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
                            " AND CODPRODUCTO = @CODPRODUCTO /* AND ESTADO = 0 */  " & vbCrLf & _
                            " AND CODSUCURSAL = " & sucursalorigen & " " & vbCrLf & _
                            " UPDATE TPYSTOCK SET CODSUCURSAL = " & sucursaldestino & " , FECHAULTIMOMOV = GETDATE(), CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                            " WHERE NUMPTY BETWEEN @RANGO1 AND @RANGO2 " & vbCrLf & _
                            " AND CODPRODUCTO = @CODPRODUCTO AND ESTADO = 0 " & vbCrLf & _
                            " AND CODSUCURSAL = " & sucursalorigen & " " & vbCrLf & _
                            " END " & vbCrLf & _
                            " END " & vbCrLf & _
                            " SELECT @CONLOCO AS CONLOCO, @CONTADOR AS CONTADOR,  " & vbCrLf & _
                            " (SELECT COUNT(*) FROM TPYSTOCK WHERE CODTRANSFERENCIA = @CODTRANSFERENCIA AND CODPRODUCTO = @CODPRODUCTO)  AS CANTIDADTPY,  " & vbCrLf & _
                            " (SELECT COUNT(*) FROM TRANSFERENCIASUBDETALLE WHERE CODTRANSFERENCIA = @CODTRANSFERENCIA AND CODPRODUCTO = @CODPRODUCTO)  AS CANTIDADSUB "

                            cmd.CommandText = sql
                            cmd.CommandTimeout = 30000
                            cmd.Parameters.Clear()
                            ' The range ends go as text; product and quantity go as read from the
                            ' range row.
                            cmd.Parameters.AddWithValue("@DESDECODIGO", dettarjeta.Rows(j).Item("DesdeCodigo").ToString())
                            cmd.Parameters.AddWithValue("@HASTACODIGO", dettarjeta.Rows(j).Item("HastaCodigo").ToString())
                            cmd.Parameters.AddWithValue("@TARCODPRODUCTO", dettarjeta.Rows(j).Item("CodProducto"))
                            cmd.Parameters.AddWithValue("@TARCANTIDAD", dettarjeta.Rows(j).Item("Cantidad"))
                            dr = cmd.ExecuteReader()
                            If dr.HasRows Then
                                dr.Read()
                                ' HuboTpy keeps only the last range's flag and is not checked on
                                ' this path; the two counts are again totals for the product.
                                HuboTpy = dr.Item("CONLOCO")
                                resultado = dr.Item("CANTIDADSUB")
                                CantidadTarjetasSerie = dr.Item("CANTIDADTPY")

                                dr.Close()

                            End If
                            cmd.Parameters.Clear()


                        Next

                        ' The totals, which include kept state-1 cards and cards attached by
                        ' range, must both equal the new quantity.
                        If resultado <> TotalCantidadTarjeta Or CantidadTarjetasSerie <> TotalCantidadTarjeta Then
                            'la cantidad almacenada no es la ingresada
                            MsgBox("La cantidad de tpy no corresponde a la cantidad ingresada." & vbCrLf & _
                                   "La cantidad encontrada de tarjetas es de " & CantidadTarjetasSerie & " unidades, por lo tanto abandonará el proceso de transferencia " & vbCrLf & _
                                   "Verifique e intente de vuelta.." _
                                    , MsgBoxStyle.Critical, "Modificar")
                            cociente = dividendo / divisor
                        End If

                    End If

                    '***AGREGO EL DETALLE DE RANGOS****
                    ' The ranges are rebuilt from the cards of this line's product that carry the
                    ' transfer; a product with none gets no range.
                    sql = ""
                    sql = " DECLARE @CODRANGO NUMERIC(25), @CODIGO NUMERIC(25), @NUMERO NUMERIC(25) " & vbCrLf & _
                            " DECLARE @INICIO NUMERIC(25), @FIN NUMERIC(25), @INICION NUMERIC(25) " & vbCrLf & _
                            " DECLARE  @I INT " & vbCrLf & _
                            " SET @I = 0 " & vbCrLf & _
                            " DECLARE @DETALLE TABLE(INICIO NUMERIC(25), FIN NUMERIC(25), CANTIDAD NUMERIC(25)) " & vbCrLf & _
                            " DECLARE CURSOR_CABECERA CURSOR STATIC FOR " & vbCrLf & _
                            " SELECT NUMPTY FROM TPYSTOCK WHERE CODTRANSFERENCIA =  " & cod_transferencia & " AND CODPRODUCTO = @RANGOCODPRODUCTO " & vbCrLf & _
                            " ORDER BY CAST(NUMPTY AS NUMERIC) " & vbCrLf & _
                            " OPEN CURSOR_CABECERA " & vbCrLf & _
                            " FETCH NEXT FROM CURSOR_CABECERA INTO @NUMERO " & vbCrLf & _
                            " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                            " BEGIN " & vbCrLf & _
                            " IF @I = 0 " & vbCrLf & _
                            " BEGIN " & vbCrLf & _
                            " SET @INICIO" & vbTab & " = @NUMERO " & vbCrLf & _
                            " SET @INICION = @NUMERO " & vbCrLf & _
                            " SET @FIN = @NUMERO " & vbCrLf & _
                            " SET @I = @I + 1 " & vbCrLf & _
                            " END " & vbCrLf & _
                            " ELSE " & vbCrLf & _
                            " BEGIN " & vbCrLf & _
                            " SET @INICIO" & vbTab & " = @INICIO + 1 " & vbCrLf & _
                            " IF NOT @INICIO = @NUMERO " & vbCrLf & _
                            " BEGIN " & vbCrLf & _
                            " INSERT INTO @DETALLE VALUES(@INICION, @FIN, @I) " & vbCrLf & _
                            " SET @INICIO = @NUMERO " & vbCrLf & _
                            " SET @INICION = @NUMERO " & vbCrLf & _
                            " SET @FIN = @NUMERO " & vbCrLf & _
                            " SET @I = 0 " & vbCrLf & _
                            " END " & vbCrLf & _
                            " BEGIN " & vbCrLf & _
                            " SET @I = @I + 1 " & vbCrLf & _
                            " SET @FIN = @NUMERO " & vbCrLf & _
                            " END " & vbCrLf & _
                            " END " & vbCrLf & _
                            " FETCH NEXT FROM CURSOR_CABECERA INTO @NUMERO " & vbCrLf & _
                            " END " & vbCrLf & _
                            " IF @I > 0 INSERT INTO @DETALLE VALUES(@INICION, @FIN, @I) " & vbCrLf & _
                            " CLOSE CURSOR_CABECERA " & vbCrLf & _
                            " DEALLOCATE CURSOR_CABECERA " & vbCrLf & _
                            " SELECT *  FROM @DETALLE "

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@RANGOCODPRODUCTO", detalles.Rows(i).Item("CODPRODUCTO"))
                    da = New SqlDataAdapter(cmd)
                    ' dt gets one row per run, with INICIO, FIN and CANTIDAD. With no stamped
                    ' cards it is empty and no range is written.
                    Dim dt As New DataTable
                    da.Fill(dt)

                    For j As Integer = 0 To dt.Rows.Count - 1
                        sql = ""
                        ' New range keys are MAX(CODRANGO) + 1, read under lock inside this
                        ' transaction one row at a time.
                        sql = "DECLARE @CODIGO NUMERIC(25)  " & vbCrLf & _
                              "SET @CODIGO = (SELECT MAX(CODRANGO) + 1 FROM TRANSFERENCIASDETALLERANGOS WITH (UPDLOCK, HOLDLOCK)) " & vbCrLf & _
                              "INSERT INTO TRANSFERENCIASDETALLERANGOS " & vbCrLf & _
                              "VALUES(@CODIGO, " & cod_transferencia & ",@RANGOCODPRODUCTO, @RANGOINICIO, " & _
                              "@RANGOFIN, @RANGOCANTIDAD) "
                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@RANGOCODPRODUCTO", detalles.Rows(i).Item("CODPRODUCTO"))
                        ' Start and end go as text, and the run length as read.
                        cmd.Parameters.AddWithValue("@RANGOINICIO", dt.Rows(j).Item("INICIO").ToString())
                        cmd.Parameters.AddWithValue("@RANGOFIN", dt.Rows(j).Item("FIN").ToString())
                        cmd.Parameters.AddWithValue("@RANGOCANTIDAD", dt.Rows(j).Item("CANTIDAD"))
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    Next

                End If


                ' Filters are reset after every detail line, card line or not, so each pass and
                ' the code after the loop see all rows.
                detTpy.DefaultView.RowFilter = ""
                detanterior.DefaultView.RowFilter = ""
            Next


            ' Old devices that are no longer in detEsn go back to the origin and lose the transfer
            ' stamp, but only while in state 0.
            For q As Integer = 0 To dtSubdetalleEsn.Rows.Count - 1
                ' The filter compares CodDsn with the stored device code as a number.
                detEsn.DefaultView.RowFilter = "CodDsn =  " & dtSubdetalleEsn.Rows(q).Item("CODEQUIPO")
                If detEsn.DefaultView.Count = 0 Then 'no existe en el detalle nuevo => no ingresado, se borra

                    sql = ""
                    sql = " UPDATE EQUIPOSSTOCK SET CODSUCURSAL = " & sucursalorigen & " , FECHAULTIMOMOV = GETDATE(), CODTRANSFERENCIA = NULL " & vbCrLf & _
                          " WHERE CODEQUIPO = " & dtSubdetalleEsn.Rows(q).Item("CODEQUIPO") & " AND ESTADO = 0 "
                    cmd.CommandText = sql
                    cmd.CommandTimeout = 15000
                    cmd.ExecuteNonQuery()

                End If
                detEsn.DefaultView.RowFilter = ""
            Next

            HuboTpy = 0
            'Creando serie de equipos
            For j As Integer = 0 To detEsn.Rows.Count - 1
                ' Chooses where a listed device must be found available: the origin when the
                ' destination is unchanged, otherwise the stored destination. A device found there
                ' gets a subdetail row and is moved and stamped; otherwise only the subdetail row
                ' is written. CANTIDAD counts every device stamped with this transfer.
                If sucursal_anterior = sucursaldestino Then
                    sql = ""
                    sql = "DECLARE @COD NUMERIC(25) " & vbCrLf & _
                            "DECLARE @CODIGO NUMERIC(25) " & vbCrLf & _
                             "IF EXISTS(SELECT CODEQUIPO FROM EQUIPOSSTOCK WHERE CODEQUIPO = @ESNCODDSN AND ESTADO = 0 AND CODSUCURSAL = " & sucursalorigen & " )" & vbCrLf & _
                            "BEGIN " & vbCrLf & _
                            " INSERT INTO TRANSFERENCIASUBDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & vbCrLf & _
                            " VALUES(" & cod_transferencia & ",@ESNCODPRODUCTO" & _
                            ",NULL,@ESNCODDSN,NULL,GETDATE())" & vbCrLf & _
                            " UPDATE EQUIPOSSTOCK SET CODTRANSFERENCIA = " & cod_transferencia & ", FECHAULTIMOMOV = GETDATE(), CODSUCURSAL = " & sucursaldestino & " " & vbCrLf & _
                            " WHERE CODEQUIPO = @ESNCODDSN " & vbCrLf & _
                            "SET @CODIGO = 0 " & vbCrLf & _
                            "SET @CODIGO = (SELECT ISNULL(CODEQUIPO,0) FROM EQUIPOSSTOCK WHERE CODTRANSFERENCIA = " & cod_transferencia & " AND CODSUCURSAL = " & sucursaldestino & " AND CODEQUIPO = @ESNCODDSN) " & vbCrLf & _
                            "END " & vbCrLf & _
                            "ELSE " & vbCrLf & _
                            "BEGIN " & vbCrLf & _
                            " INSERT INTO TRANSFERENCIASUBDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & vbCrLf & _
                            " VALUES(" & cod_transferencia & ",@ESNCODPRODUCTO" & _
                            ",NULL,@ESNCODDSN,NULL,GETDATE())" & vbCrLf & _
                            "SET @CODIGO = @CODIGO + 1 " & vbCrLf & _
                            "END " & vbCrLf & _
                            "SELECT @CODIGO AS CODIGO, (SELECT COUNT(*) FROM EQUIPOSSTOCK WHERE CODTRANSFERENCIA = " & cod_transferencia & ")  AS CANTIDAD  "

                Else
                    sql = ""
                    sql = "DECLARE @COD NUMERIC(25) " & vbCrLf & _
                            "DECLARE @CODIGO NUMERIC(25) " & vbCrLf & _
                            "IF EXISTS(SELECT CODEQUIPO FROM EQUIPOSSTOCK WHERE CODEQUIPO = @ESNCODDSN AND ESTADO = 0 AND CODSUCURSAL = " & sucursal_anterior & " )" & vbCrLf & _
                            "BEGIN " & vbCrLf & _
                            " INSERT INTO TRANSFERENCIASUBDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & vbCrLf & _
                            " VALUES(" & cod_transferencia & ",@ESNCODPRODUCTO" & _
                            ",NULL,@ESNCODDSN,NULL,GETDATE())" & vbCrLf & _
                            " UPDATE EQUIPOSSTOCK SET CODTRANSFERENCIA = " & cod_transferencia & ", FECHAULTIMOMOV = GETDATE(), CODSUCURSAL = " & sucursaldestino & " " & vbCrLf & _
                            " WHERE CODEQUIPO = @ESNCODDSN " & vbCrLf & _
                            "SET @CODIGO = 0 " & vbCrLf & _
                            "SET @CODIGO = (SELECT ISNULL(CODEQUIPO,0) FROM EQUIPOSSTOCK WHERE CODTRANSFERENCIA = " & cod_transferencia & " AND CODSUCURSAL = " & sucursaldestino & " AND CODEQUIPO = @ESNCODDSN) " & vbCrLf & _
                            "END " & vbCrLf & _
                            "ELSE " & vbCrLf & _
                            "BEGIN " & vbCrLf & _
                            " INSERT INTO TRANSFERENCIASUBDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & vbCrLf & _
                            " VALUES(" & cod_transferencia & ",@ESNCODPRODUCTO" & _
                            ",NULL,@ESNCODDSN,NULL,GETDATE())" & vbCrLf & _
                            "SET @CODIGO = @CODIGO + 1 " & vbCrLf & _
                            "END " & vbCrLf & _
                            "SELECT @CODIGO AS CODIGO, (SELECT COUNT(*) FROM EQUIPOSSTOCK WHERE CODTRANSFERENCIA = " & cod_transferencia & ")  AS CANTIDAD  "
                End If
                ' Device code and product come from the listed row; either batch always returns
                ' one row.
                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ESNCODDSN", detEsn.Rows(j).Item("CodDsn"))
                cmd.Parameters.AddWithValue("@ESNCODPRODUCTO", detEsn.Rows(j).Item("CodProducto"))
                dr = cmd.ExecuteReader
                HuboTpy = 0

                If dr.HasRows Then
                    dr.Read()
                    ' HuboTpy is overwritten for each device, so after the loop it holds the count
                    ' of all the devices of this transfer, whatever their product.
                    HuboTpy = dr.Item("CANTIDAD")
                    dr.Close()
                End If
                cmd.Parameters.Clear()
            Next

            'Faltan equipos, o inserto por primera vez (Comienzo)

            CantidadGeneral = 0
            ' Adds up the requested quantities of the device lines. Example: lines of 3 and 2
            ' devices give 5, which must equal the devices stamped with this transfer.
            For j As Integer = 0 To detalles.Rows.Count - 1
                If detalles.Rows(j).Item("CodLinea") = LineaEquipos Then
                    CantidadGeneral = CantidadGeneral + detalles.Rows(j).Item("CANTIDAD")
                End If
            Next

            ' Runs only when no device list came in. If detEquipoModificacion has exactly as many
            ' rows as requested units, each device gets a subdetail row and is moved and stamped,
            ' whatever its branch or state.
            If detEsn.Rows.Count = 0 Then 'o no esta creado aún
                'Inserto

                If CantidadGeneral = detEquipoModificacion.Rows.Count Then
                    For j As Integer = 0 To detEquipoModificacion.Rows.Count - 1
                        sql = ""
                        sql = "DECLARE @CODPRODUCTO NUMERIC(18), @CANTIDADES NUMERIC(25) " & vbCrLf & _
                              " DECLARE @CODTRANSFERENCIA NUMERIC(18) " & vbCrLf & _
                              " SET @CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf & _
                              " SET @CODPRODUCTO = @EQCODPRODUCTO" & _
                              " INSERT INTO TRANSFERENCIASUBDETALLE VALUES (@CODTRANSFERENCIA, @CODPRODUCTO, NULL,@EQCODDSN, NULL, GETDATE()) " & vbCrLf & _
                              " UPDATE EQUIPOSSTOCK SET CODTRANSFERENCIA = " & cod_transferencia & ", FECHAULTIMOMOV = GETDATE(), CODSUCURSAL = " & sucursaldestino & " " & vbCrLf & _
                              " WHERE CODEQUIPO = @EQCODDSN " & vbCrLf & _
                              " SET @CANTIDADES = (SELECT COUNT(*) FROM EQUIPOSSTOCK WHERE CODTRANSFERENCIA = " & cod_transferencia & ") " & vbCrLf & _
                              " SELECT @CANTIDADES AS CANTIDADES "
                        cmd.CommandText = sql
                        cmd.CommandTimeout = 30000
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@EQCODPRODUCTO", detEquipoModificacion.Rows(j).Item("CodProducto"))
                        cmd.Parameters.AddWithValue("@EQCODDSN", detEquipoModificacion.Rows(j).Item("CodDsn"))
                        dr = cmd.ExecuteReader
                        HuboTpy = 0

                        If dr.HasRows Then
                            dr.Read()
                            ' As on the listed path, HuboTpy ends as the total number of devices
                            ' stamped with this transfer.
                            HuboTpy = dr.Item("CANTIDADES")
                            dr.Close()
                        End If
                        cmd.Parameters.Clear()

                    Next

                End If

            End If

            ' Passes when the stamped count equals the requested units. With no device lines and
            ' no devices, both are 0. With no list and a row count that differs, HuboTpy stays 0,
            ' so any nonzero request aborts.
            If CantidadGeneral <> HuboTpy Then
                MsgBox("El ESN, no fue actualizado en la Cantidad Indicada, por lo tanto abandonará el proceso de Transferencia. " & vbCrLf & _
                       "Verifique e intente de vuelta..", MsgBoxStyle.Critical, "Modificar")
                cociente = dividendo / divisor
            End If

            'Inserto las SIMCARDS

            For j As Integer = 0 To detSimcard.Rows.Count - 1
                sql = ""
                ' Each SIM card must be available in the stored destination branch. If found, it
                ' gets a subdetail row, is moved to the new destination and stamped, and CODIGO
                ' returns its code. If not found, CODIGO is 0 and nothing is written.
                sql = "DECLARE @COD NUMERIC(25) " & vbCrLf & _
                      "DECLARE @CODIGO NUMERIC(25) " & vbCrLf & _
                     "IF EXISTS(SELECT CODSIMCARD FROM SIMCCARDSTOCK WHERE CODSIMCARD = @SIMCODSIMCARD AND ESTADO = 0 AND CODSUCURSAL = " & sucursal_anterior & "  )" & vbCrLf & _
                            "BEGIN " & vbCrLf & _
                      " INSERT INTO TRANSFERENCIASUBDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & vbCrLf & _
                      " VALUES(" & cod_transferencia & ",@SIMCODPRODUCTO" & _
                      ",NULL,NULL,@SIMCODSIMCARD,GETDATE()) " & vbCrLf & _
                      " UPDATE SIMCCARDSTOCK SET CODTRANSFERENCIA = " & cod_transferencia & ", FECHAULTIMOMOV = GETDATE(), CODSUCURSAL = " & sucursaldestino & " " & vbCrLf & _
                      " WHERE CODSIMCARD = @SIMCODSIMCARD " & vbCrLf & _
                      "SET @CODIGO = 0  " & vbCrLf & _
                      "SET @CODIGO = (SELECT ISNULL(CODSIMCARD,0) FROM SIMCCARDSTOCK WHERE CODTRANSFERENCIA  = " & cod_transferencia & " AND CODSUCURSAL = " & sucursaldestino & " AND CODSIMCARD = @SIMCODSIMCARD) " & vbCrLf & _
                      "END " & vbCrLf & _
                      "ELSE " & vbCrLf & _
                      "BEGIN " & vbCrLf & _
                      "SET @CODIGO = 0 " & vbCrLf & _
                      "END " & vbCrLf & _
                      "SELECT @CODIGO AS CODIGO "

                cmd.CommandText = sql
                cmd.CommandTimeout = 15000
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@SIMCODSIMCARD", detSimcard.Rows(j).Item("CodSimcard"))
                cmd.Parameters.AddWithValue("@SIMCODPRODUCTO", detSimcard.Rows(j).Item("CodProducto"))
                dr = cmd.ExecuteReader
                HuboTpy = 0

                If dr.HasRows Then
                    dr.Read()
                    ' Holds the returned SIM card code, or 0 when the card was not found.
                    HuboTpy = dr.Item("CODIGO")
                    dr.Close()
                End If
                cmd.Parameters.Clear()

                ' A zero code aborts, and the message names the SIM card number.
                If HuboTpy = 0 Then
                    MsgBox("El Simcard Nº " & detSimcard.Rows(j).Item("NUMSIMCARD") & " no fue actualizado, por lo tanto abandonará el proceso de Transferencia. " & vbCrLf & _
                           "Verifique e intente de vuelta..", MsgBoxStyle.Critical, "Modificar")
                    cociente = dividendo / divisor
                End If

            Next

            '*************AUDITORIA INICIO******************

            auditoria.InsertarMovimiento("Transferencia", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", sucursalorigen, codigo_empresa), _
            funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, _
                                      codigo_empresa) & "  ", _
        numero_transferencia, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, _
        cotizacion2, fecha_transferencia, _
        Now.ToShortDateString(), "SUCURSAL DESTINO " & funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", _
                                                                                 "CODSUCURSAL", sucursaldestino, codigo_empresa), _
        totalcosto, detalles.Rows.Count, 0, 1, 0, codigo_usuario, codigo_empresa, cmd)


            'SUCURSAL DESTINO es igual que el TIPO DE OPERACION
            '*************AUDITORIA FIN******************
            myTrans.Commit()
            ' Reached only after every check passed. The audit call runs before the commit and
            ' receives cmd, which is bound to the transaction. The Finally still closes the
            ' connection after this return.
            Return True

        Catch ex As Exception
            Try
                ' Any exception, including the division by zero used to abort, ends here. The
                ' rollback undoes every stock, serial and detail change. If the rollback itself
                ' throws, the result is still False.
                myTrans.Rollback("ModificarTransferencias")
            Catch exe As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Closes the shared connection on every path, after a commit or a rollback.
            ser.Cerrar(sqlc)
        End Try
    End Function

End Class
