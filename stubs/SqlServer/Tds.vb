' Stand-in for SQL Server (stubs/): the server side of TDS 7.4 for one connection, as much of it
' as Mono's System.Data.SqlClient uses. Not part of the library.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

''' <summary>
''' Serves one client socket by reading TDS request messages in a loop and handling each by its
''' packet type: prelogin, login, SQL batch, RPC or transaction request. Handlers write response
''' tokens into the buffer w, and Send splits that buffer into response packets. Login opens the
''' Session that later batches and transaction requests use, so those requests need a login first.
''' Done records lastDone so that Execute can rewrite the status of the final DONE token. If a
''' request throws, its whole answer is replaced by an ERROR and a DONE, and when the client leaves,
''' the session is closed.
''' </summary>
Public Class TdsConnection

    Private Const PacketSize As Integer = 4096
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Epoch As New Date(1900, 1, 1)
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private ReadOnly engine As Engine
    Private session As Session
    Private outPacketId As Integer
    Private tranId As Long
    Private w As BinaryWriter          ' the answer being built
    Private lastDone As Long = -1      ' position of the status of the last DONE written

    Public Sub New(client As TcpClient, engine As Engine)
        Me.client = client
        Me.net = client.GetStream()
        Me.engine = engine
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type, status As Byte
                Dim data = ReadMessage(type, status)
                If data Is Nothing Then Exit Do
                w = New BinaryWriter(New MemoryStream())
                lastDone = -1
                Try
                    ' When the reset-connection status bit is set, this only rolls back an open
                    ' transaction, whereas SQL Server also resets the rest of the session state,
                    ' such as SET options and temporary tables.
                    If (status And &H8) <> 0 AndAlso session IsNot Nothing AndAlso session.InTransaction Then session.Rollback()
                    Dim r As New BinaryReader(New MemoryStream(data))
                    Select Case type
                        Case &H12 : Prelogin()
                        Case &H10 : Login(data)
                        Case &H1
                            SkipHeaders(r)
                            Dim at = CInt(r.BaseStream.Position)
                            Execute(Encoding.Unicode.GetString(data, at, data.Length - at), Nothing, False)
                        Case &H3 : SkipHeaders(r) : Rpc(r)
                        Case &HE : SkipHeaders(r) : TransactionRequest(r)
                        Case &H6 : Done(&HFD, &H20, 0, 0)
                        Case Else : Throw New NotSupportedException("The stand-in does not take TDS requests of type " & type & ".")
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    Console.Error.WriteLine("sentstub: " & ex.ToString())
                    w = New BinaryWriter(New MemoryStream())
                    ErrorToken(ex.Message)
                    Done(&HFD, 2, 0, 0)
                End Try
                Send()
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Finally
            Try
                If session IsNot Nothing Then session.Close()
            Catch ex As Exception
                Console.Error.WriteLine("sentstub: " & ex.Message)
            End Try
            client.Close()
        End Try
    End Sub

    ' ---- packets

    ''' <summary>The payload of the next request (its packets joined up to EOM), or Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim all As New MemoryStream()
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadFull(header) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim body(CInt(header(2)) * 256 + header(3) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            all.Write(body, 0, body.Length)
        Loop While (header(1) And 1) = 0
        Return all.ToArray()
    End Function

    Private Function ReadFull(buffer As Byte()) As Boolean
        Dim got = 0
        While got < buffer.Length
            Dim n = net.Read(buffer, got, buffer.Length - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends the answer built in w as type 4 packets of at most PacketSize bytes.</summary>
    Private Sub Send()
        Dim data = CType(w.BaseStream, MemoryStream).ToArray()
        Dim pos = 0
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos)
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(pos + n >= data.Length, 1, 0)
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And 255)
            ' The server process id is fixed at 51 for every connection, whereas SQL Server gives
            ' each session its own.
            packet(5) = 51 ' SPID
            outPacketId = (outPacketId + 1) And 255
            packet(6) = CByte(outPacketId)
            Array.Copy(data, pos, packet, 8, n)
            net.Write(packet, 0, packet.Length)
            pos += n
        Loop While pos < data.Length
    End Sub

    Private Shared Sub SkipHeaders(r As BinaryReader)
        r.BaseStream.Position = r.ReadUInt32() ' ALL_HEADERS: total length, itself included
    End Sub

    ' ---- requests

    Private Sub Prelogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off)
        Dim options As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 51}, New Byte() {0}}
        Dim offset = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            w.Write(CByte(i))
            w.Write(CByte(offset >> 8)) : w.Write(CByte(offset And 255))
            w.Write(CByte(0)) : w.Write(CByte(options(i).Length))
            offset += options(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In options
            w.Write(o)
        Next
    End Sub

    ''' <summary>
    ''' Only the database name is read from LOGIN7, so any user name and password are accepted,
    ''' unlike SQL Server, which authenticates the login. The packet size reported back is fixed at
    ''' 4096, whatever size the client asked for.
    ''' </summary>
    Private Sub Login(data As Byte())
        ' LOGIN7: the database name's offset and length (in characters) are at byte 68
        Dim database = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2)
        If database = "" Then database = "master"
        session = engine.OpenSession()

        Dim prog = "Microsoft SQL Server"
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + prog.Length * 2))
        w.Write(CByte(1)) ' SQL_TSQL
        w.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4
        WriteBVarChar(prog)
        w.Write(New Byte() {15, 0, 7, &HD0})
        EnvChange(1, database, "master")
        w.Write(CByte(&HE3)) : w.Write(CUShort(8)) : w.Write(CByte(7))
        w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        EnvChange(4, PacketSize.ToString(Inv), PacketSize.ToString(Inv))
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Rpc(r As BinaryReader)
        Dim nameLength = r.ReadUInt16()
        Dim name As String
        If nameLength = &HFFFF Then
            name = If(r.ReadUInt16() = 10, "sp_executesql", "procedure id")
        Else
            name = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        End If
        r.ReadUInt16() ' option flags
        Dim stmt As String = Nothing
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim b = r.ReadByte()
            ' When more RPCs follow in the same message, this loop stops there, so they are
            ' neither run nor answered, whereas SQL Server executes each of them.
            If b = &HFF OrElse b = &HFE OrElse b = &H80 Then Exit While ' another RPC of the same request: not used
            Dim paramName = Encoding.Unicode.GetString(r.ReadBytes(b * 2))
            r.ReadByte() ' status flags
            Dim value = ReadValue(r)
            If paramName.Equals("@stmt", StringComparison.OrdinalIgnoreCase) OrElse (paramName = "" AndAlso stmt Is Nothing) Then
                stmt = Convert.ToString(value, Inv)
            ElseIf paramName <> "" AndAlso Not paramName.Equals("@params", StringComparison.OrdinalIgnoreCase) Then
                parameters(paramName) = value
            End If
        End While
        If Not name.Replace("[", "").Replace("]", "").ToLowerInvariant().EndsWith("sp_executesql") Then
            Throw New NotSupportedException("The stand-in runs only sp_executesql, not " & name & ".")
        End If
        Execute(If(stmt, ""), If(parameters.Count = 0, Nothing, parameters), True)
    End Sub

    Private Sub TransactionRequest(r As BinaryReader)
        Dim request = r.ReadUInt16()
        Select Case request
            Case 5 ' begin: isolation level, name
                session.BeginTransaction()
                tranId += 1
                TranEnvChange(8, tranId)
            Case 7 ' commit: name, flags
                session.Commit()
                TranEnvChange(9, tranId)
            Case 8 ' rollback: name, flags; the whole transaction
                session.Rollback()
                TranEnvChange(10, tranId)
            Case Else
                Throw New NotSupportedException("The stand-in does not take transaction requests of type " & request & ".")
        End Select
        Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>Runs a batch (or the statement of sp_executesql when inProc) and writes its results.</summary>
    Private Sub Execute(sql As String, parameters As IDictionary(Of String, Object), inProc As Boolean)
        Dim wasInTransaction = session.InTransaction
        Dim outcome As BatchOutcome
        Try
            outcome = session.Execute(sql, parameters)
        Catch ex As Exception
            Console.Error.WriteLine("sentstub: " & ex.ToString())
            outcome = New BatchOutcome With {.ErrorMessage = ex.Message}
        End Try
        Dim doneToken As Byte = If(inProc, &HFF, &HFD)
        For Each result In outcome.Results
            If result.Columns IsNot Nothing AndAlso result.Columns.Count > 0 Then
                Dim rows = If(result.Rows, New List(Of Object()))
                ColMetadata(result.Columns)
                For Each values In rows
                    Row(result.Columns, values)
                Next
                Done(doneToken, &H11, &HC1, rows.Count) ' MORE, COUNT; SELECT
            Else
                Done(doneToken, &H11, &HC3, result.RowCount)
            End If
        Next
        Dim failed = outcome.ErrorMessage IsNot Nothing
        ' a transaction begun or ended by the batch's own text
        If session.InTransaction AndAlso Not wasInTransaction Then
            tranId += 1
            TranEnvChange(8, tranId)
        ElseIf wasInTransaction AndAlso Not session.InTransaction Then
            TranEnvChange(If(failed, 10, 9), tranId)
        End If
        If failed Then ErrorToken(outcome.ErrorMessage)
        If inProc Then
            w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS
            Done(&HFE, If(failed, 2, 0), &HE0, 0)
        ElseIf Not failed AndAlso lastDone >= 0 AndAlso lastDone + 12 = w.BaseStream.Position Then
            CType(w.BaseStream, MemoryStream).GetBuffer()(CInt(lastDone)) = &H10 ' last DONE: COUNT without MORE
        Else
            Done(&HFD, If(failed, 2, 0), 0, 0)
        End If
    End Sub

    ' ---- parameter values of an RPC

    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Dim family As Integer = type
        Dim length = -1
        Select Case type
            Case &H30 : family = &H26 : length = 1 ' INT1
            Case &H34 : family = &H26 : length = 2 ' INT2
            Case &H38 : family = &H26 : length = 4 ' INT4
            Case &H7F : family = &H26 : length = 8 ' INT8
            Case &H32 : family = &H68 : length = 1 ' BIT
            Case &H3B : family = &H6D : length = 4 ' FLT4
            Case &H3E : family = &H6D : length = 8 ' FLT8
            Case &H3A : family = &H6F : length = 4 ' DATETIM4
            Case &H3D : family = &H6F : length = 8 ' DATETIME
            Case &H7A : family = &H6E : length = 4 ' MONEY4
            Case &H3C : family = &H6E : length = 8 ' MONEY
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN, BITN, FLTN, MONEYN, DATETIMN, GUID
                r.ReadByte()
            Case &H6A, &H6C, &H37, &H3F ' DECIMALN, NUMERICN, DECIMAL, NUMERIC: length, precision, scale
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim sign = r.ReadByte()
                Dim mantissa As New BigInteger(r.ReadBytes(n - 1).Concat(New Byte() {0}).ToArray())
                Dim value = CType(mantissa, Decimal)
                Dim bits = Decimal.GetBits(value)
                Return New Decimal(bits(0), bits(1), bits(2), sign = 0, scale)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD ' VARCHAR, CHAR, NVARCHAR, NCHAR, VARBINARY, BINARY
                Dim maxLength = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5) ' collation
                If maxLength = &HFFFF Then Return Decode(type, ReadPlp(r))
                Dim n = r.ReadUInt16()
                Return Decode(type, If(n = &HFFFF, Nothing, r.ReadBytes(n)))
            Case &H23, &H63, &H22 ' TEXT, NTEXT, IMAGE
                r.ReadInt32()
                If type <> &H22 Then r.ReadBytes(5)
                Dim n = r.ReadInt32()
                Return Decode(type, If(n = -1, Nothing, r.ReadBytes(n)))
            Case Else
                Throw New NotSupportedException("The stand-in does not take parameters of TDS type 0x" & type.ToString("X2") & ".")
        End Select
        If length < 0 Then
            length = r.ReadByte()
            If length = 0 Then Return DBNull.Value
        End If
        Dim v = r.ReadBytes(length)
        Select Case family
            Case &H26
                Select Case length
                    Case 1 : Return v(0)
                    Case 2 : Return BitConverter.ToInt16(v, 0)
                    Case 4 : Return BitConverter.ToInt32(v, 0)
                    Case Else : Return BitConverter.ToInt64(v, 0)
                End Select
            Case &H68 : Return v(0) <> 0
            Case &H6D
                If length = 4 Then Return BitConverter.ToSingle(v, 0)
                Return BitConverter.ToDouble(v, 0)
            Case &H6E
                If length = 4 Then Return BitConverter.ToInt32(v, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(v, 0)) << 32) Or BitConverter.ToUInt32(v, 4)) / 10000D
            Case &H6F
                If length = 4 Then Return Epoch.AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
                Return Epoch.AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) * 10 / 3.0))
            Case Else : Return New Guid(v).ToString()
        End Select
    End Function

    ''' <summary>A PLP value (max types): total length, then chunks up to a zero-length one.</summary>
    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim all As New MemoryStream()
        Do
            Dim n = CInt(r.ReadUInt32())
            If n = 0 Then Exit Do
            all.Write(r.ReadBytes(n), 0, n)
        Loop
        Return all.ToArray()
    End Function

    Private Shared Function Decode(type As Byte, bytes As Byte()) As Object
        If bytes Is Nothing Then Return DBNull.Value
        Select Case type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(bytes)
            Case &HA5, &HAD, &H22 : Return bytes
            Case Else : Return Encoding.Latin1.GetString(bytes)
        End Select
    End Function

    ' ---- tokens

    Private Sub ColMetadata(columns As List(Of ResultColumn))
        w.Write(CByte(&H81)) : w.Write(CUShort(columns.Count))
        For Each c In columns
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' flags: nullable (the client misreads values of columns without it)
            Select Case c.Kind
                Case ColumnKind.Int : w.Write(New Byte() {&H26, 8})
                Case ColumnKind.Dec : w.Write(New Byte() {&H6A, 17, 38, CByte(ScaleOf(c))})
                Case ColumnKind.Float : w.Write(New Byte() {&H6D, 8})
                Case ColumnKind.DateTime : w.Write(New Byte() {&H6F, 8})
                ' Column types are reduced to four shapes: 8-byte INTN, DECIMALN of precision 38,
                ' FLTN 8 and DATETIMN 8. Every other column is described as NVARCHAR(4000)
                ' whatever its declared type, and Row cuts longer values to 4000 characters. SQL
                ' Server reports each column's real type, including max types.
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
            End Select
            Dim name = If(c.Name, "")
            WriteBVarChar(If(name.Length > 128, name.Substring(0, 128), name))
        Next
    End Sub

    Private Shared Function ScaleOf(c As ResultColumn) As Integer
        Return Math.Max(0, Math.Min(c.Scale, 28))
    End Function

    Private Sub Row(columns As List(Of ResultColumn), values As Object())
        w.Write(CByte(&HD1))
        For i = 0 To columns.Count - 1
            Dim v = If(i < values.Length, values(i), Nothing)
            Dim kind = columns(i).Kind
            If v Is Nothing OrElse TypeOf v Is DBNull Then
                If kind = ColumnKind.Text Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
                Continue For
            End If
            Select Case kind
                Case ColumnKind.Int : w.Write(CByte(8)) : w.Write(Convert.ToInt64(v, Inv))
                Case ColumnKind.Dec : WriteDecimal(Convert.ToDecimal(v, Inv), ScaleOf(columns(i)))
                Case ColumnKind.Float : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v, Inv))
                Case ColumnKind.DateTime : WriteDateTime(Convert.ToDateTime(v, Inv))
                Case Else
                    Dim s = Convert.ToString(v, Inv)
                    If s.Length > 4000 Then s = s.Substring(0, 4000)
                    w.Write(CUShort(s.Length * 2)) : w.Write(Encoding.Unicode.GetBytes(s))
            End Select
        Next
    End Sub

    ''' <summary>DECIMALN of precision 38: length 17, sign (1 positive), 16 bytes of value * 10^scale.</summary>
    Private Sub WriteDecimal(d As Decimal, scale As Integer)
        d = Decimal.Round(d, scale, MidpointRounding.AwayFromZero)
        Dim bits = Decimal.GetBits(d)
        Dim mantissa = (New BigInteger(bits(2) And &HFFFFFFFFL) << 64) + (New BigInteger(bits(1) And &HFFFFFFFFL) << 32) + New BigInteger(bits(0) And &HFFFFFFFFL)
        mantissa *= BigInteger.Pow(10, scale - ((bits(3) >> 16) And &HFF))
        Dim bytes(15) As Byte
        Dim m = mantissa.ToByteArray()
        Array.Copy(m, bytes, Math.Min(16, m.Length))
        w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(bytes)
    End Sub

    ''' <summary>DATETIMN 8: days since 1900-01-01, then 1/300 seconds since midnight.</summary>
    Private Sub WriteDateTime(d As Date)
        Dim days = (d.Date - Epoch).Days
        Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
        If ticks >= 300L * 86400 Then days += 1 : ticks = 0
        w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(ticks))
    End Sub

    Private Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(token)
        lastDone = w.BaseStream.Position
        w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Private Sub ErrorToken(message As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim server = "sentstub"
        w.Write(CByte(&HAA)) : w.Write(CUShort(15 + 2 * (message.Length + server.Length)))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16)) ' number, state, class
        w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(server) : WriteBVarChar("") : w.Write(1) ' server, procedure, line
    End Sub

    Private Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type) : WriteBVarChar(newValue) : WriteBVarChar(oldValue)
    End Sub

    ''' <summary>ENVCHANGE 8 (begin: new descriptor), 9 (commit) or 10 (rollback: old descriptor).</summary>
    Private Sub TranEnvChange(type As Byte, id As Long)
        w.Write(CByte(&HE3)) : w.Write(CUShort(11)) : w.Write(type)
        If type = 8 Then
            w.Write(CByte(8)) : w.Write(id) : w.Write(CByte(0))
        Else
            w.Write(CByte(0)) : w.Write(CByte(8)) : w.Write(id)
        End If
    End Sub

    Private Sub WriteBVarChar(s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

End Class
