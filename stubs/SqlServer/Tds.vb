' TDS 7.4: 报文收发、PRELOGIN/LOGIN7、SQL 批与 RPC 的解析, 以及回复的令牌流
Public Class TdsOut
    Public Const INTN As Byte = &H26, BITN As Byte = &H68, DECIMALN As Byte = &H6A, FLTN As Byte = &H6D, MONEYN As Byte = &H6E
    Public Const DATETIMN As Byte = &H6F, GUIDN As Byte = &H24, NVARCHAR As Byte = &HE7, BIGVARBINARY As Byte = &HA5
    ' Chinese_PRC_CI_AS (LCID 0x0804, 代码页 936)
    Public Shared ReadOnly Collation As Byte() = {&H4, &H8, &HD0, &H0, &H0}
    Private Shared ReadOnly Day0 As New DateTime(1900, 1, 1)

    Public ReadOnly Ms As New MemoryStream
    Private LastDone As Long = -1
    Private LastDoneTok As Byte

    Public Sub B(v As Byte)
        Ms.WriteByte(v)
    End Sub

    Public Sub U16(v As Integer)
        Ms.WriteByte(CByte(v And &HFF))
        Ms.WriteByte(CByte((v >> 8) And &HFF))
    End Sub

    Public Sub I32(v As Integer)
        Ms.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub

    Public Sub I64(v As Long)
        Ms.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub

    Public Sub Bytes(b As Byte())
        Ms.Write(b, 0, b.Length)
    End Sub

    Public Sub BVarChar(s As String)
        B(CByte(s.Length))
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Done(tok As Byte, status As Integer, cmd As Integer, count As Long)
        B(tok)
        LastDone = Ms.Position
        LastDoneTok = tok
        U16(status)
        U16(cmd)
        I64(count)
    End Sub

    ' 收尾: 最后一个 DONE 去掉 MORE 位; 批的最后须是 DONE
    Public Sub Finish(isRpc As Boolean)
        If LastDone >= 0 AndAlso LastDone + 12 = Ms.Length AndAlso (isRpc OrElse LastDoneTok = Session.DONE) Then
            Dim buf = Ms.GetBuffer()
            buf(CInt(LastDone)) = CByte(buf(CInt(LastDone)) And &HFE)
        Else
            Done(If(isRpc, Session.DONEPROC, Session.DONE), 0, 0, 0)
        End If
    End Sub

    Public Sub ErrorToken(number As Integer, cls As Byte, msg As String)
        Dim body As New TdsOut
        body.I32(number)
        body.B(1)
        body.B(cls)
        body.U16(msg.Length)
        body.Bytes(Encoding.Unicode.GetBytes(msg))
        ' Every error carries this fixed server name, an empty procedure name and line number 1,
        ' whereas SQL Server reports its own instance name, the procedure and the line of the
        ' batch where the error arose.
        body.BVarChar("VELROLOR")
        body.BVarChar("")
        body.I32(1)
        B(&HAA)
        U16(CInt(body.Ms.Length))
        Bytes(body.Ms.ToArray())
    End Sub

    Public Sub ReturnStatus(v As Integer)
        B(&H79)
        I32(v)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        B(&HE3)
        U16(3 + 2 * (newValue.Length + oldValue.Length))
        B(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub ColMetadata(cols As Col())
        B(&H81)
        U16(cols.Length)
        For Each c In cols
            I32(0)
            ' Flags value 1 marks every column as nullable whatever the table declares; SQL Server
            ' sets this bit per column from the column's actual nullability.
            U16(1)
            B(c.Type)
            Select Case c.Type
                Case DECIMALN
                    B(CByte(c.Size))
                    B(c.Prec)
                    B(c.Scale)
                Case NVARCHAR
                    U16(c.Size)
                    Bytes(Collation)
                Case BIGVARBINARY
                    U16(c.Size)
                Case Else
                    B(CByte(c.Size))
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    Public Shared Function AsText(v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Public Sub Row(cols As Col(), vals As Object())
        B(&HD1)
        For i = 0 To cols.Length - 1
            Dim c = cols(i), v = vals(i)
            If v Is Nothing OrElse v Is DBNull.Value Then
                If c.Type = NVARCHAR OrElse c.Type = BIGVARBINARY Then
                    If c.Size = &HFFFF Then I64(-1) Else U16(&HFFFF)
                Else
                    B(0)
                End If
                Continue For
            End If
            Select Case c.Type
                Case INTN
                    B(CByte(c.Size))
                    Select Case c.Size
                        Case 1 : B(Convert.ToByte(v))
                        Case 2 : U16(Convert.ToInt16(v))
                        Case 4 : I32(Convert.ToInt32(v))
                        Case Else : I64(Convert.ToInt64(v))
                    End Select
                Case BITN
                    B(1)
                    B(CByte(If(TypeOf v Is Boolean, If(CBool(v), 1, 0), If(Convert.ToInt64(v) <> 0, 1, 0))))
                Case FLTN
                    B(CByte(c.Size))
                    If c.Size = 4 Then Bytes(BitConverter.GetBytes(Convert.ToSingle(v))) Else Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
                Case MONEYN
                    Dim m = CLng(Decimal.Round(Convert.ToDecimal(v) * 10000D))
                    B(8)
                    I32(CInt(m >> 32))
                    I32(CInt(m And &HFFFFFFFFL))
                Case DECIMALN
                    Dim d = Decimal.Round(Convert.ToDecimal(v), c.Scale)
                    Dim s = Math.Abs(d).ToString("F" & c.Scale, CultureInfo.InvariantCulture).Replace(".", "")
                    Dim mag = BigInteger.Parse(s).ToByteArray()
                    B(CByte(c.Size))
                    B(CByte(If(d < 0, 0, 1)))
                    For k = 0 To c.Size - 2
                        B(If(k < mag.Length, mag(k), CByte(0)))
                    Next
                Case DATETIMN
                    Dim t As DateTime
                    If TypeOf v Is DateTime Then
                        t = CDate(v)
                        If t.Kind = DateTimeKind.Utc Then t = t.ToLocalTime()
                    ElseIf TypeOf v Is DateOnly Then
                        t = CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                    ElseIf TypeOf v Is DateTimeOffset Then
                        t = CType(v, DateTimeOffset).LocalDateTime
                    Else
                        t = Convert.ToDateTime(v, CultureInfo.InvariantCulture)
                    End If
                    Dim days = (t.Date - Day0).Days
                    Dim ticks = CLng(Math.Round(t.TimeOfDay.Ticks * 0.00003))
                    If ticks >= 25920000 Then
                        days += 1
                        ticks = 0
                    End If
                    B(8)
                    I32(days)
                    I32(CInt(ticks))
                Case GUIDN
                    B(16)
                    Bytes(CType(v, Guid).ToByteArray())
                Case Else
                    Dim data = If(c.Type = NVARCHAR, Encoding.Unicode.GetBytes(AsText(v)), CType(v, Byte()))
                    If c.Size = &HFFFF Then
                        I64(data.Length)
                        If data.Length > 0 Then
                            I32(data.Length)
                            Bytes(data)
                        End If
                        I32(0)
                    Else
                        U16(data.Length)
                        Bytes(data)
                    End If
            End Select
        Next
    End Sub
End Class

' 请求报文的读取
Public Class BinReader
    Public Data As Byte()
    Public Pos As Integer

    Public Sub New(d As Byte(), p As Integer)
        Data = d
        Pos = p
    End Sub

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

    Public Function U64() As ULong
        Pos += 8
        Return BitConverter.ToUInt64(Data, Pos - 8)
    End Function

    Public Function Take(n As Integer) As Byte()
        Dim r = New Byte(n - 1) {}
        Array.Copy(Data, Pos, r, 0, n)
        Pos += n
        Return r
    End Function

    Public Function Utf16(chars As Integer) As String
        Dim s = Encoding.Unicode.GetString(Data, Pos, chars * 2)
        Pos += chars * 2
        Return s
    End Function

    ' 长度前缀之后的整数(小端, 无符号)
    Public Function UInt(n As Integer) As BigInteger
        Return New BigInteger(Take(n).Concat({CByte(0)}).ToArray())
    End Function
End Class

Public Class TdsConnection
    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private ReadOnly Spid As Integer
    Private PacketSize As Integer = 4096
    Private Sess As Session

    Public Sub New(c As TcpClient, spid As Integer)
        Client = c
        Client.NoDelay = True
        Net = c.GetStream()
        Me.Spid = spid
    End Sub

    Public Sub Run()
        Try
            While True
                Dim status As Byte
                Dim type As Byte
                Dim data = ReadMessage(type, status)
                If data Is Nothing Then Exit While
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(data)
                    Case &H1, &H3 : Request(type, status, data)
                    ' Requests on a connection run to completion before the next message is read,
                    ' so an attention sent during a batch is seen only after that batch has
                    ' replied, and nothing is cancelled; SQL Server stops the running batch
                    ' instead.
                    Case &H6
                        If Sess IsNot Nothing Then Sess.Log("attention")
                        Dim o As New TdsOut
                        o.Done(Session.DONE, &H20, 0, 0)
                        Send(o)
                    Case Else
                        Dim o As New TdsOut
                        o.ErrorToken(50000, 16, "Unsupported TDS message type " & type)
                        o.Finish(False)
                        Send(o)
                End Select
            End While
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine("[" & Spid & "] connection error: " & ex.ToString())
        Finally
            If Sess IsNot Nothing Then Sess.Dispose()
            Client.Close()
        End Try
    End Sub

    Private Function ReadExact(buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = Net.Read(buf, got, n - got)
            If k <= 0 Then Return False
            got += k
        End While
        Return True
    End Function

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim hdr = New Byte(7) {}
        Dim first = True
        Do
            If Not ReadExact(hdr, 8) Then Return Nothing
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            Dim body = New Byte(Math.Max(len - 8, 0) - 1) {}
            If body.Length > 0 AndAlso Not ReadExact(body, body.Length) Then Return Nothing
            If first Then
                type = hdr(0)
                status = hdr(1)
                first = False
            End If
            ms.Write(body, 0, body.Length)
            If (hdr(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Sub Send(o As TdsOut)
        Send(o.Ms.GetBuffer(), CInt(o.Ms.Length))
    End Sub

    Private Sub Send(data As Byte(), len As Integer)
        Dim outBuf As New MemoryStream(len + 64)
        Dim pos = 0, pid = 1
        Do
            Dim chunk = Math.Min(PacketSize - 8, len - pos)
            Dim last = pos + chunk >= len
            outBuf.WriteByte(4)
            outBuf.WriteByte(CByte(If(last, 1, 0)))
            outBuf.WriteByte(CByte((chunk + 8) >> 8))
            outBuf.WriteByte(CByte((chunk + 8) And &HFF))
            outBuf.WriteByte(CByte((Spid >> 8) And &HFF))
            outBuf.WriteByte(CByte(Spid And &HFF))
            outBuf.WriteByte(CByte(pid And &HFF))
            outBuf.WriteByte(0)
            outBuf.Write(data, pos, chunk)
            pos += chunk
            pid += 1
            If last Then Exit Do
        Loop
        Net.Write(outBuf.GetBuffer(), 0, CInt(outBuf.Length))
    End Sub

    ' 只答复: 不支持加密
    Private Sub PreLogin()
        Dim opts As New List(Of Byte()) From {New Byte() {12, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim o As New TdsOut
        Dim off = opts.Count * 5 + 1
        For k = 0 To opts.Count - 1
            o.B(CByte(k))
            o.B(CByte(off >> 8))
            o.B(CByte(off And &HFF))
            o.B(0)
            o.B(CByte(opts(k).Length))
            off += opts(k).Length
        Next
        o.B(&HFF)
        For Each b In opts
            o.Bytes(b)
        Next
        Send(o)
    End Sub

    ''' <summary>
    ''' No user name or password is read or checked, so every LOGIN7 succeeds unless a session
    ''' cannot be created, unlike SQL Server, which rejects bad credentials with error 18456.
    ''' </summary>
    Private Sub Login(d As Byte())
        Dim version = BitConverter.ToUInt32(d, 4)
        If version > &H74000004UI Then version = &H74000004UI
        Dim size = BitConverter.ToInt32(d, 8)
        Dim db = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
        If db = "" Then db = "master"
        Dim o As New TdsOut
        Try
            Sess = New Session(Spid)
        Catch ex As Exception
            o.ErrorToken(18456, 14, "Login failed: " & ex.Message)
            o.Finish(False)
            Send(o)
            Return
        End Try
        Dim newSize = If(size < 512 OrElse size > 32767, 4096, size)
        o.EnvChange(1, db, "master")
        o.EnvChange(2, "us_english", "")
        o.B(&HE3)
        o.U16(8)
        o.B(7)
        o.B(5)
        o.Bytes(TdsOut.Collation)
        o.B(0)
        Dim prog = "Microsoft SQL Server"
        o.B(&HAD)
        o.U16(10 + prog.Length * 2)
        o.B(1)
        o.Bytes(BitConverter.GetBytes(version).Reverse().ToArray())
        o.BVarChar(prog)
        o.Bytes({12, 0, 7, 208})
        o.EnvChange(4, newSize.ToString(), "4096")
        o.Done(Session.DONE, 0, 0, 0)
        Send(o)
        PacketSize = newSize
    End Sub

    ' SQL 批或 RPC
    Private Sub Request(type As Byte, status As Byte, d As Byte())
        Dim o As New TdsOut
        If (status And &H18) <> 0 Then
            Sess.Reset()
            o.B(&HE3)
            o.U16(3)
            o.B(18)
            o.B(0)
            o.B(0)
        End If
        Sess.Out = o
        Dim r As New BinReader(d, 0)
        If d.Length >= 4 Then
            Dim total = BitConverter.ToInt32(d, 0)
            If total >= 4 AndAlso total <= d.Length Then r.Pos = total
        End If
        If type = 1 Then
            Sess.RunBatch(Encoding.Unicode.GetString(d, r.Pos, d.Length - r.Pos))
            o.Finish(False)
        Else
            Try
                While r.Pos < d.Length
                    Dim nameLen = r.U16()
                    Dim name As String
                    If nameLen = &HFFFF Then
                        Dim id = r.U16()
                        name = If(id = 10, "sp_executesql", "sp_procid" & id)
                    Else
                        name = r.Utf16(nameLen)
                    End If
                    r.U16()
                    Dim ps As New List(Of RpcParam)
                    While r.Pos < d.Length AndAlso d(r.Pos) < &H80
                        Dim p As New RpcParam
                        p.Name = r.Utf16(r.U8())
                        r.U8()
                        ReadValue(r, p)
                        ps.Add(p)
                    End While
                    Sess.RunRpc(name, ps)
                    If r.Pos < d.Length Then r.Pos += 1
                End While
            Catch ex As Exception
                Console.WriteLine("[" & Spid & "] bad RPC: " & ex.Message)
                o.ErrorToken(8009, 16, "The incoming RPC request is incorrect: " & ex.Message)
                o.Done(Session.DONEPROC, Session.ERR, 0, 0)
            End Try
            o.Finish(True)
        End If
        Send(o)
    End Sub

    ' 参数的类型信息与值
    Private Shared Sub ReadValue(r As BinReader, p As RpcParam)
        Dim t = r.U8()
        Dim len As Integer
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                r.U8()
                len = r.U8()
                If len = 0 Then Return
                Select Case t
                    Case &H26
                        Select Case len
                            Case 1 : p.Type = "tinyint" : p.Value = CByte(r.U8())
                            Case 2 : p.Type = "smallint" : p.Value = CShort(BitConverter.ToInt16(r.Take(2), 0))
                            Case 4 : p.Type = "int" : p.Value = r.I32()
                            Case Else : p.Type = "bigint" : p.Value = BitConverter.ToInt64(r.Take(8), 0)
                        End Select
                    Case &H68
                        p.Type = "bit" : p.Value = r.U8() <> 0
                    Case &H6D
                        p.Type = "float"
                        p.Value = If(len = 4, CDbl(BitConverter.ToSingle(r.Take(4), 0)), BitConverter.ToDouble(r.Take(8), 0))
                    Case &H6E
                        p.Type = "money"
                        If len = 4 Then
                            p.Value = r.I32() / 10000D
                        Else
                            Dim hi = CLng(r.I32())
                            Dim lo = CLng(CUInt(r.I32() And &HFFFFFFFFL))
                            p.Value = ((hi << 32) Or lo) / 10000D
                        End If
                    Case &H6F
                        p.Type = "datetime"
                        If len = 4 Then
                            Dim dd = r.U16()
                            p.Value = New DateTime(1900, 1, 1).AddDays(dd).AddMinutes(r.U16())
                        Else
                            Dim dd = r.I32()
                            Dim ticks = CUInt(r.I32() And &HFFFFFFFFL)
                            p.Value = New DateTime(1900, 1, 1).AddDays(dd).AddTicks(CLng(Math.Round(ticks * 100000.0 / 3)))
                        End If
                    Case &H24
                        p.Type = "uniqueidentifier" : p.Value = New Guid(r.Take(16))
                End Select
            Case &H6A, &H6C
                r.U8()
                r.U8()
                Dim scale = r.U8()
                len = r.U8()
                p.Type = "decimal"
                If len = 0 Then Return
                Dim neg = r.U8() = 0
                Dim s = r.UInt(len - 1).ToString().PadLeft(scale + 1, "0"c)
                If scale > 0 Then s = s.Insert(s.Length - scale, ".")
                p.Value = Decimal.Parse(If(neg, "-", "") & s, CultureInfo.InvariantCulture)
            Case &H28
                len = r.U8()
                p.Type = "date"
                If len > 0 Then p.Value = New DateTime(1, 1, 1).AddDays(CDbl(r.UInt(3)))
            Case &H2A
                Dim scale = r.U8()
                len = r.U8()
                p.Type = "datetime2"
                If len = 0 Then Return
                Dim tm = r.UInt(len - 3)
                Dim dd = r.UInt(3)
                p.Value = New DateTime(1, 1, 1).AddDays(CDbl(dd)).AddTicks(CLng(tm * BigInteger.Pow(10, 7 - scale)))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim maxLen = r.U16()
                Dim coll As Byte() = Nothing
                If t <> &HA5 AndAlso t <> &HAD Then coll = r.Take(5)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    len = r.U16()
                    data = If(len = &HFFFF, Nothing, r.Take(len))
                End If
                SetData(p, t, coll, data)
            Case &H63, &H23, &H22
                r.I32()
                Dim coll As Byte() = Nothing
                If t <> &H22 Then coll = r.Take(5)
                len = r.I32()
                SetData(p, t, coll, If(len = -1, Nothing, r.Take(len)))
            Case &HF1
                If r.U8() <> 0 Then
                    r.Utf16(r.U8())
                    r.Utf16(r.U8())
                    r.Utf16(r.U16())
                End If
                SetData(p, &HE7, Nothing, ReadPlp(r))
            Case Else
                Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
        End Select
    End Sub

    Private Shared Sub SetData(p As RpcParam, t As Integer, coll As Byte(), data As Byte())
        Select Case t
            Case &HA5, &HAD, &H22
                p.Type = "varbinary"
                p.Value = data
            Case &HA7, &HAF, &H23
                p.Type = "varchar"
                If data IsNot Nothing Then p.Value = CodePageOf(coll).GetString(data)
            Case Else
                p.Type = "nvarchar"
                If data IsNot Nothing Then p.Value = Encoding.Unicode.GetString(data)
        End Select
    End Sub

    Private Shared Function ReadPlp(r As BinReader) As Byte()
        Dim total = r.U64()
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = r.I32()
            If n = 0 Then Exit Do
            ms.Write(r.Data, r.Pos, n)
            r.Pos += n
        Loop
        Return ms.ToArray()
    End Function

    ' varchar 值按排序规则的代码页解码
    Private Shared Function CodePageOf(coll As Byte()) As Encoding
        Dim lcid = BitConverter.ToInt32(coll, 0) And &HFFFFF
        Select Case lcid
            Case &H804, &H1004 : Return Encoding.GetEncoding(936)
            Case &H404, &HC04, &H1404 : Return Encoding.GetEncoding(950)
            Case &H411 : Return Encoding.GetEncoding(932)
            Case &H412 : Return Encoding.GetEncoding(949)
        End Select
        ' Only the Chinese, Japanese and Korean LCIDs listed above get their own code page;
        ' varchar parameters in any other collation are decoded as code page 1252, whereas SQL
        ' Server uses the code page of each collation.
        Return Encoding.GetEncoding(1252)
    End Function
End Class
