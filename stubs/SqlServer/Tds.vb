' Stand-in for SQL Server (stubs/SqlServer): the TDS 7.4 side, as far as Mono's System.Data.SqlClient
' needs it (shared/notes/tds-probe.md): PRELOGIN without encryption, LOGIN7 (any login), SQL batches,
' sp_executesql RPCs, ATTENTION, and the result tokens.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql

' One client connection: reads request messages and answers them; owns one PostgreSQL connection.
Public Class TdsSession
    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Public ReadOnly Out As TdsOut
    Public Pg As NpgsqlConnection
    Public NoCount As Boolean       ' SET NOCOUNT ON: DML sends no row counts

    Public Sub New(c As TcpClient)
        Client = c
        Client.NoDelay = True       ' small replies must not wait for Nagle's algorithm
        Net = c.GetStream()
        Out = New TdsOut(Net)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, reset As Boolean
                Dim msg = ReadMessage(type, reset)
                If msg Is Nothing Then Exit Do
                If reset Then ResetSession()
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(msg)
                    Case &H1 : SqlBatch(msg)
                    Case &H3 : Rpc(msg)
                    Case &H6 : Out.Done(&H20, 0, 0) : Out.Flush(True)   ' attention: DONE with ATTN
                    Case Else
                        Out.SqlError("TDS request type " & type & " is not supported")
                        Out.Flush(True)
                End Select
            Loop
        Catch ex As Exception       ' the client went away, or a malformed request: drop this connection only
            If Not TypeOf ex Is IOException AndAlso Not TypeOf ex Is SocketException Then Console.Error.WriteLine("error: connection closed: " & ex.Message)
        Finally
            Pg?.Dispose()
            Client.Close()
        End Try
    End Sub

    ' A whole request message (its packets joined); type and the RESETCONNECTION bit of its first packet.
    Private Function ReadMessage(ByRef type As Byte, ByRef reset As Boolean) As Byte()
        Dim ms As New MemoryStream, first = True
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            If first Then reset = (h(1) And &H8) <> 0
            first = False
            Dim body = ReadExact(((CInt(h(2)) << 8) Or h(3)) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And &H1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = Net.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ' A pooled connection handed out again: forget session settings and PostgreSQL session state.
    Private Sub ResetSession()
        NoCount = False
        If Pg IsNot Nothing AndAlso Pg.State = Data.ConnectionState.Open Then
            Using c As New NpgsqlCommand("DISCARD ALL", Pg) : c.ExecuteNonQuery() : End Using
        End If
    End Sub

    ' PRELOGIN reply: VERSION 15.0.2000, ENCRYPTION NOT_SUP, INSTOPT, THREADID (empty), MARS off.
    Private Sub Prelogin()
        Out.Bytes(0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1, 3, 0, &H22, 0, 0, 4, 0, &H22, 0, 1, &HFF,
                  &HF, 0, 7, &HD0, 0, 0, 2, 0, 0)
        Out.Flush(True)
    End Sub

    ' LOGIN7: any login is accepted. Reply: database, collation (needed for parameters), packet size,
    ' LOGINACK for TDS 7.4, DONE.
    Private Sub Login(msg As Byte())
        Dim off = BitConverter.ToUInt16(msg, 68), len = BitConverter.ToUInt16(msg, 70)
        Dim db = If(len > 0, Encoding.Unicode.GetString(msg, off, len * 2), "master")
        Out.EnvChange(1, db, "master")
        Out.Bytes(&HE3, 8, 0, 7, 5) : Out.Bytes(TdsOut.Collation) : Out.Bytes(0)
        Out.EnvChange(4, "8000", "4096")
        Out.Bytes(&HAD) : Out.U16(1 + 4 + 1 + 40 + 4) : Out.Bytes(1, &H74, 0, 0, 4) : Out.BVarChar("Microsoft SQL Server") : Out.Bytes(&HF, 0, 7, &HD0)
        Out.Done(0, 0, 0)
        Out.Flush(True)
    End Sub

    ' Opens the PostgreSQL connection on first use (and again after it broke).
    Private Function EnsurePg() As Boolean
        Try
            If Pg Is Nothing OrElse Pg.State <> Data.ConnectionState.Open Then
                Pg?.Dispose()
                Pg = New NpgsqlConnection(PgConnStr)
                Pg.Open()
            End If
            Return True
        Catch ex As Exception
            Console.Error.WriteLine("error: PostgreSQL: " & ex.Message)
            Out.SqlError("PostgreSQL: " & ex.Message)
            Return False
        End Try
    End Function

    ' SQL batch: ALL_HEADERS (skipped by its own length), then the UCS-2 text.
    Private Sub SqlBatch(msg As Byte())
        Dim skip = BitConverter.ToInt32(msg, 0)
        If EnsurePg() Then Call New Batch(Me).Run(Encoding.Unicode.GetString(msg, skip, msg.Length - skip))
        Out.Done(0, 0, 0)
        Out.Flush(True)
    End Sub

    ' RPC: only sp_executesql (what SqlCommand sends for a command with parameters). Its parameters become
    ' variables of the batch; the reply ends with RETURNSTATUS 0 and DONEPROC.
    Private Sub Rpc(msg As Byte())
        Dim p = BitConverter.ToInt32(msg, 0)
        Dim nameLen = BitConverter.ToUInt16(msg, p) : p += 2
        Dim proc As String
        If nameLen = &HFFFF Then
            proc = If(BitConverter.ToUInt16(msg, p) = 10, "sp_executesql", "proc id " & BitConverter.ToUInt16(msg, p))
            p += 2
        Else
            proc = Encoding.Unicode.GetString(msg, p, nameLen * 2)
            p += nameLen * 2
        End If
        p += 2      ' option flags
        Out.InProc = True
        Try
            If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("RPC " & proc & " is not supported")
            Dim b As New Batch(Me), sql As String = Nothing, n = 0
            While p < msg.Length
                Dim name = Encoding.Unicode.GetString(msg, p + 1, msg(p) * 2)
                p += 1 + msg(p) * 2 + 1     ' name, status flags
                Dim v = ReadParam(msg, p)
                If n = 0 Then sql = CStr(v.Value)
                If n >= 2 Then b.Vars(name) = v     ' n = 1 is the declaration list
                n += 1
            End While
            If EnsurePg() Then b.Run(sql)
        Catch ex As Exception
            Console.Error.WriteLine("error: " & ex.Message)
            Out.SqlError(ex.Message)
        End Try
        Out.InProc = False
        Out.Bytes(&H79) : Out.I32(0)                     ' RETURNSTATUS 0
        Out.Bytes(&HFE) : Out.U16(0) : Out.U16(&HE0) : Out.U64(0)   ' DONEPROC
        Out.Flush(True)
    End Sub

    ' One RPC parameter value (TYPE_INFO then value) as a variable: int, bit, float, datetime, decimal, strings.
    Private Function ReadParam(m As Byte(), ByRef p As Integer) As SqlVar
        Dim t = m(p) : p += 1
        Dim v As New SqlVar
        Select Case t
            Case &H26, &H68, &H6D, &H6F       ' INTN, BITN, FLTN, DATETIMN: max length, then length + value
                p += 1
                Dim n = m(p) : p += 1
                Select Case t
                    Case &H26
                        v.Type = If(n = 8, "bigint", "integer")
                        If n > 0 Then v.Value = If(n = 8, BitConverter.ToInt64(m, p), If(n = 4, BitConverter.ToInt32(m, p), If(n = 2, CInt(BitConverter.ToInt16(m, p)), CInt(m(p)))))
                    Case &H68
                        v.Type = "boolean"
                        If n > 0 Then v.Value = m(p) <> 0
                    Case &H6D
                        v.Type = "double precision"
                        If n > 0 Then v.Value = If(n = 8, BitConverter.ToDouble(m, p), CDbl(BitConverter.ToSingle(m, p)))
                    Case Else
                        v.Type = "timestamp"
                        If n = 8 Then v.Value = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, p)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, p + 4) / 0.3))
                        If n = 4 Then v.Value = New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, p)).AddMinutes(BitConverter.ToUInt16(m, p + 2))
                End Select
                p += n
            Case &H6A, &H6C                     ' DECIMALN, NUMERICN: max length, precision, scale; value: length, sign, LE integer
                Dim scale = m(p + 2) : p += 3
                Dim n = m(p) : p += 1
                v.Type = "numeric"
                If n > 0 Then
                    Dim mag = New BigInteger(m.Skip(p + 1).Take(n - 1).Concat({CByte(0)}).ToArray())
                    Dim d = CDec(mag) / CDec(Math.Pow(10, scale))
                    v.Value = If(m(p) = 1, d, -d)
                End If
                p += n
            Case &HE7, &HA7, &HEF, &HAF         ' NVARCHAR, VARCHAR, NCHAR, CHAR: max length, collation; value or PLP
                Dim max = BitConverter.ToUInt16(m, p) : p += 7
                Dim enc = If(t = &HE7 OrElse t = &HEF, Encoding.Unicode, Encoding.Latin1)
                v.Type = "text"
                If max = &HFFFF Then
                    If BitConverter.ToUInt64(m, p) = UInt64.MaxValue Then
                        p += 8
                    Else
                        p += 8
                        Dim ms As New MemoryStream
                        Do
                            Dim n = BitConverter.ToInt32(m, p) : p += 4
                            If n = 0 Then Exit Do
                            ms.Write(m, p, n) : p += n
                        Loop
                        v.Value = enc.GetString(ms.ToArray())
                    End If
                Else
                    Dim n = BitConverter.ToUInt16(m, p) : p += 2
                    If n <> &HFFFF Then v.Value = enc.GetString(m, p, n) : p += n
                End If
            Case Else
                Throw New NotSupportedException("RPC parameter type 0x" & t.ToString("X2") & " is not supported")
        End Select
        Return v
    End Function
