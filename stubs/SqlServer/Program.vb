' A stand-in for SQL Server: listens for TDS on 127.0.0.1 and runs the program's T-SQL on PostgreSQL.
' Usage: SqlServer <port> "<Npgsql connection string>" <path to Erp.sql>
Imports System.Collections.Concurrent
Imports System.Threading

Module Program
    Public PgConnString As String
    ''' Lower-case name → spelling in Erp.sql, for result column names.
    Public Schema As New Dictionary(Of String, String)
    Public Trace As Boolean = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") = "1"
    Private ReadOnly Columns As New ConcurrentDictionary(Of String, ICollection(Of String))

    ' What PostgreSQL lacks of T-SQL, made on the PostgreSQL side (idempotently).
    Private Const Helpers As String = "
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT localtimestamp(3) $$;
CREATE OR REPLACE FUNCTION newid() RETURNS uuid LANGUAGE sql VOLATILE AS $$ SELECT gen_random_uuid() $$;
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim($1)) $$;
CREATE OR REPLACE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT repeat($1, $2) $$;
CREATE OR REPLACE FUNCTION space(integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT repeat(' ', $1) $$;
CREATE OR REPLACE FUNCTION charindex(text, text, integer DEFAULT 1) RETURNS integer LANGUAGE sql IMMUTABLE AS
 $$ SELECT CASE WHEN strpos(substr($2, $3), $1) = 0 THEN 0 ELSE strpos(substr($2, $3), $1) + $3 - 1 END $$;
CREATE OR REPLACE FUNCTION round(double precision, integer) RETURNS double precision LANGUAGE sql IMMUTABLE AS
 $$ SELECT round($1::numeric, $2)::double precision $$;
CREATE OR REPLACE FUNCTION tsql_part(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT CASE lower($1)
 WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year' WHEN 'qq' THEN 'quarter' WHEN 'q' THEN 'quarter' WHEN 'mm' THEN 'month'
 WHEN 'm' THEN 'month' WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day' WHEN 'dy' THEN 'doy' WHEN 'y' THEN 'doy'
 WHEN 'dayofyear' THEN 'doy' WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week' WHEN 'dw' THEN 'dow' WHEN 'weekday' THEN 'dow'
 WHEN 'hh' THEN 'hour' WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute' WHEN 'ss' THEN 'second' WHEN 's' THEN 'second'
 WHEN 'ms' THEN 'millisecond' ELSE lower($1) END $$;
CREATE OR REPLACE FUNCTION datepart(text, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS
 $$ SELECT (date_part(tsql_part($1), $2) + CASE tsql_part($1) WHEN 'dow' THEN 1 ELSE 0 END)::integer $$;
CREATE OR REPLACE FUNCTION dateadd(text, double precision, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS
 $$ SELECT $3 + CASE tsql_part($1) WHEN 'quarter' THEN $2 * 3 * interval '1 month' WHEN 'doy' THEN $2 * interval '1 day'
 WHEN 'dow' THEN $2 * interval '1 day' ELSE $2 * ('1 ' || tsql_part($1))::interval END $$;
CREATE OR REPLACE FUNCTION datediff(text, timestamp, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT (CASE tsql_part($1)
 WHEN 'year' THEN date_part('year', $3) - date_part('year', $2)
 WHEN 'quarter' THEN (date_part('year', $3) - date_part('year', $2)) * 4 + date_part('quarter', $3) - date_part('quarter', $2)
 WHEN 'month' THEN (date_part('year', $3) - date_part('year', $2)) * 12 + date_part('month', $3) - date_part('month', $2)
 WHEN 'week' THEN (date_trunc('week', $3 + interval '1 day')::date - date_trunc('week', $2 + interval '1 day')::date) / 7
 WHEN 'hour' THEN floor(extract(epoch FROM date_trunc('hour', $3) - date_trunc('hour', $2)) / 3600)
 WHEN 'minute' THEN floor(extract(epoch FROM date_trunc('minute', $3) - date_trunc('minute', $2)) / 60)
 WHEN 'second' THEN floor(extract(epoch FROM date_trunc('second', $3) - date_trunc('second', $2)))
 ELSE $3::date - $2::date END)::integer $$;
CREATE OR REPLACE FUNCTION tsql_datetime(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql_datetime(v text, s integer) RETURNS timestamp LANGUAGE plpgsql STABLE AS $$
DECLARE t text := btrim(v);
BEGIN
  IF t = '' THEN RETURN timestamp '1900-01-01'; END IF;
  IF s IN (3, 4, 5, 103, 104, 105) THEN RETURN to_timestamp(t, CASE WHEN length(t) <= 10 THEN 'DD MM YYYY' ELSE 'DD MM YYYY HH24 MI SS' END)::timestamp; END IF;
  IF t ~ '^\d{8}$' THEN RETURN to_timestamp(t, 'YYYYMMDD')::timestamp; END IF;
  RETURN t::timestamp;
END $$;
CREATE OR REPLACE FUNCTION tsql_str(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE OR REPLACE FUNCTION tsql_str(double precision, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1::text $$;
CREATE OR REPLACE FUNCTION tsql_str(numeric, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1::text $$;
CREATE OR REPLACE FUNCTION tsql_str(uuid, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT upper($1::text) $$;
CREATE OR REPLACE FUNCTION tsql_str(boolean, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 THEN '1' ELSE '0' END $$;
CREATE OR REPLACE FUNCTION tsql_str(timestamp, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT to_char($1, CASE
  WHEN $2 IN (20, 120) THEN 'YYYY-MM-DD HH24:MI:SS' WHEN $2 IN (21, 121, 126) THEN 'YYYY-MM-DD HH24:MI:SS.MS' WHEN $2 = 23 THEN 'YYYY-MM-DD'
  WHEN $2 IN (1, 101) THEN 'MM/DD/YYYY' WHEN $2 = 102 THEN 'YYYY.MM.DD' WHEN $2 = 103 THEN 'DD/MM/YYYY' WHEN $2 = 104 THEN 'DD.MM.YYYY'
  WHEN $2 = 105 THEN 'DD-MM-YYYY' WHEN $2 = 111 THEN 'YYYY/MM/DD' WHEN $2 = 112 THEN 'YYYYMMDD' WHEN $2 IN (8, 108) THEN 'HH24:MI:SS'
  ELSE 'Mon DD YYYY FMHH12:MIAM' END) $$;
CREATE OR REPLACE FUNCTION tsql_booleq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 = ($2 <> 0) $$;
CREATE OR REPLACE FUNCTION tsql_boolne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 <> ($2 <> 0) $$;
CREATE OR REPLACE FUNCTION tsql_dayadd(timestamp, double precision) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 + $2 * interval '1 day' $$;
CREATE OR REPLACE FUNCTION tsql_daysub(timestamp, double precision) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 - $2 * interval '1 day' $$;
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
  END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprleft = 'boolean'::regtype AND oprright = 'integer'::regtype) THEN
    CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_booleq);
    CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_boolne);
  END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'timestamp'::regtype AND oprright = 'double precision'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = double precision, FUNCTION = tsql_dayadd);
    CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = double precision, FUNCTION = tsql_daysub);
  END IF;
  BEGIN
    UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;
  EXCEPTION WHEN insufficient_privilege THEN NULL;
  END;
END $$;"

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer <port> ""<Npgsql connection string>"" [<path to Erp.sql>]")
            Environment.Exit(2)
        End If
        Dim port = CInt(args(0))
        PgConnString = New NpgsqlConnectionStringBuilder(args(1)) With {.IncludeErrorDetail = True}.ConnectionString
        Prepare(If(args.Length > 2, args(2), Nothing))
        ' Only the loopback address is bound, so clients on other machines cannot connect, whereas
        ' SQL Server can be set to accept remote TCP connections.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim th As New Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            th.Start()
        Loop
    End Sub

    ''' Makes the database if it is missing, the T-SQL helpers, and the schema of Erp.sql if it has no tables.
    Private Sub Prepare(sqlPath As String)
        Dim b As New NpgsqlConnectionStringBuilder(PgConnString)
        Dim db = b.Database
        b.Database = "postgres"
        Using cn As New NpgsqlConnection(b.ConnectionString)
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = $1", cn)
                cmd.Parameters.AddWithValue(db)
                If cmd.ExecuteScalar() Is Nothing Then
                    Using c2 As New NpgsqlCommand("CREATE DATABASE " & Translator.Q(db) & " ENCODING 'UTF8' TEMPLATE template0", cn)
                        c2.ExecuteNonQuery()
                    End Using
                End If
            End Using
        End Using
        Dim script = If(sqlPath IsNot Nothing AndAlso File.Exists(sqlPath), File.ReadAllText(sqlPath), Nothing)
        If sqlPath IsNot Nothing AndAlso script Is Nothing Then Console.Error.WriteLine("SqlServer: " & sqlPath & " not found")
        Using cn = Open()
            Using cmd As New NpgsqlCommand(Helpers, cn)
                cmd.ExecuteNonQuery()
            End Using
            If script Is Nothing Then Return
            Dim empty As Boolean
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM information_schema.tables WHERE table_schema = 'public'", cn)
                empty = CLng(cmd.ExecuteScalar()) = 0
            End Using
            Dim applied = 0, failed = 0
            For Each st In Translator.Split(script, True)
                Dim tr As New Translator(Nothing)
                Dim pg As String = Nothing
                Try
                    pg = tr.Statement(st)
                    For Each kv In tr.Names
                        If Not Schema.ContainsKey(kv.Key) Then Schema(kv.Key) = kv.Value
                    Next
                    If Not empty OrElse pg Is Nothing Then Continue For
                    Using cmd As New NpgsqlCommand(pg, cn)
                        cmd.ExecuteNonQuery()
                    End Using
                    applied += 1
                Catch ex As Exception
                    failed += 1
                    Console.Error.WriteLine("SqlServer: Erp.sql statement not applied: " & ex.Message & vbLf & "  T-SQL: " &
                        String.Join(" ", st.Select(Function(x) x.Text)) & vbLf & "  PostgreSQL: " & pg)
                End Try
            Next
            If empty Then Console.WriteLine("SqlServer: applied " & sqlPath & ": " & applied & " statements, " & failed & " failed")
        End Using
    End Sub

    Public Function Open() As NpgsqlConnection
        Dim cn As New NpgsqlConnection(PgConnString)
        cn.Open()
        Using cmd As New NpgsqlCommand("SET DateStyle = 'ISO, MDY'; SET TimeZone = '" & TimeZoneInfo.Local.Id.Replace("'", "") & "'", cn)
            cmd.ExecuteNonQuery()
        End Using
        Return cn
    End Function

    ''' The lower-case column names of a table, for qualifying names in UPDATE … FROM.
    Public Function ColumnsOf(table As String) As ICollection(Of String)
        Return Columns.GetOrAdd(table, Function(t)
                                           Dim r As New HashSet(Of String)
                                           Using cn = Open(), cmd As New NpgsqlCommand("SELECT column_name FROM information_schema.columns WHERE table_schema = 'public' AND table_name = $1", cn)
                                               cmd.Parameters.AddWithValue(t)
                                               Using rd = cmd.ExecuteReader()
                                                   While rd.Read() : r.Add(rd.GetString(0)) : End While
                                               End Using
                                           End Using
                                           Return r
                                       End Function)
    End Function
End Module
