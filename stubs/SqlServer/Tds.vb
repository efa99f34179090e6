' The TDS wire format: packets, reading request payloads (RPC parameters) and writing tokens.
Option Strict On
Imports System.Buffers.Binary
Imports System.IO
Imports System.Text

' Packet header: type(1) status(1) length(2, big-endian, header included) spid(2) packetId(1) window(1).
' Status bit 0x01 ends a message, 0x08 asks to reset the (pooled) connection.
Friend Class PacketIO
    Public Const PacketSize As Integer = 4096      ' we send no ENVCHANGE 4, so both sides keep 4096
    Private ReadOnly s As Stream

    Public Sub New(s As Stream)
        Me.s = s
    End Sub

    ' One whole message; Nothing when the client has closed the connection.
    Public Function Read(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim hdr(7) As Byte
        Dim first = True
        Do
            If Not Fill(hdr) Then Return Nothing
            Dim data(((CInt(hdr(2)) << 8) Or hdr(3)) - 9) As Byte
            If Not Fill(data) Then Return Nothing
            If first Then type = hdr(0) : status = hdr(1) : first = False
            body.Write(data, 0, data.Length)
        Loop Until (hdr(1) And 1) <> 0
        Return body.ToArray()
    End Function

    Private Function Fill(buf As Byte()) As Boolean
        Try
            s.ReadExactly(buf)
            Return True
        Catch e As Exception When TypeOf e Is EndOfStreamException OrElse TypeOf e Is IOException
            Return False
        End Try
    End Function

    ' Sends a reply (type 4) in as many packets as needed.
    Public Sub Send(payload As Byte())
        Dim pos = 0
        Dim id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, payload.Length - pos)
            Dim last = pos + n >= payload.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = 4 : pkt(1) = CByte(If(last, 1, 0)) : pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            ' Bytes 4 and 5 hold the SPID big-endian, so every reply packet on every connection
            ' carries SPID 51, whereas SQL Server puts the session's own SPID there; the window
            ' byte 7 stays 0.
            pkt(5) = 51 : pkt(6) = CByte(id And &HFF)
            Buffer.BlockCopy(payload, pos, pkt, 8, n)
            s.Write(pkt, 0, pkt.Length)
            pos += n : id += 1
        Loop Until pos >= payload.Length
        s.Flush()
    End Sub
End Class

