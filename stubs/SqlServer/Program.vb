' SqlServer: a stand-in for Microsoft SQL Server (stub, not the real product).
' It listens on 127.0.0.1, speaks TDS 7.4 as System.Data.SqlClient (Mono 6.8) speaks it, and hands all work to
' PostgreSQL through Npgsql, translating the T-SQL the site sends. Every result comes from PostgreSQL.
'   dotnet SqlServer.dll --pg "<Npgsql connection string>" [--port 1433] [--trace]   serve
'   dotnet SqlServer.dll --pg "<Npgsql connection string>" --load file.sql           load a T-SQL file (batches split on GO), as sqlcmd -i
' 库里的辅助对象放在 tds 模式: 列的原写法与声明类型(tds.columns)、存储过程原文(tds.procs)、T-SQL 函数与字符串 "+" 运算符
Module Program
    Private ReadOnly SetupSql As String() = {
        "CREATE EXTENSION IF NOT EXISTS citext",
        "CREATE SCHEMA IF NOT EXISTS tds",
        "CREATE TABLE IF NOT EXISTS tds.columns (tbl text NOT NULL, col text NOT NULL, spelt text NOT NULL, decl text NOT NULL, PRIMARY KEY (tbl, col))",
        "ALTER TABLE tds.columns ADD COLUMN IF NOT EXISTS nullable boolean NOT NULL DEFAULT true",
        "CREATE TABLE IF NOT EXISTS tds.procs (name text PRIMARY KEY, body text NOT NULL)",
        "CREATE OR REPLACE FUNCTION tds.datediff(u text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT CASE " &
            "WHEN u IN ('year','yy','yyyy') THEN (extract(year FROM b) - extract(year FROM a))::int " &
            "WHEN u IN ('quarter','qq','q') THEN (extract(year FROM b) * 4 + extract(quarter FROM b) - extract(year FROM a) * 4 - extract(quarter FROM a))::int " &
            "WHEN u IN ('month','mm','m') THEN (extract(year FROM b) * 12 + extract(month FROM b) - extract(year FROM a) * 12 - extract(month FROM a))::int " &
            "WHEN u IN ('day','dd','d','dayofyear','dy','y') THEN b::date - a::date " &
            "WHEN u IN ('week','wk','ww') THEN (floor((b::date - date '1899-12-31') / 7.0) - floor((a::date - date '1899-12-31') / 7.0))::int " &
            "WHEN u IN ('hour','hh') THEN ((extract(epoch FROM date_trunc('hour', b)) - extract(epoch FROM date_trunc('hour', a))) / 3600)::int " &
            "WHEN u IN ('minute','mi','n') THEN ((extract(epoch FROM date_trunc('minute', b)) - extract(epoch FROM date_trunc('minute', a))) / 60)::int " &
            "WHEN u IN ('second','ss','s') THEN (extract(epoch FROM date_trunc('second', b)) - extract(epoch FROM date_trunc('second', a)))::int " &
            "WHEN u IN ('millisecond','ms') THEN ((extract(epoch FROM date_trunc('milliseconds', b)) - extract(epoch FROM date_trunc('milliseconds', a))) * 1000)::int END $$",
        "CREATE OR REPLACE FUNCTION tds.dateadd(u text, n double precision, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT d + CASE " &
            "WHEN u IN ('year','yy','yyyy') THEN make_interval(years => trunc(n)::int) " &
            "WHEN u IN ('quarter','qq','q') THEN make_interval(months => 3 * trunc(n)::int) " &
            "WHEN u IN ('month','mm','m') THEN make_interval(months => trunc(n)::int) " &
            "WHEN u IN ('week','wk','ww') THEN make_interval(days => 7 * trunc(n)::int) " &
            "WHEN u IN ('day','dd','d','dayofyear','dy','y','weekday','dw','w') THEN make_interval(days => trunc(n)::int) " &
            "WHEN u IN ('hour','hh') THEN trunc(n) * interval '1 hour' " &
            "WHEN u IN ('minute','mi','n') THEN trunc(n) * interval '1 minute' " &
            "WHEN u IN ('second','ss','s') THEN trunc(n) * interval '1 second' " &
            "WHEN u IN ('millisecond','ms') THEN trunc(n) * interval '1 millisecond' END $$",
        "CREATE OR REPLACE FUNCTION tds.datepart(u text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT (CASE " &
            "WHEN u IN ('year','yy','yyyy') THEN extract(year FROM d) WHEN u IN ('quarter','qq','q') THEN extract(quarter FROM d) " &
            "WHEN u IN ('month','mm','m') THEN extract(month FROM d) WHEN u IN ('dayofyear','dy','y') THEN extract(doy FROM d) " &
            "WHEN u IN ('day','dd','d') THEN extract(day FROM d) WHEN u IN ('weekday','dw','w') THEN extract(dow FROM d) + 1 " &
            "WHEN u IN ('week','wk','ww') THEN floor((d::date - date_trunc('year', d)::date + extract(dow FROM date_trunc('year', d))) / 7.0) + 1 " &
            "WHEN u IN ('hour','hh') THEN extract(hour FROM d) WHEN u IN ('minute','mi','n') THEN extract(minute FROM d) " &
            "WHEN u IN ('second','ss','s') THEN floor(extract(second FROM d)) WHEN u IN ('millisecond','ms') THEN floor(extract(milliseconds FROM d)) % 1000 END)::int $$",
        "CREATE OR REPLACE FUNCTION tds.year(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM d)::int $$",
        "CREATE OR REPLACE FUNCTION tds.month(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM d)::int $$",
        "CREATE OR REPLACE FUNCTION tds.day(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM d)::int $$",
        "CREATE OR REPLACE FUNCTION tds.scope_identity() RETURNS numeric LANGUAGE plpgsql AS $$ BEGIN RETURN lastval(); EXCEPTION WHEN others THEN RETURN NULL; END $$",
        "DO $$ BEGIN IF NOT EXISTS (SELECT 1 FROM pg_operator o JOIN pg_namespace n ON n.oid = o.oprnamespace WHERE n.nspname = 'tds' AND o.oprname = '+' " &
            "AND o.oprleft = 'text'::regtype AND o.oprright = 'text'::regtype) THEN CREATE OPERATOR tds.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); END IF; END $$"
    }

    Function Main(args As String()) As Integer
        Dim pg As String = Nothing, load As String = Nothing, port = 1433
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--pg" : pg = args(i + 1)
                Case "--load" : load = args(i + 1)
                Case "--port" : port = CInt(args(i + 1))
                Case "--trace" : Session.Trace = True
            End Select
        Next
        If pg Is Nothing Then
            Console.Error.WriteLine("usage: SqlServer --pg <npgsql connection string> [--port 1433 | --load file.sql] [--trace]")
            Return 2
        End If
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        AppContext.SetSwitch("Npgsql.EnableSqlRewriting", False)
        Dim b As New NpgsqlConnectionStringBuilder(pg)
        b.SearchPath = "public,tds"
        If String.IsNullOrEmpty(b.Timezone) Then b.Timezone = TimeZoneInfo.Local.Id
        b.MaxPoolSize = 300
        Session.Source = NpgsqlDataSource.Create(b.ConnectionString)
        Using conn = Session.Source.OpenConnection()
            For Each s In SetupSql
                Using cmd As New NpgsqlCommand(s, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            Catalog.Load(conn)
        End Using
        If load IsNot Nothing Then Return LoadFile(load)
        ' Binds only the loopback address, so unlike SQL Server, which can accept TCP connections
        ' on any configured interface, this listener can be reached only from the same machine.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Dim spid = 51
        While True
            Dim c = listener.AcceptTcpClient()
            Dim conn As New TdsConnection(c, spid)
            spid = If(spid >= 30000, 51, spid + 1)
            Dim t As New Thread(AddressOf conn.Run)
            t.IsBackground = True
            t.Start()
        End While
        Return 0
    End Function

    ' 如 sqlcmd -i: 按独占一行的 GO 分批, 逐批执行; 出错即停
    Private Function LoadFile(file As String) As Integer
        Dim text = IO.File.ReadAllText(file)
        Dim batches As New List(Of String)
        Dim cur As New StringBuilder
        For Each line In text.Replace(vbCrLf, vbLf).Split(New Char() {ControlChars.Lf})
            ' Only a line holding GO alone ends a batch; a line such as "GO 5", which sqlcmd reads
            ' as a separator that runs the batch five times, stays here as part of the batch text.
            If line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                batches.Add(cur.ToString())
                cur.Clear()
            Else
                cur.Append(line).Append(vbLf)
            End If
        Next
        batches.Add(cur.ToString())
        Using s As New Session(0)
            For Each batch In batches
                If batch.Trim() = "" Then Continue For
                s.Out = New TdsOut
                Dim err = s.RunBatch(batch)
                ' Stops at the first failed batch, as sqlcmd does only when given -b; without -b,
                ' sqlcmd reports the error and goes on with the next batch.
                If err IsNot Nothing Then
                    Console.Error.WriteLine("Batch failed:" & vbLf & batch & vbLf & "PostgreSQL: " & err)
                    Return 1
                End If
            Next
            s.SyncIdentity(Nothing)
        End Using
        Console.WriteLine("Loaded " & file)
        Return 0
    End Function
End Module
