' T-SQL 的词法与语句划分(只含站点代码与数据库脚本用到的部分)
Public Enum TK
    Word
    QIdent
    Str
    Num
    Var
    Op
    Raw
End Enum

Public Class Tok
    Public Kind As TK
    Public Text As String
    Public Up As String
    Public Pos As Integer

    Public Sub New(k As TK, t As String, Optional p As Integer = 0)
        Kind = k
        Text = t
        Pos = p
        Up = If(k = TK.Word OrElse k = TK.Var OrElse k = TK.Raw, t.ToUpperInvariant(), t)
    End Sub

    Public Function IsWord(ParamArray kws() As String) As Boolean
        If Kind <> TK.Word Then Return False
        For Each k In kws
            If Up = k Then Return True
        Next
        Return False
    End Function

    Public Function IsOp(s As String) As Boolean
        Return Kind = TK.Op AndAlso Text = s
    End Function

    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = TK.Word OrElse Kind = TK.QIdent
        End Get
    End Property
End Class

Public Class TsqlException
    Inherits Exception
    Public Number As Integer

    Public Sub New(msg As String, Optional num As Integer = 50000)
        MyBase.New(msg)
        Number = num
    End Sub
End Class

Public Class Stmt
    Public Kind As String = "PLAIN"
    Public Toks As List(Of Tok)
    Public Body As List(Of Stmt)
    Public ElseBody As List(Of Stmt)
    Public Name As String
    Public Decls As List(Of VarDecl)
    Public Assign As List(Of String)
    Public Source As String
    Public Pg As PgStmt
End Class

Public Class VarDecl
    Public Name As String
    Public Type As String
    Public Init As List(Of Tok)
    Public Pg As PgStmt
End Class

Public Class TypeName
    Public Base As String
    Public Args As New List(Of String)
End Class

