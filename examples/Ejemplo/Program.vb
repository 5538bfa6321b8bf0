Imports System.Globalization
Imports System.Threading

''' <summary>
''' Does the calling program's part: under es-PY, records one transfer of two lines from branch 1
''' to branch 2 with the amounts as its grid gives them, then reads it back and prints it.
''' </summary>
Module Program

    Sub Main()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")
        Dim detalles As New DataTable
        For Each columna As String In {"Codproducto", "Cantidad", "CostoUltimo", "CostoPromedio"}
            detalles.Columns.Add(columna)
        Next
        detalles.Rows.Add(10, "12", "5.000", "4.500,50")
        detalles.Rows.Add(20, "1.250", "1.200", "1.150")

        Dim transferencias As New SentTransferencias.Transferencias
        Dim codigo As Long = transferencias.Insertar(1, 2, 5, "1", Now.ToString("dd/MM/yyyy"), 1, "1", "1", 1, 1, detalles, "PC1",
                                                     New DataTable, New DataTable, New DataTable, "1", "1.560.000", False, "EJEMPLO")
        If codigo = 0 Then
            Console.WriteLine("La transferencia no se grabó.")
            Return
        End If

        Dim cabecera As DataRow = transferencias.DsRecorrerDescripcion(codigo, 1).Rows(0)
        Console.WriteLine("Transferencia {0}, número {1}, del {2}: {3} -> {4}", codigo, cabecera("NUMTRANSFERENCIA"),
                          cabecera("FECHATRANSFERENCIA"), cabecera("DESSUCURSAL"), cabecera("DESSUCURSALDES"))
        For Each linea As DataRow In transferencias.dtDetalle(codigo).Rows
            Console.WriteLine("  {0}  {1,-12} {2,10:N2} x {3,10:N2} = {4,14:N2}", linea("CODIGO"), linea("DESCRIPCION"),
                              linea("CANTIDAD"), linea("COSTOULTIMO"), linea("TOTAL"))
        Next
    End Sub

End Module
