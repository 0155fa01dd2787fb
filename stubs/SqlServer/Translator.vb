' A stand-in for SQL Server: turns the T-SQL the program sends into PostgreSQL.
' Names are folded to lower case and quoted on the PostgreSQL side; Names keeps the spelling the
' statement used, so result columns come back as the query wrote them.

Public Class Tok
    Public Kind As Char   ' W word, S string, Q quoted or bracketed name, N number, O operator
    Public Text As String

    Public Sub New(k As Char, t As String)
        Kind = k : Text = t
    End Sub

    Public ReadOnly Property Low As String
        Get
            Return Text.ToLowerInvariant()
        End Get
    End Property

    Public Function Iss(ParamArray w As String()) As Boolean
        Return Kind = "W"c AndAlso Array.IndexOf(w, Low) >= 0
    End Function
End Class

Public Class Translator
    ' Reserved words: never taken for a name, and never for a function when followed by "(".
    Shared ReadOnly Kw As New HashSet(Of String)(("select from where and or not as on join left right inner outer full cross " &
        "group by order asc desc having insert into values update set delete null is in like between distinct all union " &
        "except intersect case when then else end exists create table view primary key default constraint unique foreign " &
        "references check top with escape collate some any over partition add alter drop column index if begin return " &
        "declare exec execute proc procedure function trigger identity clustered nonclustered nocheck print use percent " &
        "database go rowguidcol").Split(" "c))
    ' After these a name followed by "(" is a table with its column list, not a function call.
    Shared ReadOnly NoFunc As New HashSet(Of String)({"into", "insert", "table", "view", "references", "index", "update"})
    Shared ReadOnly CharTypes As New HashSet(Of String)({"char", "nchar", "varchar", "nvarchar", "text", "ntext", "sysname"})
    Shared ReadOnly DateTypes As New HashSet(Of String)({"datetime", "smalldatetime", "datetime2", "date"})

    Public Names As New Dictionary(Of String, String)          ' lower case → spelling in the statement
    Public ParamOrder As New List(Of String)                   ' @names in the order of $1, $2, …
    Public ReadOnly Given As ICollection(Of String)            ' @names the client sent (lower case)
    Public ColumnsOf As Func(Of String, ICollection(Of String)) ' the columns of a table (for UPDATE … FROM)
    Public FixedParams As Dictionary(Of String, String)        ' CREATE FUNCTION: @name → $n
    Public Kind As String = ""                                 ' first word of the statement
    Private Qualify As ICollection(Of String), QualifyWith As String

    Public Sub New(given As ICollection(Of String))
        Me.Given = If(given, New List(Of String))
    End Sub

    '---------------------------------------------------------------- tokens
    Public Shared Function Tokenize(s As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = s.Length
        While i < n
            Dim c = s(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso s(i + 1) = "-"c Then
                While i < n AndAlso s(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                Dim e = s.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso s(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                r.Add(New Tok("S"c, ReadQuoted(s, i, "'"c)))
            ElseIf c = "["c Then
                r.Add(New Tok("Q"c, ReadQuoted(s, i, "]"c)))
            ElseIf c = """"c Then
                r.Add(New Tok("Q"c, ReadQuoted(s, i, """"c)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(s(i + 1))) Then
                Dim j = i
                If c = "0"c AndAlso i + 1 < n AndAlso (s(i + 1) = "x"c OrElse s(i + 1) = "X"c) Then
                    j += 2
                    While j < n AndAlso Uri.IsHexDigit(s(j)) : j += 1 : End While
                    r.Add(New Tok("N"c, "'\x" & s.Substring(i + 2, j - i - 2) & "'::bytea"))
                Else
                    While j < n AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
                    If j < n AndAlso (s(j) = "e"c OrElse s(j) = "E"c) Then
                        Dim k = j + 1
                        If k < n AndAlso (s(k) = "+"c OrElse s(k) = "-"c) Then k += 1
                        If k < n AndAlso Char.IsDigit(s(k)) Then
                            j = k
                            While j < n AndAlso Char.IsDigit(s(j)) : j += 1 : End While
                        End If
                    End If
                    r.Add(New Tok("N"c, s.Substring(i, j - i)))
                End If
                i = j
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                Dim j = i + 1
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0) : j += 1 : End While
                r.Add(New Tok("W"c, s.Substring(i, j - i)))
                i = j
            Else
                Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                If two = "<>" OrElse two = ">=" OrElse two = "<=" OrElse two = "!=" OrElse two = "!<" OrElse two = "!>" Then
                    r.Add(New Tok("O"c, two)) : i += 2
                Else
                    r.Add(New Tok("O"c, c.ToString())) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    Private Shared Function ReadQuoted(s As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder, j = i + 1
        ' A string or bracketed name with no closing quote runs to the end of the text without
        ' error; SQL Server reports an unclosed quotation mark instead.
        While j < s.Length
            If s(j) = close Then
                If j + 1 < s.Length AndAlso s(j + 1) = close Then
                    sb.Append(close) : j += 2 : Continue While
                End If
                Exit While
            End If
            sb.Append(s(j)) : j += 1
        End While
        i = j + 1
        Return sb.ToString()
    End Function

    ''' Splits a batch into statements: at ";" and, for a script, where a new statement begins.
    Public Shared Function Split(sql As String, script As Boolean) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok))
        Dim batches As New List(Of String), cur As New StringBuilder
        For Each line In sql.Replace(vbCr, "").Split(vbLf)
            If line.Trim().Equals("go", StringComparison.OrdinalIgnoreCase) Then
                batches.Add(cur.ToString()) : cur.Clear()
            Else
                cur.Append(line).Append(vbLf)
            End If
        Next
        batches.Add(cur.ToString())
        For Each b In batches
            Dim st As New List(Of Tok), depth = 0
            For Each t In Tokenize(b)
                If t.Kind = "O"c AndAlso t.Text = ";" AndAlso depth = 0 Then
                    If st.Count > 0 Then res.Add(st)
                    st = New List(Of Tok) : Continue For
                End If
                If t.Text = "(" AndAlso t.Kind = "O"c Then depth += 1
                If t.Text = ")" AndAlso t.Kind = "O"c Then depth -= 1
                If script AndAlso depth = 0 AndAlso st.Count > 0 AndAlso StartsStatement(st, t) Then
                    res.Add(st) : st = New List(Of Tok)
                End If
                st.Add(t)
            Next
            If st.Count > 0 Then res.Add(st)
        Next
        Return res
    End Function

    Private Shared Function StartsStatement(st As List(Of Tok), t As Tok) As Boolean
        If t.Kind <> "W"c Then Return False
        Dim first = st(0).Low, prev = st(st.Count - 1).Low
        If first = "create" AndAlso st.Count > 1 AndAlso st(1).Iss("function", "procedure", "proc", "trigger") Then Return False
        If first = "if" Then Return False
        Select Case t.Low
            Case "create", "insert", "alter", "drop", "use", "print", "exec", "execute", "declare", "if", "go"
                Return True
            Case "update", "delete"
                Return prev <> "on"
            Case "set"
                Return first <> "update"
            Case "select"
                Return first = "select" AndAlso Not {"union", "all", "except", "intersect"}.Contains(prev)
        End Select
        Return False
    End Function

    '---------------------------------------------------------------- statements
    ''' The PostgreSQL text for one statement, or Nothing for one that has nothing to do here.
    Public Function Statement(t As List(Of Tok)) As String
        If t.Count = 0 Then Return Nothing
        Kind = t(0).Low
        Select Case Kind
            Case "set"
                If t.Count > 1 AndAlso t(1).Text.StartsWith("@") Then Throw New TsqlException("Variables are not supported by this stand-in.")
                Return Nothing
            ' USE, PRINT and GRANT produce no PostgreSQL text: SQL Server would switch the
            ' database, send the printed message to the client or grant the permission, and none
            ' of that happens here.
            Case "use", "print", "go", "grant"
                Return Nothing
            Case "begin"
                If t.Count > 1 AndAlso t(1).Iss("tran", "transaction") Then Return "begin"
            Case "commit", "rollback"
                Return Kind
            Case "insert"
                If t.Count > 1 AndAlso Not t(1).Iss("into") Then t.Insert(1, New Tok("W"c, "into"))
            Case "delete"
                If t.Count > 1 AndAlso Not t(1).Iss("from") Then t.Insert(1, New Tok("W"c, "from"))
            Case "update"
                Return Update(t)
            Case "create"
                Return Create(t)
        End Select
        Return Expr(t, 0, t.Count)
    End Function

    Private Function Create(t As List(Of Tok)) As String
        Dim i = 1
        While i < t.Count AndAlso t(i).Iss("unique", "clustered", "nonclustered")
            i += 1
        End While
        Select Case t(i).Low
            Case "table" : Return CreateTable(t, i + 1)
            Case "view"
                Dim a = FindTop(t, "as", i + 1)
                Return "create view " & Expr(t, i + 1, a) & " as " & Expr(t, a + 1, t.Count)
            Case "function" : Return CreateFunction(t, i + 1)
            Case "index"
                Dim o = FindTop(t, "on", i + 1)
                Return Expr(t, 0, o + 1) & " " & Ident(t(o + 1), Nothing) & " " & Expr(t, o + 2, t.Count)
            ' CREATE DATABASE does nothing here, and any CREATE other than TABLE, VIEW, FUNCTION
            ' and INDEX (a PROCEDURE or TRIGGER, say) throws, where SQL Server would create the
            ' object.
            Case "database" : Return Nothing
        End Select
        Throw New TsqlException("CREATE " & t(i).Text & " is not supported by this stand-in.")
    End Function

    Private Function CreateTable(t As List(Of Tok), i As Integer) As String
        Dim p = FindOp(t, "(", i), c = Close(t, p)
        Dim items As New List(Of String)
        For Each it In SplitTop(t, p + 1, c)
            Dim sb As New StringBuilder, j = it.Item1
            If t(j).Iss("constraint", "primary", "unique", "foreign", "check", "index") Then
                j = it.Item1
            Else
                Dim tEnd = j + 2
                If tEnd < it.Item2 AndAlso t(tEnd).Text = "(" Then tEnd = Close(t, tEnd) + 1
                sb.Append(Ident(t(j), Nothing)).Append(" ").Append(MapType(t, j + 1, tEnd))
                j = tEnd
            End If
            ' the rest, without SQL Server's storage words
            Dim keep As New List(Of Tok)
            While j < it.Item2
                Dim k = t(j)
                If k.Iss("identity") Then
                    sb.Append(" generated by default as identity")
                    If j + 1 < it.Item2 AndAlso t(j + 1).Text = "(" Then j = Close(t, j + 1)
                ElseIf k.Iss("collate") Then
                    j += 1
                ElseIf Not k.Iss("clustered", "nonclustered", "asc", "desc", "rowguidcol") Then
                    keep.Add(k)
                End If
                j += 1
            End While
            If keep.Count > 0 Then sb.Append(" ").Append(Expr(keep, 0, keep.Count))
            items.Add(sb.ToString())
        Next
        Return "create table " & Expr(t, i, p) & " (" & String.Join(", ", items) & ")"
    End Function

    ''' CREATE FUNCTION name (@a type, …) RETURNS type AS [BEGIN] RETURN expr [END]
    Private Function CreateFunction(t As List(Of Tok), i As Integer) As String
        Dim p = FindOp(t, "(", i), c = Close(t, p)
        FixedParams = New Dictionary(Of String, String)
        Dim args As New List(Of String)
        For Each a In SplitTop(t, p + 1, c)
            FixedParams(t(a.Item1).Low) = "$" & (FixedParams.Count + 1)
            Dim e = a.Item2
            For k = a.Item1 + 1 To a.Item2 - 1
                If t(k).Text = "=" Then e = k : Exit For
            Next
            args.Add(MapType(t, a.Item1 + 1, e))
        Next
        Dim r = FindTop(t, "returns", c + 1), asI = FindTop(t, "as", r)
        If r < 0 OrElse asI < 0 Then Throw New TsqlException("CREATE FUNCTION: RETURNS … AS expected.")
        Dim ret = MapType(t, r + 1, asI)
        Dim b = asI + 1, e2 = t.Count
        If t(b).Iss("begin") AndAlso t(e2 - 1).Iss("end") Then b += 1 : e2 -= 1
        ' SQL Server also accepts function bodies of several statements or table-valued functions;
        ' here only a bare RETURN or BEGIN RETURN … END body is taken, and anything else throws.
        If Not t(b).Iss("return") Then Throw New TsqlException("CREATE FUNCTION: only a body of one RETURN is supported.")
        Dim body = Expr(t, b + 1, e2)
        Return "create or replace function " & Expr(t, i, p) & "(" & String.Join(", ", args) & ") returns " & ret &
            " language sql stable as $tsql$ select " & body & " $tsql$"
    End Function

    ''' UPDATE t SET … FROM t LEFT OUTER JOIN u … WHERE …: PostgreSQL does not repeat the target in FROM,
    ''' so the target gets its own alias and is matched to the row of the FROM list by ctid.
    Private Function Update(t As List(Of Tok)) As String
        Dim s = FindTop(t, "set", 1)
        Dim f = FindTop(t, "from", s), w = FindTop(t, "where", If(f > 0, f, s))
        Dim setEnd = If(f > 0, f, If(w > 0, w, t.Count))
        Dim target = t(s - 1).Low
        Dim real As String = Nothing, ref As String = Nothing
        If f > 0 Then
            Dim fEnd = If(w > 0, w, t.Count), depth = 0
            For j = f + 1 To fEnd - 1
                If t(j).Text = "(" Then depth += 1
                If t(j).Text = ")" Then depth -= 1
                If depth <> 0 OrElse t(j).Kind = "O"c OrElse t(j).Kind = "S"c OrElse t(j).Low <> target Then Continue For
                If t(j).Kind = "W"c AndAlso Kw.Contains(t(j).Low) Then Continue For
                If j + 1 < fEnd AndAlso t(j + 1).Text = "." Then Continue For
                Dim pv = Prev(t, j, f)
                If pv IsNot Nothing AndAlso (pv.Iss("from", "join") OrElse pv.Text = ",") Then
                    real = target : ref = target
                    If j + 1 < fEnd AndAlso t(j + 1).Iss("as") Then ref = t(j + 2).Low
                    If j + 1 < fEnd AndAlso (t(j + 1).Kind = "Q"c OrElse (t(j + 1).Kind = "W"c AndAlso Not Kw.Contains(t(j + 1).Low))) Then ref = t(j + 1).Low
                ElseIf pv IsNot Nothing AndAlso (pv.Iss("as") OrElse pv.Kind = "Q"c OrElse (pv.Kind = "W"c AndAlso Not Kw.Contains(pv.Low))) Then
                    Dim k = If(pv.Iss("as"), j - 2, j - 1)
                    If k > f Then real = t(k).Low : ref = target
                End If
                If real IsNot Nothing Then Exit For
            Next
        End If
        Dim sb As New StringBuilder("update ")
        If real Is Nothing Then
            sb.Append(Expr(t, 1, s))
        Else
            sb.Append(Q(real)).Append(" as ""tsql_t""")
            If ColumnsOf IsNot Nothing Then Qualify = ColumnsOf(real) : QualifyWith = ref
        End If
        sb.Append(" set ")
        Dim first = True
        For Each a In SplitTop(t, s + 1, setEnd)
            Dim eq = FindOp(t, "=", a.Item1)
            If Not first Then sb.Append(", ")
            first = False
            sb.Append(Q(t(eq - 1).Low)).Append(" = ").Append(Expr(t, eq + 1, a.Item2))
        Next
        If f > 0 Then
            Dim q = Qualify : Qualify = Nothing
            sb.Append(" from ").Append(Expr(t, f + 1, If(w > 0, w, t.Count)))
            Qualify = q
        End If
        If real IsNot Nothing Then
            sb.Append(" where ""tsql_t"".ctid = ").Append(Q(ref)).Append(".ctid")
            If w > 0 Then sb.Append(" and (").Append(Expr(t, w + 1, t.Count)).Append(")")
        ElseIf w > 0 Then
            sb.Append(" ").Append(Expr(t, w, t.Count))
        End If
        Return sb.ToString()
    End Function

    '---------------------------------------------------------------- expressions
    Public Function Expr(t As List(Of Tok), a As Integer, b As Integer) As String
        Dim o As New List(Of String), lim As New Dictionary(Of Integer, String), depth = 0, i = a
        While i < b
            Dim k = t(i), lw = k.Low, nx = If(i + 1 < b, t(i + 1), Nothing)
            If (k.Kind = "W"c OrElse k.Kind = "Q"c) AndAlso lw = "dbo" AndAlso nx IsNot Nothing AndAlso nx.Text = "." Then
                i += 2 : Continue While
            End If
            Select Case k.Kind
                Case "S"c
                    o.Add("'" & k.Text.Replace("'", "''") & "'")
                Case "N"c
                    o.Add(k.Text)
                Case "Q"c
                    o.Add(Ident(k, Prev(t, i, a)))
                Case "O"c
                    Select Case k.Text
                        Case "("
                            depth += 1 : o.Add("(")
                        Case ")"
                            If lim.ContainsKey(depth) Then o.Add("limit " & lim(depth)) : lim.Remove(depth)
                            depth -= 1 : o.Add(")")
                        Case "!<" : o.Add(">=")
                        Case "!>" : o.Add("<=")
                        Case Else : o.Add(k.Text)
                    End Select
                Case Else
                    Dim pv = Prev(t, i, a)
                    ' Global variables such as @@IDENTITY or @@ROWCOUNT, which SQL Server
                    ' supplies, always throw here.
                    If lw.StartsWith("@@") Then
                        Throw New TsqlException(k.Text & " is not supported by this stand-in.")
                    ElseIf lw.StartsWith("@") Then
                        o.Add(Param(lw))
                    ElseIf nx IsNot Nothing AndAlso nx.Text = "(" AndAlso (Not Kw.Contains(lw) OrElse lw = "left" OrElse lw = "right") AndAlso
                            Not (pv IsNot Nothing AndAlso NoFunc.Contains(pv.Low)) Then
                        i = Func(t, i, o) : Continue While
                    ElseIf lw = "like" Then
                        o.Add("ilike")
                    ElseIf lw = "top" Then
                        Dim n As String
                        If nx.Text = "(" Then
                            Dim c = Close(t, i + 1)
                            n = Expr(t, i + 2, c) : i = c
                        Else
                            n = nx.Text : i += 1
                        End If
                        ' With PERCENT no limit is recorded at all, so TOP (n) PERCENT returns
                        ' every row instead of SQL Server's n percent of them.
                        If i + 1 < b AndAlso t(i + 1).Iss("percent") Then i += 1 Else lim(depth) = n
                    ElseIf lw = "with" AndAlso nx IsNot Nothing AndAlso nx.Text = "(" AndAlso i + 2 < b AndAlso t(i + 2).Iss("nolock", "readuncommitted", "holdlock", "rowlock", "updlock") Then
                        i = Close(t, i + 1)
                    ElseIf lw = "clustered" OrElse lw = "nonclustered" Then
                    ElseIf Kw.Contains(lw) Then
                        o.Add(lw)
                    ElseIf lw = "current_timestamp" Then
                        o.Add("getdate()")
                    Else
                        o.Add(Ident(k, pv))
                    End If
            End Select
            i += 1
        End While
        If lim.ContainsKey(0) Then o.Add("limit " & lim(0))
        Dim sb As New StringBuilder
        For j = 0 To o.Count - 1
            If j > 0 AndAlso o(j) <> "." AndAlso o(j - 1) <> "." Then sb.Append(" ")
            sb.Append(o(j))
        Next
        Return sb.ToString()
    End Function

    ''' A function call starting at t(i); returns the index after its ")".
    Private Function Func(t As List(Of Tok), i As Integer, o As List(Of String)) As Integer
        Dim lw = t(i).Low, c = Close(t, i + 1), args = SplitTop(t, i + 2, c)
        Dim ex = Function(n As Integer) Expr(t, args(n).Item1, args(n).Item2)
        Select Case lw
            Case "convert"
                Dim ty = t(args(0).Item1).Low, e = ex(1), st = If(args.Count > 2, ex(2), "0")
                If DateTypes.Contains(ty) Then
                    Dim s = "tsql_datetime(" & e & ", " & st & ")"
                    o.Add(If(ty = "date", "date_trunc('day', " & s & ")", s))
                ElseIf CharTypes.Contains(ty) Then
                    Dim s = "tsql_str(" & e & ", " & st & ")"
                    If args(0).Item2 - args(0).Item1 > 2 AndAlso t(args(0).Item1 + 2).Kind = "N"c Then s = "left(" & s & ", " & t(args(0).Item1 + 2).Text & ")"
                    o.Add(s)
                Else
                    o.Add("cast(" & e & " as " & MapType(t, args(0).Item1, args(0).Item2) & ")")
                End If
            Case "cast"
                Dim a = c - 1
                While a > i + 2 AndAlso Not t(a).Iss("as") : a -= 1 : End While
                o.Add("cast(" & Expr(t, i + 2, a) & " as " & MapType(t, a + 1, c) & ")")
            Case "isnull"
                o.Add("coalesce(" & Expr(t, i + 2, c) & ")")
            Case "count", "count_big"
                o.Add("count(" & Expr(t, i + 2, c) & ")" & If(lw = "count", "::integer", ""))
            Case "datediff", "dateadd", "datepart", "datename"
                Dim rest = If(args.Count > 1, ", " & Expr(t, args(1).Item1, c), "")
                o.Add(If(lw = "datename", "datepart", lw) & "('" & t(args(0).Item1).Low & "'" & rest & ")")
            Case "getdate", "sysdatetime", "getutcdate"
                o.Add(If(lw = "getutcdate", "(now() at time zone 'utc')", "getdate()"))
            Case Else
                o.Add(lw & "(" & Expr(t, i + 2, c) & ")")
        End Select
        Return c + 1
    End Function

    Public Shared Function MapType(t As List(Of Tok), a As Integer, b As Integer) As String
        Dim n = t(a).Low
        Dim arg = If(b - a > 2 AndAlso t(a + 1).Text = "(", String.Concat(t.GetRange(a + 2, b - a - 3).Select(Function(x) x.Text)), "")
        Dim isMax = arg.Equals("max", StringComparison.OrdinalIgnoreCase)
        Select Case n
            Case "nvarchar", "varchar", "sysname" : Return If(arg = "" OrElse isMax, "text", "varchar(" & arg & ")")
            Case "nchar", "char" : Return If(arg = "" OrElse isMax, "char(1)", "char(" & arg & ")")
            Case "text", "ntext", "xml" : Return "text"
            Case "int", "integer" : Return "integer"
            Case "bigint" : Return "bigint"
            Case "smallint", "tinyint" : Return "smallint"
            Case "bit" : Return "boolean"
            Case "float" : Return If(arg <> "" AndAlso Val(arg) <= 24, "real", "double precision")
            Case "real" : Return "real"
            Case "decimal", "numeric" : Return "numeric" & If(arg = "", "(18,0)", "(" & arg & ")")
            Case "money", "smallmoney" : Return "numeric(19,4)"
            ' SQL Server keeps datetime2 in 100-nanosecond steps and smalldatetime in whole
            ' minutes; both become timestamp(3) here, so stored values keep millisecond precision
            ' instead.
            Case "datetime", "datetime2", "smalldatetime" : Return "timestamp(3)"
            Case "date" : Return "date"
            Case "time" : Return "time"
            Case "uniqueidentifier" : Return "uuid"
            ' timestamp and rowversion become plain bytea: SQL Server fills such a column with a
            ' new value on every insert and update, which this mapping does not do.
            Case "binary", "varbinary", "image", "timestamp", "rowversion" : Return "bytea"
        End Select
        Throw New TsqlException("Type " & t(a).Text & " is not supported by this stand-in.")
    End Function

    '---------------------------------------------------------------- names and parameters
    Private Function Ident(k As Tok, pv As Tok) As String
        Dim lw = k.Low
        If pv IsNot Nothing AndAlso pv.Iss("as") Then
            Names(lw) = k.Text
        ElseIf Not Names.ContainsKey(lw) Then
            Names(lw) = k.Text
        End If
        ' SQL Server names may run to 128 characters, so two long names that share their first 63
        ' bytes refer to the same PostgreSQL object here.
        If Encoding.UTF8.GetByteCount(lw) > 63 Then   ' PostgreSQL keeps 63 bytes of a name
            Dim cut = lw
            While Encoding.UTF8.GetByteCount(cut) > 63 : cut = cut.Substring(0, cut.Length - 1) : End While
            If Not Names.ContainsKey(cut) Then Names(cut) = k.Text
        End If
        If Qualify IsNot Nothing AndAlso Qualify.Contains(lw) AndAlso (pv Is Nothing OrElse (pv.Text <> "." AndAlso Not pv.Iss("as"))) Then
            Return Q(QualifyWith) & "." & Q(lw)
        End If
        Return Q(lw)
    End Function

    Public Shared Function Q(s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    Private Function Param(lw As String) As String
        If FixedParams IsNot Nothing Then
            If FixedParams.ContainsKey(lw) Then Return FixedParams(lw)
        ElseIf Given.Contains(lw) Then
            Dim n = ParamOrder.IndexOf(lw)
            If n < 0 Then ParamOrder.Add(lw) : n = ParamOrder.Count - 1
            Return "$" & (n + 1)
        End If
        Throw New TsqlException("Must declare the scalar variable """ & lw & """.", 137)
    End Function

    ' The token before t(i) (from a), skipping a "dbo." prefix.
    Private Shared Function Prev(t As List(Of Tok), i As Integer, a As Integer) As Tok
        If i - 2 >= a AndAlso t(i - 1).Text = "." AndAlso t(i - 2).Low = "dbo" Then i -= 2
        Return If(i - 1 >= a, t(i - 1), Nothing)
    End Function

    Private Shared Function Close(t As List(Of Tok), p As Integer) As Integer
        Dim d = 0
        For j = p To t.Count - 1
            If t(j).Kind <> "O"c Then Continue For
            If t(j).Text = "(" Then d += 1
            If t(j).Text = ")" Then d -= 1 : If d = 0 Then Return j
        Next
        Throw New TsqlException("Incorrect syntax: missing "")"".", 102)
    End Function

    Private Shared Function FindOp(t As List(Of Tok), op As String, from As Integer) As Integer
        For j = from To t.Count - 1
            If t(j).Kind = "O"c AndAlso t(j).Text = op Then Return j
        Next
        Throw New TsqlException("Incorrect syntax: """ & op & """ expected.", 102)
    End Function

    ' The index of a word at parenthesis depth 0 from "from" on, or -1.
    Private Shared Function FindTop(t As List(Of Tok), w As String, from As Integer) As Integer
        Dim d = 0
        For j = Math.Max(from, 0) To t.Count - 1
            If t(j).Kind = "O"c AndAlso t(j).Text = "(" Then d += 1
            If t(j).Kind = "O"c AndAlso t(j).Text = ")" Then d -= 1
            If d = 0 AndAlso t(j).Iss(w) Then Return j
        Next
        Return -1
    End Function

    ' The comma-separated pieces of t(a..b-1) at depth 0, as (start, end) pairs.
    Private Shared Function SplitTop(t As List(Of Tok), a As Integer, b As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim r As New List(Of Tuple(Of Integer, Integer)), d = 0, s = a
        For j = a To b - 1
            If t(j).Kind <> "O"c Then Continue For
            If t(j).Text = "(" Then d += 1
            If t(j).Text = ")" Then d -= 1
            If t(j).Text = "," AndAlso d = 0 Then r.Add(Tuple.Create(s, j)) : s = j + 1
        Next
        If b > s Then r.Add(Tuple.Create(s, b))
        Return r
    End Function
End Class

Public Class TsqlException
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(msg As String, Optional number As Integer = 50000)
        MyBase.New(msg)
        Me.Number = number
    End Sub
End Class
