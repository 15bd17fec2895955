' Stand-in for SQL Server (a TDS endpoint that hands the SQL to PostgreSQL), written for this
' project's tests and local runs. This file: TDS packets in and out, and the byte writer and
' reader the tokens are built and parsed with (MS-TDS: little-endian except packet headers).
Imports System.IO
Imports System.Text

''' <summary>Reads whole TDS messages (packets up to the one with the EOM bit) and sends messages
''' split into packets of the negotiated size.</summary>
Public Class TdsStream
    Private ReadOnly s As Stream
    Public PacketSize As Integer = 4096

    Public Sub New(stream As Stream)
        s = stream
    End Sub

    ''' <summary>Next message from the client, or Nothing when it has closed the socket.
    ''' msgType and status are those of the message's first packet.</summary>
    Public Function Receive(ByRef msgType As Byte, ByRef status As Byte) As Byte()
        Dim data As New MemoryStream()
        Dim first = True
        Do
            Dim header(7) As Byte
            If Not ReadFull(header, 8) Then Return Nothing
            Dim len = (CInt(header(2)) << 8) Or header(3)
            If len < 8 Then Throw New IOException("bad TDS packet length")
            Dim body(len - 9) As Byte
            If Not ReadFull(body, len - 8) Then Return Nothing
            data.Write(body, 0, body.Length)
            If first Then msgType = header(0) : status = header(1) : first = False
            If (header(1) And 1) <> 0 Then Return data.ToArray()
        Loop
    End Function

    Private Function ReadFull(buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = s.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends payload as one message of the given packet type.</summary>
    Public Sub Send(msgType As Byte, payload As Byte())
        Dim room = PacketSize - 8
        Dim pos = 0
        Dim packetId As Byte = 1
        Do
            Dim n = Math.Min(room, payload.Length - pos)
            Dim last = pos + n >= payload.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = msgType
            pkt(1) = If(last, CByte(1), CByte(0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And 255)
            pkt(6) = packetId
            Buffer.BlockCopy(payload, pos, pkt, 8, n)
            s.Write(pkt, 0, pkt.Length)
            packetId = CByte((packetId + 1) And 255)
            pos += n
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub
End Class

''' <summary>Builds a token stream.</summary>
Public Class TdsWriter
    Private ReadOnly m As New MemoryStream()

    Public Function ToArray() As Byte()
        Return m.ToArray()
    End Function

    Public Sub U8(v As Integer)
        m.WriteByte(CByte(v And 255))
    End Sub
    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub
    Public Sub U32(v As Long)
        m.Write(BitConverter.GetBytes(CUInt(v And &HFFFFFFFFL)), 0, 4)
    End Sub
    Public Sub U64(v As Long)
        m.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Public Sub Raw(b As Byte())
        m.Write(b, 0, b.Length)
    End Sub
    ''' <summary>UCS-2 characters with no length.</summary>
    Public Sub Chars(text As String)
        Raw(Encoding.Unicode.GetBytes(text))
    End Sub
    ''' <summary>B_VARCHAR: a byte of character count, then the characters.</summary>
    Public Sub BVarChar(text As String)
        If text.Length > 255 Then text = text.Substring(0, 255)
        U8(text.Length) : Chars(text)
    End Sub
    ''' <summary>US_VARCHAR: a USHORT of character count, then the characters.</summary>
    Public Sub UsVarChar(text As String)
        If text.Length > 32767 Then text = text.Substring(0, 32767)
        U16(text.Length) : Chars(text)
    End Sub

    ''' <summary>A token whose body is built by body(w) and preceded by its USHORT length.</summary>
    Public Sub Sized(tokenType As Integer, body As Action(Of TdsWriter))
        Dim inner As New TdsWriter()
        body(inner)
        Dim b = inner.ToArray()
        U8(tokenType) : U16(b.Length) : Raw(b)
    End Sub

    ''' <summary>ENVCHANGE with B_VARCHAR values (database, language, packet size).</summary>
    Public Sub EnvChange(kind As Integer, newValue As String, oldValue As String)
        Sized(&HE3, Sub(w)
                        w.U8(kind) : w.BVarChar(newValue) : w.BVarChar(oldValue)
                    End Sub)
    End Sub

    ''' <summary>ENVCHANGE with B_VARBYTE values (collation, transactions).</summary>
    Public Sub EnvChange(kind As Integer, newValue As Byte(), oldValue As Byte())
        Sized(&HE3, Sub(w)
                        w.U8(kind) : w.U8(newValue.Length) : w.Raw(newValue)
                        w.U8(oldValue.Length) : w.Raw(oldValue)
                    End Sub)
    End Sub

    ''' <summary>DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF).</summary>
    Public Sub Done(tokenType As Integer, status As Integer, curCmd As Integer, rowCount As Long)
        U8(tokenType) : U16(status) : U16(curCmd) : U64(rowCount)
    End Sub

    Public Sub ErrorToken(message As String)
        Sized(&HAA, Sub(w)
                        w.U32(50000) : w.U8(1) : w.U8(16) ' number, state, class
                        w.UsVarChar(message) : w.BVarChar("postgres") : w.BVarChar("")
                        w.U32(1) ' line number
                    End Sub)
    End Sub
End Class

''' <summary>Reads the fields of a client message.</summary>
Public Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(d As Byte(), Optional start As Integer = 0)
        Data = d : Pos = start
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property
    Public Function U8() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function
    Public Function Chars(count As Integer) As String
        Pos += count * 2
        Return Encoding.Unicode.GetString(Data, Pos - count * 2, count * 2)
    End Function
    ''' <summary>Skips ALL_HEADERS (its first DWORD is its total length).</summary>
    Public Sub SkipAllHeaders()
        Dim total = BitConverter.ToInt32(Data, Pos)
        Pos += total
    End Sub
    ''' <summary>A PLP value (long NVARCHAR etc.): total length, chunks, terminator; Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        If I64() = -1 Then Return Nothing
        Dim m As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Return m.ToArray()
            m.Write(Data, Pos, n)
            Pos += n
        Loop
    End Function
End Class
