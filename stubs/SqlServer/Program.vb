' Stand-in for SQL Server (stubs/): starts the engine, runs the setup scripts, then listens for
' TDS connections on loopback. Not part of the library.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program

    Sub Main(args As String())
        Dim port As Integer = 1433
        Dim scripts As New List(Of String)
        For Each a In args
            Dim n As Integer
            If Integer.TryParse(a, n) Then port = n Else scripts.Add(a)
        Next

        Dim engine As New Engine(Path.Combine(Path.GetTempPath(), "sentstub-" & port & ".db"))

        Dim setup = engine.OpenSession()
        For Each script In scripts
            ' Lines holding only GO split the batches as sqlcmd does, but a repeat count after GO
            ' is not accepted, and the first failing batch ends the process.
            Dim batches = Regex.Split(File.ReadAllText(script), "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            For Each batch In batches
                If batch.Trim() = "" Then Continue For
                Dim outcome = setup.Execute(batch, Nothing)
                If outcome.ErrorMessage IsNot Nothing Then
                    Console.Error.WriteLine(script & ": " & outcome.ErrorMessage)
                    Console.Error.WriteLine("in the batch:" & vbLf & batch.Trim())
                    Environment.Exit(1)
                End If
            Next
        Next
        setup.Close()

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()

        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim connection As New TdsConnection(client, engine)
            Dim t As New Thread(AddressOf connection.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

End Module
