Imports System.Net
Imports System.Net.Http
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A browser for the tests: keeps cookies, follows redirects, sends the last page as Referer,
' reads and writes gb2312 as the site does, and posts ASP.NET forms with their hidden fields.
Public Class Browser
    Public Shared ReadOnly Site As String = If(Environment.GetEnvironmentVariable("VELROLOR_URL"), "http://127.0.0.1:8080/")
    Public Shared ReadOnly Gb As Encoding = GetGb()
    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly Client As HttpClient
    Public LastUrl As String = Site
    Public LastStatus As HttpStatusCode
    Public UploadType As String = "application/octet-stream"

    Private Shared Function GetGb() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding("gb2312")
    End Function

    Public Sub New()
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = True})
        Client.Timeout = TimeSpan.FromSeconds(120)
    End Sub

    ' A unique text for names that must not clash with earlier runs.
    Private Shared Counter As Integer = New Random().Next(1000)
    Public Shared Function Unique(ByVal Prefix As String) As String
        Return Prefix & DateTime.Now.ToString("MMddHHmmss") & (Threading.Interlocked.Increment(Counter) Mod 1000).ToString("000")
    End Function

    Public Shared Function Url(ByVal Path As String) As String
        If Path.StartsWith("http") Then Return Path
        Return Site & Path.TrimStart("/"c)
    End Function

    Public Function GetBytes(ByVal Path As String) As Byte()
        Return Send(New HttpRequestMessage(HttpMethod.Get, Url(Path))).Content.ReadAsByteArrayAsync().Result
    End Function

    Public Function GetPage(ByVal Path As String) As String
        Return Read(Send(New HttpRequestMessage(HttpMethod.Get, Url(Path))))
    End Function

    ' Posts name/value pairs: Post("a.aspx", "Name", "x", "Pass", "y").
    Public Function Post(ByVal Path As String, ByVal ParamArray Fields() As String) As String
        Dim Pairs As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To Fields.Length - 2 Step 2
            Pairs.Add(New KeyValuePair(Of String, String)(Fields(i), Fields(i + 1)))
        Next
        Return PostPairs(Path, Pairs)
    End Function

    Public Function PostPairs(ByVal Path As String, ByVal Pairs As IEnumerable(Of KeyValuePair(Of String, String))) As String
        Dim Body As String = String.Join("&", Pairs.Select(Function(p) HttpUtility.UrlEncode(p.Key, Gb) & "=" & HttpUtility.UrlEncode(If(p.Value, ""), Gb)))
        Dim Req As New HttpRequestMessage(HttpMethod.Post, Url(Path))
        Req.Content = New StringContent(Body, Encoding.ASCII, "application/x-www-form-urlencoded")
        Req.Content.Headers.ContentType.CharSet = Nothing ' the site reads a "charset=us-ascii" body as ASCII; a browser sends none
        Return Read(Send(Req))
    End Function

    ' Posts a server form: the page's hidden fields (__VIEWSTATE, __EVENTVALIDATION, ...) and its
    ' other inputs as they stand, with the given fields put over them.
    Public Function Submit(ByVal Path As String, ByVal Html As String, ByVal ParamArray Fields() As String) As String
        Dim Pairs As New List(Of KeyValuePair(Of String, String))
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim Name As String = Attr(m.Value, "name"), Type As String = Attr(m.Value, "type").ToLower
            If Name = "" OrElse Type = "submit" OrElse Type = "button" OrElse Type = "image" OrElse Type = "file" Then Continue For
            If (Type = "checkbox" OrElse Type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            ' a checkbox without a value attribute posts "on", as a browser sends it
            Pairs.Add(New KeyValuePair(Of String, String)(Name, If(Type = "checkbox" AndAlso Not Regex.IsMatch(m.Value, "\bvalue\s*=", RegexOptions.IgnoreCase), "on", WebUtility.HtmlDecode(Attr(m.Value, "value")))))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim Name As String = Attr(m.Groups(1).Value, "name")
            ' a browser drops the line break that follows <textarea>
            If Name <> "" Then Pairs.Add(New KeyValuePair(Of String, String)(Name, WebUtility.HtmlDecode(Regex.Replace(m.Groups(2).Value, "^\r?\n", ""))))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim Name As String = Attr(m.Groups(1).Value, "name")
            Dim Sel As Match = Regex.Match(m.Groups(2).Value, "<option\b[^>]*\bselected\b[^>]*>", RegexOptions.IgnoreCase)
            If Not Sel.Success Then Sel = Regex.Match(m.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If Name <> "" AndAlso Sel.Success Then Pairs.Add(New KeyValuePair(Of String, String)(Name, WebUtility.HtmlDecode(Attr(Sel.Value, "value"))))
        Next
        For i As Integer = 0 To Fields.Length - 2 Step 2
            Dim Key As String = Fields(i)
            Pairs.RemoveAll(Function(p) p.Key = Key)
            Pairs.Add(New KeyValuePair(Of String, String)(Key, Fields(i + 1)))
        Next
        Return PostPairs(Path, Pairs)
    End Function

    ' Posts a multipart form with one file, as an upload field does.
    Public Function Upload(ByVal Path As String, ByVal FieldName As String, ByVal FileName As String, ByVal Data As Byte(), ByVal ParamArray Fields() As String) As String
        Dim Content As New MultipartFormDataContent
        For i As Integer = 0 To Fields.Length - 2 Step 2
            Content.Add(New ByteArrayContent(Gb.GetBytes(Fields(i + 1))), Fields(i))
        Next
        ' a browser sends the file's type with it (the site reads it)
        Dim Part As New ByteArrayContent(Data)
        Part.Headers.ContentType = New Headers.MediaTypeHeaderValue(UploadType)
        Content.Add(Part, FieldName, FileName)
        Dim Req As New HttpRequestMessage(HttpMethod.Post, Url(Path))
        Req.Content = Content
        Return Read(Send(Req))
    End Function

    Public Shared Function Attr(ByVal Tag As String, ByVal Name As String) As String
        Dim m As Match = Regex.Match(Tag, "\b" & Name & "\s*=\s*(""([^""]*)""|'([^']*)'|([^\s>]*))", RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return m.Groups(2).Value & m.Groups(3).Value & m.Groups(4).Value
    End Function

    ' Signs in to the admin as the seeded super admin by the remembered-login cookie that
    ' Admin.AdminLogin writes and Admin.CheckLogin reads back.
    Public Sub AdminCookie(Optional ByVal Name As String = "admin", Optional ByVal Pass As String = "admin888")
        Cookies.Add(New Uri(Site), New Cookie("VelroLorAdmin", "AdminName=" & Name & "&AdminPass=" & Md5(Pass, 16)))
    End Sub

    Public Shared Function Md5(ByVal Text As String, ByVal Length As Integer) As String
        Dim Hex As String = Convert.ToHexString(System.Security.Cryptography.MD5.HashData(Gb.GetBytes(Text))).ToLower
        Return If(Length = 16, Hex.Substring(8, 16), Hex)
    End Function

    Private Function Send(ByVal Req As HttpRequestMessage) As HttpResponseMessage
        If LastUrl <> "" Then Req.Headers.Referrer = New Uri(LastUrl)
        Dim Res As HttpResponseMessage = Client.SendAsync(Req).Result
        LastUrl = Res.RequestMessage.RequestUri.ToString
        LastStatus = Res.StatusCode
        Return Res
    End Function

    Private Shared Function Read(ByVal Res As HttpResponseMessage) As String
        Return Gb.GetString(Res.Content.ReadAsByteArrayAsync().Result)
    End Function
End Class
