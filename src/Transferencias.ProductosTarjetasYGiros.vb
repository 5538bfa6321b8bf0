Imports Funcion.Funciones_cadena
Imports BD.ABD

Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient

Imports System.Math


Partial Public Class Transferencias



    ''' <summary>
    ''' Returns one product row for the company, with its cost and stock figures and the codes and
    ''' descriptions of its lookups. dt is not a local here: each call clears and refills that same
    ''' table and returns it, so a table a caller got earlier changes too. An error goes on to the
    ''' caller after the connection is closed.
    ''' </summary>
    Public Function Productos_Datos(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long) As DataTable

        ' Only the rows are removed, so the columns from an earlier fill stay, and Fill adds the
        ' new rows under those column names.
        dt.Rows.Clear()

        ser.Abrir(sqlc)
        cmd.Connection = sqlc

        ' Every lookup subquery is limited to @EMPRE and wrapped in ISNULL, so a missing family,
        ' line, IVA, currency or account gives '' or 0 instead of dropping the row. STOCKACTUAL
        ' adds CANTIDAD over every PRODUCTOSUCURSAL row of the product, not only the given branch.
        sql = ""
        ' @SUCUPERTENECE holds the branch's CODSUCURSALPERTENECE, or 0 when there is none. For
        ' CODLINEANEGOCIO = 2, ULTIMOCOSTO and COSTOPP come from the PRODUCTOSUCURSAL row of the
        ' parent branch when one is set, and otherwise from the given branch's own row. For
        ' example, branch 5 with parent 3 reads branch 3's costs. Other products use the
        ' product-level columns. A negative parent value matches neither WHEN, so the cost comes
        ' back NULL.
        sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9), @SUCUPERTENECE NUMERIC(9) " & vbCrLf & _
