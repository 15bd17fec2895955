' Stand-in for SQL Server (a TDS endpoint that hands the SQL to PostgreSQL), written for this
' project's tests and local runs. This file: one client connection. PRELOGIN and LOGIN7, then
' SQL batches, sp_executesql RPCs and transaction requests, each run on this client's own
' PostgreSQL connection, with the rows sent back as TDS tokens.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

Public Class Session
    ' Packet types (MS-TDS 2.2.3.1.1)
    Private Const SqlBatch As Byte = 1, Rpc As Byte = 3, Reply As Byte = 4, Attention As Byte = 6
    Private Const Login7 As Byte = 16, TransMgr As Byte = 14, PreLogin As Byte = 18
    ' DONE status bits and CurCmd values
    Private Const DoneMore = 1, DoneError = 2, DoneCount = &H10, DoneAttn = &H20
    Private Const CmdSelect = &HC1, CmdUpdate = &HC5
    Private Const TokDone = &HFD, TokDoneProc = &HFE, TokDoneInProc = &HFF
    ' SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, flags, sort id 52
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly client As TcpClient
    Private ReadOnly io As TdsStream
    Private pg As NpgsqlConnection
    Private inTransaction As Boolean
    Private transactionId As Long

    Public Sub New(c As TcpClient)
        client = c
        io = New TdsStream(c.GetStream())
    End Sub

    Public Sub Run()
        Try
            Do
                Dim msgType As Byte, status As Byte
                Dim msg = io.Receive(msgType, status)
                If msg Is Nothing Then Exit Do
                ' RESETCONNECTION: a pooled connection taken again; drop what the last user left open
                If (status And 8) <> 0 AndAlso inTransaction Then PgExec("ROLLBACK") : inTransaction = False
                Select Case msgType
                    Case PreLogin : SendPreLogin()
                    Case Login7 : DoLogin(msg)
                    Case SqlBatch
                        Dim r As New TdsReader(msg)
                        r.SkipAllHeaders()
                        Execute(r.Chars((msg.Length - r.Pos) \ 2), Nothing, False)
                    Case Rpc : DoRpc(msg)
                    Case TransMgr : DoTransaction(msg)
                    ' Each request runs to completion before the next packet is read, so an
                    ' attention only gets its acknowledging DONE and cancels nothing. SQL Server,
                    ' by contrast, stops the running batch.
                    Case Attention
                        Dim w As New TdsWriter()
                        w.Done(TokDone, DoneAttn, 0, 0)
                        io.Send(Reply, w.ToArray())
                    Case Else
                        Throw New IOException("unexpected TDS packet type " & msgType)
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' the client went away
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer stand-in: session ended: " & ex.ToString())
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>PRELOGIN answer: version, encryption NOT_SUP (so the login comes in plain text),
    ''' no instance, no thread id, no MARS.</summary>
    Private Sub SendPreLogin()
        Dim options As (Id As Integer, Value As Byte())() = {
            (0, New Byte() {15, 0, 7, 208, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}),
            (3, New Byte() {0, 0, 0, 0}), (4, New Byte() {0})}
        Dim w As New TdsWriter()
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.U8(o.Id)
            w.U8(offset >> 8) : w.U8(offset) : w.U8(o.Value.Length >> 8) : w.U8(o.Value.Length)
            offset += o.Value.Length
        Next
        w.U8(&HFF)
        For Each o In options : w.Raw(o.Value) : Next
        io.Send(Reply, w.ToArray())
    End Sub

    ''' <summary>LOGIN7: any user and password; the database is always "voucher".</summary>
    Private Sub DoLogin(msg As Byte())
        Dim requested = BitConverter.ToInt32(msg, 8)
        Dim size = If(requested < 512 OrElse requested > 32767, 4096, requested)
        Dim w As New TdsWriter()
        Try
            pg = New NpgsqlConnection(Program.VoucherConnString)
            pg.Open()
        Catch ex As Exception
            w.ErrorToken("Login failed: PostgreSQL: " & PgMessage(ex))
            w.Done(TokDone, DoneError, 0, 0)
            io.Send(Reply, w.ToArray())
            Throw New IOException("login failed", ex)
        End Try
        w.EnvChange(1, "voucher", "master")
        w.EnvChange(7, Collation, New Byte() {})
        w.EnvChange(2, "us_english", "")
        w.EnvChange(4, size.ToString(CultureInfo.InvariantCulture), "4096")
        w.Sized(&HAD, Sub(t)
                          t.U8(1) ' SQL_TSQL
                          t.Raw(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4, high byte first
                          t.BVarChar("Microsoft SQL Server")
                          t.Raw(New Byte() {15, 0, 7, 208})
                      End Sub)
        w.Done(TokDone, 0, 0, 0)
        io.Send(Reply, w.ToArray())
        io.PacketSize = size
    End Sub

    ''' <summary>Transaction manager request: begin (5), commit (7), rollback (8).</summary>
    Private Sub DoTransaction(msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim request = r.U16()
        Dim w As New TdsWriter()
        Try
            ' Only begin, commit and rollback act. Any other request, such as a savepoint, gets a
            ' plain DONE and changes nothing. A single commit ends the whole transaction even
            ' after several begins, unlike SQL Server's nesting count.
            Select Case request
                Case 5
                    If Not inTransaction Then PgExec("BEGIN")
                    inTransaction = True
                    transactionId += 1
                    w.EnvChange(8, BitConverter.GetBytes(transactionId), New Byte() {})
                Case 7, 8
                    If inTransaction Then PgExec(If(request = 7, "COMMIT", "ROLLBACK"))
                    inTransaction = False
                    w.EnvChange(If(request = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(transactionId))
            End Select
            w.Done(TokDone, 0, 0, 0)
        Catch ex As Exception
            w.ErrorToken(PgMessage(ex))
            w.Done(TokDone, DoneError, 0, 0)
        End Try
        io.Send(Reply, w.ToArray())
    End Sub

    Private Sub PgExec(sql As String)
        Using cmd As New NpgsqlCommand(sql, pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>RPC: sp_executesql only (ProcID 10 or by name): statement, declarations, values.</summary>
    Private Sub DoRpc(msg As Byte())
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim nameLen = r.U16()
        Dim procName = If(nameLen = &HFFFF, If(r.U16() = 10, "sp_executesql", "?"), r.Chars(nameLen))
        r.U16() ' option flags
        Dim values As New List(Of (Name As String, Value As Object))
        Dim problem As String = Nothing
        If Not procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            problem = "The SQL Server stand-in runs only sp_executesql, not " & procName & "."
        Else
            Try
                While Not r.AtEnd AndAlso r.Data(r.Pos) < &H80 ' &H80/&HFF would start another RPC
                    Dim name = r.Chars(r.U8())
                    ' The status flags are ignored, so output parameters never come back with a
                    ' value. SQL Server would return them as RETURNVALUE tokens.
                    r.U8() ' status flags
                    values.Add((name, ReadValue(r)))
                End While
                If values.Count = 0 OrElse TypeOf values(0).Value IsNot String Then problem = "sp_executesql needs a statement."
            Catch ex As NotSupportedException
                problem = ex.Message
            End Try
        End If
        If problem IsNot Nothing Then
            Dim w As New TdsWriter()
            w.ErrorToken(problem)
            w.Done(TokDoneProc, DoneError, 0, 0)
            io.Send(Reply, w.ToArray())
            Return
        End If
        ' The declarations, the second value, are skipped. The parameters therefore take the types
        ' PostgreSQL infers from the statement, not the types the client declared.
        Execute(CStr(values(0).Value), values.Skip(2).ToList(), True)
    End Sub

    ''' <summary>Reads one parameter's TYPE_INFO and value; Nothing for NULL.</summary>
    Private Shared Function ReadValue(r As TdsReader) As Object
        Dim type = r.U8()
        Select Case type
            Case &H26, &H6D, &H68 ' INTN, FLTN, BITN
                r.U8()
                Dim len = r.U8()
                If len = 0 Then Return Nothing
                Dim b = r.Bytes(len)
                If type = &H68 Then Return b(0) <> 0
                If type = &H6D Then Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                Select Case len
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.U8()
                r.U8()
                Dim scale = r.U8()
                Dim len = r.U8()
                If len = 0 Then Return Nothing
                Dim positive = r.U8() = 1
                Dim magnitude = New BigInteger(r.Bytes(len - 1).Concat(New Byte() {0}).ToArray())
                Dim text = BigInteger.Abs(magnitude).ToString(CultureInfo.InvariantCulture).PadLeft(scale + 1, "0"c)
                If scale > 0 Then text = text.Insert(text.Length - scale, ".")
                Return Decimal.Parse(If(positive, "", "-") & text, CultureInfo.InvariantCulture)
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim maxLen = r.U16()
                r.Bytes(5) ' collation
                Dim b As Byte()
                If maxLen = &HFFFF Then
                    b = r.Plp()
                Else
                    Dim len = r.U16()
                    b = If(len = &HFFFF, Nothing, r.Bytes(len))
                End If
                If b Is Nothing Then Return Nothing
                ' VARCHAR and CHAR bytes are decoded as Latin-1 whatever collation the client
                ' sent, whereas SQL Server uses the code page of that collation.
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
            Case &H63, &H23 ' NTEXT, TEXT
                r.I32()
                r.Bytes(5)
                Dim len = r.I32()
                If len = -1 Then Return Nothing
                Dim b = r.Bytes(len)
                Return If(type = &H63, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
            Case Else
                Throw New NotSupportedException("parameter type 0x" & type.ToString("X2") & " is not supported by the SQL Server stand-in")
        End Select
    End Function

    ''' <summary>Runs sql (with the RPC's parameter values, if any) on PostgreSQL and sends the
    ''' result sets, the row counts and any error.</summary>
    Private Sub Execute(sql As String, params As List(Of (Name As String, Value As Object)), isRpc As Boolean)
        Dim w As New TdsWriter()
        Dim names As New Dictionary(Of String, String)
        SqlText.AddNames(sql, names)
        Dim doneToken = If(isRpc, TokDoneInProc, TokDone)
        Try
            Dim text = SqlText.RewriteConvert(sql)
            Using cmd As New NpgsqlCommand()
                cmd.Connection = pg
                cmd.CommandTimeout = 0
                If params IsNot Nothing Then
                    Dim index As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To params.Count - 1
                        index.TryAdd(If(params(i).Name.StartsWith("@"), params(i).Name, "@" & params(i).Name), i)
                    Next
                    Dim used As New HashSet(Of Integer)
                    text = SqlText.RewriteParams(text, index, used)
                    For Each i In used
                        cmd.Parameters.Add(ToPg("p" & i, params(i).Value))
                    Next
                End If
                cmd.CommandText = text
                Dim affected As Integer
                Using rdr = cmd.ExecuteReader()
                    Do
                        If rdr.FieldCount > 0 Then WriteResultSet(w, rdr, names, doneToken)
                    Loop While rdr.NextResult()
                    rdr.Close()
                    affected = rdr.RecordsAffected
                End Using
                ' One DONE with a count is sent for the whole batch, holding the reader's total,
                ' whereas SQL Server sends one DONE per statement.
                If affected >= 0 Then w.Done(doneToken, DoneMore Or DoneCount, CmdUpdate, affected)
            End Using
            If isRpc Then
                w.U8(&H79) : w.U32(0) ' RETURNSTATUS 0
                w.Done(TokDoneProc, 0, 0, 0)
            Else
                w.Done(TokDone, 0, 0, 0)
            End If
        Catch ex As Exception
            w.ErrorToken(PgMessage(ex))
            w.Done(If(isRpc, TokDoneProc, TokDone), DoneError, 0, 0)
        End Try
        io.Send(Reply, w.ToArray())
    End Sub

    ''' <summary>A parameter for PostgreSQL. Values go as untyped text, so PostgreSQL converts them
    ''' to the type the statement compares them with, as SQL Server converts implicitly (an Integer
    ''' parameter against a varchar column, a string against an int column); a number with a
    ''' fraction goes as numeric.</summary>
    Private Shared Function ToPg(name As String, value As Object) As NpgsqlParameter
        If TypeOf value Is Double OrElse TypeOf value Is Decimal Then
            Dim d = CDec(value)
            If d <> Decimal.Truncate(d) Then Return New NpgsqlParameter(name, NpgsqlDbType.Numeric) With {.Value = d}
        End If
        Dim text As Object = DBNull.Value
        If TypeOf value Is Boolean Then
            text = If(CBool(value), "1", "0")
        ElseIf TypeOf value Is Double OrElse TypeOf value Is Decimal Then
            text = Decimal.Truncate(CDec(value)).ToString(CultureInfo.InvariantCulture)
        ElseIf value IsNot Nothing Then
            text = Convert.ToString(value, CultureInfo.InvariantCulture)
        End If
        Return New NpgsqlParameter(name, NpgsqlDbType.Unknown) With {.Value = text}
    End Function

    Private Enum ColKind
        Int4
        Int8
        Dec
        Flt
        Bit
        Str
    End Enum

    ''' <summary>Reads the current result set whole, then sends COLMETADATA, the ROWs and a DONE.</summary>
    Private Shared Sub WriteResultSet(w As TdsWriter, rdr As NpgsqlDataReader, names As Dictionary(Of String, String), doneToken As Integer)
        Dim n = rdr.FieldCount
        Dim kinds(n - 1) As ColKind
        For i = 0 To n - 1
            Dim t = rdr.GetFieldType(i)
            ' Any other field type, dates and times included, falls to Str. Such values go out as
            ' NVARCHAR text made by Convert.ToString, so the client receives strings where SQL
            ' Server would send date types.
            kinds(i) = If(t Is GetType(Int16) OrElse t Is GetType(Int32), ColKind.Int4,
                       If(t Is GetType(Int64), ColKind.Int8,
                       If(t Is GetType(Decimal), ColKind.Dec,
                       If(t Is GetType(Double) OrElse t Is GetType(Single), ColKind.Flt,
                       If(t Is GetType(Boolean), ColKind.Bit, ColKind.Str)))))
        Next
        Dim rows As New List(Of Object())
        Dim scales(n - 1) As Integer, longest(n - 1) As Integer
        While rdr.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                Dim v = rdr.GetValue(i)
                If v Is DBNull.Value Then v = Nothing
                If v IsNot Nothing AndAlso kinds(i) = ColKind.Str AndAlso TypeOf v IsNot String Then v = Convert.ToString(v, CultureInfo.InvariantCulture)
                If v IsNot Nothing AndAlso kinds(i) = ColKind.Dec Then scales(i) = Math.Max(scales(i), CDec(v).Scale)
                If v IsNot Nothing AndAlso kinds(i) = ColKind.Str Then longest(i) = Math.Max(longest(i), CStr(v).Length)
                row(i) = v
            Next
            rows.Add(row)
        End While

        w.U8(&H81) : w.U16(n) ' COLMETADATA
        For i = 0 To n - 1
            ' Every column is flagged nullable, whatever the PostgreSQL column allows.
            w.U32(0) : w.U16(1) ' user type; flags: nullable
            Select Case kinds(i)
                Case ColKind.Int4 : w.U8(&H26) : w.U8(4)
                Case ColKind.Int8 : w.U8(&H26) : w.U8(8)
                Case ColKind.Flt : w.U8(&H6D) : w.U8(8)
                Case ColKind.Bit : w.U8(&H68) : w.U8(1)
                Case ColKind.Dec : w.U8(&H6A) : w.U8(17) : w.U8(38) : w.U8(scales(i))
                Case ColKind.Str
                    w.U8(&HE7) : w.U16(If(longest(i) > 4000, &HFFFF, 8000)) : w.Raw(Collation)
            End Select
            w.BVarChar(SqlText.ColumnName(rdr.GetName(i), names))
        Next
        For Each row In rows
            w.U8(&HD1) ' ROW
            For i = 0 To n - 1
                Dim v = row(i)
                Select Case kinds(i)
                    Case ColKind.Str
                        Dim b = If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(v)))
                        If longest(i) > 4000 Then
                            If b Is Nothing Then
                                w.U64(-1)
                            Else
                                w.U64(b.Length)
                                If b.Length > 0 Then w.U32(b.Length) : w.Raw(b)
                                w.U32(0)
                            End If
                        ElseIf b Is Nothing Then
                            w.U16(&HFFFF)
                        Else
                            w.U16(b.Length) : w.Raw(b)
                        End If
                    Case Else
                        If v Is Nothing Then
                            w.U8(0)
                        Else
                            Select Case kinds(i)
                                Case ColKind.Int4 : w.U8(4) : w.U32(Convert.ToInt32(v))
                                Case ColKind.Int8 : w.U8(8) : w.U64(CLng(v))
                                Case ColKind.Flt : w.U8(8) : w.Raw(BitConverter.GetBytes(Convert.ToDouble(v)))
                                Case ColKind.Bit : w.U8(1) : w.U8(If(CBool(v), 1, 0))
                                Case ColKind.Dec : w.U8(17) : WriteDecimal(w, CDec(v), scales(i))
                            End Select
                        End If
                End Select
            Next
        Next
        w.Done(doneToken, DoneMore Or DoneCount, CmdSelect, rows.Count)
    End Sub

    ''' <summary>DECIMALN value body: sign byte, then value * 10^scale as 16 little-endian bytes.</summary>
    Private Shared Sub WriteDecimal(w As TdsWriter, d As Decimal, scale As Integer)
        w.U8(If(d < 0, 0, 1))
        Dim bits = Decimal.GetBits(Math.Abs(d))
        Dim mag = (New BigInteger(CUInt(bits(2))) << 64) + (New BigInteger(CUInt(bits(1))) << 32) + New BigInteger(CUInt(bits(0)))
        mag *= BigInteger.Pow(10, scale - d.Scale)
        Dim b = mag.ToByteArray()
        Dim out(15) As Byte
        Buffer.BlockCopy(b, 0, out, 0, Math.Min(b.Length, 16))
        w.Raw(out)
    End Sub

    Private Shared Function PgMessage(ex As Exception) As String
        Dim pgEx = TryCast(ex, PostgresException)
        Return If(pgEx IsNot Nothing, pgEx.MessageText, ex.Message)
    End Function
End Class
