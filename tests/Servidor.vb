Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
''' Starts the stand-in for SQL Server of stubs/ with the schema on the port of App.config's
''' connection string, and stops it when the tests end.
''' </summary>
Public Class Servidor
    Implements IDisposable

    Public Shared ReadOnly Raiz As String = BuscarRaiz()
    Public Shared ReadOnly Puerto As String = New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("Conexion").ConnectionString).DataSource.Split(","c)(1)
    Dim proceso As Process

    Sub New()
        Dim dll As String = Directory.GetFiles(Path.Combine(Raiz, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories) _
            .OrderByDescending(Function(f) File.GetLastWriteTime(f)).First()
        Dim inicio As New ProcessStartInfo("dotnet", """" & dll & """ " & Puerto & " """ & Path.Combine(Raiz, "db", "Esquema.sql") & """")
        inicio.UseShellExecute = False
        inicio.RedirectStandardOutput = True
        proceso = Process.Start(inicio)
        Dim linea As String = proceso.StandardOutput.ReadLine()
        While linea IsNot Nothing AndAlso Not linea.StartsWith("listening")
            linea = proceso.StandardOutput.ReadLine()
        End While
        If linea Is Nothing Then Throw New Exception("The stand-in for SQL Server did not start.")
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("es-PY")
    End Sub

    Private Shared Function BuscarRaiz() As String
        Dim carpeta As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(carpeta, "db", "Esquema.sql"))
            carpeta = Path.GetDirectoryName(carpeta.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return carpeta
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        proceso.Kill()
        proceso.WaitForExit()
    End Sub
End Class

<CollectionDefinition("BD")>
Public Class ColeccionBD
    Implements ICollectionFixture(Of Servidor)
End Class

''' <summary>
''' Each test starts from the same rows: company 1 with branches 1 (CENTRAL), 2 (NORTE) and 3
''' (SUR), and the products 10 (rice, plain), 20 (cards 1001 to 1005), 30 (devices 1 and 2) and
''' 40 (SIM cards 1 and 2), all at branch 1. Tests run one at a time under es-PY, as the program.
''' </summary>
<Collection("BD")>
Public MustInherit Class Prueba
    Protected t As New Transferencias

    Sub New(servidor As Servidor)
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")
        ' What earlier tests dropped is collected now, so the pool cannot close it during this one.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim borrar As String = ""
        For Each tabla As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(File.ReadAllText(Path.Combine(Servidor.Raiz, "db", "Esquema.sql")), "CREATE TABLE (\w+)")
            borrar &= "DELETE FROM " & tabla.Groups(1).Value & vbCrLf
        Next
        Ejecutar(borrar)
        Ejecutar("INSERT INTO SUCURSAL VALUES (1, 1, '001', 'CENTRAL ', 0)" & vbCrLf &
                 "INSERT INTO SUCURSAL VALUES (2, 1, '002', 'NORTE', 0)" & vbCrLf &
                 "INSERT INTO SUCURSAL VALUES (3, 1, '003', 'SUR', 1)" & vbCrLf &
                 "INSERT INTO MONEDA VALUES (1, 1, 'GS', 'GUARANIES')" & vbCrLf &
                 "INSERT INTO TIPOCOMPROBANTE VALUES (5, 1, 'TR', 'TRANSFERENCIA')" & vbCrLf &
                 "INSERT INTO USUARIO VALUES (7, 1, 'ADMIN')" & vbCrLf &
                 "INSERT INTO DETPC VALUES ('PC1', 1, 1, 5, 0)" & vbCrLf &
                 "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIGOBARRA, CODLINEA, CODMONEDA, CODIVA, CODLINEANEGOCIO, ULTIMOCOSTO, COSTOPP) VALUES (10, 1, 'ARROZ', '7840001', 1, 1, 1, 1, 5000, 4500)" & vbCrLf &
                 "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIGOBARRA, CODLINEA, CODMONEDA, CODIVA, CODLINEANEGOCIO, ULTIMOCOSTO, COSTOPP) VALUES (20, 1, 'TARJETA', '7840002', 2, 1, 1, 2, 9000, 9000)" & vbCrLf &
                 "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIGOBARRA, CODLINEA, CODMONEDA, CODIVA, CODLINEANEGOCIO, ULTIMOCOSTO, COSTOPP) VALUES (30, 1, 'TELEFONO', '7840003', 3, 1, 1, 1, 300000, 300000)" & vbCrLf &
                 "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIGOBARRA, CODLINEA, CODMONEDA, CODIVA, CODLINEANEGOCIO, ULTIMOCOSTO, COSTOPP) VALUES (40, 1, 'CHIP', '7840004', 4, 1, 1, 1, 1000, 1000)" & vbCrLf &
                 "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (10, 1, 100)" & vbCrLf &
                 "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (10, 2, 5)" & vbCrLf &
                 "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (20, 1, 5)" & vbCrLf &
                 "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (40, 1, 2)" & vbCrLf &
                 "INSERT INTO TPYSTOCK VALUES (1, 20, '1001', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO TPYSTOCK VALUES (2, 20, '1002', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO TPYSTOCK VALUES (3, 20, '1003', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO TPYSTOCK VALUES (4, 20, '1004', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO TPYSTOCK VALUES (5, 20, '1005', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO EQUIPOSSTOCK VALUES (1, 30, 'ESN-A', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO EQUIPOSSTOCK VALUES (2, 30, 'ESN-B', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO SIMCCARDSTOCK VALUES (1, 40, '0981000001', 0, 1, NULL, NULL)" & vbCrLf &
                 "INSERT INTO SIMCCARDSTOCK VALUES (2, 40, '0981000002', 0, 1, NULL, NULL)")
    End Sub

    Protected Shared Sub Ejecutar(sql As String)
        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("Conexion").ConnectionString)
            con.Open()
            Dim cmd As New SqlCommand(sql, con)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Function Tabla(sql As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, ConfigurationManager.ConnectionStrings("Conexion").ConnectionString)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Protected Shared Function Valor(sql As String) As Object
        Return Tabla(sql).Rows(0)(0)
    End Function

    ''' <summary>
    ''' The connections to the stand-in that are still open once the pool has closed its idle ones,
    ''' read off the system's table of TCP sockets: one that a call leaves open stays counted.
    ''' </summary>
    Protected Shared Function ConexionesAbiertas() As Integer
        SqlConnection.ClearAllPools()
        Dim remoto As String = ":" & CInt(Servidor.Puerto).ToString("X4")
        Return {"/proc/net/tcp", "/proc/net/tcp6"}.Where(AddressOf File.Exists).SelectMany(Function(f) File.ReadLines(f).Skip(1)) _
            .Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)) _
            .Count(Function(c) c(2).EndsWith(remoto) AndAlso c(3) = "01")
    End Function

    Protected Shared Function Stock(producto As Integer, sucursal As Integer) As Decimal
        Return Valor("SELECT ISNULL(SUM(CANTIDAD), -999) FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = " & producto & " AND CODSUCURSAL = " & sucursal)
    End Function

    ''' <summary>
    ''' A table with the named columns and the given rows, as the program's grids hand them: codes as
    ''' numbers, amounts as text. Each column takes the type of the first row's value.
    ''' </summary>
    Protected Shared Function Grilla(columnas As String, ParamArray filas()() As Object) As DataTable
        Dim dt As New DataTable
        Dim nombres() As String = columnas.Split(","c)
        For c As Integer = 0 To nombres.Length - 1
            dt.Columns.Add(nombres(c), If(filas.Length = 0, GetType(String), filas(0)(c).GetType()))
        Next
        For Each f In filas
            dt.Rows.Add(f)
        Next
        Return dt
    End Function

    ''' <summary>The program's detail grid: product, quantity, last cost, average cost, line, description.</summary>
    Protected Shared Function Lineas(ParamArray filas()() As Object) As DataTable
        Return Grilla("Codproducto,Cantidad,CostoUltimo,CostoPromedio,CodLinea,Descripcion", filas)
    End Function

    Protected Shared Function Rangos(ParamArray filas()() As Object) As DataTable
        Return Grilla("DesdeCodigo,HastaCodigo,CodProducto,Cantidad", filas)
    End Function

    Protected Shared Function Equipos(ParamArray filas()() As Object) As DataTable
        Return Grilla("CodDsn,CodProducto,ESN", filas)
    End Function

    Protected Shared Function Simcards(ParamArray filas()() As Object) As DataTable
        Return Grilla("CodSimcard,CodProducto,NUMSIMCARD", filas)
    End Function

    ''' <summary>
    ''' Records, from branch 1 to branch 2, 12 of product 10, the cards 1001 to 1003, device 1 and
    ''' SIM card 1, as number 120 of voucher type 5 on 15/12/2026. Product 30 has no stock row at branch 1.
    ''' </summary>
    Protected Function InsertarCompleta(Optional numero As String = "120") As Long
        Return t.Insertar(1, 2, 5, numero, "15/12/2026", 1, "1", "1", 1, 7,
                          Lineas({10, "12", "5.000", "4.500,50", 1, "ARROZ"}, {20, "3", "9.000", "9.000", 2, "TARJETA"},
                                 {30, "1", "300.000", "300.000", 3, "TELEFONO"}, {40, "1", "1.000", "1.000", 4, "CHIP"}),
                          "PC1", Rangos({"1001", "1003", 20, 3}), Equipos({1, 30, "ESN-A"}), Simcards({1, 40, "0981000001"}),
                          numero, "2.000.000", False, "REF")
    End Function
End Class
