' Stand-in for SQL Server (which cannot run here): speaks just enough TDS for System.Data.SqlClient under Mono and hands each statement to SQLite loaded with src/MyriadDatabaseCore6/MyriadDatabaseSchema.sql.
' This file is the TDS 7.4 side (MS-TDS): one TdsSession per client socket, TokenWriter for the reply tokens.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>Serves one client: reads each request message, answers it, until the client closes its socket.</summary>
Friend Class TdsSession
    Private Const PacketSize As Integer = 4096  ' the size granted to every client (ENVCHANGE 4)
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream

    ' SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, ignore case/kana/width, sort id 52.
    Friend Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(client As TcpClient)
        _client = client
        _stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Dim type As Byte
            Dim msg = ReadMessage(type)
            While msg IsNot Nothing
                Dim w As New TokenWriter()
                Select Case type
                    Case 18 : PreloginReply(w)
                    Case 16 : LoginReply(w, msg)
                    Case 1, 3 : Request(w, msg, type = 3)
                    Case 6 : w.Done(TokenWriter.DoneToken, TokenWriter.DoneAttention, 0, 0)
                    Case Else
                        w.ErrorToken($"The SQL Server stand-in does not support TDS packet type {type}.")
                        w.Done(TokenWriter.DoneToken, TokenWriter.DoneError, 0, 0)
                End Select
                Send(w.ToArray())
                msg = ReadMessage(type)
            End While
        Catch ex As Exception
            ' The client went away or sent something unreadable: only this connection ends.
        Finally
            _client.Close()
        End Try
    End Sub

    ''' <summary>Reads packets up to the one marked end-of-message; Nothing when the socket is closed.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            type = header(0)
            Dim data((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadExactly(data) Then Return Nothing
            body.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Function ReadExactly(buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim n = _stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as tabular-result packets (type 4) of at most PacketSize bytes.</summary>
    Private Sub Send(payload As Byte())
        Dim offset = 0, packetId As Byte = 1
        Do
            Dim n = Math.Min(PacketSize - 8, payload.Length - offset)
            Dim last = offset + n = payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And &HFF)
            packet(5) = 51  ' SPID
            packet(6) = packetId : packetId = CByte((packetId + 1) And &HFF)
            Buffer.BlockCopy(payload, offset, packet, 8, n)
            _stream.Write(packet, 0, packet.Length)
            offset += n
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>PRELOGIN answer: VERSION, ENCRYPTION = NOT_SUP (so nothing is ever encrypted), INSTOPT ok, MARS off.</summary>
    Private Shared Sub PreloginReply(w As TokenWriter)
        Dim options = {(CByte(0), New Byte() {12, 0, 7, &HD0, 0, 0}), (CByte(1), New Byte() {2}), (CByte(2), New Byte() {0}), (CByte(4), New Byte() {0})}
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.Bytes(o.Item1, CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(o.Item2.Length))
            offset += o.Item2.Length
        Next
        w.Bytes(&HFF)
        For Each o In options
            w.Bytes(o.Item2)
        Next
    End Sub

    ''' <summary>LOGIN7: any user and password. Answers the ENVCHANGEs the client keeps (database, collation, packet size), LOGINACK and DONE.</summary>
    Private Shared Sub LoginReply(w As TokenWriter, login As Byte())
        Dim dbOffset = BitConverter.ToUInt16(login, 68), dbLength = BitConverter.ToUInt16(login, 70)
        Dim database = Encoding.Unicode.GetString(login, dbOffset, dbLength * 2)
        If database = "" Then database = "master"
        w.EnvChange(1, TokenWriter.BVarChar(database), TokenWriter.BVarChar("master"))
        w.EnvChange(7, {CByte(5)}.Concat(Collation).ToArray(), {CByte(0)})
        w.EnvChange(4, TokenWriter.BVarChar(PacketSize.ToString(CultureInfo.InvariantCulture)), TokenWriter.BVarChar("4096"))
        Dim name = TokenWriter.BVarChar("SQLite stand-in")
        w.Bytes(&HAD)
        w.U16(1 + 4 + name.Length + 4)
        w.Bytes(1, &H74, 0, 0, 4)  ' interface SQL, TDS 7.4 (big-endian)
        w.Bytes(name)
        w.Bytes(12, 0, 7, &HD0)    ' server version 12.0.2000
        w.Done(TokenWriter.DoneToken, 0, 0, 0)
    End Sub

    ''' <summary>SQL batch (type 1) or RPC (type 3, sp_executesql only). Errors become an ERROR token and a DONE with the error bit.</summary>
    Private Shared Sub Request(w As TokenWriter, msg As Byte(), rpc As Boolean)
        Dim affected = -1, failed = False
        Try
            Dim r As New ParamReader(msg)
            r.AllHeaders()
            Dim sql As String = Nothing
            Dim params As New List(Of KeyValuePair(Of String, Object))
            If rpc Then
                Dim nameLength = r.U16()
                Dim proc = If(nameLength = &HFFFF, If(r.U16() = 10, "sp_executesql", "procedure id"), r.Text(nameLength))
                If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    Throw New NotSupportedException($"The SQL Server stand-in runs only sp_executesql, not {proc}.")
                End If
                r.U16()  ' option flags
                While Not r.AtEnd
                    Dim name = r.Text(r.U8())
                    r.U8()  ' status flags
                    Dim value = r.Value()
                    If sql Is Nothing Then
                        sql = CStr(value)
                    ElseIf name <> "" AndAlso name <> "@params" Then
                        params.Add(New KeyValuePair(Of String, Object)(name, value))
                    End If
                End While
            Else
                sql = r.Text((msg.Length - r.Position) \ 2)
            End If
            affected = Execute(w, sql, params, rpc)
        Catch ex As Exception
            w.Clear()
            w.ErrorToken(ex.Message)
            failed = True
        End Try
        Dim count = If(affected >= 0, TokenWriter.DoneCount, 0)
        If rpc Then
            If affected >= 0 Then w.Done(TokenWriter.DoneInProc, TokenWriter.DoneMore Or count, 0, affected)
            w.Bytes(&H79) : w.Int(If(failed, 1, 0))  ' RETURNSTATUS
            w.Done(TokenWriter.DoneProc, If(failed, TokenWriter.DoneError, 0), 0, 0)
        Else
            w.Done(TokenWriter.DoneToken, If(failed, TokenWriter.DoneError, count), 0, Math.Max(affected, 0))
        End If
    End Sub
End Class

''' <summary>Reads the parts of a batch or RPC request: ALL_HEADERS, names, and typed parameter values.</summary>
Friend Class ParamReader
    Private ReadOnly _b As Byte()
    Public Position As Integer

    Public Sub New(b As Byte())
        _b = b
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= _b.Length
        End Get
    End Property

    ''' <summary>Skips ALL_HEADERS, refusing a query-notification header (SqlDependency needs Service Broker, which is not here).</summary>
    Public Sub AllHeaders()
        Dim total = BitConverter.ToInt32(_b, 0), p = 4
        While p < total
            If BitConverter.ToUInt16(_b, p + 4) = 1 Then Throw New NotSupportedException("The SQL Server stand-in has no Service Broker: query notifications (SqlDependency) are not supported.")
            p += BitConverter.ToInt32(_b, p)
        End While
        Position = total
    End Sub

    Public Function U8() As Byte
        Position += 1
        Return _b(Position - 1)
    End Function

    Public Function U16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(_b, Position - 2)
    End Function

    Private Function Take(n As Integer) As Byte()
        Dim a = _b.Skip(Position).Take(n).ToArray()
        If a.Length <> n Then Throw New InvalidDataException("The request ended early.")
        Position += n
        Return a
    End Function

    Public Function Text(chars As Integer) As String
        Return Encoding.Unicode.GetString(Take(chars * 2))
    End Function

    ''' <summary>Reads a TYPE_INFO and its value: integers as Long, datetime as text (DateFormat), strings, DBNull.</summary>
    Public Function Value() As Object
        Dim type = U8()
        Select Case type
            Case &H30, &H32, &H34, &H38, &H7F   ' INT1, BIT, INT2, INT4, INT8 (fixed length)
                Return Number(Take(If(type = &H30 OrElse type = &H32, 1, If(type = &H34, 2, If(type = &H38, 4, 8)))))
            Case &H3D                           ' DATETIME
                Return TdsDate(Take(8))
            Case &H26, &H68, &H6F               ' INTN, BITN, DATETIMN: max length, then length and data
                U8()
                Dim data = Take(U8())
                If data.Length = 0 Then Return DBNull.Value
                Return If(type = &H6F, TdsDate(data), Number(data))
            Case &HE7, &HEF, &HA7, &HAF         ' NVARCHAR, NCHAR, VARCHAR, CHAR with collation
                Dim maxLength = U16()
                Take(5)
                Dim data = If(maxLength = &HFFFF, Plp(), NullableTake(U16(), &HFFFF))
                If data Is Nothing Then Return DBNull.Value
                Return If(type >= &HE7, Encoding.Unicode, Encoding.Latin1).GetString(data)
            Case &H63                           ' NTEXT: max length, collation, then a 4-byte length
                Take(9)
                Dim data = NullableTake(BitConverter.ToInt32(Take(4)), -1)
                Return If(data Is Nothing, DBNull.Value, CObj(Encoding.Unicode.GetString(data)))
            Case Else
                Throw New NotSupportedException($"The SQL Server stand-in does not take parameters of TDS type 0x{type:X2}.")
        End Select
    End Function

    Private Function NullableTake(length As Integer, nullLength As Integer) As Byte()
        Return If(length = nullLength, Nothing, Take(length))
    End Function

    ''' <summary>A PLP value (nvarchar(max)): 8-byte total length (all ones = NULL), then chunks ended by a zero-length one.</summary>
    Private Function Plp() As Byte()
        If BitConverter.ToUInt64(Take(8)) = ULong.MaxValue Then Return Nothing
        Dim all As New List(Of Byte)
        Dim chunk = BitConverter.ToInt32(Take(4))
        While chunk > 0
            all.AddRange(Take(chunk))
            chunk = BitConverter.ToInt32(Take(4))
        End While
        Return all.ToArray()
    End Function

    Private Shared Function Number(data As Byte()) As Object
        Select Case data.Length
            Case 1 : Return CLng(data(0))
            Case 2 : Return CLng(BitConverter.ToInt16(data))
            Case 4 : Return CLng(BitConverter.ToInt32(data))
            Case Else : Return BitConverter.ToInt64(data)
        End Select
    End Function

    ''' <summary>TDS datetime: days since 1900-01-01, then 1/300 s since midnight; kept as text for SQLite.</summary>
    Private Shared Function TdsDate(data As Byte()) As Object
        If data.Length <> 8 Then Throw New NotSupportedException("The SQL Server stand-in takes datetime, not smalldatetime.")
        Dim d = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) * 10 / 3.0))
        Return d.ToString(DateFormat, CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>Builds the tokens of one reply (MS-TDS 2.2.7), little-endian unless noted.</summary>
Friend Class TokenWriter
    Public Const DoneToken As Byte = &HFD, DoneProc As Byte = &HFE, DoneInProc As Byte = &HFF
    Public Const DoneMore As Integer = 1, DoneError As Integer = 2, DoneCount As Integer = &H10, DoneAttention As Integer = &H20
    Private ReadOnly _m As New MemoryStream()

    Public Function ToArray() As Byte()
        Return _m.ToArray()
    End Function

    Public Sub Clear()
        _m.SetLength(0)
    End Sub

    Public Sub Bytes(ParamArray b As Byte())
        _m.Write(b, 0, b.Length)
    End Sub

    Public Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v)))
    End Sub

    Public Sub Int(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    ''' <summary>B_VARCHAR: a length in characters (one byte), then UTF-16.</summary>
    Public Shared Function BVarChar(s As String) As Byte()
        Return {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Bytes(&HE3)
        U16(1 + newValue.Length + oldValue.Length)
        Bytes(type)
        Bytes(newValue)
        Bytes(oldValue)
    End Sub

    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, rowCount As Long)
        Bytes(token)
        U16(status)
        U16(curCmd)
        Bytes(BitConverter.GetBytes(rowCount))
    End Sub

    ''' <summary>ERROR: number 50000, state 1, class 16 (a SqlException that leaves the connection usable).</summary>
    Public Sub ErrorToken(message As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Bytes(&HAA)
        U16(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 1 + 4)
        Int(50000)
        Bytes(1, 16)
        U16(message.Length)
        Bytes(Encoding.Unicode.GetBytes(message))
        Bytes(0, 0)  ' server name, procedure name
        Int(1)       ' line number
    End Sub

    ''' <summary>COLMETADATA: int as INTN(4), datetime as DATETIMN(8), the rest as NVARCHAR(4000); all nullable.</summary>
    Public Sub ColMetadata(kinds As ColKind(), names As String())
        Bytes(&H81)
        U16(kinds.Length)
        For i = 0 To kinds.Length - 1
            Int(0)        ' user type
            U16(1)     ' flags: nullable
            Select Case kinds(i)
                Case ColKind.Int : Bytes(&H26, 4)
                Case ColKind.DateTime : Bytes(&H6F, 8)
                Case Else : Bytes(&HE7) : U16(8000) : Bytes(TdsSession.Collation)
            End Select
            Bytes(BVarChar(names(i)))
        Next
    End Sub

    Public Sub Row(kinds As ColKind(), values As Object())
        Bytes(&HD1)
        For i = 0 To kinds.Length - 1
            Dim v = values(i), isNull = v Is Nothing OrElse v Is DBNull.Value
            Select Case kinds(i)
                Case ColKind.Int
                    If isNull Then Bytes(0) Else Bytes(4) : Int(Convert.ToInt32(v, CultureInfo.InvariantCulture))
                Case ColKind.DateTime
                    If isNull Then
                        Bytes(0)
                    Else
                        Dim d = DateTime.Parse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                        Dim days = (d.Date - New DateTime(1900, 1, 1)).Days
                        Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks / (TimeSpan.TicksPerSecond / 300.0)))
                        If ticks >= 300L * 86400 Then days += 1 : ticks = 0
                        Bytes(8) : Int(days) : Int(CInt(ticks))
                    End If
                Case Else
                    If isNull Then
                        U16(&HFFFF)
                    Else
                        Dim s = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                        U16(s.Length) : Bytes(s)
                    End If
            End Select
        Next
    End Sub
End Class
