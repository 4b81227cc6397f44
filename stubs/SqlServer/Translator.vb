' 把一条 T-SQL 语句译为 PostgreSQL 语句
' 名称一律小写; 文本列为 citext(不分大小写, 如 SQL Server 的默认排序规则); "+" 连接字符串由 tds 模式里的运算符完成
Public Class PgStmt
    Public Sql As String
    Public Vars As New List(Of String)
    Public Spell As New Dictionary(Of String, String)
    Public Names As New HashSet(Of String)
    Public Cmd As Integer
    Public Action As String = ""
    Public Table As String
    Public Columns As New List(Of String())
End Class

Public Module Translator
    Private ReadOnly ColumnOptions As String() = {"CONSTRAINT", "NOT", "NULL", "PRIMARY", "UNIQUE", "CHECK", "REFERENCES", "IDENTITY", "COLLATE"}

    Public Function Raw(s As String) As Tok
        Return New Tok(TK.Raw, s)
    End Function

    Public Function Quote(name As String) As String
        Return """" & name.ToLowerInvariant().Replace("""", """""") & """"
    End Function

    Public Function Translate(src As List(Of Tok)) As PgStmt
        Dim r As New PgStmt
        Dim l As New List(Of Tok)(src)
        For k = l.Count - 2 To 0 Step -1
            If l(k).IsName AndAlso String.Equals(l(k).Text, "dbo", StringComparison.OrdinalIgnoreCase) AndAlso l(k + 1).IsOp(".") Then l.RemoveRange(k, 2)
        Next
        For Each t In l
            If t.IsName Then
                Dim low = t.Text.ToLowerInvariant()
                r.Names.Add(low)
                If Not r.Spell.ContainsKey(low) Then r.Spell(low) = t.Text
            End If
        Next
        If l.Count = 0 Then
            r.Action = "NOOP"
            Return r
        End If
        Select Case l(0).Up
            Case "SELECT" : r.Cmd = &HC1
            Case "INSERT" : r.Cmd = &HC3
            Case "DELETE" : r.Cmd = &HC4
            Case "UPDATE" : r.Cmd = &HC5
        End Select
        Dim first = If(l(0).Kind = TK.Word, l(0).Up, "")
        Dim second = If(l.Count > 1, l(1).Up, "")
        If first = "CREATE" AndAlso second = "TABLE" Then
            CreateTable(l, r)
        ElseIf first = "CREATE" AndAlso (second = "INDEX" OrElse second = "UNIQUE" OrElse second = "CLUSTERED" OrElse second = "NONCLUSTERED") Then
            CreateIndex(l, r)
        ElseIf first = "ALTER" AndAlso second = "TABLE" Then
            AlterTable(l, r)
        ElseIf first = "DROP" AndAlso (second = "PROC" OrElse second = "PROCEDURE") Then
            r.Action = "DROPPROC"
            r.Table = l(l.Count - 1).Text
        Else
            If first = "DROP" AndAlso second = "TABLE" Then
                r.Action = "DROPTABLE"
                For k = 2 To l.Count - 1
                    If l(k).IsName AndAlso Not l(k).IsWord("IF", "EXISTS") Then r.Columns.Add({l(k).Text.ToLowerInvariant()})
                Next
            End If
            If first = "TRUNCATE" Then l.Add(Raw("RESTART IDENTITY"))
            Rewrite(l)
            r.Sql = Emit(l, r.Vars)
        End If
        Return r
    End Function

    Public Function Emit(l As List(Of Tok), Optional vars As List(Of String) = Nothing) As String
        Dim sb As New StringBuilder
        For k = 0 To l.Count - 1
            Dim t = l(k)
            Dim s As String
            Select Case t.Kind
                Case TK.QIdent
                    s = Quote(t.Text)
                Case TK.Str
                    s = "'" & t.Text.Replace("'", "''") & "'"
                Case TK.Var
                    If vars Is Nothing Then Throw New TsqlException("Variables are not allowed here: " & t.Text, 102)
                    Dim ix = vars.IndexOf(t.Up)
                    If ix < 0 Then
                        vars.Add(t.Up)
                        ix = vars.Count - 1
                    End If
                    s = "$" & (ix + 1)
                Case Else
                    s = t.Text
            End Select
            If k > 0 AndAlso Not t.IsOp(".") AndAlso Not l(k - 1).IsOp(".") Then sb.Append(" "c)
            sb.Append(s)
        Next
        Return sb.ToString()
    End Function

    ' 函数、TOP、LIKE 等逐个改写
    Public Sub Rewrite(l As List(Of Tok))
        Dim i = 0
        While i < l.Count
            Dim t = l(i)
            Dim isCall = i + 1 < l.Count AndAlso l(i + 1).IsOp("(")
            If t.Kind = TK.Word Then
                Select Case t.Up
                    Case "TOP"
                        If i > 0 AndAlso l(i - 1).IsWord("SELECT", "DISTINCT", "ALL") Then
                            Top(l, i)
                            Continue While
                        End If
                    Case "LIKE"
                        l(i) = Raw("ILIKE")
                    Case "ORDER"
                        If i + 1 < l.Count AndAlso l(i + 1).IsWord("BY") Then OrderBy(l, i + 2)
                    Case "DELETE"
                        If i + 1 < l.Count AndAlso Not l(i + 1).IsWord("FROM") Then l.Insert(i + 1, Raw("FROM"))
                    Case "INSERT"
                        If i + 1 < l.Count AndAlso Not l(i + 1).IsWord("INTO") Then l.Insert(i + 1, Raw("INTO"))
                    Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP"
                        If isCall Then l.RemoveRange(i + 1, Close(l, i + 1) - i)
                        ' PostgreSQL's LOCALTIMESTAMP is the start time of the current
                        ' transaction, so GETDATE, SYSDATETIME and CURRENT_TIMESTAMP give the same
                        ' millisecond value all through one transaction, unlike SQL Server, which
                        ' reads the clock for each statement and gives SYSDATETIME 100 ns
                        ' precision.
                        l(i) = Raw("LOCALTIMESTAMP(3)")
                    Case "CONVERT"
                        If isCall Then ConvertCall(l, i)
                    Case "CAST"
                        If isCall Then CastCall(l, i)
                    Case "ISNULL"
                        If isCall Then l(i) = Raw("COALESCE")
                    Case "LEN"
                        If isCall Then
                            l(Close(l, i + 1)) = Raw("AS text)))")
                            l(i) = Raw("length(rtrim(CAST")
                        End If
                    Case "DATEDIFF", "DATEADD", "DATEPART"
                        If isCall AndAlso i + 2 < l.Count AndAlso l(i + 2).IsName Then
                            l(i + 2) = New Tok(TK.Str, l(i + 2).Text.ToLowerInvariant())
                            l(i) = Raw(t.Text.ToLowerInvariant())
                        End If
                    Case "COUNT", "COUNT_BIG"
                        If isCall Then
                            Dim e = Close(l, i + 1)
                            If t.Up = "COUNT" Then l.Insert(e + 1, Raw("AS integer)"))
                            l(i) = Raw("count")
                            If t.Up = "COUNT" Then l.Insert(i, Raw("CAST("))
                            i += 1
                        End If
                    Case "NEWID"
                        If isCall Then l(i) = Raw("gen_random_uuid")
                    Case "CHARINDEX"
                        If isCall Then
                            Dim e = Close(l, i + 1)
                            Dim a = Split(l, i + 2, e)
                            If a.Count = 2 Then
                                l.RemoveRange(i, e - i + 1)
                                Dim repl As New List(Of Tok) From {Raw("strpos("), Raw("CAST(")}
                                repl.AddRange(a(1))
                                repl.Add(Raw("AS text),"))
                                repl.AddRange(a(0))
                                repl.Add(Raw(")"))
                                l.InsertRange(i, repl)
                            End If
                        End If
                    Case "OBJECT_ID"
                        If isCall AndAlso l(i + 2).Kind = TK.Str Then
                            Dim nm = l(i + 2).Text.Replace("[", "").Replace("]", "")
                            nm = nm.Substring(nm.LastIndexOf("."c) + 1)
                            l(i + 2) = New Tok(TK.Str, nm.ToLowerInvariant())
                            Dim e = Close(l, i + 1)
                            l.RemoveRange(i + 3, e - i - 3)
                            l(i) = Raw("to_regclass")
                        End If
                End Select
            ElseIf t.Kind = TK.Var AndAlso (t.Up = "@@IDENTITY") Then
                l(i) = Raw("scope_identity()")
            End If
            i += 1
        End While
    End Sub

    ' SELECT TOP n ... 改为 SELECT ... LIMIT n
    Private Sub Top(l As List(Of Tok), i As Integer)
        l.RemoveAt(i)
        Dim lim As List(Of Tok)
        If l(i).IsOp("(") Then
            Dim e = Close(l, i)
            lim = l.GetRange(i, e - i + 1)
            l.RemoveRange(i, e - i + 1)
        Else
            lim = New List(Of Tok) From {l(i)}
            l.RemoveAt(i)
        End If
        ' PERCENT is dropped and the number is then used as a row count, so TOP 10 PERCENT yields
        ' at most 10 rows rather than a tenth of the result as in SQL Server.
        If i < l.Count AndAlso l(i).IsWord("PERCENT") Then l.RemoveAt(i)
        Dim depth = 0, j = i
        While j < l.Count
            If l(j).IsOp("(") Then
                depth += 1
            ElseIf l(j).IsOp(")") Then
                depth -= 1
                If depth < 0 Then Exit While
            ElseIf depth = 0 AndAlso (l(j).IsOp(";") OrElse l(j).IsWord("UNION", "EXCEPT", "INTERSECT")) Then
                Exit While
            End If
            j += 1
        End While
        l.InsertRange(j, lim)
        l.Insert(j, Raw("LIMIT"))
    End Sub

    ' ORDER BY 各项: 可为 NULL 的, 补上 SQL Server 的 NULL 次序
    Private Sub OrderBy(l As List(Of Tok), start As Integer)
        Dim j = start, depth = 0, item = start
        Do
            Dim t = If(j < l.Count, l(j), Nothing)
            If t IsNot Nothing AndAlso t.IsOp("(") Then
                depth += 1
            ElseIf t IsNot Nothing AndAlso depth > 0 AndAlso t.IsOp(")") Then
                depth -= 1
            ElseIf t Is Nothing OrElse (depth = 0 AndAlso (t.IsOp(",") OrElse t.IsOp(")") OrElse t.IsOp(";") OrElse t.Up = "LIMIT" OrElse t.IsWord("OFFSET", "FETCH", "FOR", "UNION", "EXCEPT", "INTERSECT"))) Then
                Dim last = j - 1
                Dim desc = last >= item AndAlso l(last).IsWord("DESC")
                If last >= item AndAlso l(last).IsWord("ASC", "DESC") Then last -= 1
                Dim bare = last >= item AndAlso l(last).IsName AndAlso (last = item OrElse (last = item + 2 AndAlso l(item + 1).IsOp(".")))
                If last >= item AndAlso Not (bare AndAlso Not Catalog.MayBeNull(l(last).Text.ToLowerInvariant())) Then
                    l.Insert(j, Raw(If(desc, "NULLS LAST", "NULLS FIRST")))
                    j += 1
                End If
                If t Is Nothing OrElse Not t.IsOp(",") Then Return
                item = j + 1
            End If
            j += 1
        Loop
    End Sub

    ' CONVERT(type, expr[, style]) 改为 CAST(expr AS type)
    Private Sub ConvertCall(l As List(Of Tok), i As Integer)
        Dim e = Close(l, i + 1)
        Dim a = Split(l, i + 2, e)
        If a.Count < 2 Then Return
        Dim repl As New List(Of Tok) From {Raw("CAST"), New Tok(TK.Op, "(")}
        repl.AddRange(a(1))
        ' Any third, style argument is dropped, so the date and number formats that SQL Server
        ' picks by style are not applied; the cast gives PostgreSQL's default text form.
        repl.Add(Raw("AS " & PgTypeOf(a(0))))
        repl.Add(New Tok(TK.Op, ")"))
        l.RemoveRange(i, e - i + 1)
        l.InsertRange(i, repl)
    End Sub

    Private Sub CastCall(l As List(Of Tok), i As Integer)
        Dim e = Close(l, i + 1)
        Dim depth = 0
        For k = i + 2 To e - 1
            If l(k).IsOp("(") Then depth += 1
            If l(k).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso l(k).IsWord("AS") Then
                Dim typ = PgTypeOf(l.GetRange(k + 1, e - k - 1))
                l.RemoveRange(k + 1, e - k - 1)
                l.Insert(k + 1, Raw(typ))
                Return
            End If
        Next
    End Sub

    Private Function PgTypeOf(toks As List(Of Tok)) As String
        Dim j = 0
        Dim t = ParseType(toks, j)
        Return PgType(t.Base, t.Args)
    End Function

    ' T-SQL 类型 → PostgreSQL 类型
    Public Function PgType(base As String, args As List(Of String)) As String
        Select Case base
            Case "int", "integer" : Return "integer"
            Case "bigint" : Return "bigint"
            Case "smallint", "tinyint", "bit" : Return "smallint"
            Case "decimal", "numeric", "dec"
                If args.Count >= 2 Then Return "numeric(" & args(0) & "," & args(1) & ")"
                If args.Count = 1 Then Return "numeric(" & args(0) & ",0)"
                Return "numeric(18,0)"
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            Case "float" : Return "double precision"
            Case "real" : Return "real"
            ' datetime2, which SQL Server keeps to 100 ns, and smalldatetime, which it rounds to
            ' the minute, are both stored here with millisecond precision, the same as datetime.
            Case "datetime", "smalldatetime", "datetime2" : Return "timestamp(3)"
            Case "date" : Return "date"
            Case "time" : Return "time"
            ' Every character type becomes citext, so char and nchar values are not space-padded
            ' to their length and no declared maximum length is enforced, unlike SQL Server.
            Case "char", "nchar", "varchar", "nvarchar", "text", "ntext", "sysname", "xml" : Return "citext"
            Case "uniqueidentifier" : Return "uuid"
            Case "binary", "varbinary", "image", "timestamp", "rowversion" : Return "bytea"
        End Select
        Return base
    End Function

    ' 名称可带架构: [dbo].[x] → x
    Public Function ReadName(l As List(Of Tok), ByRef i As Integer) As String
        Dim name = l(i).Text
        i += 1
        While i + 1 < l.Count AndAlso l(i).IsOp(".")
            name = l(i + 1).Text
            i += 2
        End While
        Return name
    End Function

    Private Sub CreateTable(l As List(Of Tok), r As PgStmt)
        Dim i = 2
        Dim name = ReadName(l, i)
        r.Table = name.ToLowerInvariant()
        Dim e = Close(l, i)
        Dim defs As New List(Of String)
        Dim types As New Dictionary(Of String, String)
        For Each d In Split(l, i + 1, e)
            If d.Count = 0 Then Continue For
            Dim s = ColumnDef(d, r, types)
            If s <> "" Then defs.Add(s)
        Next
        r.Action = "CREATETABLE"
        r.Sql = "CREATE TABLE " & Quote(name) & " (" & String.Join(", ", defs) & ")"
    End Sub

    Private Function ColumnDef(d As List(Of Tok), r As PgStmt, types As Dictionary(Of String, String)) As String
        If d(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "CHECK", "FOREIGN") Then Return Constraint(d)
        If d(0).IsWord("INDEX") Then Return ""
        Dim col = d(0).Text
        Dim sb As New StringBuilder(Quote(col))
        Dim k = 1
        If d(k).IsWord("AS") Then
            ' 计算列: 类型随所引用的列
            Dim expr = d.GetRange(k + 1, d.Count - k - 1)
            Dim typ = "citext"
            For Each t In expr
                If t.IsName AndAlso types.ContainsKey(t.Text.ToLowerInvariant()) Then typ = types(t.Text.ToLowerInvariant())
            Next
            Rewrite(expr)
            sb.Append(" " & typ & " GENERATED ALWAYS AS (CAST(" & Emit(expr) & " AS " & typ & ")) STORED")
            r.Columns.Add({r.Table, col.ToLowerInvariant(), col, "computed", "true"})
            Return sb.ToString()
        End If
        Dim tn = ParseType(d, k)
        Dim nullable = True
        Dim pt = PgType(tn.Base, tn.Args)
        types(col.ToLowerInvariant()) = pt
        sb.Append(" ").Append(pt)
        While k < d.Count
            Dim t = d(k)
            If t.IsWord("IDENTITY") Then
                Dim seed = "1", inc = "1"
                k += 1
                If k < d.Count AndAlso d(k).IsOp("(") Then
                    Dim e = Close(d, k)
                    Dim a = Split(d, k + 1, e)
                    If a.Count >= 1 Then seed = Emit(a(0))
                    If a.Count >= 2 Then inc = Emit(a(1))
                    k = e + 1
                End If
                sb.Append(" GENERATED BY DEFAULT AS IDENTITY (START WITH " & seed & " INCREMENT BY " & inc & ")")
                nullable = False
            ElseIf t.IsWord("COLLATE") Then
                ' COLLATE and the collation name after it are skipped, so the column still
                ' compares case-insensitively through citext whatever collation SQL Server would
                ' have used.
                k += 2
            ElseIf t.IsWord("NOT") AndAlso k + 1 < d.Count AndAlso d(k + 1).IsWord("FOR") Then
                k += 3
            ElseIf t.IsWord("NOT") Then
                sb.Append(" NOT NULL")
                nullable = False
                k += 2
            ElseIf t.IsWord("NULL") Then
                sb.Append(" NULL")
                k += 1
            ElseIf t.IsWord("DEFAULT") Then
                Dim s = k + 1, e = k + 1, depth = 0
                If e < d.Count AndAlso d(e).IsWord("NULL") Then e += 1
                While e < d.Count
                    If d(e).IsOp("(") Then depth += 1
                    If d(e).IsOp(")") Then depth -= 1
                    If depth = 0 AndAlso d(e).IsWord(ColumnOptions) Then Exit While
                    e += 1
                End While
                Dim ex = d.GetRange(s, e - s)
                Rewrite(ex)
                sb.Append(" DEFAULT " & Emit(ex))
                k = e
            ElseIf t.IsWord("CONSTRAINT") Then
                sb.Append(" CONSTRAINT " & Quote(d(k + 1).Text))
                k += 2
            ElseIf t.IsWord("PRIMARY") Then
                sb.Append(" PRIMARY KEY")
                nullable = False
                k += 2
            ElseIf t.IsWord("UNIQUE") Then
                sb.Append(" UNIQUE")
                k += 1
            ElseIf t.IsWord("CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL", "SPARSE") Then
                k += 1
            Else
                Dim rest = d.GetRange(k, d.Count - k)
                sb.Append(" " & Constraint(rest))
                k = d.Count
            End If
        End While
        r.Columns.Add({r.Table, col.ToLowerInvariant(), col, tn.Base, nullable.ToString()})
        Return sb.ToString()
    End Function

    ' 表约束: 去掉 CLUSTERED、ASC/DESC、WITH (...)、ON [PRIMARY]
    Private Function Constraint(d As List(Of Tok)) As String
        Dim o As New List(Of Tok)
        Dim k = 0
        While k < d.Count
            Dim t = d(k)
            If t.IsWord("CLUSTERED", "NONCLUSTERED", "ASC", "DESC") Then
                k += 1
            ElseIf t.IsWord("WITH") AndAlso k + 1 < d.Count AndAlso d(k + 1).IsOp("(") Then
                k = Close(d, k + 1) + 1
            ElseIf t.IsWord("ON") AndAlso Not (k + 1 < d.Count AndAlso d(k + 1).IsWord("DELETE", "UPDATE")) Then
                k += 2
            Else
                o.Add(t)
                k += 1
            End If
        End While
        Rewrite(o)
        Return Emit(o)
    End Function

    Private Sub CreateIndex(l As List(Of Tok), r As PgStmt)
        Dim unique = False, i = 1
        While Not l(i).IsWord("INDEX")
            If l(i).IsWord("UNIQUE") Then unique = True
            i += 1
        End While
        i += 1
        Dim name = ReadName(l, i)
        i += 1
        Dim tbl = ReadName(l, i)
        Dim e = Close(l, i)
        Dim cols = l.GetRange(i + 1, e - i - 1)
        r.Sql = "CREATE " & If(unique, "UNIQUE ", "") & "INDEX " & Quote(tbl & "_" & name) & " ON " & Quote(tbl) & " (" & Emit(cols) & ")"
    End Sub

    Private Sub AlterTable(l As List(Of Tok), r As PgStmt)
        Dim i = 2
        Dim name = ReadName(l, i)
        r.Table = name.ToLowerInvariant()
        Dim head = "ALTER TABLE " & Quote(name) & " "
        If i < l.Count AndAlso l(i).IsWord("WITH") Then i += 2
        ' WITH CHECK or NOCHECK CONSTRAINT does nothing here, so constraints stay enforced as
        ' created, whereas SQL Server would turn checking of the named constraint on or off.
        If i < l.Count AndAlso l(i).IsWord("CHECK", "NOCHECK") AndAlso i + 1 < l.Count AndAlso l(i + 1).IsWord("CONSTRAINT") Then
            r.Action = "NOOP"
            Return
        End If
        If i < l.Count AndAlso l(i).IsWord("ADD") Then
            Dim rest = l.GetRange(i + 1, l.Count - i - 1)
            If rest.Count > 3 AndAlso rest(0).IsWord("CONSTRAINT") AndAlso rest(2).IsWord("DEFAULT") Then
                ' ADD CONSTRAINT DF DEFAULT (x) FOR col
                Dim f = rest.FindIndex(Function(t) t.IsWord("FOR"))
                Dim ex = rest.GetRange(3, f - 3)
                Rewrite(ex)
                r.Sql = head & "ALTER COLUMN " & Quote(rest(f + 1).Text) & " SET DEFAULT " & Emit(ex)
            ElseIf rest(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "CHECK", "FOREIGN") Then
                r.Sql = head & "ADD " & Constraint(rest)
            Else
                Dim parts As New List(Of String)
                Dim types As New Dictionary(Of String, String)
                For Each d In Split(rest, 0, rest.Count)
                    parts.Add("ADD COLUMN " & ColumnDef(d, r, types))
                Next
                r.Sql = head & String.Join(", ", parts)
                r.Action = "ADDCOLUMNS"
            End If
            Return
        End If
        If i + 2 < l.Count AndAlso l(i).IsWord("ALTER") AndAlso l(i + 1).IsWord("COLUMN") Then
            Dim k = i + 3
            Dim tn = ParseType(l, k)
            r.Sql = head & "ALTER COLUMN " & Quote(l(i + 2).Text) & " TYPE " & PgType(tn.Base, tn.Args)
            Return
        End If
        Dim tail = l.GetRange(i, l.Count - i)
        Rewrite(tail)
        r.Sql = head & Emit(tail)
    End Sub
End Module