"SET @EMPRE = " & codigo_empresa & " " & vbCrLf & _
"SET @SUCU = " & codigo_sucursal & " " & vbCrLf & _
"SET @SUCUPERTENECE = ISNULL((SELECT CODSUCURSALPERTENECE FROM SUCURSAL WHERE CODSUCURSAL = " & codigo_sucursal & " ),0) " & vbCrLf & _
"SELECT P.CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, P.CODFAMILIA, P.CODLINEA, P.CODRUBRO, " & vbCrLf & _
"P.CODIVA, P.CODMEDIDA, P.CODMONEDA, P.CODESTADOPRODUCTO, ISNULL(P.CUENTAMERCADERIA,0)AS CODCUENTAMERCADERIA , " & vbCrLf & _
"ISNULL(P.CUENTAVENTA,0) AS CODCUENTAVENTA, ISNULL(P.CUENTACOSTO,0) AS CODCUENTACOSTO, " & vbCrLf & _
"RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, P.COSTOANTERIOR, ISNULL(P.STOCKMINIMO,0) AS STOCKMINIMO, " & vbCrLf & _
"ISNULL(P.STOCKMAXIMO,0) AS STOCKMAXIMO , P.FECHAINGRESO, ISNULL(RTRIM(P.CODIGOORIGINAL),'') AS CODIGOORIGINAL, " & vbCrLf & _
"ISNULL(P.PORCENCOMI,0) AS PORCENCOMI, /*ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO,ISNULL(P.COSTOPP,0) AS COSTOPP, */ P.PRODUCTOACTIVO, " & vbCrLf & _
"CASE " & vbCrLf & _
"   WHEN P.CODLINEANEGOCIO = 2 THEN " & vbCrLf & _
"       CASE  " & vbCrLf & _
"           WHEN @SUCUPERTENECE = 0 THEN " & vbCrLf & _
"               ISNULL((SELECT ISNULL(PS.ULTIMOCOSTOSUC,0) AS ULTIMOCOSTO FROM PRODUCTOSUCURSAL PS WHERE P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = @SUCU),0) " & vbCrLf & _
"           WHEN @SUCUPERTENECE > 0 THEN " & vbCrLf & _
"               ISNULL((SELECT ISNULL(PS.ULTIMOCOSTOSUC,0) AS ULTIMOCOSTO FROM PRODUCTOSUCURSAL PS WHERE P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = @SUCUPERTENECE),0) " & vbCrLf & _
"       END " & vbCrLf & _
"   ELSE " & vbCrLf & _
"       ISNULL(P.ULTIMOCOSTO, 0) " & vbCrLf & _
"END AS ULTIMOCOSTO, " & vbCrLf & _
"CASE " & vbCrLf & _
"   WHEN P.CODLINEANEGOCIO = 2 THEN " & vbCrLf & _
"       CASE  " & vbCrLf & _
"           WHEN @SUCUPERTENECE = 0 THEN " & vbCrLf & _
"               ISNULL((SELECT ISNULL(PS.COSTOPPSUC,0) AS ULTIMOCOSTO FROM PRODUCTOSUCURSAL PS WHERE P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = @SUCU),0) " & vbCrLf & _
"           WHEN @SUCUPERTENECE > 0 THEN " & vbCrLf & _
"               ISNULL((SELECT ISNULL(PS.COSTOPPSUC,0) AS ULTIMOCOSTO FROM PRODUCTOSUCURSAL PS WHERE P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = @SUCUPERTENECE),0) " & vbCrLf & _
"       END " & vbCrLf & _
"   ELSE " & vbCrLf & _
"       ISNULL(P.COSTOPP, 0) " & vbCrLf & _
"END AS COSTOPP, " & vbCrLf & _
"" & vbCrLf & _
"ISNULL((SELECT SUM(PS.CANTIDAD) FROM PRODUCTOSUCURSAL PS WHERE PS.CODPRODUCTO = P.CODPRODUCTO ),0) AS STOCKACTUAL, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(F.NUMFAMILIA) AS NUMFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFAMILIA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFAMILIA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(L.NUMLINEA) AS NUMLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMLINEA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(L.DESLINEA) AS DESLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESLINEA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(R.NUMRUBRO) AS NUMRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMRUBRO, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(R.DESRUBRO) AS DESRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESRUBRO, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(I.NUMIVA) AS NUMIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMIVA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(I.DESIVA) AS DESIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESIVA, " & vbCrLf & _
"ISNULL((SELECT ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS PORCENTAJEIVA, " & vbCrLf & _
"ISNULL((SELECT ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS COHEFICIENTEIVA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(U.NUMMEDIDA) AS NUMMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMEDIDA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(U.DESMEDIDA) AS DESMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMEDIDA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMESTADOPRODUCTO, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(E.DESESTADOPRODUCTO) AS DESESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESESTADOPRODUCTO, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMDESCUENTO, " & vbCrLf & _
"ISNULL((SELECT ISNULL(D.PORCENTAJEDESCUENTO,0) AS PORCENTAJEDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE),0) AS PORCENTAJEDESCUENTO, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAMER, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAMER, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAVTA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAVTA, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTACOSTO, " & vbCrLf & _
"ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTACOSTO " & vbCrLf & _
"FROM PRODUCTOS AS P WHERE P.CODPRODUCTO = " & codigo_de_producto & " AND P.CODEMPRESA = " & codigo_empresa & ""

        Try

            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)

            ' The connection was already opened by ser.Abrir, and Fill leaves it as it found it,
            ' so the Finally block has to close it.
            da.Fill(dt)

        Catch ex As Exception
            Throw
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' With tipo 0, each available card (ESTADO = 0) in the number range gives one row with
    ''' CANTIDAD 1. Any other tipo gives a single row holding their count. The reader stays on the
    ''' shared connection sqlc and is not opened with CloseConnection, so closing it does not close
    ''' sqlc.
    ''' </summary>
    Public Function CargarTarjetas(ByVal codproducto As Long, ByVal NumTpyDesde As String, ByVal NumTpyHasta As String, ByVal sucursal As Long, ByVal tipo As Integer) As SqlDataReader
        ' The Catch clause below assigns to this local instead of declaring its own variable.
        Dim ex As Exception


        ser.Abrir(sqlc)
        cmd.Connection = sqlc

        Try

            sql = ""
            If tipo = 0 Then
                sql = "SELECT ISNULL(CODTPY,0) AS CODIGO, ISNULL(CODPRODUCTO,0) AS CODPRODUCTO, " & vbCrLf & _
                " 1 AS CANTIDAD, NUMPTY AS NUMTPY " & vbCrLf & _
                " FROM TPYSTOCK WHERE NUMPTY BETWEEN @NUMTPYDESDE AND @NUMTPYHASTA " & vbCrLf & _
                " AND CODPRODUCTO = " & codproducto & " AND CODSUCURSAL = " & sucursal & " " & vbCrLf & _
                " AND ESTADO = 0  "
            Else
                sql = "SELECT COUNT(CODTPY) AS CANTIDAD " & vbCrLf & _
                "FROM TPYSTOCK WHERE NUMPTY BETWEEN @NUMTPYDESDE AND @NUMTPYHASTA " & vbCrLf & _
                "AND CODPRODUCTO = " & codproducto & " AND CODSUCURSAL = " & sucursal & " " & vbCrLf & _
                "AND ESTADO = 0  "
            End If
            cmd.CommandText = sql
            ' The command is shared, so parameters left from an earlier use are removed before the
            ' two range bounds are added.
            cmd.Parameters.Clear()
            ' A Nothing bound is sent as an empty string, so the parameter always carries a value.
            cmd.Parameters.AddWithValue("@NUMTPYDESDE", If(NumTpyDesde, ""))
            cmd.Parameters.AddWithValue("@NUMTPYHASTA", If(NumTpyHasta, ""))

            ' dr is a class member, so a later call that assigns it replaces the reference the
            ' class holds.
            dr = cmd.ExecuteReader()

        Catch ex

            MsgBox(ex.ToString)
            Throw

        Finally

        End Try

        Return dr
    End Function


    ''' <summary>
    ''' Runs the same count as CargarTarjetas with a non-zero tipo, but on its own new connection
    ''' and command. It therefore does not need the shared connection to be free. The caller must
    ''' close the reader, and that closes the connection too.
    ''' </summary>
    Public Function CargarTarjetasValidadas(ByVal codproducto As Long, ByVal NumTpyDesde As String, ByVal NumTpyHasta As String, ByVal sucursal As Long) As SqlDataReader
        Dim ex As Exception
        Dim sqlconex As New SqlConnection
        Dim cmdex As New SqlCommand

        ser.Abrir(sqlconex)

        cmdex.Connection = sqlconex

        Try

            sql = ""
            sql = "SELECT COUNT(CODTPY) AS CANTIDAD " & vbCrLf & _
                    "FROM TPYSTOCK WHERE NUMPTY BETWEEN @NUMTPYDESDE AND @NUMTPYHASTA " & vbCrLf & _
                    "AND CODPRODUCTO = " & codproducto & " AND CODSUCURSAL = " & sucursal & " " & vbCrLf & _
                    "AND ESTADO = 0  "

            cmdex.CommandText = sql
            ' cmdex is new on each call, so there are no earlier parameters to clear.
            cmdex.Parameters.AddWithValue("@NUMTPYDESDE", If(NumTpyDesde, ""))
            cmdex.Parameters.AddWithValue("@NUMTPYHASTA", If(NumTpyHasta, ""))

            ' Closing the reader closes its own connection.
            dr = cmdex.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex
            ' If execution fails, no reader exists to close the connection, so it is closed here
            ' before the error goes on.
            ser.Cerrar(sqlconex)
            MsgBox(ex.ToString)
            Throw

        Finally

        End Try

        Return dr
    End Function

    ''' <summary>
    ''' Lists the card numbers already recorded in the transfer's sub-detail for one product that
    ''' fall inside the given range. A new table is built on each call. On error the message is
    ''' shown and the table is returned with whatever Fill had loaded, so an empty result can also
    ''' mean a failure.
    ''' </summary>
    Public Function CargarRangos(ByVal codtransferencia As Long, ByVal codproducto As Long, ByVal rango1 As String, ByVal rango2 As String) As DataTable
        Dim rtpy As New DataTable("RangosTpy")
        rtpy.Rows.Clear()
        Dim ex As Exception

        ser.Abrir(sqlc)
        cmd.Connection = sqlc

        Try
            sql = ""
            ' The sub-detail is matched to the detail on both transfer and product, and then to
            ' TPYSTOCK through CODTPY, which yields the card numbers.
            sql = "SELECT T.NUMPTY AS NUMTPY " & vbCrLf & _
"FROM TRANSFERENCIASDETALLE TD,TRANSFERENCIASUBDETALLE TDD ,TPYSTOCK T " & vbCrLf & _
"WHERE TD.CODTRANSFERENCIA = TDD.CODTRANSFERENCIA " & vbCrLf & _
"AND TD.CODPRODUCTO = TDD.CODPRODUCTO AND TDD.CODTPY = T.CODTPY " & vbCrLf & _
"AND TD.CODTRANSFERENCIA = " & codtransferencia & " " & vbCrLf & _
"AND TD.CODPRODUCTO = " & codproducto & " " & vbCrLf & _
"AND T.NUMPTY BETWEEN @RANGO1 AND @RANGO2 "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@RANGO1", If(rango1, ""))
            cmd.Parameters.AddWithValue("@RANGO2", If(rango2, ""))

            da = New SqlDataAdapter(cmd)

            da.Fill(rtpy)


        Catch ex

            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return rtpy
    End Function

    ''' <summary>
    ''' Returns the equipment recorded for every product of the transfer, with CANTIDAD fixed at 1
    ''' so each row counts as one unit. Errors are shown and not raised, so the returned table may
    ''' be empty or partly filled.
    ''' </summary>
    Public Function CargarDsn(ByVal codtransferencia As Long) As DataTable
        Dim det As New DataTable("detEsn")
        det.Rows.Clear()
        Dim ex As Exception

        ser.Abrir(sqlc)
        cmd.Connection = sqlc

        Try
            sql = ""
            ' Sub-detail rows reach EQUIPOSSTOCK through CODEQUIPO. Rows whose CODEQUIPO finds no
            ' match in EQUIPOSSTOCK drop out of the inner join.
            sql = "SELECT E.CODPRODUCTO AS CODPRODUCTO, E.CODEQUIPO AS CODEQUIPO, E.ESN AS ESN, 1 AS CANTIDAD, E.ESTADO AS ESTADO " & vbCrLf & _
            "FROM TRANSFERENCIASDETALLE TD,TRANSFERENCIASUBDETALLE TDD ,EQUIPOSSTOCK E " & vbCrLf & _
            "WHERE TD.CODTRANSFERENCIA = TDD.CODTRANSFERENCIA " & vbCrLf & _
            "AND TD.CODPRODUCTO = TDD.CODPRODUCTO AND TDD.CODEQUIPO = E.CODEQUIPO " & vbCrLf & _
            "AND TD.CODTRANSFERENCIA = " & codtransferencia & " "

            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)

            da.Fill(det)

        Catch ex

            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return det
    End Function


    ''' <summary>
    ''' Same pattern as CargarDsn, but through CODSIMCARD into SIMCCARDSTOCK, with one row and
    ''' CANTIDAD 1 per SIM card. Errors are shown and the table is still returned.
    ''' </summary>
    Public Function CargarSimCard(ByVal codtransferencia As Long) As DataTable
        Dim det As New DataTable("SimCard")
        det.Rows.Clear()
        Dim ex As Exception

        ser.Abrir(sqlc)
        cmd.Connection = sqlc

        Try
            sql = ""
            sql = "SELECT S.CODPRODUCTO AS CODPRODUCTO, S.NUMSINCARD AS NUMSIMCARD, 1 AS CANTIDAD " & vbCrLf & _
            "FROM TRANSFERENCIASDETALLE TD,TRANSFERENCIASUBDETALLE TDD ,SIMCCARDSTOCK S " & vbCrLf & _
            "WHERE TD.CODTRANSFERENCIA = TDD.CODTRANSFERENCIA " & vbCrLf & _
            "AND TD.CODPRODUCTO = TDD.CODPRODUCTO AND TDD.CODSIMCARD = S.CODSIMCARD " & vbCrLf & _
            "AND TD.CODTRANSFERENCIA = " & codtransferencia & " "

            cmd.CommandText = sql

            da = New SqlDataAdapter(cmd)

            da.Fill(det)

        Catch ex

            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return det
    End Function

    ''' <summary>
    ''' Reads the branch's stock for one product on the shared connection, which stays open for the
    ''' reader. ISNULL covers only a null CANTIDAD in an existing row. When the branch has no
    ''' PRODUCTOSUCURSAL row at all, the reader has no rows, so callers must check Read.
    ''' </summary>
    Public Function Producto_Sucursal(ByVal codigo_de_producto As Long, ByVal codigo_sucursal As Long) As SqlDataReader

        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT ISNULL(PS.CANTIDAD,0) AS CANTIDAD " & vbCrLf & _
        "FROM PRODUCTOSUCURSAL PS WHERE PS.CODPRODUCTO = " & codigo_de_producto & " " & vbCrLf & _
        "AND PS.CODSUCURSAL = " & codigo_sucursal & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader()
            Return dr

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Uses the second connection and the dr2 member, so its reader can sit beside the one on sqlc.
    ''' The shared cmd is pointed at sqlc2 here, and it stays there until another method sets
    ''' Connection again.
    ''' </summary>
    Public Function Producto_Sucursal_Vencimientos(ByVal codigo_de_producto As Long, ByVal codigo_sucursal As Long) As SqlDataReader

        ser.Abrir(sqlc2)
        sql = ""
        ' The sort uses the raw FECHAVCTO and not the dd/mm/yyyy text. Text would order by day
        ' first, while this keeps the batches in date order, earliest first.
        sql = "SELECT ISNULL(PS.CANTIDAD,0) AS CANTIDAD,  CONVERT(varchar, FECHAVCTO, 103) as fechavcto, isnull(lote, '') as lote, FECHAVCTO AS FECHAORDEN  " & vbCrLf & _
        "FROM PRODUCTOSUCURSALVENCIMIENTO PS WHERE PS.CODPRODUCTO = " & codigo_de_producto & " " & vbCrLf & _
        "AND PS.CODSUCURSAL = " & codigo_sucursal & " ORDER BY FECHAORDEN ASC "

        Try
            cmd.Connection = sqlc2
            cmd.CommandText = sql

            dr2 = cmd.ExecuteReader()
            Return dr2

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Groups unsettled sales (ESTADO 0, no CODTRANSFERENCIA) of the product with barcode 'CASH' in
    ''' one branch, grouped by the detail's branch. condicion is inserted as written just before
    ''' GROUP BY, so it must be empty or begin with AND. CANTIDAD is the total quantity times
    ''' PORCENCOMI over 100. For example, 2000 sold at 5 gives 100. The MAX columns are taken
    ''' separately, so they may come from different sales.
    ''' </summary>
    Public Function ObtenerGiros(ByVal Sucursal As Long, _
    ByVal condicion As String, ByVal CodEmpresa As Long) As SqlDataReader
        Dim ex As Exception
        Dim cmd1 As New SqlCommand
        Dim conexion1 As New SqlConnection

        ser.Abrir(conexion1)

        Try

            sql = ""
            sql = "SELECT MAX(V.CODVENTA) AS CODVENTA, MAX(VD.CODPRODUCTO) AS CODPRODUCTO, MAX(VD.CODSUCURSAL) AS CODSUCURSAL, " & vbCrLf & _
"ISNULL(MAX(P.ULTIMOCOSTO),0) AS COSTOULTIMO, MAX(P.COSTOPP) AS COSTOPROMEDIO, " & vbCrLf & _
"MAX(V.CODMONEDA) AS CODMONEDA, MAX(V.COTIZACION1) AS COTIZACION1,MAX(V.COTIZACION2) AS COTIZACION2, " & vbCrLf & _
"SUM(VD.CANTIDADVENTA) AS CANTIDADTOTAL, ((SUM(VD.CANTIDADVENTA)* ISNULL(MAX(P.PORCENCOMI),0))/100) AS CANTIDAD " & vbCrLf & _
"FROM VENTAS V INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " & vbCrLf & _
"INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
"INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
"INNER JOIN TIPOCOMPROBANTE C ON V.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf & _
"WHERE V.CODEMPRESA = " & CodEmpresa & "  AND  V.ESTADO = 0 AND  V.CODTRANSFERENCIA IS NULL " & vbCrLf & _
"AND P.CODIGOBARRA = 'CASH' AND V.CODSUCURSAL = " & Sucursal & " " & condicion & " GROUP BY VD.CODSUCURSAL "

            ' CommandTimeout is in seconds.
            cmd1.CommandTimeout = 300000
            cmd1.Connection = conexion1
            cmd1.CommandText = sql

            ' Closing the reader closes its own connection.
            dr = cmd1.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex
            ser.Cerrar(conexion1)
            ' The new exception carries the original only as text in its message. Callers see a
            ' plain Exception, not the original type.
            Throw New Exception(ex.ToString)
        End Try

        Return dr
    End Function

    ''' <summary>
    ''' Returns the detail lines of transfers of product 999 to the destination branch, within the
    ''' dates and voucher type. The origin is matched through VENDEDOR, on CODSUCURSALPERTENECE of
    ''' the vendor whose CODSUCURSALPRODUCTO is the transfer's branch. A line appears once for each
    ''' such VENDEDOR row.
    ''' </summary>
    Public Function RecuperarGiros(ByVal sucursalorigen1 As Long, ByVal sucursaldestino As Long, _
            ByVal fechadesde As String, ByVal fechaHasta As String, ByVal TipoComprobante As Long) As SqlDataReader
        Dim ex As Exception
        Dim cmd1 As New SqlCommand
        Dim conexion As New SqlConnection

        ser.Abrir(conexion)

        Try

            sql = " SELECT T.CODTRANSFERENCIA AS CODTRANSFERENCIAS, ISNULL(T.NUMTRANSFERENCIA,'') AS NUMTRANSFERENCIA, " & vbCrLf & _
            " ISNULL(TD.COSTOPROMEDIO,0) AS COSTOPROMEDIO, ISNULL(T.CODSUCURSAL,0) AS CODSUCURSAL, " & vbCrLf & _
            " ISNULL(TD.COSTOULTIMO,0) AS COSTOULTIMO, ISNULL(TD.CANTIDADTRANFERENCIA,0) AS CANTIDAD " & vbCrLf & _
            " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON " & vbCrLf & _
            " T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA " & vbCrLf & _
            " INNER JOIN VENDEDOR V ON T.CODSUCURSAL = V.CODSUCURSALPRODUCTO " & vbCrLf & _
            " WHERE TD.CODPRODUCTO = 999 AND V.CODSUCURSALPERTENECE = " & sucursalorigen1 & " " & vbCrLf & _
            " AND T.SUCURSALDESTINO = " & sucursaldestino & " AND T.FECHATRANSFERENCIA >= @FECHADESDE " & vbCrLf & _
            " AND T.FECHATRANSFERENCIA <= @FECHAHASTA " & vbCrLf & _
            " AND T.CODCOMPROBANTE = " & TipoComprobante & " "
            cmd1.Connection = conexion
            cmd1.CommandText = sql
            ' The dates are sent as strings, and SQL Server converts them to compare with
            ' FECHATRANSFERENCIA. Their format must therefore be one the server's date settings
            ' can read.
            cmd1.Parameters.AddWithValue("@FECHADESDE", If(fechadesde, ""))
            cmd1.Parameters.AddWithValue("@FECHAHASTA", If(fechaHasta, ""))

            ' Closing the reader closes its own connection.
            dr = cmd1.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex
            ser.Cerrar(conexion)
            Throw New Exception(ex.ToString)
        End Try

        Return dr
    End Function

End Class
