Imports System.IO
Imports System.Text

' Members, shops and an admin made the way a user makes them, for the tests that need one.
Public Module Fixtures
    Public Const MemberPass As String = "pass1234"

    ' Registers a member, activates it with the link from its activation mail and signs it in on B.
    Public Function NewMember(ByVal B As Browser, Optional ByVal Face As String = "") As String
        Dim Name As String = Browser.Unique("m")
        Dim Email As String = Name & "@example.com"
        Dim Html As String = B.Post("UserCenter/UserRegSave.aspx", "UserName", Name, "UserPass", MemberPass, "Email", Email,
                                    "Question", "q", "Answer", "a", "RanNum", DateTime.Now.ToString("yyyyMMddHHmmss") & "1234", "UserFace", Face)
        Assert.Contains("注册成功", Html)
        B.GetPage(ActivationLink(Email))
        SignIn(B, Name)
        Return Name
    End Function

    ' The activation link of the last mail sent to Email, as the local mail server took it (.run/mail.log).
    Public Function ActivationLink(ByVal Email As String) As String
        For i As Integer = 1 To 50
            Dim Found As String = ""
            For Each Mail As String In ReadMails()
                If Mail.Contains(Email) Then
                    Dim m As Match = Regex.Match(MailText(Mail), "https?://[^""'<>\s]*UserAuthEmail\.aspx\?UserID=\d+&(amp;)?Para=\w+", RegexOptions.IgnoreCase)
                    If m.Success Then Found = m.Value.Replace("&amp;", "&")
                End If
            Next
            If Found <> "" Then Return Found
            Threading.Thread.Sleep(100)
        Next
        Throw New Exception("no activation mail for " & Email)
    End Function

    Public Function ReadMails() As String()
        Dim Dir As New DirectoryInfo(AppContext.BaseDirectory)
        While Dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(Dir.FullName, "start.sh"))
            Dir = Dir.Parent
        End While
        Dim Log As String = File.ReadAllText(Path.Combine(Dir.FullName, ".run", "mail.log"), Encoding.Latin1)
        Return Regex.Split(Log, "-+ MESSAGE FOLLOWS -+")
    End Function

    ' A mail's text with its base64 or quoted-printable parts decoded from GB2312.
    Public Function MailText(ByVal Mail As String) As String
        Dim Text As New StringBuilder(Mail)
        For Each m As Match In Regex.Matches(Mail, "Content-Transfer-Encoding:\s*base64\s*\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)", RegexOptions.IgnoreCase)
            Text.Append(Browser.Gb.GetString(Convert.FromBase64String(Regex.Replace(m.Groups(1).Value, "\s", ""))))
        Next
        Dim Qp As String = Regex.Replace(Mail, "=\r?\n", "")
        Text.Append(Browser.Gb.GetString(Regex.Replace(Qp, "=([0-9A-F]{2})", Function(h) ChrW(Convert.ToInt32(h.Groups(1).Value, 16))).Select(Function(c) CByte(AscW(c) And 255)).ToArray))
        Return Text.ToString
    End Function

    Public Sub SignIn(ByVal B As Browser, ByVal Name As String, Optional ByVal Pass As String = MemberPass)
        B.GetPage("login.aspx")
        B.Post("login.aspx?act=login", "UserName", Name, "UserPass", Pass)
    End Sub

    ' Opens a shop for the member signed in on B and returns its name.
    Public Function NewShop(ByVal B As Browser) As String
        Dim Name As String = Browser.Unique("Shop")
        B.GetPage("UserCenter/ComEdit.aspx")
        Dim Html As String = B.Post("UserCenter/ComEdit.aspx?act=save", "ComName", Name, "comcityid", "1", "comindustryid", "1",
                                    "ComText", "We sell things.", "ComContact", "Li", "ComTel", "010-12345678", "ComAdd", "Main Street 1")
        Assert.Contains("开通成功", Html)
        Return Name
    End Function

    ' The U_ID (the ComID of his shop) of the member signed in on B, from the shop link on his dashboard.
    Public Function MemberID(ByVal B As Browser) As Integer
        Return CInt(Regex.Match(B.GetPage("UserCenter/Index.aspx"), "ComID=(\d+)", RegexOptions.IgnoreCase).Groups(1).Value)
    End Function

    Public Function Admin() As Browser
        Dim B As New Browser
        B.AdminCookie()
        Return B
    End Function
End Module
