' 执行: 一个 TDS 连接一个 Session(一个 Npgsql 连接); 批、过程体和动态 SQL 都由这里逐句解释
Public Class VarBox
    Public Type As String
    Public Value As Object

    Public Sub New(t As String, v As Object)
        Type = t
        Value = v
    End Sub
End Class

Public Class Ctx
    Public Vars As New Dictionary(Of String, VarBox)(StringComparer.OrdinalIgnoreCase)
    Public Returned As Boolean
    Public ReturnValue As Integer
    Public Breaking As Integer
End Class

Public Class RpcParam
    Public Name As String
    Public Type As String
    Public Value As Object
End Class

Public Class ProcDef
    Public Name As String
    Public Params As New List(Of VarDecl)
    Public Body As List(Of Stmt)
End Class

Public Class Col
    Public Name As String
    Public Type As Byte
    Public Size As Integer
    Public Prec As Byte
    Public Scale As Byte
End Class

' 库里记下的列(原写法与声明类型)和存储过程
Public Module Catalog
    Public Spelt As New Dictionary(Of String, String)
    Public Decls As New Dictionary(Of String, List(Of String()))
    Public Nullable As New HashSet(Of String)
    Public ReadOnly Procs As New Concurrent.ConcurrentDictionary(Of String, ProcDef)
    Private ReadOnly Batches As New Concurrent.ConcurrentDictionary(Of String, List(Of Stmt))

    Public Sub Load(conn As NpgsqlConnection)
        Dim sp As New Dictionary(Of String, String)
        Dim dc As New Dictionary(Of String, List(Of String()))
        Dim nl As New HashSet(Of String)
        Using cmd As New NpgsqlCommand("SELECT tbl, col, spelt, decl, nullable FROM tds.columns ORDER BY tbl, col", conn), rd = cmd.ExecuteReader()
            While rd.Read()
                Dim col = rd.GetString(1)
                If rd.GetBoolean(4) Then nl.Add(col)
                If Not sp.ContainsKey(col) Then sp(col) = rd.GetString(2)
                If Not dc.ContainsKey(col) Then dc(col) = New List(Of String())
                dc(col).Add({rd.GetString(0), rd.GetString(3)})
            End While
        End Using
        Spelt = sp
        Decls = dc
        Nullable = nl
    End Sub

    ' 排序时 NULL 的位置要照 SQL Server(升序在前); 声明为 NOT NULL 的列不必写
    Public Function MayBeNull(col As String) As Boolean
        Return Nullable.Contains(col) OrElse Not Spelt.ContainsKey(col)
    End Function

    Public Function Parse(sql As String) As List(Of Stmt)
        Dim r As List(Of Stmt) = Nothing
        If Batches.TryGetValue(sql, r) Then Return r
        r = ParseBatch(sql)
        If Batches.Count > 5000 Then Batches.Clear()
        Batches(sql) = r
        Return r
    End Function

    ' 列在建表时声明的类型(bit、tinyint、money 等须照此回报)
    Public Function DeclOf(col As String, names As HashSet(Of String)) As String
        Dim l As List(Of String()) = Nothing
        If Not Decls.TryGetValue(col, l) Then Return ""
        For Each e In l
            If names.Contains(e(0)) Then Return e(1)
        Next
        Return l(0)(1)
    End Function

    Public Function SpellOf(name As String, pg As PgStmt) As String
        If name = "?column?" Then Return ""
        Dim s As String = Nothing
        If Spelt.TryGetValue(name, s) Then Return s
        If pg.Spell.TryGetValue(name, s) Then Return s
        Return name
    End Function

    Public Function ProcKey(name As String) As String
        Dim n = name.Replace("[", "").Replace("]", "")
        Return n.Substring(n.LastIndexOf("."c) + 1).ToLowerInvariant()
    End Function

    ' 过程文本: CREATE PROCEDURE name @p type [= default], ... AS body
    Public Function ParseProc(text As String) As ProcDef
        Dim toks = Tokenize(text)
        Dim p As New ProcDef
        Dim i = 1
        If toks(i).IsWord("OR") Then i += 2
        i += 1
        p.Name = ReadName(toks, i)
        Dim paren = toks(i).IsOp("(")
        If paren Then i += 1
        While i < toks.Count AndAlso toks(i).Kind = TK.Var
            Dim v As New VarDecl With {.Name = toks(i).Up}
            i += 1
            If toks(i).IsWord("AS") Then i += 1
            v.Type = ParseType(toks, i).Base
            If toks(i).IsOp("=") Then
                Dim s = i + 1
                i += If(toks(s).IsOp("-"), 2, 1)
                v.Init = toks.GetRange(s, i + 1 - s)
                i += 1
            End If
            While toks(i).IsWord("OUTPUT", "OUT", "READONLY")
                i += 1
            End While
            If toks(i).IsOp(",") Then i += 1
            p.Params.Add(v)
        End While
        If paren AndAlso toks(i).IsOp(")") Then i += 1
        While Not toks(i).IsWord("AS")
            i += 1
        End While
        i += 1
        p.Body = ParseList(toks, i, text, False)
        Return p
    End Function