' Little-endian reader over a request payload.
Friend Class ByteReader
    Private ReadOnly b As Byte()
    Public Pos As Integer

    Public Sub New(b As Byte(), pos As Integer)
        Me.b = b : Me.Pos = pos
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= b.Length
        End Get
    End Property

    Public Function Peek() As Byte
        Return b(Pos)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        If n < 0 OrElse Pos + n > b.Length Then Throw New SqlError(4002, "The incoming tabular data stream (TDS) protocol stream is incorrect.")
        Dim r = b.AsSpan(Pos, n).ToArray()
        Pos += n
        Return r
    End Function

    Public Function U8() As Byte
        Return Bytes(1)(0)
    End Function
    Public Function U16() As Integer
        Return BinaryPrimitives.ReadUInt16LittleEndian(Bytes(2))
    End Function
    Public Function I16() As Short
        Return BinaryPrimitives.ReadInt16LittleEndian(Bytes(2))
    End Function
    Public Function I32() As Integer
        Return BinaryPrimitives.ReadInt32LittleEndian(Bytes(4))
    End Function
    Public Function I64() As Long
        Return BinaryPrimitives.ReadInt64LittleEndian(Bytes(8))
    End Function
    Public Function UStr(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function
    ' Little-endian unsigned integer of n bytes (n <= 8).
    Public Function UInt(n As Integer) As Long
        Dim v = 0L
        Dim data = Bytes(n)
        For k = n - 1 To 0 Step -1
            v = (v << 8) Or data(k)
        Next
        Return v
    End Function

    ' A PLP value: 8-byte total length (all ones = NULL), then chunks (4-byte length + data) up to a 0 chunk.
    Public Function Plp() As Byte()
        If I64() = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Bytes(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function
End Class

Friend Module Tds
    Private ReadOnly BaseDate As New DateTime(1900, 1, 1)
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS

    ' Batches, RPCs and TM requests start with ALL_HEADERS: a total length, then headers of
    ' length(4) type(2) data. Returns where the request itself starts.
    Public Function SkipAllHeaders(b As Byte()) As Integer
        If b.Length < 4 Then Return 0
        Dim total = BinaryPrimitives.ReadInt32LittleEndian(b)
        If total < 4 OrElse total > b.Length Then Return 0
        Dim p = 4
        While p < total
            If p + 6 > total Then Return 0
            Dim l = BinaryPrimitives.ReadInt32LittleEndian(b.AsSpan(p))
            If l < 6 OrElse p + l > total Then Return 0
            p += l
        End While
        Return total
    End Function

    ' Reads the TYPE_INFO and value of an RPC parameter; returns the value as bound to SQLite.
    Public Function ReadValue(r As ByteReader, ByRef isText As Boolean) As Object
        Dim t = r.U8()
        Select Case t
            Case &H1F : Return DBNull.Value                                 ' NULLTYPE
            Case &H30, &H32 : Return CLng(r.U8())                           ' TINYINT, BIT
            Case &H34 : Return CLng(r.I16())                      ' SMALLINT
            Case &H38 : Return CLng(r.I32())                                ' INT
            Case &H7F : Return r.I64()                                      ' BIGINT
            Case &H3B : Return CDbl(BitConverter.Int32BitsToSingle(r.I32())) ' REAL
            Case &H3E : Return BitConverter.Int64BitsToDouble(r.I64())      ' FLOAT
            Case &H3D, &H3A : Return DateValue(r, If(t = &H3D, 8, 4))       ' DATETIME, SMALLDATETIME
            Case &H3C, &H7A : Return MoneyValue(r, If(t = &H3C, 8, 4))      ' MONEY, SMALLMONEY
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24                          ' INTN BITN FLTN MONEYN DATETIMN GUID
                r.U8()
                Dim len = r.U8()
                If len = 0 Then Return DBNull.Value
                Select Case t
                    Case &H26 : Return If(len = 8, r.I64(), If(len = 1, r.UInt(1), CLng(If(len = 2, r.I16(), r.I32()))))
                    Case &H68 : Return CLng(If(r.U8() <> 0, 1, 0))
                    Case &H6D : Return If(len = 8, BitConverter.Int64BitsToDouble(r.I64()), CDbl(BitConverter.Int32BitsToSingle(r.I32())))
                    Case &H6E : Return MoneyValue(r, len)
                    Case &H6F : Return DateValue(r, len)
                    Case Else : Return New Guid(r.Bytes(16)).ToString()
                End Select
            Case &H6A, &H6C                                                 ' DECIMALN, NUMERICN
                r.U8() : r.U8()
                Dim scale = r.U8()
                Dim len = r.U8()
                If len = 0 Then Return DBNull.Value
                Dim negative = r.U8() = 0
                Dim mag(11) As Byte
                Array.Copy(r.Bytes(len - 1), mag, Math.Min(12, len - 1))
                Dim d As New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), negative, scale)
                If scale = 0 AndAlso Math.Abs(d) <= Long.MaxValue Then Return CLng(d)
                Return CDbl(d)
            Case &H28, &H29, &H2A, &H2B                                     ' DATE, TIME, DATETIME2, DATETIMEOFFSET
                Dim scale = If(t = &H28, 0, CInt(r.U8()))
                Dim len = r.U8()
                If len = 0 Then Return DBNull.Value
                Dim timeLen = len - If(t = &H28, 3, If(t = &H29, 0, If(t = &H2A, 3, 5)))
                Dim ticks = r.UInt(timeLen) * CLng(Math.Pow(10, 7 - scale))
                If t = &H29 Then Return TimeSpan.FromTicks(ticks).ToString("hh\:mm\:ss\.fffffff")
                Dim d = New DateTime(1, 1, 1).AddDays(r.UInt(3)).AddTicks(ticks)
                If t = &H2B Then d = d.AddMinutes(r.I16())
                Return d.ToString(Engine.DateFormat, Globalization.CultureInfo.InvariantCulture)
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF                          ' (VAR)BINARY, (VAR)CHAR, N(VAR)CHAR
                Dim maxLen = r.U16()
                Dim binary = t = &HA5 OrElse t = &HAD
                If Not binary Then r.Bytes(5) : isText = True
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = r.Plp()
                Else
                    Dim n = r.U16()
                    data = If(n = &HFFFF, Nothing, r.Bytes(n))
                End If
                If data Is Nothing Then Return DBNull.Value
                If binary Then Return data
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
            Case Else
                Throw New SqlError(8016, $"The incoming RPC has a parameter of unsupported data type 0x{t:X2}.")
        End Select
    End Function

    Private Function DateValue(r As ByteReader, len As Integer) As String
        Dim d = If(len = 8, BaseDate.AddDays(r.I32()).AddMilliseconds(Math.Round(r.UInt(4) * 10 / 3.0)),
                            BaseDate.AddDays(r.UInt(2)).AddMinutes(r.UInt(2)))
        Return d.ToString(Engine.DateFormat, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function MoneyValue(r As ByteReader, len As Integer) As Double
        If len = 4 Then Return r.I32() / 10000.0
        Dim hi = CLng(r.I32()), lo = r.UInt(4)
        Return ((hi << 32) Or lo) / 10000.0
    End Function
End Module

' Builds the tokens of one reply.
Friend Class TokenWriter
    Private ReadOnly ms As New MemoryStream()
    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public Sub U8(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        U16(v And &HFFFF) : U16(v >> 16)
    End Sub
    Public Sub I64(v As Long)
        For k = 0 To 7
            U8(CInt((v >> (8 * k)) And &HFF))
        Next
    End Sub
    Public Sub Raw(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarChar(s As String)       ' 1-byte length in characters + UTF-16
        U8(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)      ' 2-byte length in characters + UTF-16
        U16(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token with a 2-byte length before its body.
    Private Sub Sized(token As Integer, body As Action(Of TokenWriter))
        Dim w As New TokenWriter()
        body(w)
        Dim b = w.ToArray()
        U8(token) : U16(b.Length) : Raw(b)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As Byte(), oldValue As Byte())
        Sized(&HE3, Sub(w)
                        w.U8(type)
                        w.U8(newValue.Length) : w.Raw(newValue)
                        w.U8(oldValue.Length) : w.Raw(oldValue)
                    End Sub)
    End Sub

    ' DONE: status (0x01 more, 0x02 error, 0x10 count valid, 0x20 attention), CurCmd, 8-byte count.
    Public Sub Done(status As Integer, curCmd As Integer, count As Long)
        U8(&HFD) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Public Sub ErrorToken(number As Integer, message As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Sized(&HAA, Sub(w)
                        ' State 1, class 16 and line number 1 are fixed for every error, and the
                        ' procedure name is always empty, whereas SQL Server fills these from the
                        ' error and the failing statement.
                        w.I32(number) : w.U8(1) : w.U8(16)
                        w.UsVarChar(message) : w.BVarChar("SqlServerStandIn") : w.BVarChar("")
                        w.I32(1)
                    End Sub)
    End Sub

    ' ENVCHANGE database and collation (the collation is required by the client), LOGINACK for TDS 7.4, DONE.
    Public Sub LoginReply(database As String)
        Sized(&HE3, Sub(w)
                        w.U8(1) : w.BVarChar(database) : w.BVarChar("master")
                    End Sub)
        ' The collation ENVCHANGE always carries the fixed Tds.Collation, whichever database was
        ' named, whereas SQL Server sends that database's own collation.
        EnvChange(7, Tds.Collation, {})
        Sized(&HAD, Sub(w)
                        w.U8(1) : w.Raw({&H74, 0, 0, 4}) : w.BVarChar("Microsoft SQL Server")
                        w.Raw({16, 0, &H10, 0})
                    End Sub)
        Done(0, 0, 0)
    End Sub

    ' COLMETADATA and ROW tokens.
    Public Sub Result(rs As ResultSet)
        Dim n = rs.Kinds.Length
        U8(&H81) : U16(n)
        For i = 0 To n - 1
            ' Every column is reported as nullable with UserType 0, whatever the source column
            ' allows, whereas SQL Server reports each column's real nullability.
            I32(0) : U16(&H9)                       ' UserType, Flags: nullable
            Select Case rs.Kinds(i)
                Case ColKind.Int : Raw({&H26, 4})
                Case ColKind.BigInt : Raw({&H26, 8})
                Case ColKind.Bit : Raw({&H68, 1})
                Case ColKind.Float : Raw({&H6D, 8})
                Case ColKind.DateTime : Raw({&H6F, 8})
                ' Numeric columns are always described as precision 38 and scale 0, and Value
                ' truncates each value to a whole number, so fractional digits never reach the
                ' client, whereas SQL Server sends the column's declared precision and scale.
                Case ColKind.Numeric : Raw({&H6C, 17, 38, 0})
                Case ColKind.NVarChar : U8(&HE7) : U16(8000) : Raw(Tds.Collation)
                Case ColKind.NVarCharMax : U8(&HE7) : U16(&HFFFF) : Raw(Tds.Collation)
                Case ColKind.VarBinary : U8(&HA5) : U16(&HFFFF)
            End Select
            BVarChar(rs.Names(i))
        Next
        For Each row In rs.Rows
            U8(&HD1)
            For i = 0 To n - 1
                Value(rs.Kinds(i), row(i))
            Next
        Next
    End Sub

    Private Sub Value(kind As ColKind, v As Object)
        If TypeOf v Is DBNull Then
            Select Case kind
                Case ColKind.NVarChar : U16(&HFFFF)
                Case ColKind.NVarCharMax, ColKind.VarBinary : I64(-1)
                Case Else : U8(0)
            End Select
            Return
        End If
        Select Case kind
            Case ColKind.Int : U8(4) : I32(CInt(v))
            Case ColKind.BigInt : U8(8) : I64(CLng(v))
            Case ColKind.Bit : U8(1) : U8(If(CBool(v), 1, 0))
            Case ColKind.Float : U8(8) : I64(BitConverter.DoubleToInt64Bits(CDbl(v)))
            Case ColKind.DateTime
                Dim d = CDate(v)
                Dim days = (d.Date - BaseDate).Days
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                If ticks >= 300L * 86400 Then days += 1 : ticks = 0
                U8(8) : I32(days) : I32(CInt(ticks))
            Case ColKind.Numeric
                Dim bits = Decimal.GetBits(Decimal.Truncate(CDec(v)))
                U8(17) : U8(If(CDec(v) < 0, 0, 1))
                I32(bits(0)) : I32(bits(1)) : I32(bits(2)) : I32(0)
            Case ColKind.NVarChar
                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                U16(b.Length) : Raw(b)
            Case Else                                   ' PLP: total length, one chunk, terminator
                Dim b = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                I64(b.Length)
                If b.Length > 0 Then I32(b.Length) : Raw(b)
                I32(0)
        End Select
    End Sub
End Class
