Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Globalization
Imports VelroLor.Data

'公用函数模块
Public Module YTGlobal
    ''' <summary>
    ''' One GB2312 encoding is shared for MD5 input and for reading and writing site files.
    ''' </summary>
    Private ReadOnly GB2312 As Encoding = Encoding.GetEncoding("GB2312")
    ''' <summary>
    ''' One Random is shared by all requests. Every use is inside SyncLock Rand because Random is
    ''' not thread-safe.
    ''' </summary>
    Private ReadOnly Rand As New Random
    '缓存列表 → 生成列表的语句({0}为表前缀)
    Private ReadOnly CacheLists As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"City", "Select * From [{0}City] Order By C_OrderID"},
        {"Category", "Select * From [{0}Category] Order By T_OrderID"},
        {"NewsCategory", "Select * From [{0}NewsCategory] Order By T_OrderID"},
        {"WebCategory", "Select * From [{0}WebCategory] Order By T_OrderID"},
        {"ProductCategory", "Select * From [{0}ProductCategory] Order By T_OrderID"},
        {"HelpCategory", "Select * From [{0}HelpCategory] Order By T_OrderID,T_ID"},
        {"Industry", "Select * From [{0}Industry] Order By I_OrderID"},
        {"Options", "Select * From [{0}Options] Order By O_OrderID"},
        {"LabelCategory", "Select * From [{0}LabelCategory] Order By T_OrderID"},
        {"Label", "Select L_ID,L_Name,L_Type,L_CategoryID,L_CategoryPath,L_Remark From [{0}Label]"},
        {"Template", "Select * From [{0}Template]"},
        {"TemplateData", "Select D_ID,D_TID,D_CategoryID,D_CategoryPID,D_PageName,D_Default,D_Type From [{0}TemplateData]"},
        {"ComTemplate", "Select C_ID,C_Name,C_Folder,C_Money,C_PreviewPic,C_Default From [{0}ComTemplate]"}}

    '+++++++++++++++++++++++++++++转换与过滤+++++++++++++++++++++++++++++
    '取整数,不是整数时为0
    Public Function Strint(ByVal Value As Object) As Integer
        Dim I As Integer
        If Value Is Nothing OrElse IsDBNull(Value) Then Return 0
        ' Booleans map to 1 and 0 because "True" would not parse as an integer.
        If TypeOf Value Is Boolean Then Return If(Value, 1, 0)
        ' Only an optional sign and digits are accepted after trimming. " -12 " gives -12, while
        ' "12.5", "1,000" or a number beyond the Integer range gives 0.
        If Integer.TryParse(Value.ToString.Trim, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, I) Then Return I
        Return 0
    End Function

    '单行文本:去掉换行和制表符
    Public Function ReplaceTitle(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        ' Tabs and line breaks are removed before trimming and quoting, so the result is a single
        ' line with no raw quotes or angle brackets.
        Return HtmlQuote(Regex.Replace(Value.ToString, "[\r\n\t]", "").Trim)
    End Function

    '多行文本:换行转为<br />
    Public Function ReplaceText(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        ' Quoting runs before the <br /> tags are inserted, so those tags are the only markup in
        ' the result.
        Return Regex.Replace(HtmlQuote(Value.ToString.Trim), "\r\n|\r|\n", "<br />")
    End Function

    '|是设置串的分隔符,引号与尖括号转为实体(可直接放进SQL字符串)
    Private Function HtmlQuote(ByVal Text As String) As String
        ' The pipe becomes the full-width "｜", so stored text cannot add fields to the strings
        ' GetCache splits. "&" is not escaped, so entities already in the text pass through
        ' unchanged.
        Return Text.Replace("|", "｜").Replace("'", "&#39;").Replace("""", "&quot;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    '管理员录入的HTML:保留原样,单引号加倍
    Public Function AdminReplace(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        Return Value.ToString.Replace("'", "''")
    End Function

    '正则检测,Pattern可为名称或正则表达式
    Public Function ReTest(ByVal Value As String, ByVal Pattern As String) As Boolean
        ' Known pattern names match without regard to case. Any other Pattern value is used as the
        ' regular expression itself.
        Select Case LCase(Pattern)
            Case "email" : Pattern = "^[\w.+-]+@[\w-]+(\.[\w-]+)+$"
            Case "tel" : Pattern = "^(\d{3,4}-?)?\d{7,8}(-\d{1,6})?$"
            Case "mobile" : Pattern = "^1\d{10}$"
            Case "qq" : Pattern = "^[1-9]\d{4,11}$"
            Case "url" : Pattern = "^https?://[^\s'""<>]+$"
            Case "zipcode" : Pattern = "^\d{6}$"
        End Select
        ' IgnoreCase also applies to custom patterns, and a Nothing value is tested as "".
        Return Regex.IsMatch(Value & "", Pattern, RegexOptions.IgnoreCase)
    End Function

    'MD5(GB2312编码),16位为32位的第9至24位
    Public Function MD5(ByVal Text As String, ByVal Length As Integer) As String
        ' The digest is 32 lowercase hex characters without dashes. The input is hashed as GB2312
        ' bytes, so Chinese text gives a different digest than its UTF-8 bytes would.
        Dim S As String = BitConverter.ToString(System.Security.Cryptography.MD5.Create().ComputeHash(GB2312.GetBytes(Text & ""))).Replace("-", "").ToLower
        ' Any Length other than 16 returns the full 32 characters.
        If Length = 16 Then Return S.Substring(8, 16)
        Return S
    End Function

    '去掉HTML标签
    Public Function Ghtml(ByVal Html As String) As String
        ' Everything from "<" to the next ">" is dropped. A lone "<" with no ">" after it is kept.
        Return Regex.Replace(Html & "", "<[^>]*>", "")
    End Function

    '截取文本(汉字算2个字符),截断时加省略号
    Public Function CutStr(ByVal Text As String, ByVal Length As Integer) As String
        Dim N As Integer = 0
        Text = Ghtml(Text)
        ' Tags are stripped before this check, so they never count. A Length below 1 means no
        ' limit.
        If Length < 1 Then Return Text
        For I As Integer = 0 To Text.Length - 1
            ' Characters above code 255 count as 2. For Length 5 and "ab中文c" the count runs 1, 2,
            ' 4, 6, so the result is "ab中…".
            N += If(AscW(Text(I)) > 255, 2, 1)
            If N > Length Then Return Text.Substring(0, I) & "…"
        Next
        Return Text
    End Function

    '压缩HTML:去掉行首空白和空行
    Public Function ArchiveHtml(ByVal Html As String) As String
        ' "\s+" after a newline also swallows further newlines. Blank lines and leading
        ' indentation therefore collapse into one LF, but the first line keeps its indentation.
        Return Regex.Replace(Html & "", "\n\s+", vbLf)
    End Function

    '标签参数拆分为LastIndex+1段,最后一段保留剩余部分;首个分隔符为|时按|拆分
    Public Function SplitArgument(ByVal Argument As String, ByVal LastIndex As Integer) As String()
        Argument = Argument & ""
        Dim P As Integer = InStr(Argument, "|"), C As Integer = InStr(Argument, ",")
        ' The first of "|" or "," decides the separator, and the split limit keeps the rest in the
        ' last item. With LastIndex 1, "a|b,c" gives {"a","b,c"} and "a,b|c" gives {"a","b|c"}.
        Return PadArray(Argument.Split(New Char() {If(P > 0 AndAlso (C = 0 OrElse P < C), "|"c, ","c)}, LastIndex + 1), LastIndex)
    End Function

    Private Function PadArray(ByVal Arr() As String, ByVal LastIndex As Integer) As String()
        ' Short arrays grow to LastIndex+1 items, so callers can index up to LastIndex without
        ' checking. Longer arrays are kept as they are.
        If UBound(Arr) < LastIndex Then ReDim Preserve Arr(LastIndex)
        For I As Integer = 0 To UBound(Arr)
            ' New and empty slots become "" instead of Nothing.
            If Arr(I) Is Nothing Then Arr(I) = ""
        Next
        Return Arr
    End Function

    Private Function SqlParam(ByVal Name As String, ByVal Value As Object) As SqlParameter
        Return New SqlParameter(Name, Value)
    End Function

    '+++++++++++++++++++++++++++++设置与缓存+++++++++++++++++++++++++++++
    '网站设置(Setup表中以|分隔的设置串),名称不分大小写
    Public Function GetCache(ByVal Name As String) As String()
        ' The key is lowercased with the CacheName prefix, which is the same form RemoveCache
        ' builds, so RemoveCache(Name) clears this entry.
        Dim Key As String = LCase(ConfigurationManager.AppSettings("CacheName") & "_" & Name)
        Dim Arr() As String = HttpRuntime.Cache(Key)
        If Arr Is Nothing Then
            Dim Column As String = ""
            Select Case LCase(Name)
                Case "webset" : Column = "S_WebSetting"
                Case "virset" : Column = "S_VirtualStr"
                Case "userreg" : Column = "S_UserReg"
                Case "userset" : Column = "S_UserSet"
                Case "comreg" : Column = "S_ComReg"
                Case "upset" : Column = "S_UpSet"
            End Select
            ' Unknown names get 60 empty strings and are not cached.
            If Column = "" Then Return PadArray(New String() {}, 59)
            ' A NULL or missing column gives "", which pads to 60 empty items. A longer setting
            ' string keeps all of its items.
            Arr = PadArray(Split(Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select " & Column & " From [" & ConfigurationManager.AppSettings("TablePrefix") & "Setup]")), "|"), 59)
            ' The entry has no expiry. It lasts until RemoveCache(Name) or until the cache evicts
            ' it.
            HttpRuntime.Cache.Insert(Key, Arr)
        End If
        ' A copy is returned, so callers can change items without altering the cached array.
        Return Arr.Clone
    End Function

    '分站设置:分站未填的项取上级分站,前4项再取网站设置
    Public Function GetWebCache(ByVal CID As Integer) As String()
        ' This key is what RemoveCache("citysetting_" & CID) clears.
        Dim Key As String = LCase(ConfigurationManager.AppSettings("CacheName") & "_citysetting_" & CID)
        Dim Arr() As String = HttpRuntime.Cache(Key)
        If Arr Is Nothing Then
            Arr = PadArray(New String() {}, 9)
            Dim Doc As XmlDocument = LoadCacheList("city")
            Dim Node As XmlNode = Doc.DocumentElement.SelectSingleNode("city[@c_id='" & CID & "']")
            Dim Ids() As String = {}
            If Node IsNot Nothing Then Ids = Split(Node.Attributes("c_path").Value, ",")
            For I As Integer = UBound(Ids) - 1 To 2 Step -1
                Node = Doc.DocumentElement.SelectSingleNode("city[@c_id='" & Ids(I) & "']")
                If Node IsNot Nothing Then
                    Dim Sets() As String = Split(Node.Attributes("c_webset").Value, "|")
                    ' Only the first ten fields of each c_webset are read. A shorter set fills
                    ' only the slots it has.
                    For J As Integer = 0 To Math.Min(9, UBound(Sets))
                        If Arr(J) = "" Then Arr(J) = Sets(J)
                    Next
                End If
            Next
            Dim WebSet() As String = GetCache("webset")
            ' Only slots 0 to 3 fall back to the site-wide webset. Slots 4 to 9 stay "" unless
            ' some city level sets them.
            For J As Integer = 0 To 3
                If Arr(J) = "" Then Arr(J) = WebSet(J)
            Next
            HttpRuntime.Cache.Insert(Key, Arr)
        End If
        Return Arr.Clone
    End Function

    '清除缓存(GetCache、GetWebCache、LoadCacheList共用的键)
    Public Sub RemoveCache(ByVal Name As String)
        ' The same key form serves GetCache, LoadCacheList and GetWebCache, so the name passed
        ' must match the one each of them used.
        HttpRuntime.Cache.Remove(LCase(ConfigurationManager.AppSettings("CacheName") & "_" & Name))
    End Sub

    '缓存的XML列表,首次使用时由数据表生成
    Public Function LoadCacheList(ByVal Name As String) As XmlDocument
        Dim Key As String = LCase(ConfigurationManager.AppSettings("CacheName") & "_" & Name)
        Dim Doc As XmlDocument = HttpRuntime.Cache(Key)
        If Doc Is Nothing Then
            Dim Sql As String = Nothing
            ' The dictionary ignores case, so "City" and "city" share one query and one lowercased
            ' cache key.
            If Not CacheLists.TryGetValue(Name, Sql) Then
                ' Unknown names get an empty <List /> document that is not cached.
                Doc = New XmlDocument
                Doc.LoadXml("<List />")
                Return Doc
            End If
            ' Items are named after Name in lowercase and the root Name & "List". Building the
            ' list also rewrites the XML file on disk.
            Doc = BuildXml(String.Format(Sql, ConfigurationManager.AppSettings("TablePrefix")), Name, Name & "List")
            HttpRuntime.Cache.Insert(Key, Doc)
        End If
        ' The cached document itself is returned, not a copy, so any change a caller makes is seen
        ' by every later request.
        Return Doc
    End Function

    '把查询结果存为XML列表Resource/Xml/<名称>.xml,并清除缓存
    Public Sub DataToXml(ByVal Sql As String, ByVal ItemName As String, ByVal RootName As String)
        BuildXml(Sql, ItemName, RootName)
        ' Dropping the cached entry makes the next LoadCacheList(ItemName) rebuild the list from
        ' the database. This holds when ItemName is the list name used there.
        RemoveCache(ItemName)
    End Sub

    '每行一个元素,每列一个小写属性(NULL为"",bit为1/0)
    Private Function BuildXml(ByVal Sql As String, ByVal ItemName As String, ByVal RootName As String) As XmlDocument
        Dim Dt As DataTable = DbHelper.ExecuteDataset(CommandType.Text, Sql).Tables(0)
        Dim Doc As New XmlDocument, Item As XmlElement, V As Object
        Doc.AppendChild(Doc.CreateElement(RootName))
        For Each Row As DataRow In Dt.Rows
            ' Element and attribute names are lowercased, so lookups elsewhere use lowercase forms
            ' such as city[@c_id='…'].
            Item = Doc.CreateElement(LCase(ItemName))
            For Each Col As DataColumn In Dt.Columns
                V = Row(Col)
                If IsDBNull(V) Then
                    V = ""
                ElseIf TypeOf V Is Boolean Then
                    ' Bit columns arrive as Boolean and are stored as "1" or "0", which XPath
                    ' tests such as @c_mark='1' rely on.
                    V = If(V, "1", "0")
                End If
                Item.SetAttribute(LCase(Col.ColumnName), V.ToString)
            Next
            Doc.DocumentElement.AppendChild(Item)
        Next
        Dt.Dispose()
        '先写临时文件再替换,读取者不会读到半个文件
        Dim FileName As String = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Xml/" & LCase(ItemName) & ".xml")
        ' A unique temp name keeps concurrent rebuilds from writing the same temporary file.
        Dim Temp As String = FileName & "." & Guid.NewGuid.ToString("N") & ".tmp"
        Directory.CreateDirectory(Path.GetDirectoryName(FileName))
        Doc.Save(Temp)
        If File.Exists(FileName) Then
            ' File.Replace requires the target to exist, so the first write uses Move instead.
            File.Replace(Temp, FileName, Nothing)
        Else
            File.Move(Temp, FileName)
        End If
        Return Doc
    End Function

    '自定义标签内容,不存在时为""
    Public Function LoadLabel(ByVal Name As String) As String
        Name = Trim(Name)
        ' The label must appear in the cached label list, compared in lowercase, before its file
        ' is read. The file name keeps the given case, and MapFile resolves it regardless of case.
        If LoadCacheList("label").DocumentElement.SelectSingleNode("label[@l_name='" & LCase(Name) & "']") Is Nothing Then Return ""
        Return ReadFile("Resource/Label/" & Name & ".tpl")
    End Function

    '+++++++++++++++++++++++++++++地区、分类、行业+++++++++++++++++++++++++++++
    '查到时填写路径、上级ID、名称、根ID;查不到时ID为0,路径为",0,"
    Private Sub FillID(ByVal NPath As String, ByVal NPID As Object, ByVal NName As String, ByRef ID As Integer, ByRef TPath As String, ByRef PID As Integer, ByRef Name As String, ByRef RootID As Integer)
        ' A path of Nothing means not found: every output is reset, including ID.
        If NPath Is Nothing Then
            ID = 0 : TPath = ",0," : PID = 0 : Name = "" : RootID = 0
        Else
            ' RootID is the third comma field. ",0,3,17," gives 3. Appending ",," makes index 2
            ' exist for short paths, so ",0" gives "" and then 0.
            TPath = NPath : PID = Strint(NPID) : Name = NName : RootID = Strint(Split(NPath & ",,", ",")(2))
        End If
    End Sub

    Private Sub CheckList(ByVal List As String, ByVal F As String, ByRef ID As Integer, ByRef TPath As String, ByRef PID As Integer, ByRef Name As String, ByRef RootID As Integer)
        Dim Node As XmlNode = Nothing
        ' IDs of 0 or less skip the lookup and take the not-found values. The attribute names come
        ' from the prefix F, so "c" reads c_id, c_path, c_pid and c_name.
        If ID > 0 Then Node = LoadCacheList(List).DocumentElement.SelectSingleNode(List & "[@" & F & "_id='" & ID & "']")
        If Node Is Nothing Then
            FillID(Nothing, 0, "", ID, TPath, PID, Name, RootID)
        Else
            FillID(Node.Attributes(F & "_path").Value, Node.Attributes(F & "_pid").Value, Node.Attributes(F & "_name").Value, ID, TPath, PID, Name, RootID)
        End If
    End Sub

    '地区
    Public Sub CheckCID(ByRef CID As Integer, ByRef CPath As String, ByRef CPID As Integer, ByRef CName As String, ByRef CRootID As Integer)
        CheckList("city", "c", CID, CPath, CPID, CName, CRootID)
    End Sub

    '信息分类
    Public Sub CheckTID(ByRef TID As Integer, ByRef TPath As String, ByRef TPID As Integer, ByRef TName As String, ByRef TRootID As Integer)
        CheckList("category", "t", TID, TPath, TPID, TName, TRootID)
    End Sub

    '新闻分类
    Public Sub CheckNID(ByRef NID As Integer, ByRef NPath As String, ByRef NPID As Integer, ByRef NName As String, ByRef NRootID As Integer)
        CheckList("newscategory", "t", NID, NPath, NPID, NName, NRootID)
    End Sub

    '行业
    Public Sub CheckIID(ByRef IID As Integer, ByRef IPath As String, ByRef IPID As Integer, ByRef IName As String, ByRef IRootID As Integer)
        CheckList("industry", "i", IID, IPath, IPID, IName, IRootID)
    End Sub

    '网站产品分类
    Public Sub CheckPID(ByRef TID As Integer, ByRef TPath As String, Optional ByRef TPID As Integer = 0, Optional ByRef TName As String = "", Optional ByRef TRootID As Integer = 0)
        CheckList("productcategory", "t", TID, TPath, TPID, TName, TRootID)
    End Sub

    '商铺分类(T:0产品 1新闻 2菜单 3图片)
    Public Sub CheckPID(ByVal ComID As Integer, ByRef TID As Integer, ByRef TPath As String, Optional ByRef TPID As Integer = 0, Optional ByRef TName As String = "", Optional ByRef TRootID As Integer = 0, Optional ByVal T As Integer = 0)
        ' Shop categories are read from the database on each call, not from a cached list, and are
        ' filtered by shop and type. No row leaves TID 0 and the path ",0,".
        Dim Dt As DataTable = DbHelper.ExecuteDataset(CommandType.Text, "Select T_Path,T_Pid,T_Name From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_ID=@TID And T_ComID=@ComID And T_Type=@Type", SqlParam("@TID", TID), SqlParam("@ComID", ComID), SqlParam("@Type", T)).Tables(0)
        If Dt.Rows.Count = 0 Then
            FillID(Nothing, 0, "", TID, TPath, TPID, TName, TRootID)
        Else
            FillID(Dt.Rows(0)("T_Path").ToString, Dt.Rows(0)("T_Pid"), Dt.Rows(0)("T_Name").ToString, TID, TPath, TPID, TName, TRootID)
        End If
        Dt.Dispose()
    End Sub

    '当前访问的地区:参数cid,没有时按访问的域名
    Public Sub GetCID(ByRef CID As Integer, ByRef CPath As String, ByRef CPID As Integer, ByRef CName As String, ByRef CRootID As Integer)
        ' The cid in the query string wins. A missing or non-numeric value becomes 0 and falls
        ' through to the host lookup.
        CID = Strint(HttpContext.Current.Request.QueryString("cid"))
        If CID = 0 Then
            ' The host is lowercased, and XPath compares strings exactly, so only a lowercase
            ' c_domain can match.
            Dim Node As XmlNode = LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_domain='" & LCase(HttpContext.Current.Request.Url.Host) & "']")
            If Node IsNot Nothing Then CID = Strint(Node.Attributes("c_id").Value)
        End If
        ' An unmatched host leaves CID at 0, and CheckCID then fills in the not-found values.
        CheckCID(CID, CPath, CPID, CName, CRootID)
    End Sub

    'IP所在的地区:IP库地址中包含的最下级地区
    Public Function IPtoCID(ByVal IP As String) As Integer
        Dim CID As Integer = 0, Deep As Integer = 0
        ' The query takes the row with the greatest start address not above the visitor's number.
        ' An unparsable IP becomes 0.
        Dim Address As String = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select Top 1 I_Address From [" & ConfigurationManager.AppSettings("TablePrefix") & "IPData] Where I_Enaddr<=@IP Order By I_Enaddr Desc", SqlParam("@IP", enaddr(IP))))
        If Address = "" Then Return 0
        For Each Node As XmlNode In LoadCacheList("city").DocumentElement.SelectNodes("city[@c_mark='1']")
            ' Among cities with c_mark 1 whose name appears in the address text, the one with the
            ' longest c_path wins. On a tie the first one found is kept.
            If Node.Attributes("c_name").Value <> "" AndAlso InStr(Address, Node.Attributes("c_name").Value) > 0 AndAlso Len(Node.Attributes("c_path").Value) > Deep Then
                CID = Strint(Node.Attributes("c_id").Value)
                Deep = Len(Node.Attributes("c_path").Value)
            End If
        Next
        Return CID
    End Function

    'IP转为数字
    Public Function enaddr(ByVal IP As String) As Long
        Dim A() As String = Split(IP & "", "."), B As Integer, N As Long = 0
        If UBound(A) <> 3 Then Return 0
        For I As Integer = 0 To 3
            ' Anything other than four parts, each from 0 to 255, returns 0.
            If Not Integer.TryParse(A(I), B) OrElse B < 0 OrElse B > 255 Then Return 0
            N = N * 256 + B
        Next
        Return N
    End Function

    Public Function getIP() As String
        Dim IP As System.Net.IPAddress = Nothing
        If System.Net.IPAddress.TryParse(HttpContext.Current.Request.ServerVariables("REMOTE_ADDR") & "", IP) Then Return IP.ToString
        Return "0.0.0.0"
    End Function

    '+++++++++++++++++++++++++++++登录与检查+++++++++++++++++++++++++++++
    '会员登录检查:未登录时由会员Cookie重新登录,仍未登录且Message不为空时输出Message并结束
    Public Sub CheckLogin(Optional ByVal Message As String = "")
        Dim CacheName As String = ConfigurationManager.AppSettings("CacheName")
        Dim Cookie As HttpCookie = HttpContext.Current.Request.Cookies(CacheName)
        ' A relogin from the cookie is tried only when the session has no user. The cookie shares
        ' the CacheName name and holds a URL-encoded UserName and a UserPass that is compared
        ' directly with U_UserPass.
        If Strint(HttpContext.Current.Session(CacheName & "_UserID")) = 0 AndAlso Cookie IsNot Nothing Then
            Dim UserName As String = HttpContext.Current.Server.UrlDecode(Cookie("UserName") & ""), UserPass As String = Cookie("UserPass") & ""
            If UserName <> "" AndAlso UserPass <> "" Then
                Dim ID As Object = DbHelper.ExecuteScalar(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_UserName=@UserName And U_UserPass=@UserPass And U_Mark=1", SqlParam("@UserName", UserName), SqlParam("@UserPass", UserPass))
                ' Only active users (U_Mark=1) match. If none matches, the session is left
                ' unchanged.
                If ID IsNot Nothing Then HttpContext.Current.Session(CacheName & "_UserID") = ID.ToString
            End If
        End If
        If Strint(HttpContext.Current.Session(CacheName & "_UserID")) = 0 AndAlso Message <> "" Then
            HttpContext.Current.Response.Write(Message)
            ' Response.End stops the page here, so when Message is given the caller's later code
            ' runs only for logged-in users. With an empty Message the caller must check the
            ' session itself.
            HttpContext.Current.Response.End()
        End If
    End Sub

    '检测post合法性:须为POST且来自本站
    Public Sub ChkPost()
        Dim Request As HttpRequest = HttpContext.Current.Request
        ' A missing Referer fails the check, and hosts are compared without regard to case.
        ' ShowErr ends the response.
        If Request.HttpMethod <> "POST" OrElse Request.UrlReferrer Is Nothing OrElse String.Compare(Request.UrlReferrer.Host, Request.Url.Host, True) <> 0 Then ShowErr("非法提交！")
    End Sub

    '比较提交的Name字段与Session(Key)(不分大小写,不能为空),用后清除
    Public Function CheckSession(ByVal Key As String, ByVal Name As String) As Boolean
        Dim Value As String = HttpContext.Current.Session(Key) & ""
        ' The stored value is cleared before the comparison, so each code can be checked only
        ' once, whether the answer is right or not.
        HttpContext.Current.Session(Key) = ""
        ' An empty stored value always fails, so a form posted without first requesting a code is
        ' rejected.
        Return Value <> "" AndAlso String.Compare(Trim(HttpContext.Current.Request.Form(Name) & ""), Value, True) = 0
    End Function

    '检查验证码
    Public Sub CheckCode()
        If Not CheckSession("GetCode", "Proof") Then ShowErr("验证码错误！")
    End Sub

    '检查验证问答
    Public Sub CheckVerify()
        If Not CheckSession(ConfigurationManager.AppSettings("CacheName") & "_VerifyA", "VerifyA") Then ShowErr("验证问题回答错误！")
    End Sub

    '随机取一个验证问题,答案存入Session
    Public Function GetVerify() As String
        Dim QA() As String = Split(Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select S_VerifyQA From [" & ConfigurationManager.AppSettings("TablePrefix") & "Setup]")), "‖")
        If UBound(QA) < 1 OrElse QA(0) = "" Then Return ""
        ' S_VerifyQA is split by "‖" into a question part and an answer part, each split again by
        ' "∮". Question i pairs with answer i.
        Dim Q() As String = Split(QA(0), "∮"), A() As String = Split(QA(1), "∮"), I As Integer
        SyncLock Rand
            ' The index ranges over the shorter of the two lists, so a question without an answer
            ' is never chosen.
            I = Rand.Next(Math.Min(UBound(Q), UBound(A)) + 1)
        End SyncLock
        HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "_VerifyA") = A(I)
        Return Q(I)
    End Function

    '是否搜索引擎
    Public Function IsWebSearch() As Boolean
        ' Any User-Agent containing bot, spider, slurp or crawl matches, ignoring case. A missing
        ' agent gives False.
        Return Regex.IsMatch(HttpContext.Current.Request.UserAgent & "", "bot|spider|slurp|crawl", RegexOptions.IgnoreCase)
    End Function

    '正版验证:本副本没有授权数据,始终为未验证
    Public Function IsGenuineUser() As Boolean
        Return False
    End Function

    '+++++++++++++++++++++++++++++输出与地址+++++++++++++++++++++++++++++
    '页面开头至<head>与编码声明
    Private Const PageHead As String = "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf & "<head>" & vbCrLf & "<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"" />" & vbCrLf

    '输出错误提示页并结束
    Public Sub ShowErr(ByVal Message As String)
        With HttpContext.Current.Response
            .Clear()
            .ContentType = "text/html"
            ' Clear discards anything already buffered, and Message is written into the list item
            ' as given, so it can carry HTML. End stops the request.
            .Write(PageHead & "<title>错误提示</title>" & vbCrLf & "</head>" & vbCrLf & "<body>" & vbCrLf & "<ul><li>" & Message & "</li></ul>" & vbCrLf & "<p><a href=""javascript:history.back();"">返回</a></p>" & vbCrLf & "</body>" & vbCrLf & "</html>")
            .End()
        End With
    End Sub

    '页头(head未闭合):标题、关键词、描述,空时取分站设置
    Public Function Head(ByVal T As Template, Optional ByVal Title As String = "", Optional ByVal Keywords As String = "", Optional ByVal Description As String = "") As String
        ' With no template, city 0 is used. Its lookup finds nothing, so only slots 0 to 3 come
        ' from the site webset.
        Dim W() As String = GetWebCache(If(T Is Nothing, 0, T.CID))
        ' An empty value takes the default D. A value containing "{" goes through T.ShowTemplate
        ' when a template exists; otherwise the text is used as given.
        Dim Show As Func(Of String, String, String) = Function(S, D) If(S = "", D, If(T IsNot Nothing AndAlso InStr(S, "{") > 0, T.ShowTemplate("", S), S))
        ' The defaults are slot 1 for the title, 3 for keywords and 2 for the description. The
        ' head is left open so the caller can add more to it.
        Return PageHead & _
            "<title>" & Show(Title, W(1)) & "</title>" & vbCrLf & "<meta name=""keywords"" content=""" & Show(Keywords, W(3)) & """ />" & vbCrLf & "<meta name=""description"" content=""" & Show(Description, W(2)) & """ />" & vbCrLf
    End Function

    '页面链接(原样返回)
    Public Function PageLink(ByVal Url As String) As String
        Return Url & ""
    End Function

    '网址:没有协议时加http://
    Public Function FormatUrl(ByVal Url As String) As String
        Url = Trim(Url & "")
        If Url = "" OrElse Regex.IsMatch(Url, "^[a-z][a-z0-9+.-]*://", RegexOptions.IgnoreCase) Then Return Url
        Return "http://" & Url
    End Function

    '商铺地址,参数:域名,域名到期日,域名标识,商铺ID,页面;域名已审核且未到期时用域名
    Public Function FormatComUrl(ByVal Args As String) As String
        Dim A() As String = SplitArgument(Args, 4)
        ' The domain is used only when field 2 is "1" and field 1 parses to a date that is not
        ' before today. The page field then follows WebPath under that domain, with no ComID
        ' added.
        If A(0) <> "" AndAlso A(2) = "1" AndAlso IsDate(A(1)) AndAlso CDate(A(1)) >= Today Then Return "http://" & A(0) & ConfigurationManager.AppSettings("WebPath") & A(4)
        If A(4) = "" Then A(4) = "Index.aspx"
        ' Shop ID 5 with "News.aspx?p=2" gives "News.aspx?p=2&ComID=5". An ID of 0 or a non-number
        ' adds nothing.
        If Strint(A(3)) > 0 Then A(4) &= If(InStr(A(4), "?") > 0, "&", "?") & "ComID=" & Strint(A(3))
        Return ConfigurationManager.AppSettings("WebPath") & "Company/" & A(4)
    End Function

    '分页链接:A>0时显示记录数与页数,B为显示的页码数,没有记录时返回Text
    Public Function NextPage(ByVal RecordCount As Integer, ByVal PageSize As Integer, ByVal CurrentPageIndex As Integer, ByVal PageCount As Integer, ByVal A As Integer, ByVal B As Integer, ByVal Text As String) As String
        If RecordCount < 1 Then Return Text
        ' Any existing page parameter is removed so each link carries a single Page value:
        ' "cid=3&page=2" becomes the base "?cid=3&Page=".
        Dim Query As String = Regex.Replace(HttpContext.Current.Request.Url.Query.TrimStart("?"c), "(^|&)page=[^&]*", "", RegexOptions.IgnoreCase).TrimStart("&"c)
        Dim Url As String = "?" & Query & If(Query = "", "", "&") & "Page="
        Dim S As New StringBuilder
        If A > 0 Then S.Append("共").Append(RecordCount).Append("条 ").Append(CurrentPageIndex).Append("/").Append(PageCount).Append("页 ")
        If CurrentPageIndex > 1 Then S.Append("<a href=""").Append(Url).Append("1"">首页</a> <a href=""").Append(Url).Append(CurrentPageIndex - 1).Append(""">上一页</a> ")
        ' The window starts B\2 pages before the current page, never below 1, and shows up to B
        ' numbers. Page 7 with B 5 shows pages 5 to 9, capped at PageCount.
        Dim First As Integer = Math.Max(1, CurrentPageIndex - B \ 2)
        For I As Integer = First To Math.Min(PageCount, First + B - 1)
            If I = CurrentPageIndex Then
                S.Append("<b>").Append(I).Append("</b> ")
            Else
                S.Append("<a href=""").Append(Url).Append(I).Append(""">").Append(I).Append("</a> ")
            End If
        Next
        ' Next and last links appear only before the final page.
        If CurrentPageIndex < PageCount Then S.Append("<a href=""").Append(Url).Append(CurrentPageIndex + 1).Append(""">下一页</a> <a href=""").Append(Url).Append(PageCount).Append(""">尾页</a>")
        Return S.ToString
    End Function

    '将域名转换为商铺ID
    Public Function DomainToComID() As Integer
        Return UserDomain.GetId(HttpContext.Current.Request.Url.Host)
    End Function

    '域名格式
    Public Function isdomain(ByVal Domain As String) As Boolean
        ' At least one dot is required, and the top level must be two or more letters. Each label
        ' starts and ends with a letter or digit, so "localhost" and "a-.com" fail.
        Return Regex.IsMatch(Domain & "", "^([a-z0-9]([a-z0-9-]*[a-z0-9])?\.)+[a-z]{2,}$", RegexOptions.IgnoreCase)
    End Function

    Public Function GetCookies(ByVal CookieName As String, ByVal Key As String) As String
        Dim Cookie As HttpCookie = HttpContext.Current.Request.Cookies(CookieName)
        If Cookie Is Nothing Then Return ""
        ' A missing cookie or key gives "". The value is URL-decoded.
        Return HttpContext.Current.Server.UrlDecode(Cookie(Key) & "")
    End Function

    '+++++++++++++++++++++++++++++文件与上传+++++++++++++++++++++++++++++
    '站点文件的实际路径,文件名大小写不同也能找到
    Private Function MapFile(ByVal RelativePath As String) As String
        Return FindPath(HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("WebPath") & RelativePath))
    End Function

    ''' <summary>
    ''' The walk climbs to the first ancestor that exists. On the way back down, each missing part
    ''' is swapped for an on-disk entry whose name differs only in case.
    ''' </summary>
    Private Function FindPath(ByVal FullPath As String) As String
        Dim Parent As String = Path.GetDirectoryName(FullPath)
        ' The recursion stops at the root, where GetDirectoryName gives Nothing, or at the first
        ' part that exists.
        If Parent Is Nothing OrElse File.Exists(FullPath) OrElse Directory.Exists(FullPath) Then Return FullPath
        Parent = FindPath(Parent)
        If Directory.Exists(Parent) Then
            For Each Entry As String In Directory.GetFileSystemEntries(Parent)
                If String.Compare(Path.GetFileName(Entry), Path.GetFileName(FullPath), True) = 0 Then Return Entry
            Next
        End If
        ' When no entry matches, the requested name is kept under the resolved parent, so
        ' WriteFile can still create it there.
        Return Path.Combine(Parent, Path.GetFileName(FullPath))
    End Function

    '读文件(GB2312),不存在时为""
    Public Function ReadFile(ByVal RelativePath As String) As String
        Dim FileName As String = MapFile(RelativePath)
        If Not File.Exists(FileName) Then Return ""
        Return File.ReadAllText(FileName, GB2312)
    End Function

    '写文件(GB2312)
    Public Sub WriteFile(ByVal RelativePath As String, ByVal Text As String)
        Dim FileName As String = MapFile(RelativePath)
        ' Missing folders are created first. An existing file is overwritten.
        Directory.CreateDirectory(Path.GetDirectoryName(FileName))
        File.WriteAllText(FileName, Text & "", GB2312)
    End Sub

    '随机编号:年月日时分秒加4位随机数
    Public Function GetRanNum() As String
        SyncLock Rand
            ' The number is a 14-digit timestamp followed by a value from 1000 to 9999, 18
            ' characters in all. Calls within the same second differ only in the random part.
            Return Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture) & Rand.Next(1000, 10000)
        End SyncLock
    End Function

    '内容中引用的、属于该编号的上传文件,逗号分隔
    Public Function ExtractionPic(ByVal RanNum As Object, ByVal Text As String) As String
        Dim Files As New StringBuilder
        ' An empty RanNum or Text gives "" without a query.
        If RanNum & "" = "" OrElse Text & "" = "" Then Return ""
        Dim Dt As DataTable = DbHelper.ExecuteDataset(CommandType.Text, "Select F_FileName From [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Where F_RanNum=@RanNum", SqlParam("@RanNum", RanNum & "")).Tables(0)
        For Each Row As DataRow In Dt.Rows
            ' File names are searched for in Text without regard to case. Each hit adds a leading
            ' comma, and Mid(…, 2) drops the first one, so ",a.jpg,b.jpg" becomes "a.jpg,b.jpg".
            If Row(0).ToString <> "" AndAlso InStr(1, Text, Row(0).ToString, CompareMethod.Text) > 0 Then Files.Append(",").Append(Row(0))
        Next
        Dt.Dispose()
        Return Mid(Files.ToString, 2)
    End Function

    '标记上传文件:NewFiles为使用中,OldFiles为未用(均以|分隔)
    Public Sub UpDateFile(ByVal NewFiles As String, Optional ByVal OldFiles As String = "")
        ' Old files are cleared before new ones are set, so a name in both lists ends up in use
        ' (F_DY=1).
        For Each F As String In Split(OldFiles & "", "|")
            If F <> "" Then DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_FileName=@FileName", SqlParam("@FileName", F))
        Next
        For Each F As String In Split(NewFiles & "", "|")
            If F <> "" Then DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=1 Where F_FileName=@FileName", SqlParam("@FileName", F))
        Next
    End Sub

    '该编号的上传文件中,Files(逗号分隔)所列为使用中,其余为未用
    Public Sub UpdateUp(ByVal Files As String, ByVal RanNum As String)
        ' All files of this number are reset to 0 before the listed ones are set to 1. Reversing
        ' the order would leave every file unused.
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum=@RanNum", SqlParam("@RanNum", RanNum & ""))
        For Each F As String In Split(Files & "", ",")
            If F <> "" Then DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=1 Where F_RanNum=@RanNum And F_FileName=@FileName", SqlParam("@RanNum", RanNum & ""), SqlParam("@FileName", F))
        Next
    End Sub

    '删除该编号的全部上传文件及记录
    Public Sub RanNumDelFile(ByVal RanNum As Object)
        Dim R As String = Trim(RanNum & "")
        ' Values shorter than 14 characters, the length of the timestamp part of GetRanNum, do
        ' nothing.
        If Len(R) < 14 Then Exit Sub
        Dim Dt As DataTable = DbHelper.ExecuteDataset(CommandType.Text, "Select F_FileName From [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Where F_RanNum=@RanNum", SqlParam("@RanNum", R)).Tables(0)
        For Each Row As DataRow In Dt.Rows
            Dim FileName As String = MapFile(Row(0).ToString)
            ' Disk files are deleted before the records. Missing files are skipped, and every
            ' record for the number is still removed.
            If Row(0).ToString <> "" AndAlso File.Exists(FileName) Then File.Delete(FileName)
        Next
        Dt.Dispose()
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Where F_RanNum=@RanNum", SqlParam("@RanNum", R))
    End Sub

    '+++++++++++++++++++++++++++++积分+++++++++++++++++++++++++++++
    '积分变动并记录:Type 0增加 1扣除
    Public Sub VirtualConsume(ByVal Type As Integer, ByVal Amount As Double, ByVal UserID As Integer, ByVal Cause As String)
        ' The sign of Amount is dropped and the value is rounded with banker's rounding, so 2.5
        ' gives 2. The direction comes only from Type: 0 adds and any other value subtracts.
        Dim V As Integer = CInt(Math.Abs(Amount))
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_Virtual=U_Virtual" & If(Type = 0, "+", "-") & "@Virtual Where U_ID=@UserID", SqlParam("@Virtual", V), SqlParam("@UserID", UserID))
        ' The log row stores the same rounded amount and Type, dated by the server's GetDate.
        DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "Consume] (C_UserID,C_Type,C_Virtual,C_Cause,C_Date) Values (@UserID,@Type,@Virtual,@Cause,GetDate())", SqlParam("@UserID", UserID), SqlParam("@Type", Type), SqlParam("@Virtual", V), SqlParam("@Cause", Cause & ""))
    End Sub
End Module