End Module

Public Class Session
    Implements IDisposable

    Public Const DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
    Public Const MORE As Integer = 1, ERR As Integer = 2, COUNT As Integer = &H10

    Public Shared Source As NpgsqlDataSource
    Public Shared Trace As Boolean
    Public Conn As NpgsqlConnection
    Public Out As TdsOut
    Public Spid As Integer
    Private NoCount As Boolean
    Private RowCount As Integer
    Private Depth As Integer

    Public Sub New(spid As Integer)
        Me.Spid = spid
        Conn = Source.OpenConnection()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub

    ' 连接池复用时(reset 标志)
    Public Sub Reset()
        NoCount = False
        RowCount = 0
        Log("reset")
    End Sub

    Public Sub Log(s As String)
        If Trace Then Console.WriteLine("[" & Spid & "] " & If(s.Length > 500, s.Substring(0, 500) & "...", s))
    End Sub

    Private Sub EnsureOpen()
        If Conn.State <> ConnectionState.Open Then
            Conn.Dispose()
            Conn = Source.OpenConnection()
        End If
    End Sub

    ' SQL 批; 出错时写 ERROR 令牌并返回消息
    Public Function RunBatch(sql As String) As String
        Depth = 0
        Try
            EnsureOpen()
            Log("batch: " & sql)
            ExecList(Catalog.Parse(sql), New Ctx)
            Return Nothing
        Catch ex As Exception
            ' Any error ends the whole batch here, and later statements never run, whereas SQL
            ' Server goes on with the batch after a statement-level error such as a constraint
            ' violation unless XACT_ABORT is on.
            Return Fail(ex, DONE, sql)
        End Try
    End Function

    Public Sub RunRpc(name As String, ps As List(Of RpcParam))
        Depth = 0
        Try
            EnsureOpen()
            Log("rpc " & name & ": " & String.Join(", ", ps.Select(Function(p) p.Name & "=" & If(p.Value Is Nothing, "NULL", p.Value.ToString()))))
            If Catalog.ProcKey(name) = "sp_executesql" Then
                Depth = 1
                Dim stmt = If(ps.Count > 0, CStr(ps(0).Value), "")
                Dim decl = If(ps.Count > 1 AndAlso (ps(1).Name = "" OrElse ps(1).Name.Equals("@params", StringComparison.OrdinalIgnoreCase)), CStr(ps(1).Value), Nothing)
                ExecuteSql(stmt, decl, ps.Skip(If(decl Is Nothing, 1, 2)).ToList())
                Out.ReturnStatus(0)
                Out.Done(DONEPROC, MORE, 0, 0)
            Else
                CallProc(name, ps)
            End If
        Catch ex As Exception
            Fail(ex, DONEPROC, name)
        End Try
    End Sub

    Private Function Fail(ex As Exception, tok As Byte, what As String) As String
        ' Every error is reported with severity 16, and any error that is not a TsqlException gets
        ' number 50000, where SQL Server gives each error its own number and severity.
        Dim msg = ex.Message, num = 50000
        If TypeOf ex Is PostgresException Then msg = CType(ex, PostgresException).MessageText
        If TypeOf ex Is TsqlException Then num = CType(ex, TsqlException).Number
        Console.WriteLine("[" & Spid & "] error: " & msg & " | in: " & what)
        Out.ErrorToken(num, 16, msg)
        Out.Done(tok, MORE Or ERR, 0, 0)
        Return msg
    End Function

    Private Sub ExecList(l As List(Of Stmt), c As Ctx)
        For Each s In l
            ExecStmt(s, c)
            If c.Returned OrElse c.Breaking <> 0 Then Return
        Next
    End Sub

    Private Sub ExecStmt(s As Stmt, c As Ctx)
        Select Case s.Kind
            Case "BLOCK"
                ExecList(s.Body, c)
            Case "IF"
                If Truth(s, c) Then
                    ExecList(s.Body, c)
                ElseIf s.ElseBody IsNot Nothing Then
                    ExecList(s.ElseBody, c)
                End If
            Case "WHILE"
                While Truth(s, c)
                    ExecList(s.Body, c)
                    If c.Returned Then Exit While
                    Dim b = c.Breaking
                    c.Breaking = 0
                    If b = 1 Then Exit While
                End While
            Case "BREAK"
                c.Breaking = 1
            Case "CONTINUE"
                c.Breaking = 2
            Case "DECLARE"
                For Each d In s.Decls
                    Dim v As Object = Nothing
                    If d.Init IsNot Nothing Then v = Coerce(Eval(d.Pg, d.Init, c), d.Type)
                    c.Vars(d.Name) = New VarBox(d.Type, v)
                Next
            Case "SET"
                ' SET leaves RowCount as it was here, while in SQL Server a simple assignment sets
                ' @@ROWCOUNT to 1.
                Dim b = GetVar(c, s.Name)
                b.Value = Coerce(Eval(s.Pg, s.Toks, c), b.Type)
            Case "SETOPT"
                SetOption(s.Toks)
            Case "SELECTSET"
                If s.Pg Is Nothing Then s.Pg = Translate(s.Toks)
                Dim last As Object() = Nothing
                RowCount = CInt(Query(s.Pg, c, Function(rd)
                                                   Dim n = 0
                                                   While rd.Read()
                                                       last = New Object(rd.FieldCount - 1) {}
                                                       rd.GetValues(last)
                                                       n += 1
                                                   End While
                                                   Return n
                                               End Function))
                If last IsNot Nothing Then
                    For k = 0 To s.Assign.Count - 1
                        Dim b = GetVar(c, s.Assign(k))
                        b.Value = Coerce(last(k), b.Type)
                    Next
                End If
            Case "EXEC"
                Exec(s.Toks, c)
            Case "RETURN"
                c.Returned = True
                If s.Toks.Count > 0 Then c.ReturnValue = Convert.ToInt32(Eval(s.Pg, s.Toks, c))
            Case "CREATEPROC"
                Dim p = ParseProc(s.Source)
                Using cmd As New NpgsqlCommand("INSERT INTO tds.procs (name, body) VALUES ($1, $2) ON CONFLICT (name) DO UPDATE SET body = EXCLUDED.body", Conn)
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = ProcKey(p.Name)})
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = s.Source})
                    cmd.ExecuteNonQuery()
                End Using
                Catalog.Procs.TryRemove(ProcKey(p.Name), Nothing)
            Case "PLAIN"
                RunPlain(s, c)
        End Select
    End Sub

    Private Sub RunPlain(s As Stmt, c As Ctx)
        If s.Pg Is Nothing Then s.Pg = Translate(s.Toks)
        Dim pg = s.Pg
        If pg.Action = "NOOP" Then Return
        If pg.Action = "DROPPROC" Then
            Sys("DELETE FROM tds.procs WHERE name = $1", ProcKey(pg.Table))
            Catalog.Procs.TryRemove(ProcKey(pg.Table), Nothing)
            Return
        End If
        Dim n = CInt(Query(pg, c, Function(rd) If(rd.FieldCount > 0, SendResult(rd, pg), rd.RecordsAffected)))
        Select Case pg.Action
            Case "CREATETABLE", "ADDCOLUMNS"
                If pg.Action = "CREATETABLE" Then Sys("DELETE FROM tds.columns WHERE tbl = $1", pg.Table)
                For Each col In pg.Columns
                    Sys("INSERT INTO tds.columns (tbl, col, spelt, decl, nullable) VALUES ($1, $2, $3, $4, $5::boolean) ON CONFLICT (tbl, col) DO UPDATE SET spelt = EXCLUDED.spelt, decl = EXCLUDED.decl, nullable = EXCLUDED.nullable", col)
                Next
                Catalog.Load(Conn)
            Case "DROPTABLE"
                For Each t In pg.Columns
                    Sys("DELETE FROM tds.columns WHERE tbl = $1", t(0))
                Next
                Catalog.Load(Conn)
        End Select
        RowCount = Math.Max(n, 0)
        Out.Done(If(Depth > 0, DONEINPROC, DONE), If(pg.Cmd <> 0 AndAlso Not NoCount, MORE Or COUNT, MORE), pg.Cmd, RowCount)
    End Sub

    ' 本程序自己的库表操作
    Private Sub Sys(sql As String, ParamArray vals() As Object)
        Using cmd As New NpgsqlCommand(sql, Conn)
            For Each v In vals
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = v})
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub SetOption(toks As List(Of Tok))
        If toks.Count < 2 Then Return
        Select Case toks(0).Up
            Case "NOCOUNT"
                NoCount = toks(1).IsWord("ON")
            Case "IDENTITY_INSERT"
                If toks(toks.Count - 1).IsWord("OFF") Then
                    Dim name = toks(toks.Count - 2).Text.ToLowerInvariant()
                    SyncIdentity(name)
                End If
        End Select
    End Sub

    ' 显式写入标识列后, 让序列接着最大值走
    Public Sub SyncIdentity(table As String)
        Dim sql = "SELECT c.relname, a.attname FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace WHERE n.nspname = 'public' AND a.attidentity <> ''"
        If table IsNot Nothing Then sql &= " AND c.relname = $1"
        Dim cols As New List(Of String())
        Using cmd As New NpgsqlCommand(sql, Conn)
            If table IsNot Nothing Then cmd.Parameters.Add(New NpgsqlParameter With {.Value = table})
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    cols.Add({rd.GetString(0), rd.GetString(1)})
                End While
            End Using
        End Using
        For Each c In cols
            Dim t = Quote(c(0)), a = Quote(c(1))
            Using cmd As New NpgsqlCommand("SELECT setval(pg_get_serial_sequence('" & t.Replace("'", "''") & "', '" & c(1).Replace("'", "''") & "'), COALESCE(MAX(" & a & "), 0) + 1, false) FROM " & t, Conn)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Function Truth(s As Stmt, c As Ctx) As Boolean
        If s.Pg Is Nothing Then
            Dim l As New List(Of Tok) From {Raw("SELECT CASE WHEN")}
            l.AddRange(s.Toks)
            l.Add(Raw("THEN 1 ELSE 0 END"))
            s.Pg = Translate(l)
        End If
        Return Convert.ToInt32(Query(s.Pg, c, AddressOf Scalar)) = 1
    End Function

    ' 表达式求值: 常量与变量就地取, 其余交给 PostgreSQL 的 SELECT
    Private Function Eval(ByRef pg As PgStmt, toks As List(Of Tok), c As Ctx) As Object
        If toks.Count = 1 Then
            Dim t = toks(0)
            Select Case t.Kind
                Case TK.Str : Return t.Text
                Case TK.Num : Return NumValue(t.Text)
                Case TK.Var : Return GetVar(c, t.Up).Value
            End Select
            If t.IsWord("NULL") Then Return Nothing
        End If
        If pg Is Nothing Then
            Dim l As New List(Of Tok) From {Raw("SELECT")}
            l.AddRange(toks)
            pg = Translate(l)
        End If
        Return Query(pg, c, AddressOf Scalar)
    End Function

    Private Shared Function Scalar(rd As NpgsqlDataReader) As Object
        If Not rd.Read() Then Return Nothing
        Dim v = rd.GetValue(0)
        Return If(v Is DBNull.Value, Nothing, v)
    End Function

    ''' <summary>
    ''' An integer literal too large for int becomes a Long (bigint) here, e.g. 3000000000, while
    ''' SQL Server types such a constant as numeric.
    ''' </summary>
    Public Shared Function NumValue(s As String) As Object
        Dim i As Integer, l As Long, d As Decimal
        If Integer.TryParse(s, NumberStyles.None, CultureInfo.InvariantCulture, i) Then Return i
        If Long.TryParse(s, NumberStyles.None, CultureInfo.InvariantCulture, l) Then Return l
        If Not s.Contains("e") AndAlso Not s.Contains("E") AndAlso Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function

    Private Function GetVar(c As Ctx, name As String) As VarBox
        Dim b As VarBox = Nothing
        If c.Vars.TryGetValue(name, b) Then Return b
        Select Case name.ToUpperInvariant()
            Case "@@ROWCOUNT" : Return New VarBox("int", RowCount)
            ' @@ERROR and @@TRANCOUNT always read 0 here, where SQL Server gives the last
            ' statement's error number and the count of open transactions.
            Case "@@ERROR", "@@TRANCOUNT" : Return New VarBox("int", 0)
            Case "@@SPID" : Return New VarBox("int", Spid)
        End Select
        Throw New TsqlException("Must declare the scalar variable """ & name & """.", 137)
    End Function

    ' 值转为变量声明的类型(SQL Server 的隐式转换)
    Public Shared Function Coerce(v As Object, typ As String) As Object
        If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
        Dim inv = CultureInfo.InvariantCulture
        Select Case typ
            ' Convert.ToInt32 and the other integer conversions round a fractional number to the
            ' nearest even value, so 1.5 gives 2 and -1.5 gives -2, where SQL Server truncates
            ' toward zero (1 and -1).
            Case "int", "integer" : Return Convert.ToInt32(v, inv)
            Case "bigint" : Return Convert.ToInt64(v, inv)
            Case "smallint" : Return Convert.ToInt16(v, inv)
            Case "tinyint" : Return Convert.ToByte(v, inv)
            Case "bit"
                ' Any string other than "1" or "true" (in any case) becomes False here, so 'abc'
                ' gives 0 instead of the conversion error SQL Server raises.
                If TypeOf v Is String Then Return CStr(v) = "1" OrElse CStr(v).Equals("true", StringComparison.OrdinalIgnoreCase)
                Return Convert.ToDouble(v, inv) <> 0
            Case "decimal", "numeric", "money", "smallmoney" : Return Convert.ToDecimal(v, inv)
            Case "float" : Return Convert.ToDouble(v, inv)
            Case "real" : Return Convert.ToSingle(v, inv)
            Case "datetime", "smalldatetime", "datetime2", "date"
                If TypeOf v Is String Then Return DateTime.Parse(CStr(v), inv)
                Return Convert.ToDateTime(v, inv)
            ' Text values are never cut to a declared length here, while SQL Server silently
            ' truncates on assignment to a varchar(n) variable; a datetime becomes "yyyy-MM-dd
            ' HH:mm:ss.fff" instead of SQL Server's default "Mon dd yyyy hh:miAM" style.
            Case "char", "nchar", "varchar", "nvarchar", "text", "ntext", "sysname"
                If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
                Return Convert.ToString(v, inv)
        End Select
        Return v
    End Function

    Private Shared ReadOnly NullTypes As New Dictionary(Of String, NpgsqlDbType) From {
        {"int", NpgsqlDbType.Integer}, {"integer", NpgsqlDbType.Integer}, {"bigint", NpgsqlDbType.Bigint}, {"smallint", NpgsqlDbType.Smallint},
        {"tinyint", NpgsqlDbType.Smallint}, {"bit", NpgsqlDbType.Smallint}, {"decimal", NpgsqlDbType.Numeric}, {"numeric", NpgsqlDbType.Numeric},
        {"money", NpgsqlDbType.Numeric}, {"smallmoney", NpgsqlDbType.Numeric}, {"float", NpgsqlDbType.Double}, {"real", NpgsqlDbType.Real},
        {"datetime", NpgsqlDbType.Timestamp}, {"smalldatetime", NpgsqlDbType.Timestamp}, {"datetime2", NpgsqlDbType.Timestamp}, {"date", NpgsqlDbType.Timestamp},
        {"uniqueidentifier", NpgsqlDbType.Uuid}, {"varbinary", NpgsqlDbType.Bytea}, {"binary", NpgsqlDbType.Bytea}, {"image", NpgsqlDbType.Bytea}}
    Private Shared ReadOnly NetTypes As New Dictionary(Of Type, NpgsqlDbType) From {
        {GetType(Integer), NpgsqlDbType.Integer}, {GetType(Long), NpgsqlDbType.Bigint}, {GetType(Decimal), NpgsqlDbType.Numeric},
        {GetType(Double), NpgsqlDbType.Double}, {GetType(Single), NpgsqlDbType.Real}, {GetType(Guid), NpgsqlDbType.Uuid}, {GetType(Byte()), NpgsqlDbType.Bytea}}

    ' 字符串参数不带类型(unknown), 由 PostgreSQL 按上下文推断, 如 SQL Server 的隐式转换
    Private Shared Function MakeParam(v As Object, typ As String, asText As Boolean) As NpgsqlParameter
        Dim p As New NpgsqlParameter With {.Value = v}
        Dim t = If(asText, NpgsqlDbType.Text, NpgsqlDbType.Unknown)
        If v Is Nothing OrElse v Is DBNull.Value Then
            p.Value = DBNull.Value
            If Not NullTypes.TryGetValue(If(typ, ""), t) Then t = If(asText, NpgsqlDbType.Text, NpgsqlDbType.Unknown)
        ElseIf TypeOf v Is Boolean OrElse TypeOf v Is Byte OrElse TypeOf v Is Short Then
            t = NpgsqlDbType.Smallint
            p.Value = CShort(If(TypeOf v Is Boolean, If(CBool(v), 1, 0), v))
        ElseIf TypeOf v Is DateTime Then
            t = NpgsqlDbType.Timestamp
            p.Value = DateTime.SpecifyKind(CDate(v), DateTimeKind.Unspecified)
        ElseIf Not NetTypes.TryGetValue(v.GetType(), t) Then
            t = If(asText, NpgsqlDbType.Text, NpgsqlDbType.Unknown)
            p.Value = v.ToString()
        End If
        p.NpgsqlDbType = t
        Return p
    End Function

    ' 执行一条译好的语句; 参数类型推断不出时改用 text 再试一次
    Private Function Query(pg As PgStmt, c As Ctx, f As Func(Of NpgsqlDataReader, Object)) As Object
        Log("  pg: " & pg.Sql)
        Using cmd As New NpgsqlCommand(pg.Sql, Conn)
            cmd.CommandTimeout = 0
            For Each name In pg.Vars
                Dim b = GetVar(c, name)
                cmd.Parameters.Add(MakeParam(b.Value, b.Type, False))
            Next
            Try
                Using rd = cmd.ExecuteReader()
                    Return f(rd)
                End Using
            Catch ex As PostgresException When (ex.SqlState = "42P18" OrElse ex.SqlState = "42P08" OrElse ex.SqlState = "42725" OrElse ex.SqlState = "42883") AndAlso cmd.Parameters.Any(Function(p) p.NpgsqlDbType = NpgsqlDbType.Unknown)
                For Each p As NpgsqlParameter In cmd.Parameters
                    If p.NpgsqlDbType = NpgsqlDbType.Unknown Then p.NpgsqlDbType = NpgsqlDbType.Text
                Next
                Using rd = cmd.ExecuteReader()
                    Return f(rd)
                End Using
            End Try
        End Using
    End Function

    ' EXEC (@sql) / EXEC sp_executesql @sql, N'@p int', @p = 1 / EXEC proc @a = 1, ...
    Private Sub Exec(toks As List(Of Tok), c As Ctx)
        If toks.Count > 0 AndAlso toks(0).IsOp("(") Then
            Dim e = Close(toks, 0)
            Dim pg As PgStmt = Nothing
            Dim sql = CStr(Coerce(Eval(pg, toks.GetRange(1, e - 1), c), "nvarchar"))
            Log("  exec: " & sql)
            ExecList(Catalog.Parse(If(sql, "")), New Ctx)
            Return
        End If
        Dim i = 0
        Dim retVar As String = Nothing
        If toks.Count > 1 AndAlso toks(0).Kind = TK.Var AndAlso toks(1).IsOp("=") Then
            retVar = toks(0).Up
            i = 2
        End If
        Dim name = ReadName(toks, i)
        Dim args As New List(Of RpcParam)
        For Each a In Split(toks, i, toks.Count)
            If a.Count = 0 Then Continue For
            Dim p As New RpcParam With {.Name = ""}
            If a.Count > 2 AndAlso a(0).Kind = TK.Var AndAlso a(1).IsOp("=") Then
                p.Name = a(0).Text
                a = a.GetRange(2, a.Count - 2)
            End If
            ' The OUTPUT marker is dropped and CallProc never writes parameter values back, so
            ' EXEC proc @x OUTPUT leaves @x as it was, where SQL Server copies the procedure's
            ' final value into it.
            If a(a.Count - 1).IsWord("OUTPUT", "OUT") Then a.RemoveAt(a.Count - 1)
            If a.Count = 1 AndAlso a(0).IsWord("DEFAULT") Then Continue For
            Dim pg As PgStmt = Nothing
            p.Value = Eval(pg, a, c)
            args.Add(p)
        Next
        If ProcKey(name) = "sp_executesql" Then
            Dim pos = args.Where(Function(a) a.Name = "").ToList()
            ExecuteSql(CStr(pos(0).Value), If(pos.Count > 1, CStr(pos(1).Value), Nothing), args.Where(Function(a) a.Name <> "").ToList())
        Else
            Dim rv = CallProc(name, args)
            If retVar IsNot Nothing Then GetVar(c, retVar).Value = rv
        End If
    End Sub

    Private Sub ExecuteSql(sql As String, decl As String, args As List(Of RpcParam))
        Dim c As New Ctx
        If Not String.IsNullOrWhiteSpace(decl) Then
            Dim dt = Tokenize(decl)
            For Each d In Split(dt, 0, dt.Count)
                Dim k = 1
                If d(k).IsWord("AS") Then k += 1
                c.Vars(d(0).Up) = New VarBox(ParseType(d, k).Base, Nothing)
            Next
        End If
        For Each a In args
            Dim b As VarBox = Nothing
            If c.Vars.TryGetValue(a.Name, b) Then
                b.Value = Coerce(a.Value, b.Type)
            Else
                c.Vars(a.Name) = New VarBox(a.Type, a.Value)
            End If
        Next
        Log("  sql: " & sql)
        ExecList(Catalog.Parse(If(sql, "")), c)
    End Sub

    Private Function GetProc(name As String) As ProcDef
        Dim key = ProcKey(name)
        Dim p As ProcDef = Nothing
        If Catalog.Procs.TryGetValue(key, p) Then Return p
        Dim body As Object
        Using cmd As New NpgsqlCommand("SELECT body FROM tds.procs WHERE name = $1", Conn)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = key})
            body = cmd.ExecuteScalar()
        End Using
        If body Is Nothing Then Throw New TsqlException("Could not find stored procedure '" & name & "'.", 2812)
        p = ParseProc(CStr(body))
        Catalog.Procs(key) = p
        Return p
    End Function

    ' 按名调用过程: 参数按名(或按位置)对上, 缺省值补齐
    Private Function CallProc(name As String, args As List(Of RpcParam)) As Integer
        Dim p = GetProc(name)
        Dim c As New Ctx
        For k = 0 To p.Params.Count - 1
            Dim d = p.Params(k)
            Dim a = args.FirstOrDefault(Function(x) x.Name.Equals(d.Name, StringComparison.OrdinalIgnoreCase))
            If a Is Nothing AndAlso k < args.Count AndAlso args(k).Name = "" Then a = args(k)
            Dim v As Object
            If a IsNot Nothing Then
                v = a.Value
            ElseIf d.Init IsNot Nothing Then
                v = Eval(Nothing, d.Init, c)
            Else
                Throw New TsqlException("Procedure or function '" & p.Name & "' expects parameter '" & d.Name & "', which was not supplied.", 201)
            End If
            c.Vars(d.Name) = New VarBox(d.Type, Coerce(v, d.Type))
        Next
        ' 过程里的 SET NOCOUNT 随过程结束而还原
        Dim nc = NoCount
        Depth += 1
        Try
            ExecList(p.Body, c)
        Finally
            Depth -= 1
            NoCount = nc
        End Try
        Out.ReturnStatus(c.ReturnValue)
        Out.Done(DONEPROC, MORE, 0, 0)
        Return c.ReturnValue
    End Function

    ' 结果集: 先全部读出, 再按列的类型和值定下 SQL Server 的列类型
    Private Function SendResult(rd As NpgsqlDataReader, pg As PgStmt) As Integer
        Dim n = rd.FieldCount
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim v = New Object(n - 1) {}
            rd.GetValues(v)
            rows.Add(v)
        End While
        Dim cols = New Col(n - 1) {}
        For i = 0 To n - 1
            cols(i) = MakeCol(rd.GetName(i), rd.GetDataTypeName(i), i, rows, pg)
        Next
        Out.ColMetadata(cols)
        For Each r In rows
            Out.Row(cols, r)
        Next
        Return rows.Count
    End Function

    Private Function MakeCol(name As String, dt As String, i As Integer, rows As List(Of Object()), pg As PgStmt) As Col
        Dim c As New Col With {.Name = Catalog.SpellOf(name, pg)}
        Dim args = ""
        Dim p = dt.IndexOf("("c)
        If p >= 0 Then
            args = dt.Substring(p + 1, dt.IndexOf(")"c) - p - 1)
            dt = dt.Remove(p, dt.IndexOf(")"c) - p + 1)
        End If
        Select Case dt
            Case "integer"
                c.Type = TdsOut.INTN : c.Size = 4
            Case "bigint"
                c.Type = TdsOut.INTN : c.Size = 8
            Case "smallint"
                Select Case Catalog.DeclOf(name, pg.Names)
                    Case "bit" : c.Type = TdsOut.BITN : c.Size = 1
                    Case "tinyint" : c.Type = TdsOut.INTN : c.Size = 1
                    Case Else : c.Type = TdsOut.INTN : c.Size = 2
                End Select
            Case "boolean"
                c.Type = TdsOut.BITN : c.Size = 1
            Case "numeric"
                Dim decl = Catalog.DeclOf(name, pg.Names)
                If decl = "money" OrElse decl = "smallmoney" Then
                    c.Type = TdsOut.MONEYN : c.Size = 8
                Else
                    c.Type = TdsOut.DECIMALN
                    If args <> "" Then
                        Dim ps = args.Split(","c)
                        c.Prec = CByte(ps(0))
                        c.Scale = CByte(If(ps.Length > 1, ps(1), "0"))
                    Else
                        c.Prec = 38
                        For Each r In rows
                            If TypeOf r(i) Is Decimal Then c.Scale = Math.Max(c.Scale, CByte((Decimal.GetBits(CDec(r(i)))(3) >> 16) And &HFF))
                        Next
                    End If
                    c.Size = If(c.Prec <= 9, 5, If(c.Prec <= 19, 9, If(c.Prec <= 28, 13, 17)))
                End If
            Case "double precision"
                c.Type = TdsOut.FLTN : c.Size = 8
            Case "real"
                c.Type = TdsOut.FLTN : c.Size = 4
            Case "timestamp without time zone", "timestamp with time zone", "date", "timestamp"
                c.Type = TdsOut.DATETIMN : c.Size = 8
            Case "uuid"
                c.Type = TdsOut.GUIDN : c.Size = 16
            Case "bytea"
                c.Type = TdsOut.BIGVARBINARY
                c.Size = If(rows.Any(Function(r) TypeOf r(i) Is Byte() AndAlso CType(r(i), Byte()).Length > 8000), &HFFFF, 8000)
            Case Else
                c.Type = TdsOut.NVARCHAR
                c.Size = 8000
                For Each r In rows
                    If r(i) IsNot DBNull.Value Then
                        r(i) = TdsOut.AsText(r(i))
                        If CStr(r(i)).Length > 4000 Then c.Size = &HFFFF
                    End If
                Next
        End Select
        Return c
    End Function
End Class