End Class

' The response writer: tokens go into a buffer that is sent as 4096-byte packets (type 4).
Public Class TdsOut
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}   ' SQL_Latin1_General_CP1_CI_AS
    Private Const PacketSize = 4096
    Private ReadOnly Net As Stream
    Private ReadOnly Buf As New MemoryStream
    Private PacketId As Byte = 1
    Public InProc As Boolean        ' inside an RPC: statement DONEs are DONEINPROC

    Public Sub New(s As Stream)
        Net = s
    End Sub

    ' Sends the buffered tokens: only full packets, or everything with the last packet marked EOM.
    Public Sub Flush(final As Boolean)
        Dim data = Buf.ToArray(), pos = 0, room = PacketSize - 8
        Do While data.Length - pos > room OrElse (final AndAlso (pos < data.Length OrElse data.Length = 0))
            Dim n = Math.Min(room, data.Length - pos)
            Dim last = final AndAlso pos + n = data.Length
            Dim packet(n + 7) As Byte       ' header: type 4, status (1 = EOM), big-endian length, SPID, packet id
            packet(0) = 4 : packet(1) = CByte(If(last, 1, 0)) : packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And 255) : packet(6) = PacketId
            Array.Copy(data, pos, packet, 8, n)
            Net.Write(packet, 0, packet.Length)
            PacketId = CByte((PacketId + 1) Mod 256)
            pos += n
            If last Then Exit Do
        Loop
        Buf.SetLength(0)
        Buf.Write(data, pos, data.Length - pos)
    End Sub

    ' ---- primitives (little-endian) ----
    Public Sub Bytes(ParamArray b() As Byte)
        Buf.Write(b, 0, b.Length)
    End Sub
    Public Sub U16(v As Integer)
        Bytes(CByte(v And 255), CByte((v >> 8) And 255))
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub U64(v As ULong)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub BVarChar(s As String)        ' B_VARCHAR: char count byte + UCS-2
        Bytes(CByte(s.Length)) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub USVarChar(s As String)       ' US_VARCHAR: char count U16 + UCS-2
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' ---- tokens ----
    Public Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        Bytes(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length)) : Bytes(type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    ' DONE (or DONEINPROC in an RPC): status 0x01 MORE, 0x02 ERROR, 0x10 COUNT, 0x20 ATTN; CurCmd; row count.
    Public Sub Done(status As Integer, curCmd As Integer, count As Long)
        Bytes(If(InProc, &HFF, &HFD)) : U16(status) : U16(curCmd) : U64(CULng(Math.Max(count, 0)))
        Flush(False)
    End Sub

    ' ERROR 50000, class 16, with the message, then DONE with the error bit.
    Public Sub SqlError(msg As String)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Bytes(&HAA) : U16(4 + 1 + 1 + 2 + 2 * msg.Length + 1 + 1 + 4)
        I32(50000) : Bytes(1, 16) : USVarChar(msg) : BVarChar("") : BVarChar("") : I32(1)
        Done(&H3, 0, 0)
    End Sub

    ' A result set: COLMETADATA, one ROW per row, DONE (MORE, SELECT, no COUNT bit). Rows are read first so
    ' that each decimal column gets a scale that holds all its values. PostgreSQL types map to:
    ' int2/int4 -> INTN 4, int8 -> INTN 8, numeric -> DECIMALN(38,s), float -> FLTN 8, bool -> BITN,
    ' timestamp/date -> DATETIMN 8, anything else -> NVARCHAR(MAX) as text.
    Public Sub ResultSet(r As NpgsqlDataReader, spell As Func(Of String, String))
        Dim n = r.FieldCount, rows As New List(Of Object())
        While r.Read()
            Dim a(n - 1) As Object
            For i = 0 To n - 1
                a(i) = If(r.IsDBNull(i), Nothing, r.GetValue(i))
            Next
            rows.Add(a)
        End While
        Dim kinds(n - 1) As Char, scales(n - 1) As Byte
        Bytes(&H81) : U16(n)
        For i = 0 To n - 1
            kinds(i) = KindOf(r.GetFieldType(i))
            Bytes(0, 0, 0, 0, 1, 0)     ' user type, flags: nullable
            Select Case kinds(i)
                Case "I"c : Bytes(&H26, 4)
                Case "L"c : Bytes(&H26, 8)
                Case "F"c : Bytes(&H6D, 8)
                Case "B"c : Bytes(&H68, 1)
                Case "T"c : Bytes(&H6F, 8)
                Case "D"c
                    For Each row In rows
                        If row(i) IsNot Nothing Then scales(i) = Math.Max(scales(i), CByte((Decimal.GetBits(CDec(row(i)))(3) >> 16) And 255))
                    Next
                    Bytes(&H6A, 17, 38, scales(i))
                Case Else : Bytes(&HE7, &HFF, &HFF) : Bytes(Collation)
            End Select
            BVarChar(spell(r.GetName(i)))
        Next
        For Each row In rows
            Bytes(&HD1)
            For i = 0 To n - 1
                WriteValue(kinds(i), scales(i), row(i))
            Next
            Flush(False)
        Next
        Done(&H1, &HC1, rows.Count)
    End Sub

    Private Shared Function KindOf(t As Type) As Char
        If t Is GetType(Short) OrElse t Is GetType(Integer) OrElse t Is GetType(Byte) OrElse t Is GetType(SByte) OrElse t Is GetType(UShort) Then Return "I"c
        If t Is GetType(Long) OrElse t Is GetType(UInteger) Then Return "L"c
        If t Is GetType(Decimal) Then Return "D"c
        If t Is GetType(Single) OrElse t Is GetType(Double) Then Return "F"c
        If t Is GetType(Boolean) Then Return "B"c
        If t Is GetType(DateTime) OrElse t Is GetType(DateTimeOffset) Then Return "T"c
        Return "S"c
    End Function

    Private Sub WriteValue(kind As Char, scale As Byte, v As Object)
        If v Is Nothing Then
            If kind = "S"c Then U64(ULong.MaxValue) Else Bytes(0) ' PLP NULL / length 0
            Return
        End If
        Select Case kind
            Case "I"c : Bytes(4) : I32(Convert.ToInt32(v))
            Case "L"c : Bytes(8) : Bytes(BitConverter.GetBytes(Convert.ToInt64(v)))
            Case "F"c : Bytes(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case "B"c : Bytes(1, CByte(If(CBool(v), 1, 0)))
            Case "T"c       ' days since 1900-01-01, then 1/300 s since midnight
                Dim d = If(TypeOf v Is DateTimeOffset, CType(v, DateTimeOffset).DateTime, CDate(v))
                Dim ticks = Math.Min(CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0)), 25919999L)
                Bytes(8) : I32(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)) : I32(CInt(ticks))
            Case "D"c       ' sign byte (1 = positive), then the unscaled value as a 16-byte LE integer
                Dim bits = Decimal.GetBits(CDec(v))
                Dim mag = (New BigInteger(CUInt(bits(2))) << 64) + (New BigInteger(CUInt(bits(1))) << 32) + New BigInteger(CUInt(bits(0)))
                mag *= BigInteger.Pow(10, scale - ((bits(3) >> 16) And 255))
                Dim le(15) As Byte, mb = mag.ToByteArray()
                Array.Copy(mb, le, Math.Min(16, mb.Length))
                Bytes(17, CByte(If(bits(3) < 0, 0, 1))) : Bytes(le)
            Case Else       ' PLP: total length, one chunk, terminator
                Dim b = Encoding.Unicode.GetBytes(If(TypeOf v Is String, CStr(v), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                U64(CULng(b.Length))
                If b.Length > 0 Then I32(b.Length) : Bytes(b)
                I32(0)
        End Select
    End Sub
End Class
