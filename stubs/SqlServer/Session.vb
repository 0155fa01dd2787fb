' A stand-in for SQL Server: one client connection speaking TDS 7.4, answered from PostgreSQL.
Imports System.Numerics
Imports NpgsqlTypes

''' <summary>
''' Serves one client connection on its own thread. ReadMessage joins TDS packets until the
''' end-of-message bit, and Run dispatches each message by type. Every reply is built in Out and
''' then cut by Flush into packets of the negotiated size. Login opens the PostgreSQL connection
''' that the session keeps. SQL batches and sp_executesql calls are split into statements,
''' translated, and run on that connection with their parameters. Each result is read whole into
''' memory before its COLMETADATA, ROW and DONE tokens are written.
''' </summary>
Public Class Session
    Private ReadOnly Tcp As TcpClient
    Private ReadOnly Net As NetworkStream
    Private Db As NpgsqlConnection
    Private PacketSize As Integer = 4096
    Private PacketId As Byte = 1
    Private TransactionId As Long
    Private ReadOnly Out As New MemoryStream
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Unnamed As New HashSet(Of String)({"?column?", "sum", "max", "min", "count", "avg", "coalesce", "getdate"})
    Private Shared ReadOnly DayZero As New DateTime(1900, 1, 1)

    Public Sub New(client As TcpClient)
        Tcp = client
        Net = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(msg)
                    Case &H1 : Execute(Text(msg, SkipHeaders(msg), msg.Length), Nothing, False)
                    Case &H3 : Rpc(msg)
                    Case &HE : Transaction(msg)
                    ' An attention message is only answered with a DONE carrying the attention
                    ' bit, and nothing is cancelled, since a request has already finished when
                    ' this loop reads the next message; SQL Server stops the running request.
                    Case &H6 : Done(&HFD, &H20, 0, 0)
                    Case Else : Done(&HFD, 0, 0, 0)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer: session ended: " & ex.ToString())
        Finally
            If Db IsNot Nothing Then Db.Dispose()
            Tcp.Close()
        End Try
    End Sub

    '---------------------------------------------------------------- packets
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream, hdr(7) As Byte
        Do
            If Net.ReadAtLeast(hdr, 8, False) < 8 Then Return Nothing
            type = hdr(0)
            Dim body((hdr(2) * 256 + hdr(3)) - 9) As Byte
            Net.ReadExactly(body, 0, body.Length)
            ms.Write(body, 0, body.Length)
            If (hdr(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Sub Flush()
        Dim data = Out.ToArray(), pos = 0
        Out.SetLength(0)
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos), last = pos + n >= data.Length
            Dim hdr As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, PacketId, 0}
            PacketId = CByte((PacketId + 1) Mod 256)
            Net.Write(hdr, 0, 8)
            Net.Write(data, pos, n)
            pos += n
            If last Then Exit Do
        Loop
    End Sub

    Private Sub W1(b As Integer)
        Out.WriteByte(CByte(b And 255))
    End Sub

    Private Sub W(bytes As Byte())
        Out.Write(bytes, 0, bytes.Length)
    End Sub

    Private Sub W2(v As Integer)
        W(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Private Sub BVar(s As String)   ' B_VARCHAR
        W1(s.Length) : W(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub USVar(s As String)  ' US_VARCHAR
        W2(s.Length) : W(Encoding.Unicode.GetBytes(s))
    End Sub

    ' Writes a token whose body starts with a USHORT length.
    Private Sub Token(type As Integer, body As Action)
        W1(type)
        Dim at = Out.Position
        W2(0)
        body()
        Dim e = Out.Position
        Out.Position = at
        W2(CInt(e - at - 2))
        Out.Position = e
    End Sub

    Private Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        W1(token) : W2(status) : W2(curCmd) : W(BitConverter.GetBytes(count))
    End Sub

    Private Sub ErrorToken(number As Integer, msg As String)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Token(&HAA, Sub()
                        ' Severity is 16 for every number except 2627, which gets 14; state and
                        ' line are always 1 and the server name is always ERP, while SQL Server
                        ' reports the real state and line of the failing statement.
                        W(BitConverter.GetBytes(number)) : W1(1) : W1(If(number = 2627, 14, 16))
                        USVar(msg) : BVar("ERP") : BVar("") : W(BitConverter.GetBytes(1))
                    End Sub)
    End Sub

    '---------------------------------------------------------------- login
    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID, MARS, terminator
        Dim opts = {(0, 6), (1, 1), (2, 1), (3, 0), (4, 1)}
        Dim off = opts.Length * 5 + 1
        For Each o In opts
            W1(o.Item1) : W1(off >> 8) : W1(off And 255) : W1(0) : W1(o.Item2)
            off += o.Item2
        Next
        W1(&HFF)
        ' ENCRYPTION is answered with 2 (not supported), so a client that requires encryption
        ' cannot connect, unlike SQL Server, which can offer TLS.
        W({15, 0, 7, &HD0, 0, 0}) : W1(2) : W1(0) : W1(0)
    End Sub

    Private Sub Login(msg As Byte())
        Dim asked = BitConverter.ToInt32(msg, 8)
        If asked >= 512 AndAlso asked <= 32767 Then PacketSize = asked
        ' The login name and password in the LOGIN7 message are never read and any login succeeds,
        ' unlike SQL Server, which authenticates them.
        Db = Open()
        Token(&HE3, Sub()
                        W1(1) : BVar("Erp") : BVar("master")
                    End Sub)
        Token(&HE3, Sub()
                        W1(7) : W1(5) : W(Collation) : W1(0)
                    End Sub)
        Token(&HAD, Sub()
                        W1(1) : W({&H74, 0, 0, 4}) : BVar("Microsoft SQL Server") : W({15, 0, 7, &HD0})
                    End Sub)
        Token(&HE3, Sub()
                        W1(4) : BVar(PacketSize.ToString()) : BVar("4096")
                    End Sub)
        Done(&HFD, 0, 0, 0)
    End Sub

    '---------------------------------------------------------------- requests
    Private Shared Function SkipHeaders(msg As Byte()) As Integer
        Return BitConverter.ToInt32(msg, 0)
    End Function

    Private Shared Function Text(msg As Byte(), a As Integer, b As Integer) As String
        Return Encoding.Unicode.GetString(msg, a, b - a)
    End Function

    ''' Transaction manager request of SqlConnection.BeginTransaction, Commit and Rollback: the
    ''' PostgreSQL session begins, commits or rolls back, and the client gets its transaction
    ''' descriptor in an ENVCHANGE (8 begin, 9 commit, 10 rollback).
    Private Sub Transaction(msg As Byte())
        Dim request = BitConverter.ToUInt16(msg, SkipHeaders(msg))
        Dim change = Array.IndexOf({5, 7, 8}, CInt(request))
        Try
            ' Only begin, commit and rollback are served, so a save-point request ends here with
            ' error 50000, whereas SQL Server supports it.
            If change < 0 Then Throw New TsqlException("Transaction request " & request & " is not supported by this stand-in.")
            Using cmd As New NpgsqlCommand({"begin", "commit", "rollback"}(change), Db)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ErrorToken(50000, ex.Message)
            Done(&HFD, 2, 0, 0)
            Return
        End Try
        If change = 0 Then TransactionId += 1
        Dim descriptor = BitConverter.GetBytes(TransactionId)
        Token(&HE3, Sub()
                        W1(8 + change)
                        If change = 0 Then W1(8) : W(descriptor) : W1(0) Else W1(0) : W1(8) : W(descriptor)
                    End Sub)
        Done(&HFD, 0, 0, 0)
    End Sub

    ''' RPC: sp_executesql (statement, declarations, parameters…).
    Private Sub Rpc(msg As Byte())
        Dim p = SkipHeaders(msg)
        Dim nameLen = BitConverter.ToUInt16(msg, p) : p += 2
        Dim proc As String
        If nameLen = &HFFFF Then
            proc = If(BitConverter.ToUInt16(msg, p) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(msg, p)) : p += 2
        Else
            proc = Text(msg, p, p + nameLen * 2) : p += nameLen * 2
        End If
        p += 2 ' option flags
        Dim values As New List(Of (String, Object))
        Try
            While p < msg.Length
                Dim n = msg(p) : p += 1
                Dim name = Text(msg, p, p + n * 2).ToLowerInvariant() : p += n * 2 + 1
                values.Add((name, ReadValue(msg, p)))
            End While
        Catch ex As Exception
            values.Clear() : proc = "(unreadable: " & ex.Message & ")"
        End Try
        ' Any procedure other than sp_executesql, named or sent by id, gets error 2812 here,
        ' although SQL Server runs its other system procedures, such as sp_prepare.
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            ErrorToken(2812, "Could not find stored procedure '" & proc & "'.")
            Done(&HFE, 2, &HE0, 0)
            Return
        End If
        Dim args As New Dictionary(Of String, Object)
        For i = 2 To values.Count - 1
            args(values(i).Item1) = values(i).Item2
        Next
        Execute(CStr(values(0).Item2), args, True)
        W1(&H79) : W(BitConverter.GetBytes(0))
        Done(&HFE, 0, &HE0, 0)
    End Sub

    ' Reads TYPE_INFO and a value of an RPC parameter.
    Private Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p) : p += 1
        Dim fixedLen = 0
        Select Case t
            Case &H1F : Return DBNull.Value
            Case &H30 : fixedLen = 1
            Case &H32 : fixedLen = 1
            Case &H34 : fixedLen = 2
            Case &H38, &H3A, &H3B, &H7A : fixedLen = 4
            Case &H7F, &H3C, &H3D, &H3E : fixedLen = 8
        End Select
        If fixedLen > 0 Then
            Dim v = Decode(t, m, p, fixedLen) : p += fixedLen : Return v
        End If
        Select Case t
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H6A, &H6C, &H28, &H29, &H2A, &H2B
                Dim prec = 0, scale = 0
                If t = &H6A OrElse t = &H6C Then
                    p += 1 : prec = m(p) : scale = m(p + 1) : p += 2
                ElseIf t = &H29 OrElse t = &H2A OrElse t = &H2B Then
                    scale = m(p) : p += 1
                ElseIf t <> &H28 Then
                    p += 1
                End If
                Dim n = m(p) : p += 1
                If n = 0 Then Return DBNull.Value
                Dim v = Decode(t, m, p, n, scale) : p += n : Return v
            Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF
                Dim max = BitConverter.ToUInt16(m, p) : p += 2
                If t <> &HA5 AndAlso t <> &HAD Then p += 5
                Dim data As Byte()
                If max = &HFFFF Then
                    Dim total = BitConverter.ToUInt64(m, p) : p += 8
                    If total = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim c = BitConverter.ToInt32(m, p) : p += 4
                        If c = 0 Then Exit Do
                        ms.Write(m, p, c) : p += c
                    Loop
                    data = ms.ToArray()
                Else
                    Dim n = BitConverter.ToUInt16(m, p) : p += 2
                    If n = &HFFFF Then Return DBNull.Value
                    data = New Byte(n - 1) {}
                    Array.Copy(m, p, data, 0, n) : p += n
                End If
                If t = &HA5 OrElse t = &HAD Then Return data
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
            Case &H23, &H63, &H22
                p += 4
                If t <> &H22 Then p += 5
                Dim n = BitConverter.ToInt32(m, p) : p += 4
                If n < 0 Then Return DBNull.Value
                Dim s = If(t = &H63, Encoding.Unicode.GetString(m, p, n), Encoding.Latin1.GetString(m, p, n))
                p += n
                Return If(t = &H22, CObj(m.Skip(p - n).Take(n).ToArray()), s)
        End Select
        Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
    End Function

    Private Shared Function Decode(t As Byte, m As Byte(), p As Integer, n As Integer, Optional scale As Integer = 0) As Object
        Select Case t
            Case &H30, &H32, &H34, &H38, &H7F, &H26, &H68
                Dim v As Long = If(n = 1, m(p), If(n = 2, BitConverter.ToInt16(m, p), If(n = 4, BitConverter.ToInt32(m, p), BitConverter.ToInt64(m, p))))
                If t = &H32 OrElse t = &H68 Then Return v <> 0
                Return If(n = 8, CObj(v), CObj(CInt(v)))
            Case &H3B, &H3E, &H6D
                Return If(n = 4, CDbl(BitConverter.ToSingle(m, p)), BitConverter.ToDouble(m, p))
            Case &H3C, &H7A, &H6E
                Dim v As Long = If(n = 4, BitConverter.ToInt32(m, p), (CLng(BitConverter.ToInt32(m, p)) << 32) Or BitConverter.ToUInt32(m, p + 4))
                Return v / 10000D
            Case &H3D, &H3A, &H6F
                If n = 4 Then Return DayZero.AddDays(BitConverter.ToUInt16(m, p)).AddMinutes(BitConverter.ToUInt16(m, p + 2))
                Return DayZero.AddDays(BitConverter.ToInt32(m, p)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, p + 4) * 10 / 3.0))
            Case &H24
                Return New Guid(m.Skip(p).Take(16).ToArray())
            Case &H6A, &H6C
                Dim mag As New BigInteger(m.Skip(p + 1).Take(n - 1).Concat({CByte(0)}).ToArray())
                Dim v = Decimal.Parse(mag.ToString(), Globalization.CultureInfo.InvariantCulture) / CDec(Math.Pow(10, scale))
                Return If(m(p) = 0, -v, v)
            Case &H28, &H29, &H2A, &H2B
                Dim tl = If(t = &H28, 0, n - If(t = &H2B, 5, If(t = &H2A, 3, 0)))
                Dim ticks As Long = 0
                For i = tl - 1 To 0 Step -1 : ticks = ticks * 256 + m(p + i) : Next
                For i = scale To 6 : ticks *= 10 : Next
                If t = &H29 Then Return New TimeSpan(ticks)
                Dim days = m(p + tl) Or (CInt(m(p + tl + 1)) << 8) Or (CInt(m(p + tl + 2)) << 16)
                Return New DateTime(1, 1, 1).AddDays(days).AddTicks(If(t = &H28, 0, ticks))
        End Select
        Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
    End Function

    '---------------------------------------------------------------- statements
    Private Sub Execute(sql As String, args As Dictionary(Of String, Object), inProc As Boolean)
        Dim stmts = Translator.Split(sql, False)
        Dim tok = If(inProc, &HFF, &HFD)
        If stmts.Count = 0 Then Done(tok, 0, 0, 0)
        For i = 0 To stmts.Count - 1
            Dim more = If(inProc OrElse i < stmts.Count - 1, 1, 0)
            Dim tr As New Translator(If(args Is Nothing, Nothing, args.Keys)) With {.ColumnsOf = AddressOf ColumnsOf}
            Dim pg As String = Nothing
            Try
                pg = tr.Statement(stmts(i))
                If Trace Then Console.WriteLine("T-SQL: " & sql & vbLf & "  PG: " & pg)
                If pg Is Nothing Then Done(tok, more, 0, 0) : Continue For
                Try
                    Run(pg, tr, args, False, tok, more)
                Catch ex As PostgresException When (ex.SqlState = "42883" OrElse ex.SqlState = "42804") AndAlso tr.ParamOrder.Count > 0
                    Run(pg, tr, args, True, tok, more)   ' as SQL Server would, compare a number with a text column as text
                End Try
            Catch ex As Exception
                ' PostgreSQL states not mapped below, and other failures, are all reported as
                ' 50000, whereas SQL Server gives each error its own number.
                Dim number = 50000, text = ex.Message
                Dim pex = TryCast(ex, PostgresException)
                If pex IsNot Nothing Then
                    text = pex.MessageText & If(pex.Detail IsNot Nothing, " " & pex.Detail, "")
                    Select Case pex.SqlState
                        Case "23505" : number = 2627 : text = "Violation of PRIMARY KEY or UNIQUE KEY constraint '" & pex.ConstraintName & "'. Cannot insert duplicate key. " & text
                        Case "23502" : number = 515
                        Case "42P01" : number = 208
                        Case "42703" : number = 207
                        Case "42601" : number = 102
                        Case "22P02", "22007", "22008" : number = 8114
                    End Select
                ElseIf TypeOf ex Is TsqlException Then
                    number = DirectCast(ex, TsqlException).Number
                End If
                If Not Trace Then Console.Error.WriteLine("SqlServer: error " & number & ": " & text & vbLf & "  T-SQL: " & sql & vbLf & "  PG: " & pg)
                ErrorToken(number, text)
                Done(tok, 2 Or more, 0, 0)
            End Try
        Next
    End Sub

    Private Sub Run(pg As String, tr As Translator, args As Dictionary(Of String, Object), asText As Boolean, tok As Integer, more As Integer)
        Using cmd As New NpgsqlCommand(pg, Db)
            For Each name In tr.ParamOrder
                Dim v = args(name)
                cmd.Parameters.Add(MakeParam(If(asText AndAlso Not TypeOf v Is DBNull AndAlso Not TypeOf v Is Byte(), ToText(v), v)))
            Next
            Using rd = cmd.ExecuteReader()
                If rd.FieldCount > 0 Then
                    Dim n = SendRows(rd, tr)
                    Done(tok, &H10 Or more, &HC1, n)
                Else
                    Done(tok, &H10 Or more, CurCmd(tr.Kind), Math.Max(rd.RecordsAffected, 0))
                End If
            End Using
        End Using
    End Sub

    Private Shared Function CurCmd(kind As String) As Integer
        Dim i = Array.IndexOf({"select", "?", "insert", "delete", "update"}, kind)
        Return If(i < 0, 0, i + &HC1)
    End Function

    Private Shared Function MakeParam(v As Object) As NpgsqlParameter
        Dim p As New NpgsqlParameter With {.Value = v}
        Select Case True
            Case TypeOf v Is String, TypeOf v Is DBNull : p.NpgsqlDbType = NpgsqlDbType.Unknown
            Case TypeOf v Is Integer : p.NpgsqlDbType = NpgsqlDbType.Integer
            Case TypeOf v Is Long : p.NpgsqlDbType = NpgsqlDbType.Bigint
            Case TypeOf v Is Double : p.NpgsqlDbType = NpgsqlDbType.Double
            Case TypeOf v Is Decimal : p.NpgsqlDbType = NpgsqlDbType.Numeric
            Case TypeOf v Is DateTime : p.NpgsqlDbType = NpgsqlDbType.Timestamp
            Case TypeOf v Is Boolean : p.NpgsqlDbType = NpgsqlDbType.Boolean
            Case TypeOf v Is Guid : p.NpgsqlDbType = NpgsqlDbType.Uuid
            Case TypeOf v Is Byte() : p.NpgsqlDbType = NpgsqlDbType.Bytea
            Case TypeOf v Is TimeSpan : p.NpgsqlDbType = NpgsqlDbType.Time
        End Select
        Return p
    End Function

    '---------------------------------------------------------------- results
    ' COLMETADATA and ROW tokens for a result; returns the number of rows.
    Private Function SendRows(rd As NpgsqlDataReader, tr As Translator) As Integer
        Dim n = rd.FieldCount, rows As New List(Of Object())
        While rd.Read()
            Dim r(n - 1) As Object
            For i = 0 To n - 1
                r(i) = If(rd.IsDBNull(i), DBNull.Value, rd.GetValue(i))
            Next
            rows.Add(r)
        End While
        W1(&H81) : W2(n)
        Dim kinds(n - 1) As Type, scales(n - 1) As Integer, big(n - 1) As Boolean
        For i = 0 To n - 1
            Dim ft = rd.GetFieldType(i)
            If ft Is GetType(Short) OrElse ft Is GetType(Byte) Then ft = GetType(Integer)
            If ft Is GetType(Single) Then ft = GetType(Double)
            If Not {GetType(Integer), GetType(Long), GetType(Double), GetType(Decimal), GetType(DateTime), GetType(Boolean), GetType(Guid), GetType(Byte())}.Contains(ft) Then ft = GetType(String)
            kinds(i) = ft
            For Each r In rows
                If r(i) Is DBNull.Value Then Continue For
                If ft Is GetType(Decimal) Then scales(i) = Math.Max(scales(i), (Decimal.GetBits(CDec(r(i)))(3) >> 16) And 255)
                If ft Is GetType(String) AndAlso r(i).ToString().Length > 4000 Then big(i) = True
                If ft Is GetType(Byte()) AndAlso DirectCast(r(i), Byte()).Length > 8000 Then big(i) = True
            Next
            W(BitConverter.GetBytes(0)) : W2(1)
            Select Case True
                Case ft Is GetType(Integer) : W1(&H26) : W1(4)
                Case ft Is GetType(Long) : W1(&H26) : W1(8)
                Case ft Is GetType(Double) : W1(&H6D) : W1(8)
                ' Precision is always given as 38, and scale is the largest scale in the returned
                ' rows, not the column's declared precision and scale as SQL Server reports them.
                Case ft Is GetType(Decimal) : W1(&H6A) : W1(17) : W1(38) : W1(scales(i))
                Case ft Is GetType(DateTime) : W1(&H6F) : W1(8)
                Case ft Is GetType(Boolean) : W1(&H68) : W1(1)
                Case ft Is GetType(Guid) : W1(&H24) : W1(16)
                Case ft Is GetType(Byte()) : W1(&HA5) : W2(If(big(i), &HFFFF, 8000))
                ' Text, and every field type not listed above, is described as NVARCHAR with the
                ' fixed collation, whereas SQL Server describes each column by its own type, such
                ' as varchar.
                Case Else : W1(&HE7) : W2(If(big(i), &HFFFF, 8000)) : W(Collation)
            End Select
            Dim name = rd.GetName(i), s As String = Nothing
            If tr.Names.TryGetValue(name, s) OrElse Schema.TryGetValue(name, s) Then
                name = s
            ElseIf Unnamed.Contains(name) Then
                name = ""
            End If
            BVar(name)
        Next
        For Each r In rows
            W1(&HD1)
            For i = 0 To n - 1
                WriteValue(kinds(i), r(i), scales(i), big(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Sub WriteValue(ft As Type, v As Object, scale As Integer, big As Boolean)
        Dim isNull = v Is DBNull.Value
        Select Case True
            Case ft Is GetType(String), ft Is GetType(Byte())
                Dim data = If(isNull, Nothing, If(ft Is GetType(String), Encoding.Unicode.GetBytes(ToText(v)), DirectCast(v, Byte())))
                If big Then
                    If isNull Then W(BitConverter.GetBytes(ULong.MaxValue)) : Return
                    W(BitConverter.GetBytes(CLng(data.Length)))
                    If data.Length > 0 Then W(BitConverter.GetBytes(data.Length)) : W(data)
                    W(BitConverter.GetBytes(0))
                Else
                    If isNull Then W2(&HFFFF) : Return
                    W2(data.Length) : W(data)
                End If
            Case isNull
                W1(0)
            Case ft Is GetType(Integer)
                W1(4) : W(BitConverter.GetBytes(Convert.ToInt32(v)))
            Case ft Is GetType(Long)
                W1(8) : W(BitConverter.GetBytes(CLng(v)))
            Case ft Is GetType(Double)
                W1(8) : W(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case ft Is GetType(Boolean)
                W1(1) : W1(If(CBool(v), 1, 0))
            Case ft Is GetType(Guid)
                W1(16) : W(DirectCast(v, Guid).ToByteArray())
            Case ft Is GetType(DateTime)
                Dim d = CDate(v)
                If d < New DateTime(1753, 1, 1) Then d = New DateTime(1753, 1, 1)
                Dim days = CInt(Math.Floor((d.Date - DayZero).TotalDays))
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks / 10000.0 * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                W1(8) : W(BitConverter.GetBytes(days)) : W(BitConverter.GetBytes(CUInt(ticks)))
            Case ft Is GetType(Decimal)
                Dim d = Math.Round(CDec(v), scale)
                Dim digits = Math.Abs(d).ToString("F" & scale, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
                Dim mag = BigInteger.Parse(digits).ToByteArray()
                Dim bytes(15) As Byte
                Array.Copy(mag, bytes, Math.Min(16, mag.Length))
                W1(17) : W1(If(d < 0, 0, 1)) : W(bytes)
        End Select
    End Sub

    Private Shared Function ToText(v As Object) As String
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
        Return v.ToString()
    End Function
End Class
