' Reads stock transfers between branches from SQL Server and rewrites them, keeping per-branch
' product stock in step, through the connection, command, adapter and SQL text held as fields of
' the class. Modificar reads the stored detail lines inside a transaction. It then builds one
' batch that undoes their stock movements, deletes and reinserts the detail lines, updates the
' header and applies the new movements, and sends it in a single call. The query methods open the
' connection, then either fill a DataTable or hand back an open reader. Each call overwrites the
' sql text, command text and adapter left by the previous one.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Funcion
Imports BD

Partial Public Class Transferencias

    ''' <summary>
    ''' Funcion: Modificar Stock de productos
    ''' Creado: 02/09/2015
    ''' Modificado: 09/09/2015
    ''' Observacion: Metodo que sirve para modificar la transferencia
    ''' y actualizar el stock de las sucursales de origen y destino
    ''' </summary>
    Public Function Modificar(ByVal cod_transferencia As Long, ByVal codigo_moneda As Long, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal sucursalorigen As Integer, ByVal sucursaldestino As Integer, ByVal codigo_comprobante As Integer, ByVal numero_transferencia As String, ByVal fecha_transferencia As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal totalcosto As String, ByVal detalles As DataTable) As Boolean


        ' Holds the detail lines as stored before this change, joined with the header's branch
        ' columns, so the old movements are undone against the branches they really used and not
        ' the new ones passed in.
        Dim dtDetalleAnterior As New DataTable("detanterior")


        ser.Abrir(sqlc)
        ' The read below and the final batch both run in this transaction, and it is committed
        ' only after the whole batch succeeds, so a failing statement leaves detail and stock as
        ' they were.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarTransferencias")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans


        Try
            Dim existe As Integer

            sql = ""
            sql = "SELECT AD.CODTRANSFERENCIA AS CODTRANSFERENCIA, AD.CODPRODUCTO AS CODPRODUCTO, " & vbCrLf & _
            "AD.CANTIDADTRANFERENCIA AS CANTIDAD, " & vbCrLf & _
            "A.CODSUCURSAL AS SUCURSALORIGEN, A.SUCURSALDESTINO AS SUCURSALDESTINO " & vbCrLf & _
            "FROM TRANSFERENCIASDETALLE AD, TRANFERENCIA A WHERE AD.CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf & _
            "AND AD.CODTRANSFERENCIA = A.CODTRANSFERENCIA"
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalleAnterior)

            sql = ""
            ' Removes parameters left on the shared command by an earlier call, so the batch below
            ' binds only its own.
            cmd.Parameters.Clear()
            ' Undoes each stored line f by adding its quantity back to the origin branch and
            ' subtracting it from the destination; a stored line that moved 5 units from branch 1
            ' to branch 2 gives +5 at branch 1 and -5 at branch 2. The suffix f keeps names
            ' unique, and the @CANTANT/@PRODANT prefixes keep them apart from the new lines'
            ' @CANT/@PROD; with no stored lines nothing is undone.
            For f = 0 To dtDetalleAnterior.Rows.Count - 1

                cmd.Parameters.AddWithValue("@CANTANT" & f, dtDetalleAnterior.Rows(f).Item("CANTIDAD"))
                cmd.Parameters.AddWithValue("@SUCORIANT" & f, dtDetalleAnterior.Rows(f).Item("SUCURSALORIGEN"))
                cmd.Parameters.AddWithValue("@SUCDESANT" & f, dtDetalleAnterior.Rows(f).Item("SUCURSALDESTINO"))
                cmd.Parameters.AddWithValue("@PRODANT" & f, dtDetalleAnterior.Rows(f).Item("CODPRODUCTO"))

                sql = sql & " " & "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTANT" & f & " " & vbCrLf & _
                      "WHERE CODSUCURSAL = @SUCORIANT" & f & " AND CODPRODUCTO = @PRODANT" & f & " " & vbCrLf

                sql = sql & " " & "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTANT" & f & " " & vbCrLf & _
                      "WHERE CODSUCURSAL = @SUCDESANT" & f & " AND CODPRODUCTO = @PRODANT" & f & " " & vbCrLf
            Next

            ' Placed after the reversal and before the inserts, so the new detail lines replace
            ' the stored ones instead of adding to them.
            sql = sql & " " & "DELETE FROM TRANSFERENCIASDETALLE WHERE CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf

            '' actualiza transferencia 
            sql = sql & " UPDATE TRANFERENCIA SET CODMONEDA = " & codigo_moneda & ", CODUSUARIO = " & codigo_usuario & ", " & vbCrLf & _
                                            "CODSUCURSAL = " & sucursalorigen & ", SUCURSALDESTINO = " & sucursaldestino & ", " & vbCrLf & _
                                            "CODCOMPROBANTE = " & codigo_comprobante & ", NUMTRANSFERENCIA = @NUMTRANSFERENCIA, " & vbCrLf & _
                                            "FECHATRANSFERENCIA = @FECHATRANSFERENCIA, " & vbCrLf & _
                                            "COTIZACION1 = @COTIZACION1, " & vbCrLf & _
                                            "COTIZACION2 = @COTIZACION2, " & vbCrLf & _
                                            "FECGRA = GETDATE() " & vbCrLf & _
                                            "WHERE CODTRANSFERENCIA = " & cod_transferencia & " " & vbCrLf
            ' ANumero expects a dot as decimal separator; a string it cannot parse throws here,
            ' before the batch is sent, and the Catch rolls back.
            cmd.Parameters.AddWithValue("@COTIZACION1", ANumero(cotizacion1))
            cmd.Parameters.AddWithValue("@COTIZACION2", ANumero(cotizacion2))
            For i = 0 To detalles.Rows.Count - 1

                Dim codProducto As Long = detalles.Rows(i).Item("CodProducto")

                ' Turns the grid's format, with '.' grouping and ',' decimals, into invariant
                ' text: "1.234,50" becomes "1234,50", then "1234.50". The order matters, since
                ' replacing the comma first would make it a dot that the next step then deletes.
                Me.cantidad = detalles.Rows(i).Item("Cantidad")
                Me.cantidad = Me.cantidad.Replace(".", "")
                Me.cantidad = Me.cantidad.Replace(",", ".")

                costo = detalles.Rows(i).Item("CostoUltimo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")

                costo_promedio = detalles.Rows(i).Item("CostoPromedio")
                costo_promedio = costo_promedio.Replace(".", "")
                costo_promedio = costo_promedio.Replace(",", ".")

                ' Every new line binds its own suffixed parameters. All values are parsed before
                ' ExecuteNonQuery, so a bad number in any row aborts before any change is sent.
                cmd.Parameters.AddWithValue("@PROD" & i, codProducto)
                cmd.Parameters.AddWithValue("@CANT" & i, ANumero(Me.cantidad))
                cmd.Parameters.AddWithValue("@COSTO" & i, ANumero(costo))
                cmd.Parameters.AddWithValue("@COSTOPROM" & i, ANumero(costo_promedio))
                ''' tan solo agregar en transferencia detalle y descontar de productosucursal
                'sustraer de stock del sucursal.. aumentar el stock del destino
                '''' tabla transferenciasdetalle
                sql = sql & " " & "INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA,CODPRODUCTO,CANTIDADTRANFERENCIA,COSTOPROMEDIO,COSTOULTIMO) " & vbCrLf & _
                        "VALUES (" & cod_transferencia & ", @PROD" & i & ", @CANT" & i & ", " & vbCrLf & _
                         "@COSTOPROM" & i & ", @COSTO" & i & ")" & " " & vbCrLf

                '' Tabla producto sucursal 
                'resta de la sucursal origen
                existe = 0
                ' A result of 0 for the origin branch inserts a new PRODUCTOSUCURSAL row holding
                ' the negated quantity, so moving 3 units from a branch with no row leaves
                ' CANTIDAD -3; otherwise the existing quantity is lowered. The check runs now,
                ' before the batch, so it sees the stock rows as they were before the reversal
                ' above.
                existe = funcion.Validar_Tabla("CODPRODUCTO", "PRODUCTOSUCURSAL", "CODSUCURSAL", sucursalorigen & "'" & " AND CODPRODUCTO = " & codProducto & " ---", codigo_empresa)

                If existe = 0 Then
                    sql = sql & " " & "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, FECGRA) " & vbCrLf & _
                    "VALUES (@PROD" & i & ", " & sucursalorigen & "," & _
                                            "-@CANT" & i & ", 0,  '01/01/1900',GETDATE())" & " " & vbCrLf
               
                    
                Else
                    sql = sql & " " & "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANT" & i & " " & vbCrLf & _
                                "WHERE CODSUCURSAL = " & sucursalorigen & " AND CODPRODUCTO = @PROD" & i & " " & vbCrLf

                End If

                'sumar a la suscursal destino
                existe = 0
                ' Mirrors the origin step for the destination: a new row starts at the transferred
                ' quantity, an existing one is increased by it.
                existe = funcion.Validar_Tabla("CODPRODUCTO", "PRODUCTOSUCURSAL", "CODSUCURSAL", sucursaldestino & "'" & " AND CODPRODUCTO = " & codProducto & " ---", codigo_empresa)

                If existe = 0 Then
                    sql = sql & " " & "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, FECGRA) " & vbCrLf & _
                    "VALUES (@PROD" & i & ", " & sucursaldestino & "," & _
                                            "@CANT" & i & " , 0, '01/01/1900', GETDATE())" & " " & vbCrLf
                    

                Else
                    sql = sql & " " & "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANT" & i & " " & vbCrLf & _
                               "WHERE CODSUCURSAL = " & sucursaldestino & " AND CODPRODUCTO = @PROD" & i & " " & vbCrLf

                End If


            Next

            ' Nothing is replaced by an empty string. Named parameters may be added after the
            ' statements that use them, because binding happens only at execution.
            cmd.Parameters.AddWithValue("@NUMTRANSFERENCIA", If(numero_transferencia, ""))
            cmd.Parameters.AddWithValue("@FECHATRANSFERENCIA", If(fecha_transferencia, ""))
            cmd.CommandText = sql


            ' Sends the reversal, delete, header update, inserts and stock changes as one batch in
            ' one round trip; any failing statement raises an exception that lands in the Catch.
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' If Rollback raises an exception while the transaction still has a connection,
                ' the method returns False without showing the error.
                myTrans.Rollback("ModificarTransferencias")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            ' Reached when the rollback worked or when the transaction had already lost its
            ' connection; the user sees the original error and the method returns False.
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ' Runs on every path, including after Return in Try or Catch, so the shared command
            ' never keeps this batch's parameters and the connection is always closed.
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Parses with NumberStyles.Number under the invariant culture: surrounding spaces, a sign, ','
    ''' grouping and '.' decimals are allowed, so "1234.50" gives 1234.5. Malformed or empty text
    ''' throws FormatException and Nothing throws ArgumentNullException.
    ''' </summary>
    Private Shared Function ANumero(ByVal valor As String) As Decimal
        Return Decimal.Parse(valor, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Funcion: DsRecorrerCodigo
    ''' Creado: 02/09/2015
    ''' Modificado: 02/09/2015
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataTable
        ' The same DataTable instance is cleared and returned on every call, so an earlier result
        ' held by a caller changes too. An error goes on to the caller.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' Returns every transfer code of the company; with no ORDER BY the row order is whatever
        ' the server gives.
        sql = "SELECT CODTRANSFERENCIA FROM TRANFERENCIA WHERE CODEMPRESA = " & codigo_empresa & "  "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)

        Catch ex As Exception
            ' Rethrows with the original stack trace, while the Finally still closes the
            ' connection.
            Throw
        Finally
            ser.Cerrar(sqlc)

        End Try
        Return dtCodigo

    End Function
    ''' <summary>
    ''' Funcion: DsRecorrerDescripcion
    ''' Creado: 25/08/2015
    ''' Modificado: 25/08/2015
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataTable
        ' The same shared table is returned on each call; an error goes on to the caller.
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The inner joins on currency, both branches, voucher type and user mean a transfer that
        ' lacks any of those rows comes back as an empty table. The driver is a left join and the
        ' client comes from subqueries, so missing ones read as '' or 0. SUCURSAL is joined twice,
        ' as S for origin and SU for destination, and style 103 formats the date as dd/mm/yyyy
        ' text.
        sql = "SELECT T.CODTRANSFERENCIA, T.CODMONEDA, T.CODCOMPROBANTE, T.CODSUCURSAL, T.SUCURSALDESTINO, " & vbCrLf & _
        "CONVERT(VARCHAR(10), T.FECHATRANSFERENCIA, 103) AS FECHATRANSFERENCIA, T.COTIZACION1, T.COTIZACION2, T.NUMTRANSFERENCIA, " & vbCrLf & _
        "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbCrLf & _
        "ISNULL(T.CODCLIENTE,0) AS CODCLIENTE,  " & vbCrLf & _
        "ISNULL((SELECT NUMCLIENTE FROM CLIENTES C WHERE C.CODCLIENTE = T.CODCLIENTE),'') AS NUMCLIENTE,  " & vbCrLf & _
        "ISNULL((SELECT RTRIM(APELLIDO)+ ' '+ RTRIM(NOMBRE) FROM CLIENTES C WHERE C.CODCLIENTE = T.CODCLIENTE),'') AS NOMBRE,  " & vbCrLf & _
        "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & vbCrLf & _
        "RTRIM(SU.NUMSUCURSAL) AS NUMSUCURSALDES, RTRIM(SU.DESSUCURSAL) AS DESSUCURSALDES, " & vbCrLf & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, ISNULL(T.ASR,0) AS ASR, " & vbCrLf & _
        "RTRIM(U.DESUSUARIO) AS DESUSUARIO,T.ESTADO, ISNULL(T.REFERENCIA,'') AS REFERENCIA, ISNULL(T.TIMBRADO, 0) AS TIMBRADO, " & vbCrLf & _
        "ISNULL(RTRIM(CH.NUMCHOFER),'') AS NUMCHOFER, ISNULL(RTRIM(CH.DESCHOFER),'') AS DESCHOFER, ISNULL(T.CODCHOFER,0) AS CODCHOFER, ISNULL(T.CODACOPIO,0) AS CODACOPIO " & vbCrLf & _
        "FROM TRANFERENCIA T " & vbCrLf & _
        " INNER JOIN MONEDA M ON T.CODMONEDA = M.CODMONEDA " & vbCrLf & _
        " INNER JOIN SUCURSAL S ON T.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
        " INNER JOIN SUCURSAL SU ON T.SUCURSALDESTINO = SU.CODSUCURSAL " & vbCrLf & _
        " INNER JOIN TIPOCOMPROBANTE TC ON T.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
        " INNER JOIN  USUARIO U ON T.CODUSUARIO = U.CODUSUARIO " & vbCrLf & _
        " LEFT OUTER JOIN  CHOFERES CH ON T.CODCHOFER = CH.CODCHOFER " & vbCrLf & _
        "WHERE T.CODTRANSFERENCIA = " & codigo_de_busqueda & " AND T.CODEMPRESA = " & codigo_empresa & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)

        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion

    End Function
    ''' <summary>
    ''' Funcion: drDetalle
    ''' Creado: 25/08/2015
    ''' Modificado: 25/08/2015
    ''' </summary>
    Public Function drDetalle(ByVal codigo As Long) As SqlDataReader

        ' The connection stays open because the reader needs it. The caller must close the reader.
        ' On failure the error goes on to the caller after the message.
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        sql = ""
        ' Lines come back in LINEANUMERO order, with a null expiry date turned into '' and a null
        ' lot into ''.
        sql = "SELECT TD.CODTRANSFERENCIA AS CODTRANSFERENCIA, TD.CODPRODUCTO AS CODPRODUCTO, " & vbCrLf & _
        "TD.CANTIDADTRANFERENCIA AS CANTIDAD, ISNULL(TD.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & vbCrLf & _
        "TD.COSTOULTIMO AS COSTOULTIMO,RTRIM(P.CODIGOBARRA) AS CODIGO, " & vbCrLf & _
        "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESCRIPCION, " & vbCrLf & _
        "isnull(CONVERT(VARCHAR(10), TD.fechavcto, 103), '') as VENCIMIENTO, ISNULL(TD.lote, '') as lote, P.CODMONEDA AS CODMONEDA, P.CODIVA AS CODIVA, P.CODLINEA AS CODLINEA " & vbCrLf & _
        "FROM TRANSFERENCIASDETALLE TD, PRODUCTOS P " & vbCrLf & _
        "WHERE TD.CODTRANSFERENCIA = " & codigo & " " & vbCrLf & _
        "AND TD.CODPRODUCTO = P.CODPRODUCTO ORDER BY TD.LINEANUMERO "

        Try
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
        Catch ex As Exception
            ' The full exception text is shown before the error is rethrown to the caller.
            MsgBox(ex.ToString)
            Throw
        Finally

        End Try
        Return dr


    End Function
    ''' <summary>
    ''' Funcion: dtDetalle
    ''' Creado: 09/09/2015
    ''' Modificado: 09/09/2015
    ''' </summary>
    Public Function dtDetalle(ByVal codigo As Long) As DataTable

        Dim dt As New DataTable("detTransferencias")
        dt.Rows.Clear()

        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        sql = ""
        ' Same lines as drDetalle, but closed into a table and with TOTAL computed as last cost
        ' times quantity (4 units at 2.50 give 10.00); expiry and lot are left out.
        sql = "SELECT TD.CODTRANSFERENCIA AS CODTRANSFERENCIA, TD.CODPRODUCTO AS CODPRODUCTO, " & vbCrLf & _
        "TD.CANTIDADTRANFERENCIA AS CANTIDAD, ISNULL(TD.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & vbCrLf & _
        "TD.COSTOULTIMO AS COSTOULTIMO,RTRIM(P.CODIGOBARRA) AS CODIGO, TD.COSTOULTIMO * TD.CANTIDADTRANFERENCIA AS TOTAL, " & vbCrLf & _
        "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESCRIPCION, " & vbCrLf & _
        "P.CODMONEDA AS CODMONEDA, P.CODIVA AS CODIVA " & vbCrLf & _
        "FROM TRANSFERENCIASDETALLE TD, PRODUCTOS P " & vbCrLf & _
        "WHERE TD.CODTRANSFERENCIA = " & codigo & " " & vbCrLf & _
        "AND TD.CODPRODUCTO = P.CODPRODUCTO ORDER BY TD.LINEANUMERO "

        Try
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

        Catch ex As Exception
            ' The error is shown but not rethrown, so the caller gets a table that may be empty or
            ' partly filled.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        ' A new table is built on each call, unlike the shared tables returned by DsRecorrerCodigo
        ' and DsRecorrerDescripcion, so earlier results stay untouched.
        Return dt

    End Function

End Class