Public Module Lexer
    Private ReadOnly StartKw As New HashSet(Of String) From {"SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "BEGIN", "END", "EXEC", "EXECUTE", "RETURN", "PRINT", "WHILE", "BREAK", "CONTINUE", "CREATE", "DROP", "ALTER", "TRUNCATE", "USE", "COMMIT", "ROLLBACK"}

    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            Dim nx = If(i + 1 < n, sql(i + 1), ControlChars.NullChar)
            Dim st = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nx = "-"c Then
                While i < n AndAlso sql(i) <> ControlChars.Lf
                    i += 1
                End While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                Dim depth = 0
                Do
                    If i + 1 >= n Then
                        i = n
                        Exit Do
                    End If
                    If sql(i) = "/"c AndAlso sql(i + 1) = "*"c Then
                        depth += 1
                        i += 2
                    ElseIf sql(i) = "*"c AndAlso sql(i + 1) = "/"c Then
                        depth -= 1
                        i += 2
                        If depth = 0 Then Exit Do
                    Else
                        i += 1
                    End If
                Loop
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c <> "'"c Then i += 1
                r.Add(New Tok(TK.Str, Quoted(sql, i, "'"c, "character string"), st))
            ElseIf c = "["c OrElse c = """"c Then
                r.Add(New Tok(TK.QIdent, Quoted(sql, i, If(c = "["c, "]"c, """"c), "identifier"), st))
            ElseIf c = "@"c Then
                i += 1
                If i < n AndAlso sql(i) = "@"c Then i += 1
                While i < n AndAlso IsNameChar(sql(i))
                    i += 1
                End While
                r.Add(New Tok(TK.Var, sql.Substring(st, i - st), st))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(sql(i))
                        i += 1
                    End While
                End If
                r.Add(New Tok(TK.Num, sql.Substring(st, i - st), st))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < n AndAlso IsNameChar(sql(i))
                    i += 1
                End While
                r.Add(New Tok(TK.Word, sql.Substring(st, i - st), st))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<>" OrElse two = "!=" OrElse two = "<=" OrElse two = ">=" OrElse two = "+=" OrElse two = "-=" OrElse two = "*=" OrElse two = "/=" Then
                    r.Add(New Tok(TK.Op, two, st))
                    i += 2
                Else
                    r.Add(New Tok(TK.Op, c.ToString(), st))
                    i += 1
                End If
            End If
        End While
        Return r
    End Function

    ' 引号或方括号里的文字; 收尾字符成对写表示它本身
    Private Function Quoted(sql As String, ByRef i As Integer, close As Char, what As String) As String
        Dim sb As New StringBuilder
        i += 1
        Do
            If i >= sql.Length Then Throw New TsqlException("Unclosed quotation mark after the " & what & " '" & sb.ToString() & "'.", 105)
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    sb.Append(close)
                    i += 2
                Else
                    i += 1
                    Return sb.ToString()
                End If
            Else
                sb.Append(sql(i))
                i += 1
            End If
        Loop
    End Function

    Private Function IsNameChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c OrElse c = "@"c
    End Function

    ' 与 l(open) 处的 "(" 相配的 ")"
    Public Function Close(l As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For k = open To l.Count - 1
            If l(k).IsOp("(") Then
                depth += 1
            ElseIf l(k).IsOp(")") Then
                depth -= 1
                If depth = 0 Then Return k
            End If
        Next
        Throw New TsqlException("Incorrect syntax: missing ')'.", 102)
    End Function

    ' 按顶层逗号切分 l(from..upto-1)
    Public Function Split(l As List(Of Tok), from As Integer, upto As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0
        For k = from To upto - 1
            Dim t = l(k)
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then depth -= 1
            If depth = 0 AndAlso t.IsOp(",") Then
                r.Add(cur)
                cur = New List(Of Tok)
            Else
                cur.Add(t)
            End If
        Next
        If cur.Count > 0 OrElse r.Count > 0 Then r.Add(cur)
        Return r
    End Function

    ' 类型名: nvarchar(50), [int], decimal(18,2), nvarchar(max)
    Public Function ParseType(l As List(Of Tok), ByRef i As Integer) As TypeName
        Dim t As New TypeName
        If i >= l.Count OrElse Not l(i).IsName Then Throw New TsqlException("Incorrect syntax: type name expected.", 102)
        t.Base = l(i).Text.ToLowerInvariant()
        i += 1
        If i < l.Count AndAlso l(i).IsOp("(") Then
            Dim e = Close(l, i)
            For k = i + 1 To e - 1
                If Not l(k).IsOp(",") Then t.Args.Add(l(k).Text.ToLowerInvariant())
            Next
            i = e + 1
        End If
        Return t
    End Function

    Public Function ParseBatch(sql As String) As List(Of Stmt)
        Dim toks = Tokenize(sql)
        Dim i = 0
        Return ParseList(toks, i, sql, False)
    End Function

    Public Function ParseList(toks As List(Of Tok), ByRef i As Integer, src As String, untilEnd As Boolean) As List(Of Stmt)
        Dim r As New List(Of Stmt)
        While i < toks.Count
            If toks(i).IsOp(";") Then
                i += 1
                Continue While
            End If
            If untilEnd AndAlso toks(i).IsWord("END") Then Return r
            r.Add(ParseOne(toks, i, src))
        End While
        If untilEnd Then Throw New TsqlException("Incorrect syntax: END expected.", 102)
        Return r
    End Function

    ' 语句的结束处: 顶层的 ";" 或下一条语句的开头关键字
    Public Function StmtEnd(toks As List(Of Tok), start As Integer, firstIsPart As Boolean) As Integer
        Dim depth = 0, cases = 0
        Dim first = If(firstIsPart, toks(start).Up, "")
        Dim needSelect = first = "INSERT", needSet = first = "UPDATE"
        Dim i = If(firstIsPart, start + 1, start)
        While i < toks.Count
            Dim t = toks(i)
            If t.IsOp("(") Then
                depth += 1
            ElseIf t.IsOp(")") Then
                depth -= 1
                If depth < 0 Then Return i
            ElseIf depth = 0 AndAlso t.IsOp(";") Then
                Return i
            ElseIf depth = 0 AndAlso t.Kind = TK.Word Then
                Select Case t.Up
                    Case "CASE"
                        cases += 1
                    Case "END"
                        If cases = 0 Then Return i
                        cases -= 1
                    Case "ELSE"
                        If cases = 0 Then Return i
                    Case "VALUES"
                        needSelect = False
                    Case "SELECT"
                        If needSelect Then
                            needSelect = False
                        ElseIf Not toks(i - 1).IsWord("UNION", "ALL", "EXCEPT", "INTERSECT") Then
                            Return i
                        End If
                    Case "SET"
                        If Not needSet Then Return i
                        needSet = False
                    Case Else
                        If StartKw.Contains(t.Up) Then Return i
                End Select
            End If
            i += 1
        End While
        Return i
    End Function

    Private Function ParseOne(toks As List(Of Tok), ByRef i As Integer, src As String) As Stmt
        Dim t = toks(i)
        Dim s As New Stmt
        Dim nx = If(i + 1 < toks.Count, toks(i + 1), New Tok(TK.Op, ""))
        Dim e As Integer
        If t.Kind = TK.Word Then
            Select Case t.Up
                Case "BEGIN"
                    ' BEGIN TRAN becomes a NOOP statement and opens no transaction, unlike SQL
                    ' Server; only two tokens are skipped, so a transaction name after it is
                    ' parsed as a statement of its own.
                    If nx.IsWord("TRAN", "TRANSACTION") Then
                        s.Kind = "NOOP"
                        i += 2
                        Return s
                    End If
                    i += 1
                    s.Kind = "BLOCK"
                    s.Body = ParseList(toks, i, src, True)
                    i += 1
                    Return s
                Case "IF", "WHILE"
                    s.Kind = t.Up
                    e = StmtEnd(toks, i + 1, False)
                    s.Toks = toks.GetRange(i + 1, e - i - 1)
                    i = e
                    If i >= toks.Count Then Throw New TsqlException("Incorrect syntax near '" & t.Text & "'.", 102)
                    s.Body = New List(Of Stmt) From {ParseOne(toks, i, src)}
                    Dim j = i
                    While j < toks.Count AndAlso toks(j).IsOp(";")
                        j += 1
                    End While
                    If t.Up = "IF" AndAlso j < toks.Count AndAlso toks(j).IsWord("ELSE") Then
                        i = j + 1
                        s.ElseBody = New List(Of Stmt) From {ParseOne(toks, i, src)}
                    End If
                    Return s
                Case "DECLARE"
                    e = StmtEnd(toks, i, True)
                    s.Kind = "DECLARE"
                    s.Decls = New List(Of VarDecl)
                    For Each d In Split(toks, i + 1, e)
                        Dim k = 1
                        Dim v As New VarDecl With {.Name = d(0).Up}
                        If d(k).IsWord("AS") Then k += 1
                        v.Type = ParseType(d, k).Base
                        If k < d.Count AndAlso d(k).IsOp("=") Then v.Init = d.GetRange(k + 1, d.Count - k - 1)
                        s.Decls.Add(v)
                    Next
                    i = e
                    Return s
                Case "SET"
                    e = StmtEnd(toks, i, True)
                    If nx.Kind = TK.Var AndAlso Not nx.Up.StartsWith("@@") AndAlso i + 2 < e Then
                        s.Kind = "SET"
                        s.Name = nx.Up
                        s.Toks = toks.GetRange(i + 3, e - i - 3)
                        Dim op = toks(i + 2).Text
                        If op.Length = 2 Then
                            ' SET @v += x  即  SET @v = @v + (x)
                            s.Toks.InsertRange(0, {nx, New Tok(TK.Op, op.Substring(0, 1)), New Tok(TK.Op, "(")})
                            s.Toks.Add(New Tok(TK.Op, ")"))
                        End If
                    Else
                        s.Kind = "SETOPT"
                        s.Toks = toks.GetRange(i + 1, e - i - 1)
                    End If
                    i = e
                    Return s
                Case "EXEC", "EXECUTE", "RETURN", "PRINT"
                    e = StmtEnd(toks, i, True)
                    s.Kind = If(t.Up = "EXECUTE", "EXEC", t.Up)
                    s.Toks = toks.GetRange(i + 1, e - i - 1)
                    i = e
                    Return s
                Case "BREAK", "CONTINUE"
                    s.Kind = t.Up
                    i += 1
                    Return s
                Case "CREATE", "ALTER"
                    Dim k = i + 1
                    If nx.IsWord("OR") Then k += 2
                    ' SQL Server refuses CREATE or ALTER PROCEDURE unless it is the first
                    ' statement of its batch; here it is accepted after other statements, and
                    ' everything from it to the end of the source becomes the procedure.
                    If k < toks.Count AndAlso toks(k).IsWord("PROC", "PROCEDURE") Then
                        ' 存储过程须独占一批: 其余全部是过程体
                        s.Kind = "CREATEPROC"
                        s.Source = src.Substring(t.Pos)
                        i = toks.Count
                        Return s
                    End If
                Case "COMMIT", "ROLLBACK", "USE"
                    ' COMMIT, ROLLBACK and USE are parsed and dropped as NOOP, so none of them
                    ' ends a transaction or switches database as it would in SQL Server.
                    s.Kind = "NOOP"
                    i = StmtEnd(toks, i, True)
                    Return s
                Case "ELSE", "END"
                    Throw New TsqlException("Incorrect syntax near the keyword '" & t.Text & "'.", 156)
            End Select
        End If
        e = StmtEnd(toks, i, True)
        s.Toks = toks.GetRange(i, e - i)
        i = e
        If t.IsWord("SELECT") Then SelectAssign(s)
        Return s
    End Function

    ' SELECT [TOP n] @a = x, @b = y FROM ...: 去掉赋值部分, 记下变量
    Private Sub SelectAssign(s As Stmt)
        Dim assign As New List(Of String)
        Dim l As New List(Of Tok)
        Dim depth = 0
        Dim k = 0
        While k < s.Toks.Count
            Dim t = s.Toks(k)
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then depth -= 1
            Dim prev = s.Toks(Math.Max(k - 1, 0))
            If depth = 0 AndAlso t.Kind = TK.Var AndAlso k + 1 < s.Toks.Count AndAlso s.Toks(k + 1).IsOp("=") AndAlso (prev.IsWord("SELECT") OrElse prev.IsOp(",") OrElse (k > 1 AndAlso s.Toks(k - 2).IsWord("TOP"))) Then
                assign.Add(t.Up)
                k += 2
            Else
                l.Add(t)
                k += 1
            End If
        End While
        If assign.Count = 0 Then Return
        s.Kind = "SELECTSET"
        s.Assign = assign
        s.Toks = l
    End Sub
End Module
