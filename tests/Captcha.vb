Imports System.IO

' Reads the site's captcha (GetCode.aspx): decodes its JPEG and matches the 4 digits against
' digit shapes learnt once per run from the server's own drawing of a known phone number
' (ShowPhone.aspx draws U_Tel with the same CreatePhoneImage.DrawImage).
Public Module Captcha
    ' the 10 digits, and an extension so that the image (12 px a character) is wide enough for all of them
    Private Const Known As String = "0123456789-0"
    Private Glyphs As Double()(,) ' the red-ink map of each digit 0-9, one advance wide
    Private Advance As Double

    ' Fetches GetCode.aspx through B (the code lands in B's session) and returns its 4 digits.
    Public Function ReadCaptcha(ByVal B As Browser) As String
        If Glyphs Is Nothing Then Learn()
        Dim Ink As Double(,) = InkMap(DecodeJpeg(B.GetBytes("GetCode.aspx")))
        Dim Code As String = ""
        For i As Integer = 0 To 3
            Dim Best As Integer = 0, BestDiff As Double = Double.MaxValue
            For d As Integer = 0 To 9
                For Shift As Integer = -2 To 2
                    Dim Diff As Double = CellDiff(Ink, CInt(i * Advance) + Shift, Glyphs(d))
                    If Diff < BestDiff Then BestDiff = Diff : Best = d
                Next
            Next
            Code &= Best
        Next
        Return Code
    End Function

    ' Registers a member with a known Tel and cuts its phone image (ShowPhone.aspx, T=0) into the 10 digits.
    Private Sub Learn()
        Dim B As New Browser, Name As String = Browser.Unique("cap")
        Dim Html As String = B.Post("UserCenter/UserRegSave.aspx", "UserName", Name, "UserPass", MemberPass, "Email", Name & "@example.com", "Tel", Known,
                                    "Question", "q", "Answer", "a", "RanNum", DateTime.Now.ToString("yyyyMMddHHmmss") & "1234")
        Assert.Contains("注册成功", Html)
        Dim Id As String = Regex.Match(ActivationLink(Name & "@example.com"), "UserID=(\d+)").Groups(1).Value
        Dim Ink As Double(,) = InkMap(DecodeJpeg(B.GetBytes("ShowPhone.aspx?ID=" & Id & "&T=0")))
        Advance = FindAdvance(Ink)
        Dim Cells(9)(,) As Double
        For d As Integer = 0 To 9
            Dim X0 As Integer = CInt(d * Advance), Cell(Ink.GetLength(0) - 1, CInt((d + 1) * Advance) - X0 - 1) As Double
            For y As Integer = 0 To Cell.GetLength(0) - 1
                For x As Integer = 0 To Cell.GetLength(1) - 1
                    Cell(y, x) = Ink(y, X0 + x)
                Next
            Next
            Cells(d) = Cell
        Next
        ' a server whose font failed to load draws every character as the same box
        If CellDiff(Ink, 0, Cells(8)) < 5 Then Throw New Exception("ShowPhone.aspx drew no distinct digits (did the site's font load?)")
        Glyphs = Cells
    End Sub

    ' The digits' advance: the one that puts the borders between the 10 digits on the columns with the least ink.
    Private Function FindAdvance(ByVal Ink As Double(,)) As Double
        Dim Cols(Ink.GetLength(1) - 1) As Double
        For x As Integer = 0 To Cols.Length - 1
            For y As Integer = 0 To Ink.GetLength(0) - 1
                Cols(x) += Ink(y, x)
            Next
        Next
        Dim Best As Double = 0, BestInk As Double = Double.MaxValue
        For a As Double = 9 To 14 Step 0.05
            Dim Sum As Double = 0
            For k As Integer = 1 To 9
                Sum += Cols(CInt(k * a))
            Next
            If Sum < BestInk Then BestInk = Sum : Best = a
        Next
        Return Best
    End Function

    ' The squared difference between a glyph and the image's columns from X0 on.
    Private Function CellDiff(ByVal Ink As Double(,), ByVal X0 As Integer, ByVal Glyph As Double(,)) As Double
        Dim Sum As Double = 0
        For y As Integer = 0 To Glyph.GetLength(0) - 1
            For x As Integer = 0 To Glyph.GetLength(1) - 1
                Dim c As Double = If(X0 + x >= 0 AndAlso X0 + x < Ink.GetLength(1), Ink(y, X0 + x), 0)
                Sum += (Glyph(y, x) - c) ^ 2
            Next
        Next
        Return Sum
    End Function

    ' How red each pixel is: 0 on white, 1 on full red (green and blue gone).
    Private Function InkMap(ByVal Rgb As Byte(,,)) As Double(,)
        Dim Ink(Rgb.GetLength(0) - 1, Rgb.GetLength(1) - 1) As Double
        For y As Integer = 0 To Rgb.GetLength(0) - 1
            For x As Integer = 0 To Rgb.GetLength(1) - 1
                Ink(y, x) = Math.Max(0, 1 - (CInt(Rgb(y, x, 1)) + Rgb(y, x, 2)) / 510.0)
            Next
        Next
        Return Ink
    End Function

    ' A baseline JPEG decoder, only as far as these images need: huffman-coded 8-bit DCT,
    ' any sampling factors, no restart intervals. Returns (y, x, RGB).
    Private ReadOnly ZigZag As Integer() = {0, 1, 8, 16, 9, 2, 3, 10, 17, 24, 32, 25, 18, 11, 4, 5, 12, 19, 26, 33, 40, 48, 41, 34, 27, 20, 13, 6, 7, 14, 21, 28,
                                            35, 42, 49, 56, 57, 50, 43, 36, 29, 22, 15, 23, 30, 37, 44, 51, 58, 59, 52, 45, 38, 31, 39, 46, 53, 60, 61, 54, 47, 55, 62, 63}

    Private Function DecodeJpeg(ByVal D As Byte()) As Byte(,,)
        Dim Quant(3)() As Integer, Huff(7) As Dictionary(Of Integer, Integer) ' Huff(class*4+id): (length<<16 | code) -> symbol
        Dim Width, Height, NComp As Integer, CompId(3), HS(3), VS(3), Tq(3), Td(3), Ta(3) As Integer
        Dim p As Integer = 2
        Do
            Dim Marker As Integer = D(p + 1), SegEnd As Integer = p + 2 + D(p + 2) * 256 + D(p + 3)
            Dim q As Integer = p + 4
            Select Case Marker
                Case &HDB ' DQT: 8-bit tables in zigzag order
                    While q < SegEnd
                        Quant(D(q) And 15) = D.Skip(q + 1).Take(64).Select(Function(v) CInt(v)).ToArray
                        q += 65
                    End While
                Case &HC0 ' SOF0
                    Height = D(q + 1) * 256 + D(q + 2) : Width = D(q + 3) * 256 + D(q + 4) : NComp = D(q + 5)
                    ReDim CompId(NComp - 1), HS(NComp - 1), VS(NComp - 1), Tq(NComp - 1), Td(NComp - 1), Ta(NComp - 1)
                    For c As Integer = 0 To NComp - 1
                        CompId(c) = D(q + 6 + c * 3) : HS(c) = D(q + 7 + c * 3) >> 4 : VS(c) = D(q + 7 + c * 3) And 15 : Tq(c) = D(q + 8 + c * 3)
                    Next
                Case &HC4 ' DHT: canonical codes from the 16 counts
                    While q < SegEnd
                        Dim Table As New Dictionary(Of Integer, Integer), Code As Integer = 0, s As Integer = q + 17
                        For Len As Integer = 1 To 16
                            For i As Integer = 1 To D(q + Len)
                                Table((Len << 16) Or Code) = D(s) : s += 1 : Code += 1
                            Next
                            Code <<= 1
                        Next
                        Huff((D(q) >> 4) * 4 + (D(q) And 15)) = Table
                        q = s
                    End While
                Case &HDA ' SOS: all components in one scan
                    For i As Integer = 0 To D(q) - 1
                        Dim c As Integer = Array.IndexOf(CompId, CInt(D(q + 1 + i * 2)))
                        Td(c) = D(q + 2 + i * 2) >> 4 : Ta(c) = D(q + 2 + i * 2) And 15
                    Next
                    p = SegEnd
                    Exit Do
                Case &HC1 To &HC3, &HC5 To &HC7, &HC9 To &HCB, &HCD To &HCF
                    Throw New NotSupportedException("not a baseline JPEG")
            End Select
            p = SegEnd
        Loop

        ' the entropy-coded data, bit by bit (a 0xFF byte is followed by a stuffed 0x00)
        Dim BitPos As Integer = 0
        Dim NextBit = Function() As Integer
                          Dim Bit As Integer = (D(p) >> (7 - BitPos)) And 1
                          BitPos += 1
                          If BitPos = 8 Then
                              BitPos = 0 : p += If(D(p) = &HFF, 2, 1)
                          End If
                          Return Bit
                      End Function
        Dim Receive = Function(n As Integer) As Integer
                          Dim v As Integer = 0
                          For i As Integer = 1 To n
                              v = (v << 1) Or NextBit()
                          Next
                          If n > 0 AndAlso v < (1 << (n - 1)) Then v -= (1 << n) - 1 ' negative values
                          Return v
                      End Function
        Dim DecodeSym = Function(Table As Dictionary(Of Integer, Integer)) As Integer
                            Dim Code As Integer = 0
                            For Len As Integer = 1 To 16
                                Code = (Code << 1) Or NextBit()
                                If Table.ContainsKey((Len << 16) Or Code) Then Return Table((Len << 16) Or Code)
                            Next
                            Throw New InvalidDataException("bad huffman code")
                        End Function

        Dim HMax As Integer = HS.Max, VMax As Integer = VS.Max
        Dim McuX As Integer = (Width + 8 * HMax - 1) \ (8 * HMax), McuY As Integer = (Height + 8 * VMax - 1) \ (8 * VMax)
        Dim Planes(NComp - 1)(,) As Double, Pred(NComp - 1) As Integer
        For c As Integer = 0 To NComp - 1
            Planes(c) = New Double(McuY * VS(c) * 8 - 1, McuX * HS(c) * 8 - 1) {}
        Next
        For my As Integer = 0 To McuY - 1
            For mx As Integer = 0 To McuX - 1
                For c As Integer = 0 To NComp - 1
                    For by As Integer = 0 To VS(c) - 1
                        For bx As Integer = 0 To HS(c) - 1
                            Dim Coef(63) As Double, Q As Integer() = Quant(Tq(c))
                            Pred(c) += Receive(DecodeSym(Huff(Td(c))))
                            Coef(0) = Pred(c) * Q(0)
                            Dim k As Integer = 1
                            While k < 64
                                Dim RS As Integer = DecodeSym(Huff(4 + Ta(c)))
                                If RS = 0 Then Exit While ' end of block
                                k += RS >> 4
                                If k > 63 Then Exit While
                                Coef(ZigZag(k)) = Receive(RS And 15) * Q(k)
                                k += 1
                            End While
                            Idct(Coef, Planes(c), (my * VS(c) + by) * 8, (mx * HS(c) + bx) * 8)
                        Next
                    Next
                Next
            Next
        Next

        ' YCbCr to RGB, each component read at its own sampling
        Dim Rgb(Height - 1, Width - 1, 2) As Byte
        For y As Integer = 0 To Height - 1
            For x As Integer = 0 To Width - 1
                Dim Yc As Double = Planes(0)(y * VS(0) \ VMax, x * HS(0) \ HMax), Cb As Double = 0, Cr As Double = 0
                If NComp = 3 Then
                    Cb = Planes(1)(y * VS(1) \ VMax, x * HS(1) \ HMax) - 128
                    Cr = Planes(2)(y * VS(2) \ VMax, x * HS(2) \ HMax) - 128
                End If
                Rgb(y, x, 0) = Clamp(Yc + 1.402 * Cr)
                Rgb(y, x, 1) = Clamp(Yc - 0.344136 * Cb - 0.714136 * Cr)
                Rgb(y, x, 2) = Clamp(Yc + 1.772 * Cb)
            Next
        Next
        Return Rgb
    End Function

    ' The inverse DCT of one 8x8 block (coefficients in row order), level-shifted by 128.
    Private Sub Idct(ByVal Coef As Double(), ByVal Plane As Double(,), ByVal Y0 As Integer, ByVal X0 As Integer)
        For y As Integer = 0 To 7
            For x As Integer = 0 To 7
                Dim Sum As Double = 0
                For v As Integer = 0 To 7
                    For u As Integer = 0 To 7
                        If Coef(v * 8 + u) <> 0 Then Sum += If(u = 0, Math.Sqrt(0.5), 1) * If(v = 0, Math.Sqrt(0.5), 1) * Coef(v * 8 + u) * Math.Cos((2 * x + 1) * u * Math.PI / 16) * Math.Cos((2 * y + 1) * v * Math.PI / 16)
                    Next
                Next
                Plane(Y0 + y, X0 + x) = Sum / 4 + 128
            Next
        Next
    End Sub

    Private Function Clamp(ByVal v As Double) As Byte
        Return CByte(Math.Max(0, Math.Min(255, Math.Round(v))))
    End Function
End Module
