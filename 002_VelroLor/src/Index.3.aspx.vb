Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration.ConfigurationManager
Imports System.Xml
Imports VelroLor.Comm
Imports VelroLor.Comm.YTGlobal

Partial Public Class Index
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Serves the home page for the city that GetCID resolves. It may redirect first, then either
    ''' transfers to a cached static HTML copy or renders the "index" template, and saves the result
    ''' as that copy when caching is on.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim PList() As String
        Dim CID As Integer, CName As String = "", CPath As String = "", CPID As Integer, CRootID As Integer
        GetCID(CID, CPath, CPID, CName, CRootID)

        '首页重定向
        RedirectIP(CID)

        ' IndexGenerateDate is a cache lifetime in minutes; zero or less turns off both reading
        ' and writing the static copy.
        Dim IndexGenerateDate As Integer, IsGenerate As Boolean = False
        IndexGenerateDate = Strint(System.Configuration.ConfigurationManager.AppSettings("IndexGenerateDate"))
        If IndexGenerateDate > 0 Then
            IsGenerate = True
            Dim ftest As New IO.FileInfo(Server.MapPath(AppSettings("WebPath") + "Resource/HTML/Index_" & CID & ".HTML"))
            ' DateDiff "n" counts minutes, so with a setting of 30 a copy written 45 minutes ago
            ' gives 45 > 30 and is rebuilt. A missing file reports a LastWriteTime in 1601, which
            ' also forces a rebuild.
            If DateDiff("n", ftest.LastWriteTime, Now()) > IndexGenerateDate Then
                IsGenerate = False
            End If
            ftest = Nothing
        End If
        If IsGenerate Then
            ' Server.Transfer hands the request to the static file, so the template work below is
            ' skipped.
            Server.Transfer(AppSettings("WebPath") + "Resource/HTML/Index_" & CID & ".HTML")
            Exit Sub
        End If

        Dim Template As New Template()
        Template.CID = CID
        Template.CPID = CPID
        Template.CRootID = CRootID
        Template.CName = CName
        Template.CPath = CPath

        Dim StrTmp As String = Template.LoadTemplate("index")

        ' The template text is split on "∮" into header, footer, home name and body segments.
        PList = Split(StrTmp, "∮")

        ' Fewer than four segments means UBound is below 3, so indexes 0 to 3 used below would not
        ' all exist.
        If UBound(PList) < 3 Then
            PList = Nothing
            Template = Nothing
            ShowErr("模板文件错误！")
        End If

        Dim HeadTmp As String, FootTmp As String, HomeName As String
        ' Entries 1 to 3 of the city cache line up with entries 1 to 3 of the site-wide "webset"
        ' cache.
        HeadTmp = GetWebCache(CID)(1)
        FootTmp = GetWebCache(CID)(2)
        HomeName = GetWebCache(CID)(3)

        ' When a city value equals the site-wide value, the city has no value of its own, so the
        ' template segment is used instead.
        If GetCache("webset")(1) = HeadTmp Then
            HeadTmp = PList(0)
        End If
        If GetCache("webset")(2) = FootTmp Then
            FootTmp = PList(1)
        End If
        If GetCache("webset")(3) = HomeName Then
            HomeName = PList(2)
        End If
        ' Head output is put in front of the body segment before the whole page is passed through
        ' ShowTemplate.
        PList(3) = Head(Template, HeadTmp, FootTmp, HomeName) & PList(3)
        PList(3) = Template.ShowTemplate("", PList(3))

        ' The rendered page is saved as the static copy that later requests within the lifetime
        ' are transferred to.
        If IndexGenerateDate > 0 Then
            WriteFile("Resource/HTML/Index_" & CID & ".HTML", PList(3))
        End If
        Response.Write(PList(3))

        PList = Nothing
        Template = Nothing

    End Sub

    '首页重定向
    Sub RedirectIP(ByVal CID As Integer)
        ' Webset entry 37 switches the IP-based first-visit redirect and entry 53 the
        ' remembered-city redirect. When both are "0", or the visitor is a search engine, nothing
        ' happens.
        If IsWebSearch() OrElse (GetCache("webset")(37) = "0" And GetCache("webset")(53) = "0") Then
            Exit Sub
        End If

        Dim CUrl As String, ReUrl As String '跳转地址
        ' The folder part of PATH_INFO, up to its last "/", is lowercased and compared with
        ' WebPath so that only requests at the site root go on; "/Index.aspx" gives "/".
        CUrl = System.Web.HttpContext.Current.Request.ServerVariables("PATH_INFO")
        '首页访问（不是二级目录）而且不是搜索引擎

        If AppSettings("WebPath") <> LCase(Left(CUrl, InStrRev(CUrl, "/"))) Then Exit Sub

        '并且访问地址重上页地址访问不能有city节点
        Dim Refe As String
        Refe = ReplaceTitle(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")).ToString.ToLower
        If Refe <> "" Then
            ' The referrer is cut down to its host: everything up to "://" and everything from the
            ' next "/" is dropped.
            If InStr(Refe, "://") > 0 Then Refe = Mid(Refe, InStr(Refe, "://") + 3)
            If InStr(Refe, "/") > 0 Then Refe = Left(Refe, InStr(Refe, "/") - 1)
            ' A visitor who arrives from a city's own domain is not redirected away from it.
            Dim xe As XmlNode = LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_domain=" & XPathLiteral(Refe) & "]")
            If Not xe Is Nothing Then Exit Sub
        End If

        '前往1次跳转
        If CID = 0 Then
            If GetCache("webset")(37) = "1" Then
                ' Without a stored page, the city is looked up from the client IP; with one, the
                ' stored page is reused.
                If GetCookies(AppSettings("CacheName") & "RedirectIP", "Page") = "" Then

                    CID = CInt(IPtoCID(getIP()))
                    If CID = 0 Then Exit Sub

                    ' When entry 44 is not "1", cities are linked by query string on the main
                    ' domain from entry 6; otherwise the city node supplies the host.
                    If GetCache("webset")(44) <> "1" Then
                        ReUrl = "http://" & GetCache("webset")(6) & "/Index.aspx?cid=" & CID
                    Else
                        Dim xe As XmlNode = LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_id='" & CID & "']")
                        ' A city with no domain falls back to its parent domain, then to the main
                        ' domain, and the cid query is still added.
                        If xe.Attributes("c_domain").Value = "" Then
                            ReUrl = "http://" & GetCache("webset")(6)
                            If xe.Attributes("c_pdomain").Value <> "" Then
                                ReUrl = "http://" & xe.Attributes("c_pdomain").Value
                            End If
                            ReUrl = ReUrl & AppSettings("WebPath") & "index.aspx?cid=" & xe.Attributes("c_id").Value
                        Else
                            ReUrl = "http://" & xe.Attributes("c_domain").Value & AppSettings("WebPath")
                        End If
                        xe = Nothing
                    End If
                Else
                    ReUrl = GetCookies(AppSettings("CacheName") & "RedirectIP", "Page")
                End If
                Response.Redirect(PageLink(ReUrl))
                Response.End()
            End If
            ' With entry 53 on, a page remembered in the cookie sends the visitor back to their
            ' last city.
            If GetCache("webset")(53) = "1" Then
                If GetCookies(AppSettings("CacheName") & "RedirectIP", "Page") <> "" Then
                    Response.Redirect(GetCookies(AppSettings("CacheName") & "RedirectIP", "Page"))
                    Response.End()
                End If
            End If
        End If

        '域名跳转
        If GetCache("webset")(53) = "1" Then
            ' Whenever a city is being viewed, its URL is kept in a cookie for 30 days, shared
            ' across subdomains when Domain is set.
            If CID > 0 Then
                If GetCache("webset")(44) <> "1" Then
                    ReUrl = "http://" & GetCache("webset")(6) & "/Index.aspx?cid=" & CID
                Else
                    Dim xe As XmlNode = LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_id='" & CID & "']")
                    If xe.Attributes("c_domain").Value = "" Then
                        ReUrl = "http://" & GetCache("webset")(6)
                        If xe.Attributes("c_pdomain").Value <> "" Then
                            ReUrl = "http://" & xe.Attributes("c_pdomain").Value
                        End If
                        ReUrl = ReUrl & AppSettings("WebPath") & "index.aspx?cid=" & xe.Attributes("c_id").Value
                    Else
                        ReUrl = "http://" & xe.Attributes("c_domain").Value & AppSettings("WebPath")
                    End If
                    xe = Nothing
                End If
                Response.Cookies(AppSettings("CacheName") & "RedirectIP").Expires = Today.AddDays(30)
                Response.Cookies(AppSettings("CacheName") & "RedirectIP")("Page") = PageLink(ReUrl)
                If AppSettings("Domain") <> "" Then
                    Response.Cookies(AppSettings("CacheName") & "RedirectIP").Domain = AppSettings("Domain")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Quotes a string for an XPath comparison: single quotes if it has none, double quotes if it
    ''' has no double quote, otherwise concat. For example, a'b"c becomes concat('a',"'",'b"c').
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal value As String) As String
        If Not value.Contains("'") Then Return "'" & value & "'"
        If Not value.Contains("""") Then Return """" & value & """"
        Return "concat('" & value.Replace("'", "',""'"",'") & "')"
    End Function

End Class
