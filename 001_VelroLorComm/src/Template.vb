Imports System.Xml
Imports VelroLor.Data
Imports VelroLor.Data.DbHelper
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Configuration

Public Class Template
    ''' <summary>
    ''' The label of the same lowercase name returns each of these context fields as it is.
    ''' LoadTemplate, ShowCity, InfoList, NewsList and the ad, link and help fallbacks also use CID,
    ''' TID and NID to pick cache nodes or path filters.
    ''' </summary>
    Public CID As Integer
    Public CPID As Integer
    Public CRootID As Integer
    Public TID As Integer
    Public TPID As Integer

    Public TRootID As Integer
    Public NID As Integer
    Public NPID As Integer
    Public NRootID As Integer
    Public IID As Integer
    Public IPID As Integer
    Public IRootID As Integer
    Public CName As String = ""
    Public TName As String = ""
    Public NName As String = ""
    Public IName As String = ""
    ''' <summary>
    ''' Paths are comma-wrapped id chains that begin with 0. They serve as LIKE prefixes and are
    ''' also split on commas. Splitting ",0,3,17," gives "", "0", "3", "17", "", so UBound is 4 and
    ''' the real ids sit at indexes 1 to 3.
    ''' </summary>
    Public CPath As String = ",0,"
    Public TPath As String = ",0,"
    Public NPath As String = ",0,"
    Public IPath As String = ",0,"

    ''' <summary>
    ''' SetVariable writes these and GetVariable reads them. Their values persist for the life of
    ''' the instance, so a label later in the template sees a value set by an earlier one.
    ''' </summary>
    Public Variable1 As String = ""
    Public Variable2 As String = ""
    Public Variable3 As String = ""
    ''' <summary>
    ''' This object is late-bound. ExecuteLabel calls its OtherLabel(Label, PClass) for any label
    ''' name it does not recognise, so it must expose that method.
    ''' </summary>
    Public OtherLabelObject As Object '自定义标签
    ''' <summary>
    ''' The automatic label increments these counters and showautomatic reads them. ShowTemplate
    ''' expands showautomatic inside a block label before running the block, which freezes the
    ''' current count into that block's text.
    ''' </summary>
    Public Automatic1 As Integer
    Public Automatic2 As Integer
    Public Automatic3 As Integer

    '+++++++++++++++++++++++++++++++加载模板+++++++++++++++++++++++++++++++
    Public Function LoadTemplate(ByVal PageName As String) As String
        ' The method picks a template folder and then reads the page file from
        ' Resource/Template/<folder>/. A city-specific folder is tried first and the default
        ' folder second. For category pages, the most specific category file found along the
        ' current path wins.
        Dim pk As Integer = 0
        Dim CategoryNode As XmlNode
        Dim tDoc As XmlDocument
        Dim CategoryKey As String
        Dim TemplateID As Integer
        Dim DefaultFolder As String
        Dim DefaultID As Integer
        Dim PathIndex As Integer = 0
        Dim comefrom As Boolean
        Dim TemplateStr, classtype As String
        Dim T As XmlNode
        Dim TidArr() As String
        Dim TemplateFolder As String
        Dim CityTemplateID As Integer = 0
        DefaultID = 0
        TemplateID = 0
        Dim CategoryID As Integer = 0
        TemplateFolder = ""
        DefaultFolder = ""
        classtype = ""
        comefrom = False
        TemplateStr = ""
        ' Lowercasing makes the Select Case below match and keeps the file names built from
        ' PageName in lowercase.
        PageName = LCase(PageName)
        Dim TD As XmlDocument = LoadCacheList("template")
        ' The loop climbs the city tree through c_pid, starting at CID. It stops at the first city
        ' whose c_indextemplate (for the index page) or c_template (for other pages) is above 0,
        ' or when the parent id reaches 0.
        If CID > 0 Then
            pk = CID
            tDoc = LoadCacheList("city")
            Do
                T = tDoc.DocumentElement.SelectSingleNode("city[@c_id='" & pk & "']")
                If PageName = "index" Then
                    If CInt(T.Attributes("c_indextemplate").Value) > 0 Then
                        CityTemplateID = CInt(T.Attributes("c_indextemplate").Value)
                        Exit Do
                    End If
                Else
                    If CInt(T.Attributes("c_template").Value) > 0 Then
                        CityTemplateID = Strint(T.Attributes("c_template").Value)
                        Exit Do
                    End If
                End If
                ' The attribute text is converted implicitly to Integer. A value of 0 marks the
                ' root and ends the Do loop.
                pk = T.Attributes("c_pid").Value
                T = Nothing
            Loop While pk <> 0
            tDoc = Nothing
            ' The city's template is accepted only if it exists with t_type 0. Otherwise
            ' TemplateFolder stays empty and the default template is used below.
            If CityTemplateID > 0 Then
                T = TD.DocumentElement.SelectSingleNode("template[@t_id='" & CityTemplateID & "' and @t_type='0']")
                If Not T Is Nothing Then
                    TemplateFolder = T.Attributes("t_folder").Value
                    TemplateID = T.Attributes("t_id").Value
                    T = Nothing
                End If
            End If
        End If
        ' The default template (t_default 1, t_type 0) supplies the fallback folder and id. When
        ' no default exists, ShowErr is called with a template error message.
        T = TD.DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='0']")
        If Not T Is Nothing Then
            DefaultFolder = T.Attributes("t_folder").Value
            DefaultID = T.Attributes("t_id").Value
            T = Nothing
        Else
            T = Nothing
            TD = Nothing
            ShowErr("模板错误")
        End If
        ' If no city template was found, the default folder and id become the primary choice. The
        ' retry loop below then runs only once.
        If TemplateFolder = "" Then
            TemplateFolder = DefaultFolder
            TemplateID = DefaultID
        End If
        ' newslist pages walk NPath and read the "newscategory" cache. All other pages walk TPath
        ' and read "category", because classtype stays empty.
        If PageName = "newslist" Then
            CategoryID = NID
            classtype = "news"
            TidArr = Split(NPath, ",")
        Else
            CategoryID = TID
            TidArr = Split(TPath, ",")
        End If
        TD = Nothing
        ' The templatedata cache maps a template, page and parent category to a default sibling
        ' category whose file can be shared.
        TD = LoadCacheList("templatedata")
        tDoc = LoadCacheList(classtype & "category")
        ' This loop runs at most twice. The first pass uses the chosen folder. If nothing usable
        ' is found there, TemplateFolder switches to DefaultFolder and the second pass exits
        ' through the first test below.
        Do
            Select Case PageName
                Case "infoadd", "infolist", "admin_infoedit", "userinfoedit", "info", "newslist"
                    If CategoryID > 0 Then
                        CategoryKey = "0"
                        CategoryNode = tDoc.DocumentElement.SelectSingleNode(classtype & "category[@t_id='" & CategoryID & "']")
                        ' The walk starts at the deepest id in the path. For TPath ",0,5,12,"
                        ' (UBound 4) it tries pagename_12.HTML, then _5, then _0, and stops at the
                        ' first non-empty file.
                        PathIndex = UBound(TidArr) - 1
                        For PathIndex = PathIndex To 1 Step -1
                            CategoryKey = TidArr(PathIndex)
                            TemplateStr = ReadFile("Resource/Template/" & TemplateFolder & "/" & PageName & "_" & TidArr(PathIndex) & ".HTML")
                            ' A file that is empty or contains only the ∮ character counts as
                            ' missing.
                            If Replace(TemplateStr, "∮", "") = "" Then
                                ' When a category has no own file, the code looks up the
                                ' templatedata row with d_default 1 for the parent id at PathIndex
                                ' - 1 and reads that row's d_categoryid file instead.
                                T = TD.DocumentElement.SelectSingleNode("templatedata[@d_tid='" & TemplateID & "'][@d_pagename='" & PageName & "'][@d_categorypid='" & TidArr(PathIndex - 1) & "'][@d_default='1']")
                                If Not T Is Nothing Then
                                    CategoryKey = T.Attributes("d_categoryid").Value
                                    TemplateStr = ReadFile("Resource/Template/" & TemplateFolder & "/" & PageName & "_" & CategoryKey & ".HTML")
                                    T = Nothing
                                    ' comefrom is set only when a real file was found. The outer
                                    ' loop then stops even if the folder is not the default one.
                                    If Replace(TemplateStr, "∮", "") <> "" Then
                                        comefrom = True
                                        Exit For
                                    End If
                                End If
                            Else
                                comefrom = True
                                Exit For
                            End If
                        Next
                    Else
                        ' A category page with no category id reads the shared pagename_0.HTML.
                        TemplateStr = ReadFile("Resource/Template/" & TemplateFolder & "/" & PageName & "_0.HTML")
                    End If
                Case Else
                    TemplateStr = ReadFile("Resource/Template/" & TemplateFolder & "/" & PageName & ".HTML")
            End Select
            ' The loop ends when the default folder was used, a category file was found, or the
            ' plain page file has content. Otherwise it retries once in the default folder.
            If TemplateFolder = DefaultFolder Then
                Exit Do
            ElseIf comefrom Then
                Exit Do
            ElseIf Replace(TemplateStr, "∮", "") <> "" Then
                Exit Do
            End If
            ' On the retry, TemplateID keeps the first template's id, so the templatedata lookups
            ' on the second pass still use that id.
            TemplateFolder = DefaultFolder
        Loop
        TidArr = Nothing
        tDoc = Nothing
        TD = Nothing
        ' The result can be empty. ShowTemplate treats an empty result as a missing template.
        Return TemplateStr
    End Function
    '+++++++++++++++++++++++++++++++执行标签+++++++++++++++++++++++++++++++
    Public Function ExecuteLabel(ByVal Label As String) As String
        ' The method turns one label body (without its braces) into output text. Labels that only
        ' change state, such as automatic and setvariable, leave CClass empty, so the label is
        ' replaced by nothing.
        If Label = "" Then Return ""
        Dim PClass As String = ""
        Dim CClass As String
        Dim LabelText As String
        ' A "my_" label must be registered in the label cache under its lowercase name. Its
        ' content comes from Resource/Label/<Label>.tpl, using the name as written. StartsWith is
        ' case-sensitive here.
        If Label.StartsWith("my_") Then
            Dim FX As XmlNode = LoadCacheList("label").DocumentElement.SelectSingleNode("label[@l_name='" & LCase(Label) & "']")
            If FX Is Nothing Then
                Return "自定义标签" & Chr(-24144) & Label & Chr(-24143) & "不存在。"
            Else
                FX = Nothing
                Return ReadFile("Resource/Label/" & Label & ".tpl")
            End If
        End If
        ' Text after the first "(" with its last character dropped becomes PClass, and the text
        ' before it becomes the label name. For "infolist(0,0,10,0,id|title,-1,x)", Label is
        ' "infolist" and PClass is "0,0,10,0,id|title,-1,x".
        Dim FW As Integer = InStr(Label, "(")
        If FW > 0 Then
            PClass = Mid(Label, FW + 1)
            PClass = Left(PClass, Len(PClass) - 1)
            Label = Left(Label, FW - 1)
        End If
        CClass = ""
        Select Case LCase(Label)
            Case "iptocid"
                Return IPtoCID(PClass)
            Case "getcookies"
                PClass = LCase(PClass)
                ' Only these three cookie names return a value. Any other name falls through the
                ' Select and yields an empty string.
                If PClass = "username" Or PClass = "loginip" Or PClass = "logindate" Then
                    Return Convert.ToString(GetCookies(ConfigurationManager.AppSettings("CacheName"), PClass))
                End If
            Case "showcity" '地区读取"
                Return ShowCity(PClass)
            Case "showcategory" '分类读取"
                Return ShowCategory(PClass)
            Case "showhelpcategory"
                Return ShowHelpCategory(PClass)
            Case "infocount" '信息数目"
                Return InfoCount(PClass)
            Case "infolist" '信息列表"
                Return InfoList(PClass)
            Case "newslist" '新闻列表
                Return NewsList(PClass)
            Case "webad" '网站广告"
                Return WebAd(PClass)
            Case "getverify" '验证码"
                Return GetVerify()
            Case "domain" '获取域名"
                Return ConfigurationManager.AppSettings("Domain")
            Case "webpath" '获取路径"
                Return ConfigurationManager.AppSettings("WebPath")
            Case "pagelink" '分页链接"
                Return PageLink(PClass)
            Case "formaturl" '格式化地址"
                Return FormatUrl(PClass)
            Case "g" '获取GET参数
                Return GetQueryValue(PClass)
            Case "userfacelist" '头像列表
                Return UserFaceList(PClass)
            Case "if" '判断语句"
                Return Judge(PClass)
            Case "ipsource" 'IP地址"
                Return IpSource(PClass)
            Case "showoptions" '扩展字段选项"
                Return ShowOptions(PClass)
            Case "getoptions" '获取选项"
                Return GetOptions(PClass)
            Case "weblink" '友情链接"
                Return WebLink(PClass)
            Case "showautomatic" '自动标识"
                Return ShowAutomatic(PClass)
            ' Automatic and SetVariable return nothing. The label therefore vanishes from the page
            ' while changing counters or variables read by later labels.
            Case "automatic" '标识自增"
                Call Automatic(PClass)
            Case "setvariable" '设置变量"
                Call SetVariable(PClass)
            Case "getvariable" '读取变量"
                Return GetVariable(PClass)
            Case "common" '通用标签"
                Return Common(PClass)
            Case "helpinfolist" '帮助列表
                Return HelpInfoList(PClass)
            Case "weblist" 'WEB类信息列表
                Return WebList(PClass)
            Case "formatdatetime"
                ' The argument is "value,format". The part before the first comma must pass
                ' IsDate. The number after it is passed to FormatDateTime as a DateFormat value,
                ' where 1 is the long date form.
                If PClass = "" Then Return ""
                FW = InStr(PClass, ",")
                If FW = 0 Then Return ""
                LabelText = Left(PClass, FW - 1)
                FW = Strint(Mid(PClass, FW + 1))
                If Not IsDate(LabelText) Then Return ""
                Return FormatDateTime(CDate(LabelText), FW)
            Case "cutstr", "left"
                ' The argument is "length,text". The split is at the first comma, so the text
                ' itself may contain commas. "left" strips HTML through Ghtml and then takes Left;
                ' "cutstr" hands the text to CutStr.
                If PClass = "" Then Return ""
                FW = InStr(PClass, ",")
                If FW = 0 Then Return ""
                LabelText = Mid(PClass, FW + 1)
                FW = Strint(Left(PClass, FW - 1))
                If Label = "left" Then
                    Return Left(Ghtml(LabelText), FW)
                Else
                    Return CutStr(LabelText, FW)
                End If
            '+++++++++++++++++++++++++++++其他标签++++++++++++++++++++++++++++++
            Case "cid"
                Return CID
            Case "cpath"
                Return CPath
            Case "cpid"
                Return CPID
            Case "crootid"
                Return CRootID
            Case "tid"
                Return TID
            Case "tpath"
                Return TPath
            Case "tpid"
                Return TPID
            Case "trootid"
                Return TRootID
            Case "nid"
                Return NID
            Case "npath"
                Return NPath
            Case "npid"
                Return NPID
            Case "nrootid"
                Return NRootID
            Case "cname"
                Return CName
            Case "tname"
                Return TName
            Case "nname"
                Return NName
            Case "iid"
                Return IID
            Case "ipath"
                Return IPath
            Case "ipid"
                Return IPID
            Case "irootid"
                Return IRootID
            Case "iname"
                Return IName
            Case "getip"
                Return getIP()
            Case "getcache"
                ' getcache takes "name,index". It returns one element of the cached array named by
                ' the first part and goes through CClass to the final Return.
                Dim T() As String = Split(PClass, ",")
                CClass = GetCache(T(0))(Strint(T(1)))
                T = Nothing
            Case "getwebcache"
                ' The keys webname through webadd map to indexes 0 to 9 of GetWebCache(CID). An
                ' unknown key falls through and returns an empty string.
                Select Case PClass
                    Case "webname"
                        Return GetWebCache(CID)(0)
                    Case "webtitle"
                        Return GetWebCache(CID)(1)
                    Case "webdescription"
                        Return GetWebCache(CID)(2)
                    Case "webkey"
                        Return GetWebCache(CID)(3)
                    Case "weblogo"
                        Return GetWebCache(CID)(4)
                    Case "webicp"
                        Return GetWebCache(CID)(5)
                    Case "webemail"
                        Return GetWebCache(CID)(6)
                    Case "webtel"
                        Return GetWebCache(CID)(7)
                    Case "webqq"
                        Return GetWebCache(CID)(8)
                    Case "webadd"
                        Return GetWebCache(CID)(9)
                    ' With CID 0, weblink builds the site root from the Domain and WebPath
                    ' settings. Otherwise it has ShowCity (mode 0, id CID) render only
                    ' "{@pageurl@}" and passes the result through PageLink.
                    Case "weblink"
                        If CID = 0 Then
                            Return "http://" & ConfigurationManager.AppSettings("Domain") & ConfigurationManager.AppSettings("WebPath")
                        Else
                            Return PageLink(ShowCity("0," & CID & ",,,{@pageurl@}"))
                        End If
                End Select
            Case "tableprefix"
                Return ConfigurationManager.AppSettings("TablePrefix")
            Case "exesql"
                Return ExeSql(PClass)
            Case "exepage"
                Return ExePage(PClass)
                '    +++++++++++++++++++++++++++++行业类++++++++++++++++++++++++++++++
            Case "showindustry"
                Return ShowIndustry(PClass)
            Case "showcommentsprojectstr"
                Return ShowCommentsProjectStr(PClass)
                '+++++++++++++++++++++++++++++会员标签++++++++++++++++++++++++++++++
            Case "comlist"
                Return ComList(PClass)
            Case "formatcomurl"
                Return FormatComUrl(PClass)
            Case "comid"
                Return ComInfo.ComID
            Case "getcominfo"
                ' getcominfo reads column "u_" + PClass from the first row of ComInfo.ComInfoDt. A
                ' missing column returns a message naming the field instead of failing.
                If ComInfo.ComInfoDt.Columns.Contains("u_" & PClass) Then
                    Return ComInfo.ComInfoDt.Rows(0)("u_" & PClass).ToString
                Else
                    Return "未找到会员字段" & Chr(-24144) & PClass & Chr(-24143)
                End If
            Case "comtemplatefolder"
                Return ComInfo.TemplateFolder
            Case "showcomcategory"
                Return ComInfo.ShowComCategory(PClass)
            Case "companyproductlist"
                Return ComInfo.CompanyProductList(PClass)
            Case "companynewslist"
                Return ComInfo.CompanyNewsList(PClass)
            Case "companyonline"
                Return ComInfo.CompanyOnline(PClass)
            Case "showcommentsproject"
                Return ComInfo.ShowCommentsProject(PClass)
            Case "companyaboutlist"
                Return ComInfo.CompanyAboutList(PClass)
            Case "companyad"
                Return ComInfo.CompanyAd(PClass)
            Case Else
                ' Unknown labels go to OtherLabelObject when one is set. Otherwise they render as
                ' red text naming the invalid label, which keeps the mistake visible on the page.
                If OtherLabelObject Is Nothing Then
                    CClass = "<font color=red>标签" & Label & "无效</font>"
                Else
                    CClass = OtherLabelObject.OtherLabel(Label, PClass)
                End If
        End Select

        ' Only branches that do not Return reach this line: getcache, the fallback branch, and the
        ' fall-through cases, which return "".
        Return CClass
    End Function
    '+++++++++++++++++++++++++++++显示模板++++++++++++++++++++++++++++++
    Public Function ShowTemplate(ByVal Page As String, Optional ByVal Str As String = "") As String
        ' Rendering is one pass per label. Each trip through Lab2 expands either one kind of
        ' {#...#} label or the leftmost {$...$} label, and then starts again from the top of body.
        ' Output that contains labels is therefore expanded too. Lab1 runs once no "{$" remains.
        Dim I, L1, L2, T1, T2 As Integer
        Dim C, L As String
        Dim RE As Match
        Dim RC As MatchCollection
        Dim V1 As Integer
        Dim CV As String
        Dim LL1 As Integer
        Dim body As String = ""
        CV = ""
        ' With a page name the template file is loaded. Otherwise the given Str is rendered, which
        ' is how Judge expands its operands.
        If Page <> "" Then
            body = LoadTemplate(Page)
            If body = "" Then
                ShowErr(Page & "模板文件丢失！")
                GoTo Lab_End
            End If
        Else
            body = Str
        End If
' Each trip through this label resumes scanning body from its start, because earlier replacements
' shift every position.
Lab2:
        ' {#...#} labels without inner braces are handled first. Replace swaps every identical
        ' occurrence in one step. Mid(…,3,Len-4) strips "{#" and "#}".
        RE = Regex.Match(body, "{\#[^{}]+\#}", RegexOptions.IgnoreCase)
        If RE.Success Then
            body = Replace(body, RE.Value, ExecuteLabel(Mid(RE.Value, 3, Len(RE.Value) - 4)))
        Else
            ' This branch handles {#...#} labels that contain braces. It takes the text up to the
            ' next "#}". If no "{#" is nested inside, that label is replaced, and scanning
            ' restarts at the first remaining "{#".
            I = InStr(body, "{#")
            If I > 0 Then
                Do While True
                    L2 = InStr(I, body, "#}")
                    If L2 = 0 Then Exit Do
                    C = Mid(body, I + 2, L2 - I - 2)
                    L1 = InStr(C, "{#")
                    If L1 > 0 Then
                        I = L1
                    Else
                        ' Every identical occurrence of this {#...#} label is replaced at once.
                        body = Replace(body, "{#" & C & "#}", ExecuteLabel(C))
                        I = InStr(body, "{#")
                        If I = 0 Then Exit Do
                    End If
                Loop
            End If
            '查找一脚标签标志位置
            I = InStr(body, "{$")
            ' Block labels are processed leftmost first, one per pass. Without any "{$", or
            ' without a closing "$}", processing jumps to the final automatic pass.
            If I = 0 Then
                GoTo Lab1
            End If
            '查找一脚标签关闭符位置
            L2 = InStr(I, body, "$}")
            ' L2 points at the "$" of the first "$}" after the opener. C is the label body between
            ' "{$" and "$}".
            If L2 = 0 Then GoTo Lab1
            '循环内容
            C = Mid(body, I + 2, L2 - I - 2)
            '检验嵌套标签关闭符
            L1 = InStr(C, "{$")
            ' Each "{$" inside the body needs one more "$}", so the close position moves forward
            ' until the openers are used up. For "{$if(a,{$g(x)$},b)$}", the first "$}" closes g,
            ' so L2 moves to the next one. Running out of "$}" shows the body through ShowErr and
            ' ends the response.
            Do While L1 > 0
                L2 = InStr(L2 + 2, body, "$}")
                If L2 = 0 Then
                    ShowErr(C)
                    HttpContext.Current.Response.End()
                End If
                C = Mid(body, I + 2, L2 - I - 2)
                L1 = InStr(L1 + 2, C, "{$")
            Loop
            CV = C
            ' Any {$showautomatic(n)$} inside the body is expanded before the outer label runs.
            ' This captures each counter's value at this point rather than after later automatic
            ' labels. Each match is replaced at its first occurrence in CV.
            RC = Regex.Matches(CV, "\{\$showautomatic\((\d+)\)\$\}", RegexOptions.IgnoreCase)
            If RC.Count > 0 Then
                For Each RE In RC
                    L1 = InStr(CV, RE.Value)
                    CV = Left(CV, L1 - 1) & ExecuteLabel(Mid(RE.Value, 3, Len(RE.Value) - 4)) & Mid(CV, L1 + Len(RE.Value))
                Next
            End If
            RC = Nothing
            ' The rewritten body is spliced back after the "{$" (Left(body, I + 1) keeps it). L2
            ' is then shifted by the change in length: if C was 30 characters and CV is 26, L2
            ' moves 4 to the left.
            If CV <> C Then
                body = Left(body, I + 1) & CV & Mid(body, L2)
                L2 = L2 - (Len(C) - Len(CV))
                C = CV
            End If
            ' A body ending in "/" is an opening tag of the form {$name(args)/$}…{$/name$}. The
            ' text up to the matching closing tag is passed to the label as one extra argument.
            If C.EndsWith("/") Then 'function
                C = Left(C, Len(C) - 1)
                ' LL1 is the position of the last character of the matching "{$/name$}". L is the
                ' length of the label name, taken as the text before "(" in C.
                LL1 = GetNestedLabel(body)
                L = InStr(C, "(") - 1
                If L = -1 Then L = Len(C)
                ' The closing tag is L + 5 characters long. The inner text therefore runs from L2
                ' + 2 for LL1 - L2 - L - 6 characters. With name "infolist" (L 8), L2 at 20 and
                ' LL1 at 113, it covers positions 22 to 100, which is 79 characters.
                Dim A() As String = FilterNestedLabel(Mid(body, L2 + 2, LL1 - L2 - L - 6))
                CV = A(0)
                ' The inner text is joined to the existing argument list using the list's own
                ' separator. "x(a|b)" becomes "x(a|b|content)". "x(1,2|3)" has its comma before
                ' the pipe, so it becomes "x(1,2|3,content)".
                If InStr(C, "(") > 0 Then
                    T1 = InStr(C, "|")
                    T2 = InStr(C, ",")
                    If T1 > 0 Then
                        If T2 = 0 OrElse T2 > T1 Then
                            CV = "|" & CV
                        Else
                            CV = "," & CV
                        End If
                    Else
                        CV = "," & CV
                    End If
                    C = Left(C, Len(C) - 1) & CV & ")"
                Else
                    ' A paired label without parentheses gets the inner text as its only argument.
                    C = C & "(" & CV & ")"
                End If
                ' Nested paired labels were replaced by {$Array(n)$} placeholders in the argument.
                ' After the label runs, each placeholder in its output is swapped back for the
                ' saved raw text, which later passes then expand.
                CV = ExecuteLabel(C)
                For V1 = 1 To UBound(A)
                    CV = Replace(CV, "{$Array(" & V1 & ")$}", A(V1))
                Next
                A = Nothing
                If Page <> "" Then
                    ' The whole span from the opener through the closing tag is replaced.
                    ' Mid(body, LL1 + 1) continues after the closing tag.
                    body = Left(body, I - 1) & CV & Mid(body, LL1 + 1)
                Else
                    body = Left(body, I - 1) & CV & Mid(body, LL1 + 1)
                End If
            Else
                If Page <> "" Then
                    ' A simple {$...$} label is replaced at its own position only, unlike the
                    ' {#...#} form, which replaces every copy.
                    body = Left(body, I - 1) & ExecuteLabel(C) & Mid(body, L2 + 2)
                Else
                    body = Left(body, I - 1) & ExecuteLabel(C) & Mid(body, L2 + 2)
                End If
            End If
        End If
        ' The loop has no pass limit. It ends only when the jumps to Lab1 above find no block
        ' label left.
        GoTo Lab2
Lab1:
        ' Bare {automatic(n)} and {showautomatic(n)} labels, with a single digit, run in match
        ' order once the block labels are done. Each replaces only the first occurrence of its
        ' text.
        RC = Regex.Matches(body, "{(automatic|showautomatic)\(\d\)}", RegexOptions.IgnoreCase)
        If RC.Count > 0 Then
            For Each RE In RC
                I = InStr(body, RE.Value)
                body = Left(body, I - 1) & ExecuteLabel(Mid(RE.Value, 2, Len(RE.Value) - 2)) & Mid(body, I + Len(RE.Value))
            Next
        End If
        RC = Nothing
        ' When cached webset entry 43 equals "1", the finished body passes through ArchiveHtml
        ' before being returned.
        If GetCache("webset")(43) = "1" Then
            CV = ArchiveHtml(body)
        Else
            CV = body
        End If
Lab_End:
        ' When the template is missing, the jump lands here with CV still empty.
        Return CV
    End Function
    '+++++++++++++++++++++++++++++筛选嵌套标签数组+++++++++++++++++++++++++++++
    Public Function FilterNestedLabel(ByVal Str As String) As Array
        ' The method returns an array. Element 0 is the input text with the inner text of each
        ' top-level paired label replaced by {$Array(i)$}. Element i holds that inner text.
        ' ShowTemplate uses this so an outer label receives nested paired labels unexpanded.
        Dim A() As String
        Dim rArray As Array
        Dim I, L1, L2 As Integer
        Dim S As Integer
        Dim LStr As String
        L2 = InStr(Str, "/$}")
        ' Text with no "/$}" comes back as a one-element array holding the input unchanged.
        If L2 = 0 Then
            Dim A1(0) As String
            A1(0) = Str
            FilterNestedLabel = A1
            Exit Function
        End If
        ' The split only sizes the array: one slot per "/$}" plus one. The slots are then cleared
        ' before being filled.
        A = Split(Str, "/$}")
        For I = 0 To UBound(A)
            A(I) = ""
        Next
        ' Each pass handles the first paired label remaining in Str. L1 is the end of its closing
        ' tag. S is where that closing tag starts, found as the last "{$" before L1.
        For I = 1 To UBound(A)
            L1 = GetNestedLabel(Str)
            LStr = Left(Str, L1)
            S = InStrRev(LStr, "{$")
            ' The inner text runs from just after "/$}" (L2 is the "/") to just before the closing
            ' tag. For "a{$x/$}b{$/x$}c", L2 is 5, S is 9 and A(1) is "b".
            A(I) = Mid(LStr, L2 + 3, S - 3 - L2)
            ' Element 0 keeps the opening tag, adds the placeholder, then keeps the closing tag.
            ' In the example this gives "a{$x/$}{$Array(1)$}{$/x$}", and the trailing "c" is
            ' appended when no "/$}" remains.
            A(0) = A(0) & Left(LStr, L2 + 2) & "{$Array(" & I & ")$}" & Mid(LStr, S)
            ' Str advances past the closing tag. Openers nested inside an inner text are skipped
            ' along with it, which is why the loop can end before using all the slots.
            Str = Mid(Str, L1 + 1)
            L2 = InStr(Str, "/$}")
            If L2 = 0 Then
                A(0) = A(0) & Str
                Exit For
            End If
        Next
        rArray = A
        A = Nothing
        Return rArray
    End Function
    '+++++++++++++++++++++++++++++取嵌套标签数++++++++++++++++++++++++++++++
    Public Function GetNestedLabel(ByVal body As String) As Integer
        ' The method finds the first paired opener "{$name…/$}" and returns the position of the
        ' last character of its matching "{$/name$}". Same-name openers that appear before the
        ' first closing tag are counted, and one closing tag is skipped for each extra opener.
        Dim I, L As Integer
        Dim LabelStr, NFunc As String
        Dim T, N, LStr As Integer
        I = InStr(body, "/$}")
        LStr = InStrRev(Left(body, I), "{$")
        If LStr > I Then
            ShowErr("嵌套错误！")
            HttpContext.Current.Response.End()
        End If
        ' The name is the opener's body up to "(", or the whole body when there are no
        ' parentheses.
        LabelStr = Mid(body, LStr + 2, I - LStr - 2)
        L = InStr(LabelStr, "(")
        If L = 0 Then
            NFunc = LabelStr
        Else
            NFunc = Left(LabelStr, L - 1)
        End If
        T = Len(NFunc)
        ' A missing closing tag is reported through ShowErr with the opener text, and the response
        ' is ended.
        L = InStr(LStr, body, "{$/" & NFunc & "$}")
        If L = 0 Then
            ShowErr("{$" & LabelStr & "/$}嵌套错误！")
            HttpContext.Current.Response.End()
        End If
        ' N counts the same-name paired openers before the first closing tag, including this one.
        ' Two nested {$if…/$} openers therefore need the second {$/if$}.
        N = Regex.Matches(Left(body, L - 1), "{\$" & NFunc & "[^$]*/\$}", RegexOptions.IgnoreCase).Count
        ' Each extra opener moves L to the next closing tag. The search starts past the current
        ' tag, whose length is T + 5.
        For I = 2 To N
            L = InStr(L + T + 5, body, "{$/" & NFunc & "$}")
            If L = 0 Then
                ShowErr("{$" & LabelStr & "/$}嵌套错误(缺少{$/" & NFunc & "$})！")
                HttpContext.Current.Response.End()
            End If
        Next
        ' The closing tag "{$/" + name + "$}" spans L to L + T + 4. For "if" (T 2) found at 50,
        ' the method returns 56.
        GetNestedLabel = L + T + 4
    End Function
    '+++++++++++++++++++++++++++++判断语句++++++++++++++++++++++++++++++
    Public Function Judge(ByVal Argument) As Object
        ' The method handles if(a,b,content). It returns the part of content before the top-level
        ' {$else$} when a equals b, and the part after it otherwise. Without an else, it returns
        ' content on a match and "" otherwise.
        Dim sArr() As String
        Dim C As Object
        Dim S As Integer
        C = ""
        ' The code reads indexes 0 to 2 of the split result: the two operands and the content.
        sArr = SplitArgument(Argument, 2)
        ' Empty content yields "" at once, whatever the operands.
        If sArr(2) = "" Then
            sArr = Nothing
            Judge = ""
            Exit Function
        End If
        Regex.Replace(sArr(2), "{$(if\()+", "{$if(", RegexOptions.IgnoreCase)
        Regex.Replace(sArr(2), "(\{\$\/if\$\})+", "{$/if$}", RegexOptions.IgnoreCase)
        Regex.Replace(sArr(2), "(\{\$else\$\})+", "{$else$}", RegexOptions.IgnoreCase)
        ' Operands that contain "{" are rendered through ShowTemplate first, so a label such as
        ' {$g(x)$} is compared by its value. Plain operands are compared as literal text.
        If InStr(sArr(0), "{") <> 0 Then sArr(0) = ShowTemplate("", sArr(0))
        If InStr(sArr(1), "{") <> 0 Then sArr(1) = ShowTemplate("", sArr(1))
        ' With no else anywhere in the content, the result is the whole content when the operands
        ' are equal, and the empty C when they are not.
        If InStr(sArr(2), "{$else$}") = 0 Then
            If sArr(0) = sArr(1) Then
                C = sArr(2)
                sArr = Nothing
                GoTo Lab_End
            Else
                GoTo Lab_Error
            End If
        End If
        Dim I As Integer
        I = 0
Lab_001:
        If I = 0 Then
            S = InStr(sArr(2), "{$if(")
        Else
            S = InStr(I, sArr(2), "{$if(")
        End If
        If S = 0 Then GoTo Lab_002
        I = S
        ' The if opener's closing "$}" is found the same way ShowTemplate does it: each "{$"
        ' inside the opener moves the end to the next "$}". For example, "{$if({$g(a)$},1)$}" ends
        ' at the second "$}".
        S = InStr(I, sArr(2), "$}")
        If S = 0 Then
            sArr = Nothing
            Judge = Chr(-24144) & "if" & Chr(-24143) & "标签嵌套错误！"
            Exit Function
        End If
        Dim K As String = Mid(sArr(2), I + 2, S - I - 2)
        Dim J As Integer = InStr(K, "{$")
        Do Until J <= 0
            S = InStr(S + 2, sArr(2), "$}")
            K = Mid(sArr(2), I + 2, S - I - 2)
            J = InStr(J + 2, K, "{$")
        Loop
        I = S
        ' An opener ending in "/" is the paired form, so the search moves on to its "{$/if$}".
        If Mid(sArr(2), I - 1, 1) = "/" Then
            S = InStr(I, sArr(2), "{$/if$}")
            If S = 0 Then
                sArr = Nothing
                Judge = Chr(-24144) & "if" & Chr(-24143) & "标签嵌套错误！"
                Exit Function
            End If
            I = S
        End If
        If InStr(S + 2, sArr(2), "{$else$}") = 0 Then
            I = 0
            GoTo Lab_002
        End If
        ' The next else is the top-level split point when no further if comes before it. Otherwise
        ' the loop continues with the next nested if.
        If InStr(S + 2, sArr(2), "{$if") = 0 Then
            I = InStr(S + 2, sArr(2), "{$else$}")
            GoTo Lab_002
        Else
            If InStr(S + 2, sArr(2), "{$if") > InStr(S + 2, sArr(2), "{$else$}") Then
                I = InStr(S + 2, sArr(2), "{$else$}")
                GoTo Lab_002
            End If
        End If
        GoTo Lab_001
Lab_002:
        If I < 1 Then
            I = InStr(sArr(2), "{$else$}")
        Else
            I = InStr(I, sArr(2), "{$else$}")
        End If
        If I = 0 Then
            If sArr(0) = sArr(1) Then C = sArr(2)
        Else
            ' On a match, the text before the else is kept. Otherwise the text after it is kept,
            ' and I + 8 skips the 8-character "{$else$}". For "A{$else$}B" with equal operands the
            ' result is "A", otherwise "B".
            If sArr(0) = sArr(1) Then
                C = Left(sArr(2), I - 1)
            Else
                C = Mid(sArr(2), I + 8)
            End If
        End If
Lab_Error:
        sArr = Nothing
Lab_End:
        Judge = C
        Exit Function
    End Function
    '+++++++++++++++++++++++++++++获取GET参数++++++++++++++++++++++++++++++
    Public Function GetQueryValue(ByVal Argument As String) As String
        ' The argument is "name,mode". The query-string value is URL-decoded. Mode 1 or 2 passes
        ' it through ReplaceTitle; any other mode returns Strint of it as text. A missing
        ' parameter is treated as "".
        Dim sArr() As String
        Dim t As String = ""
        Dim L As String = ""
        sArr = Split(Argument, ",")
        If Not IsNothing(HttpContext.Current.Request.QueryString(sArr(0))) Then
            L = HttpContext.Current.Server.UrlDecode(HttpContext.Current.Request.QueryString(sArr(0)))
        End If
        Select Case Strint(sArr(1))
            Case 1, 2
                t = ReplaceTitle(L)
            Case Else
                t = Strint(L)
        End Select
        sArr = Nothing
        Return t
    End Function

    '+++++++++++++++++++++++++++++设置变量++++++++++++++++++++++++++++++
    Public Sub SetVariable(ByVal Argument)
        ' The argument is "n,value". "3" and "2" pick Variable3 and Variable2, and any other n
        ' writes Variable1.
        Dim sArr() As String
        sArr = SplitArgument(Argument, 1)
        Select Case sArr(0)
            Case "3"
                Variable3 = sArr(1)
            Case "2"
                Variable2 = sArr(1)
            Case Else
                Variable1 = sArr(1)
        End Select

        sArr = Nothing
    End Sub
    '+++++++++++++++++++++++++++++读取变量++++++++++++++++++++++++++++++
    Public Function GetVariable(ByVal s)
        ' This uses the same mapping as SetVariable: anything other than "3" or "2" reads
        ' Variable1. The return type is untyped Object.
        Select Case s
            Case "3"
                GetVariable = Variable3
            Case "2"
                GetVariable = Variable2
            Case Else
                GetVariable = Variable1
        End Select
    End Function
    '+++++++++++++++++++++++++++++自动标识++++++++++++++++++++++++++++++
    Public Sub Automatic(ByVal S As String)
        ' The string is compared against the Integer cases, so "3" and "2" pick their counters and
        ' anything else increments Automatic1.
        Select Case S
            Case 3
                Automatic3 += 1
            Case 2
                Automatic2 += 1
            Case Else
                Automatic1 += 1
        End Select
    End Sub
    Public Function ShowAutomatic(ByVal s As String) As String
        ' Strint maps any value other than 3 or 2 to Automatic1. The Integer counter is returned
        ' as text.
        Select Case Strint(s)
            Case 3
                Return Automatic3
            Case 2
                Return Automatic2
            Case Else
                Return Automatic1
        End Select
    End Function
        '+++++++++++++++++++++++++++++地区读取++++++++++++++++++++++++++++++
    Public Function ShowCity(ByVal Argument As String) As String
        ' The method renders cities from the city cache, using only nodes with c_mark 1. Its
        ' arguments are mode, city id, count or level, filter, and row template. Each chosen node
        ' goes through ReplaceShowCity.
        Dim sArr() As String
        Dim sCity As String = ""
        Dim tArr() As String = GetCache("webset")
        Dim SBShowCity As New StringBuilder
        sArr = SplitArgument(Argument, 4 )
        Dim Str As String
        Dim iI As Integer
        Dim iJ As Integer
        Dim iK As Integer
        Dim iH As Integer
        Dim CDoc As XmlDocument
        Dim CNode As XmlNode
        Dim CList As XmlNodeList
        Dim CArr() As String
        ' A "my_" template is loaded through LoadLabel. Either way, an empty template returns an
        ' error naming the argument.
        If Trim(sArr(4 )).StartsWith("my_") Then
           Str= LoadLabel(sArr(4 ))
        Else
            Str = sArr(4 )
        End If
        If Str = "" Then
            ShowCity = Chr(-24144) & sArr(4 ) & Chr(-24143) & "标签不存在或非法!"
            Exit Function
        End If
        CDoc = LoadCacheList("city")
        ' Mode 1 lists the children of the id. Mode 3 lists its descendants, and only when a
        ' filter is given.
        If sArr(0 ) = "1" Or sArr(0 ) = "3" Then
            iI = 0
            ' In mode 3, an empty filter returns "". An id above 0 selects nodes whose c_path
            ' contains ",id," while excluding the node itself.
            If sArr(0 ) = "3" Then
                If sArr(3 ) = "" Then
                    sArr = Nothing
                    CDoc = Nothing
                    ShowCity = ""
                    Exit Function
                Else
                    If Strint(sArr(1 )) > "0" Then sCity = "[@c_id!='" & sArr(1 ) & "'][contains(@c_path,',"& sArr(1 ) & ",')]"
                End If
            Else
                ' Mode 1 matches c_pid exactly against the id text.
                sCity = "[@c_pid='" & sArr(1 ) & "']"
            End If
            ' A filter of "1" keeps hot cities (c_hot 1). Any other non-empty filter is lowercased
            ' and matched against c_zm.
            If sArr(3 ) = "1" Then
                sCity = sCity & "[@c_hot='1']"
            ElseIf sArr(3 ) <> "" Then
                sCity = sCity & "[@c_zm='" & LCase(sArr(3 )) & "']"
            End If
            ' iJ is the item limit. With 0 the counter never equals it, so every matching node is
            ' rendered.
            iJ = Strint(sArr(2 ))
            For Each CNode In CDoc.DocumentElement.SelectNodes("city[@c_mark='1']" & sCity)
                iI = iI + 1
                SBShowCity.Append(ReplaceShowCity(CNode, Str))
                If iI = iJ Then Exit For
            Next
        ElseIf sArr(0 ) = "2" Then
            ' Mode 2 walks the ancestors recorded in the city's c_path.
            CNode = CDoc.DocumentElement.SelectSingleNode("city[@c_mark='1'][@c_id='" & sArr(1 ) & "']")
            If Not CNode Is Nothing Then
                CArr = Split(CNode.Attributes("c_path").Value, ",")
                CNode = Nothing
                iJ = Strint(sArr(2 ))
                ' A level above 0 renders a single ancestor at that depth, capped at the deepest
                ' entry. For path ",0,4,9,21," (UBound 5, cap 3), level 2 gives "9", and level 5
                ' is capped to give "21", the city itself.
                If iJ > 0 Then
                    iK = UBound(CArr) - 2
                    If iK < iJ Then iJ = iK
                    CNode = CDoc.DocumentElement.SelectSingleNode("city[@c_mark='1'][@c_id='" & CArr(iJ + 1) & "']")
                    If Not CNode Is Nothing Then
                        SBShowCity.Append(ReplaceShowCity(CNode, Str))
                        CNode = Nothing
                    End If
                Else
                    ' A level of 0 or below renders a range, by default indexes 1 to UBound - 1,
                    ' which includes the root "0" entry.
                    iI = 1
                    iJ = UBound(CArr) - 1
                    ' A level of "a|b" limits the range to indexes a + 1 through b. For
                    ' ",0,4,9,21," and "1|3", this renders "4" and "9". Out-of-range starts fall
                    ' back to 1.
                    If InStr(sArr(2 ), "|") <> 0 Then
                        Dim pp() As String = Split(sArr(2 ), "|")
                        iK = Strint(pp(0 )) + 1
                        iH = Strint(pp(1 ))
                        iI = Strint(pp(0 )) + 1
                        pp = Nothing
                        If iI > iJ OrElse iI < 1 Then iI = 1
                        If iJ > iH Then iJ = iH
                        If iI > iJ Then iJ = iI
                    End If
                    For iH = iI To iJ
                        CNode = CDoc.DocumentElement.SelectSingleNode("city[@c_mark='1'][@c_id='" & CArr(iH) & "']")
                        If Not CNode Is Nothing Then
                            SBShowCity.Append(ReplaceShowCity(CNode, Str))
                            CNode = Nothing
                        End If
                    Next
                End If
                CArr = Nothing
            End If
        Else
            ' For any other mode, a count of 0 renders the city with that id. A count n above 0
            ' renders the n-th child, counted from 1, if that many children exist.
            iI = Strint(sArr(2 ))
            If iI = 0 Then
                CNode = CDoc.DocumentElement.SelectSingleNode("city[@c_mark='1'][@c_id='" & sArr(1 ) & "']")
                If Not CNode Is Nothing Then
                    SBShowCity.Append(ReplaceShowCity(CNode, Str))
                    CNode = Nothing
                End If
            Else
                CList = CDoc.DocumentElement.SelectNodes("city[@c_mark='1'][@c_pid='" & sArr(1 ) & "']")
                If CList.Count > 0 AndAlso iI <= CList.Count Then SBShowCity.Append(ReplaceShowCity(CList.Item(iI - 1), Str))
                CList = Nothing
            End If
        End If
        CDoc = Nothing
        sArr = Nothing
        ShowCity = SBShowCity.ToString
        SBShowCity = Nothing
    End Function
    '+++++++++++++++++++++++++++++地区替换++++++++++++++++++++++++++++++
    Public Function ReplaceShowCity(ByRef Node As XmlNode, ByVal Str As String) As String
        ' The method fills a city row template. {@pageurl@} is chosen first, then {@id@}, {@pid@},
        ' {@name@} and {@color@} are taken from the node's attributes.
        Dim sUrl As New StringBuilder
        Dim sTemp As New StringBuilder
        Dim C As String
        ' When cached webset entry 44 is not "1", the page URL is relative: WebPath +
        ' index.aspx?cid=<id>.
        If GetCache("webset")(44) <> "1" Then
            sUrl.Append(ConfigurationManager.AppSettings("WebPath")).Append("index.aspx?cid=").Append(Node.Attributes("c_id").Value)
            sTemp.Append(Str).Replace("{@pageurl@}", sUrl.ToString)
        ElseIf Node.Attributes("c_domain").Value = "" Then
            sUrl.Append("http://")
            If Node.Attributes("c_pdomain").Value <> "" Then
                sUrl.Append(Node.Attributes("c_pdomain").Value)
            Else
                sUrl.Append(GetCache("webset")(6))
            End If
            sUrl.Append(ConfigurationManager.AppSettings("WebPath")).Append("index.aspx?cid=").Append(Node.Attributes("c_id").Value)
            sTemp.Append(Str).Replace("{@pageurl@}", sUrl.ToString)
        Else
            ' A city with its own c_domain links to the root of that host under WebPath, with no
            ' cid parameter.
            sUrl.Append("http://").Append(Node.Attributes("c_domain").Value).Append(ConfigurationManager.AppSettings("WebPath"))
            sTemp.Append(Str).Replace("{@pageurl@}", sUrl.ToString)
        End If
        sUrl = Nothing
        ' c_color must exist on the node, as must c_id, c_pid and c_name, because each is read
        ' unconditionally.
        C = sTemp.Replace("{@id@}", Node.Attributes("c_id").Value).Replace("{@pid@}", Node.Attributes("c_pid").Value).Replace("{@name@}", Node.Attributes("c_name").Value).Replace("{@color@}", Node.Attributes("c_color").Value).ToString
        sTemp = Nothing
        Return C
    End Function
    '+++++++++++++++++++++++++++++分类读取++++++++++++++++++++++++++++++
    Public Function ShowCategory(ByVal Argument As String) As String
        ' The method mirrors ShowCity for categories, with arguments in the order type, mode, id,
        ' count or level, and template. Type 1, 2 and 3 select the newscategory, webcategory and
        ' productcategory caches; any other type selects "category".
        Dim sArr() As String
        Dim T, Str As String
        Dim Doc As XmlDocument
        Dim iI, iJ, iK As Integer
        Dim sH As String
        Dim SbCategory As New StringBuilder
        Dim Node As XmlNode
        Dim NodeList As XmlNodeList
        Dim CArray() As String
        Dim iL As Integer
        sArr = SplitArgument(Argument, 4 )
        If Trim(sArr(4 )).StartsWith("my_") Then
            sH = LoadLabel(sArr(4 ))
        Else
            sH = sArr(4 )
        End If
        If sH = "" Then
            ShowCategory = Chr(-24144) & sArr(4 ) & Chr(-24143) & "标签不存在或非法!"
            sArr = Nothing
            Exit Function
        End If
        ' iI is the category id for every mode. It is the parent for mode 1 and for the n-th child
        ' case.
        iI = Strint(sArr(2 ))
        T = ""
        If sArr(0 ) = "1" Then
            T = "news"
        ElseIf sArr(0 ) = "2" Then
            T = "web"
        ElseIf sArr(0 ) = "3" Then
            T = "product"
        End If
        Str = ""
        Doc = LoadCacheList(T & "category")
        ' Mode 1 lists up to the given number of children (0 means all). Mode 2 walks the t_path
        ' ancestors. Any other mode renders one category, or the n-th child.
        Select Case sArr(1 )
            Case "1"
                iJ = Strint(sArr(3 )) '数量
                iK = 0
                For Each Node In Doc.DocumentElement.SelectNodes(T & "category[@t_pid='" & iI & "']")
                    iK = iK + 1
                    SbCategory.Append(ReplaceShowCategory(Node, sH))
                    If iK = iJ Then Exit For
                Next
            Case "2"
                Node = Doc.DocumentElement.SelectSingleNode(T & "category[@t_id='" & iI & "']")
                If Not Node Is Nothing Then
                    CArray = Split(Node.Attributes("t_path").Value, ",")
                    Node = Nothing
                    iJ = Strint(sArr(3 )) '级数
                    ' This uses the same level cap as ShowCity. A path such as ",0,5,12," allows
                    ' levels up to 2, and level 1 renders "5".
                    If iJ > 0 Then
                        iL = UBound(CArray) - 2
                        If iL < iJ Then iJ = iL
                        Node = Doc.DocumentElement.SelectSingleNode(T & "category[@t_id='" & CArray(iJ + 1) & "']")
                        If Not Node Is Nothing Then
                            SbCategory.Append(ReplaceShowCategory(Node, sH))
                            Node = Nothing
                        End If
                    Else
                        iJ = 1
                        iK = UBound(CArray) - 1
                        ' This uses the same "a|b" range as ShowCity: indexes a + 1 through b,
                        ' limited to UBound - 1, with bad starts reset to 1.
                        If InStr(sArr(3 ), "|") <> 0 Then
                            Dim pp() As String = Split(sArr(3 ), "|")
                            iJ = Strint(pp(1 ))
                            If iK > iJ Then iK = iJ
                            iJ = Strint(pp(0 )) + 1
                            If iJ > iK Or iJ < 1 Then iJ = 1
                            pp = Nothing
                            If iJ > iK Then iK = iJ
                        End If
                        For iI = iJ To iK
                            Node = Doc.DocumentElement.SelectSingleNode(T & "category[@t_id='" & CArray(iI) & "']")
                            If Not Node Is Nothing Then
                                SbCategory.Append(ReplaceShowCategory(Node, sH))
                                Node = Nothing
                            End If
                        Next
                    End If
                    CArray = Nothing
                End If
            Case Else
                iJ = Strint(sArr(3 ))
                If iJ = 0 Then
                    Node = Doc.DocumentElement.SelectSingleNode(T & "category[@t_id='" & iI & "']")
                    If Not Node Is Nothing Then
                        SbCategory.Append(ReplaceShowCategory(Node, sH))
                        Node = Nothing
                    End If
                Else
                    NodeList = Doc.DocumentElement.SelectNodes(T & "category[@t_pid='" & iI & "']")
                    ' Items are counted from 1, so a count of 1 renders the first child.
                    If NodeList.Count > 0 And iJ <= NodeList.Count Then SbCategory.Append(ReplaceShowCategory(NodeList.Item(iJ - 1), sH))
                    Node = Nothing
                End If
        End Select
        sArr = Nothing
        Doc = Nothing
        Str = SbCategory.ToString
        SbCategory = Nothing
        Return Str
    End Function
    '+++++++++++++++++++++++++++++分类替换++++++++++++++++++++++++++++++
    Public Function ReplaceShowCategory(ByRef Node As XmlNode, ByVal Str As String) As String
        ' Every attribute of the node becomes a placeholder named after the attribute with its
        ' first two characters dropped and lowercased. For example, t_name fills {@name@} and
        ' t_path fills {@path@}.
        Dim V As Short
        For V = 0 To Node.Attributes.Count - 1
            Str = Replace(Str, "{@" & Mid(Node.Attributes(V).Name, 3).ToLower & "@}", Node.Attributes(V).Value)
        Next
        Return Str
    End Function
        '+++++++++++++++++++++++++++++分类读取++++++++++++++++++++++++++++++
    Public Function ShowHelpCategory(ByVal Argument As String) As String
        ' The method renders up to N help categories, with {@id@} and {@name@} replaced. N of 0
        ' renders all of them, because V never equals 0 after being incremented.
        Dim sArr() As String
        Dim N As Integer
        Dim sTemp, BStr As String
        Dim V As Integer
        sArr = SplitArgument(Argument, 1 )
        N = Strint(sArr(0 ))
        If Left(Trim(sArr(1 )), 3) = "my_" Then
            BStr = LoadLabel(sArr(1 ))
        Else
            BStr = sArr(1 )
        End If
        If BStr = "" Then
            ShowHelpCategory = Chr(-24144) & sArr(1 ) & Chr(-24143) & "标签不存在或非法!"
            sArr = Nothing
            Exit Function
        End If
        Dim hp As New StringBuilder
        V = 0
        Dim xDoc As XmlDocument = LoadCacheList("helpcategory")
        Dim sNode As XmlNode
        For Each sNode In xDoc.DocumentElement.SelectNodes("helpcategory")
            V = V + 1
            hp.Append(Replace(Replace(BStr, "{@id@}", sNode.Attributes("t_id").Value), "{@name@}", sNode.Attributes("t_name").Value))
            If V = N Then Exit For
        Next
        sArr = Nothing
        xDoc = Nothing
        sTemp = hp.ToString
        hp = Nothing
        Return sTemp
    End Function
    '+++++++++++++++++++++++++++++信息数目++++++++++++++++++++++++++++++
    Public Function InfoCount(ByVal Argument As String) As Integer
        ' The argument is lowercased and split on commas.
        Dim sArr() As String = Split(LCase(Argument), ",")

        ' Exactly three comma parts are required. Any other count returns -1 instead of querying.
        If UBound(sArr) <> 2 Then
            sArr = Nothing
            InfoCount = -1
            Exit Function
        End If
        ' The three parts go to Info.Count as integers, together with the fixed values 0, -1 and
        ' 0.
        Dim S As Integer = Info.Count(Strint(sArr(0 )), Strint(sArr(1 )), Strint(sArr(2 )), 0, -1, 0)
        sArr = Nothing
        Return S
    End Function

    '+++++++++++++++++++++++++++++信息列表++++++++++++++++++++++++++++++
    Public Function InfoList(ByVal Argument As String) As String
        ' The method lists Info rows. Its arguments are city id, category id, top count, order
        ' mode, pipe-separated fields, user value, and row template. It builds one SELECT and
        ' fills the template once per row.
        Dim sArr() As String
        Dim iI, iJ, iK As Integer
        Dim Node As XmlNode
        Dim iL As Integer
        Dim Aname() As String
        Dim Read As SqlClient.SqlDataReader
        Dim iM As Integer
        Dim TempArray As String
        Dim Listtemplate As String
        Dim Condition As StringBuilder
        ' The code reads indexes 0 to 6 of the split result.
        sArr = SplitArgument(Argument, 6)
        If Trim(sArr(6)).StartsWith("my_") Then
            Listtemplate = LoadLabel(sArr(6))
        Else
            Listtemplate = sArr(6)
        End If
        If Listtemplate = "" Then
            InfoList = "InfoList" & Chr(-24144) & sArr(6) & Chr(-24143) & "标签不存在或非法!"
            sArr = Nothing
            Exit Function
        End If
        iL = Strint(sArr(5))
        ' A user value of 0 or 1 returns "" without querying. Values above 1 filter on I_UserID,
        ' and negative values apply no user filter.
        If iL = 0 OrElse iL = 1 Then
            sArr = Nothing
            InfoList = ""
            Exit Function
        End If
        ' An empty field list or "*" becomes "id|title". The pipes become commas, and id is added
        ' when missing because {@pageurl@} needs I_ID.
        If sArr(4) = "" OrElse sArr(4) = "*" Then sArr(4) = "id|title"
        iI = Strint(sArr(0))
        iJ = Strint(sArr(1))
        iK = Strint(sArr(2))
        sArr(4) = Replace(sArr(4), "|", ",")
        If InStr("," & sArr(4), ",id") = 0 Then sArr(4) = sArr(4) & ",id"
        Condition = New StringBuilder
        ' Every field gets an "I_" prefix. Only rows with I_Mark 1 whose I_StopDate is today or
        ' later are selected.
        Condition.Append("Select Top ").Append(iK).Append(" I_").Append(Replace(sArr(4), ",", ",I_")).Append(" From [").Append(ConfigurationManager.AppSettings("TablePrefix")).Append("Info] Where I_Mark=1 And Datediff(day,I_StopDate,GetDate())<=0")
        If iL > 0 Then Condition.Append(" And I_UserID=").Append(iL)
        Aname = Split(sArr(4), ",")
        ' Each requested field must appear in this comma-wrapped list. Wrapping both sides in
        ' commas stops "pic" from matching "pics". Any unknown name returns an error string.
        For iM = 0 To Val(UBound(Aname))
            If InStr(",userid,id,cityid,citypath,categoryid,categorypath,title,startdate,stopdate,text,pic,pics,previewpic,mark,top,bidding,biddingstopdate,color,optional,rannum,realname,email,qq,tel,ip,popularity,adddate," & _
            "int_1,int_2,int_3,int_4,int_5,int_6,int_7,int_8,int_9,int_10,int_11,int_12,int_13,int_14,int_15," & _
            "str_1,str_2,str_3,str_4,str_5,str_6,str_7,str_8,str_9,str_10,str_11,str_12,str_13,str_14,str_15," & _
            "numeric_1,numeric_2,numeric_3,numeric_4,numeric_5," & _
            "longstr_1,longstr_2,pic_1,text_1,text_2,date_1,date_2,", "," & Aname(iM) & ",") = 0 Then
                sArr = Nothing
                Aname = Nothing
                Return "InfoList返回字段错误"
            End If
        Next
        ' A city id above 0 adds a path-prefix filter. The current CPath is reused when the id
        ' equals CID, and otherwise the city node's c_path is used. An unknown city returns an
        ' error.
        If iI > 0 Then
            If iI = CID Then
                TempArray = CPath
            Else
                Node = LoadCacheList("City").DocumentElement.SelectSingleNode("city[@c_id='" & iI & "']")
                If Node Is Nothing Then
                    sArr = Nothing
                    Aname = Nothing
                    Return "InfoList地区参数错误"
                Else
                    TempArray = Node.Attributes("c_path").Value
                    Node = Nothing
                End If
            End If
            Condition.Append(" And I_CityPath Like '" & TempArray & "%'")
        End If
        ' This mirrors the city filter but uses TID and TPath, or the "Category" cache.
        If iJ > 0 Then
            If iJ = TID Then
                TempArray = TPath
            Else
                Node = LoadCacheList("Category").DocumentElement.SelectSingleNode("category[@t_id='" & iJ & "']")
                If Node Is Nothing Then
                    sArr = Nothing
                    Return "InfoList分类参数错误"
                Else
                    TempArray = Node.Attributes("t_path").Value
                    Node = Nothing
                End If
            End If
            Condition.Append(" And I_CategoryPath Like '" & TempArray & "%'")
        End If
        Dim B As String = ""
        ' This runs at most once per day per application, tracked by a timestamp in Application
        ' state. When the stamp is missing or older than today, it stores today's date and clears
        ' I_Bidding on rows whose bidding period has ended.
        If IsDate(HttpContext.Current.Application.Item(ConfigurationManager.AppSettings("CacheName") & "_UpDateBidding_-time")) Then
            If DateDiff("d", CDate(HttpContext.Current.Application.Item(ConfigurationManager.AppSettings("CacheName") & "_UpDateBidding_-time")), Today()) > 0 Then B = "1"
        Else
            B = "1"
        End If
        If B = "1" Then
            ' The application lock is held while the stamp is written and the update runs.
            HttpContext.Current.Application.Lock()
            HttpContext.Current.Application.Set(ConfigurationManager.AppSettings("CacheName") & "_UpDateBidding_-time", Today())
            ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Set I_Bidding=0 Where I_Bidding>0 And I_BiddingStopDate<'" & DateTime.Today & "'")
            HttpContext.Current.Application.UnLock()
        End If
        B = ""
        Condition.Append(" Order By ")
        ' Order "0" sorts by top and then bidding, and "1" by bidding only. Every order ends with
        ' start date and id descending, so equal keys still get a stable order.
        Select Case sArr(3)
            Case "0"
                Condition.Append(" I_Top Desc,I_Bidding Desc,")
            Case "1"
                Condition.Append(" I_Bidding Desc,")
        End Select
        Dim S As String = ""

        Condition.Append(" I_StartDate Desc,I_ID Desc")
        Dim SbReturn As New StringBuilder
        Dim SbTemp As New StringBuilder
        Read = ExecuteReader(CommandType.Text, Condition.ToString)
        Condition = Nothing
        Do While Read.Read()
            SbTemp.Append(Listtemplate)
            For iM = 0 To UBound(Aname)
                ' For the text field, HTML is stripped and ASCII parentheses are turned into
                ' full-width ones before insertion. The generic replace that follows then finds no
                ' {@text@} left to fill.
                If InStr(SbTemp.ToString, "{@text@}") > 0 And Aname(iM) = "text" Then
                    SbTemp.Replace("{@text@}", Replace(Replace(Ghtml(Read("i_text").ToString), "(", "（"), ")", "）"))
                End If
                ' Each remaining {@field@} takes the value of column I_field from the current row.
                SbTemp.Replace("{@" & Aname(iM) & "@}", Read("I_" & Aname(iM)).ToString)
            Next
            ' {@pageurl@} links each row to info.aspx?id=<I_ID>.
            SbReturn.Append(SbTemp.Replace("{@pageurl@}", "info.aspx?id=" & Read("I_ID").ToString))
            ' The per-row buffer is cleared so the next row starts from a fresh copy of the
            ' template.
            SbTemp.Remove(0, SbTemp.Length)
        Loop
        Read.Close()
        sArr = Nothing
        S = SbReturn.ToString
        SbReturn = Nothing
        SbTemp = Nothing
        Return S
    End Function
    '+++++++++++++++++++++++++++++新闻列表++++++++++++++++++++++++++++++
    Public Function NewsList(ByVal Argument As String) As String
        ' The method lists News rows. Its arguments are city id, category id, top count, type, and
        ' template. Every selected column fills {@name@}, where name is the column name without
        ' its "N_" prefix and lowercased.
        Dim sArr() As String
        Dim iI, iJ, iK, LX As Integer
        Dim sH, TempArray As String
        Dim Node As XmlNode
        Dim Read As SqlClient.SqlDataReader
        Dim V As Integer
        Dim Listtemplate As String
        Dim SbReturn As New StringBuilder
        sArr = SplitArgument(Argument, 4)
        If Trim(sArr(4)).StartsWith("my_") Then
            Listtemplate = LoadLabel(sArr(4))
        Else
            Listtemplate = sArr(4)
        End If
        If Listtemplate = "" Then
            NewsList = Chr(-24144) & sArr(4) & Chr(-24143) & "标签不存在或非法!"
            sArr = Nothing
            Exit Function
        End If
        iI = Strint(sArr(0))
        iJ = Strint(sArr(1))
        iK = Strint(sArr(2))
        LX = Strint(sArr(3))
        ' A top count below 1 is raised to 1.
        If iK < 1 Then sArr(2) = 1
        TempArray = ",0,"
        ' Only rows with N_Mark 0 are selected.
        SbReturn.Append("Select Top ").Append(sArr(2)).Append(" N_ID,N_Title,N_CityID,N_CityPath,N_CategoryID,N_CategoryPath,N_Url,N_Previewpic,N_Text,N_Source,N_Author,N_Popularity,N_Tj,N_Hdp,N_RanNum,N_StartDate From [").Append(ConfigurationManager.AppSettings("TablePrefix")).Append("News] Where N_Mark=0")
        ' An unknown city id resets iI to 0, which drops the city filter and the empty-result
        ' retry below.
        If iI > 0 Then
            If iI = CID Then
                TempArray = CPath
                SbReturn.Append(" And N_CityPath Like '" & CPath & "%'")
            Else
                Node = LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_id='" & iI & "']")
                If Node Is Nothing Then
                    iI = 0
                Else
                    TempArray = Node.Attributes("c_path").Value
                    SbReturn.Append(" And N_CityPath Like '" & Node.Attributes("c_path").Value & "%'")
                    Node = Nothing
                End If
            End If
        End If
        sH = ",0,"
        ' The category filter uses NPath when the id equals NID. Otherwise it uses the
        ' newscategory node's t_path, and an unknown id drops the filter.
        If iJ > 0 Then
            If iJ = NID Then
                sH = NPath
                SbReturn.Append(" And N_CategoryPath Like '" & NPath & "%'")
            Else
                Node = LoadCacheList("NewsCategory").DocumentElement.SelectSingleNode("newscategory[@t_id='" & sArr(1) & "']")
                If Node Is Nothing Then
                    iJ = 0
                Else
                    sH = Node.Attributes("t_path").Value
                    SbReturn.Append(" And N_CategoryPath Like '" & Node.Attributes("t_path").Value & "%'")
                    Node = Nothing
                End If
            End If
        End If
        ' Type 4 keeps rows with N_Tj 1, and type 5 keeps rows with a non-empty preview picture.
        If LX = 4 Then
            SbReturn.Append(" And N_Tj=1")
        ElseIf LX = 5 Then
            SbReturn.Append(" And N_PreviewPic<>'' And Not N_PreviewPic Is Null")
        End If
        SbReturn.Append(" Order By ")
        ' Types 1, 2 and 3 sort first by N_Tj, N_Hdp and N_Popularity respectively. Every type
        ' then sorts by N_ID descending.
        Select Case sArr(3)
            Case 1
                SbReturn.Append("N_Tj Desc,")
            Case 2
                SbReturn.Append("N_Hdp Desc,")
            Case 3
                SbReturn.Append("N_Popularity Desc,")
        End Select
        SbReturn.Append("N_ID Desc")
        Read = ExecuteReader(CommandType.Text, SbReturn.ToString)
        ' When iI is above 1 and the city-filtered query has no rows, the query is rerun with the
        ' city clause removed. It finds that clause by the exact text it was built with.
        If iI > 1 Then
            If Not Read.HasRows Then
                Read.Close()
                Read = ExecuteReader(CommandType.Text, SbReturn.Replace(" And N_CityPath Like '" & TempArray & "%'", "").ToString)
            End If
        End If
        ' The SQL buffer is reused to build the output.
        SbReturn.Remove(0, SbReturn.Length)
        If Read.HasRows Then
            Do While Read.Read()
                SbReturn.Append(Listtemplate)
                ' For example, column N_Title fills {@title@}.
                For V = 0 To Read.FieldCount - 1
                    SbReturn.Replace("{@" & LCase(Mid(Read.GetName(V), 3)) & "@}", Read.GetValue(V).ToString)
                Next
            Loop
            NewsList = SbReturn.ToString
        Else
            ' With no rows, the text "暂无" is returned instead of an empty string.
            NewsList = "暂无"
        End If
        Read.Close()
        sArr = Nothing
        SbReturn = Nothing
    End Function
    '+++++++++++++++++++++++++++++WEB类信息列表++++++++++++++++++++++++++++++
    Public Function WebList(ByVal Argument)
        ' The method lists CommonWeb rows. Its arguments are city id, category id, top count (0 or
        ' below means no TOP), type, and template. Columns fill placeholders named without their
        ' "C_" prefix.
        Dim sArr() As String
        Dim iI, iJ, LX, iK As Integer
        Dim MyTOP, sH, TempArray As String
        Dim Node As XmlNode
        Dim Read As SqlClient.SqlDataReader
        Dim Listtemplate As String
        ' The code reads indexes 0 to 4 of the split result.
        sArr = SplitArgument(Argument, 4)
        If Trim(sArr(4)).StartsWith("my_") Then
            Listtemplate = LoadLabel(sArr(4))
        Else
            Listtemplate = sArr(4)
        End If
        If Listtemplate = "" Then
            WebList = Chr(-24144) & sArr(4) & Chr(-24143) & "标签不存在或非法!"
            sArr = Nothing
            Exit Function
        End If
        iI = Strint(sArr(0))
        iJ = Strint(sArr(1))
        LX = Strint(sArr(3))
        ' MyTOP is either empty or " Top n", so it can be appended directly after "Select".
        If Strint(sArr(2)) < 1 Then MyTOP = "" Else MyTOP = " Top " & Strint(sArr(2))
        sArr = Nothing
        TempArray = ",0,"
        If iI > 0 Then
            If iI = CID Then
                TempArray = CPath
            Else
                Node = LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_id='" & iI & "']")
                If Node Is Nothing Then
                    iI = 0
                Else
                    TempArray = Node.Attributes("c_path").Value
                    Node = Nothing
                End If
            End If
        End If
        sH = ",0,"
        If iJ > 0 Then
            Node = LoadCacheList("WebCategory").DocumentElement.SelectSingleNode("webcategory[@t_id='" & iJ & "']")
            If Node Is Nothing Then
                iJ = 0
            Else
                sH = Node.Attributes("t_path").Value
                Node = Nothing
            End If
        End If
        Dim SbrMarrow As New StringBuilder
        SbrMarrow.Append("Select").Append(MyTOP).Append(" C_ID,C_CityID,C_CityPath,C_CategoryID,C_CategoryPath,C_Name,C_Url,C_Color,C_Top From [").Append( ConfigurationManager.AppSettings("TablePrefix")).Append( "CommonWeb] Where 1=1" )
        If iI > 0 Then
            SbrMarrow.Append(" And C_CityPath Like '" & TempArray & "%'")
        End If
        If iJ > 0 Then
            SbrMarrow.Append(" And C_CategoryPath Like '" & sH & "%'")
        End If
        ' Type 2 keeps only rows with C_Top 1. Type 1 sorts top rows first. Every type then sorts
        ' by C_OrderID and C_ID descending.
        If LX = 2 Then SbrMarrow.Append(" And C_Top=1")
        SbrMarrow.Append(" Order By ")
        If LX = 1 Then
            SbrMarrow.Append("C_Top Desc,")
        End If
        SbrMarrow.Append("C_OrderID,C_ID Desc")
        Read = ExecuteReader(CommandType.Text, SbrMarrow.ToString)
        SbrMarrow.Remove(0, SbrMarrow.Length)
        Do While Read.Read()
            SbrMarrow.Append(Listtemplate)
            ' For example, C_Name fills {@name@} and C_Url fills {@url@}.
            For iK = 0 To Read.FieldCount - 1
                SbrMarrow.Replace("{@" & LCase(Mid(Read.GetName(iK), 3)) & "@}", Read.GetValue(iK).ToString)
            Next
        Loop
        Read.Close()
        Dim aa As Object = SbrMarrow.ToString
        SbrMarrow = Nothing
        Return aa
    End Function
    '+++++++++++++++++++++++++++++帮助列表++++++++++++++++++++++++++++++
    Public Function HelpInfoList(ByVal Argument As String) As String
        ' The method lists Help rows for the nearest level of the city path that has any, falling
        ' back to rows with H_CityId 0. Its arguments are city id, category id, count (0 means no
        ' TOP), and template.
        Dim sArr() As String
        Dim R As Integer
        Dim sTemp, k As String
        Dim Read As SqlClient.SqlDataReader
        Dim Listtemplate As String
        Dim CityID As Integer
        Dim CategoryID As Integer
        Dim Num As Integer
        Dim Third As Integer
        Dim HelpInfoTemplate As String
        ' The code reads indexes 0 to 3 of the split result.
        sArr = SplitArgument(Argument, 3 )
        CityID = Strint(sArr(0 ))
        CategoryID = Strint(sArr(1 ))
        Num = Strint(sArr(2 ))
        HelpInfoTemplate = sArr(3 )
        If Left(Trim(HelpInfoTemplate), 3) = "my_" Then
            Listtemplate = LoadLabel(HelpInfoTemplate)
        Else
            Listtemplate = HelpInfoTemplate
        End If
        sArr = Nothing
        If Listtemplate = "" Then
            HelpInfoList = Chr(-24144) & HelpInfoTemplate & Chr(-24143) & "标签不存在或非法!"
            Exit Function
        End If
        Dim Citynode As XmlNode
        Dim sArray() As String
        Dim SbTemp As New StringBuilder

        ' When the id is CID, CPath is used. An unknown city becomes 0 with path ",0,", which
        ' skips the path loop and goes straight to the H_CityId 0 query.
        If CityID = CID Then
            sTemp = CPath
        Else
            Citynode = LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_id='" & CityID & "']")
            If Citynode Is Nothing Then
                CityID = 0
                sTemp = ",0,"
            Else
                CityID = Strint(Citynode.Attributes("c_id").Value)
                sTemp = Citynode.Attributes("c_path").Value
                Citynode = Nothing
            End If
        End If
        SbTemp.Append("Select ")
        If Num > 0 Then
            SbTemp.Append(" Top ").Append( Num)
        End If
        ' {Path} is a placeholder that the loop below fills with each path prefix in turn.
        SbTemp.Append(" * From [" ).Append( ConfigurationManager.AppSettings("TablePrefix")).Append( "Help] Where H_CityPath Like '{Path},%'")
        If CategoryID > 0 Then
            SbTemp.Append( " And H_CategoryID=" ).Append( CategoryID)
        End If
        SbTemp.Append(" Order By H_ID Desc")
        k = ""
        sArray = Split(sTemp, ",")
        Dim Ter, AllStr As String
        ' Ter is the last-resort query. It replaces the path condition with H_CityId=0 and keeps
        ' the category filter, count and order.
        Ter = SbTemp.ToString.Replace("H_CityPath Like '{Path},%'", "H_CityId=0")
        AllStr = SbTemp.ToString
        SbTemp.Remove(0, SbTemp.Length)
        ' The loop goes from the deepest path id up to index 2, skipping the "0" root. For
        ' ",0,4,9," (UBound 4), it tries "9" and then "4".
        For R = UBound(sArray) - 1 To 2 Step -1
            ' The prefix runs through the id. For id "9" in ",0,4,9,", InStr finds ",9," at 5 and
            ' Left(…, 6) gives ",0,4,9", so the query matches paths beginning ",0,4,9,".
            Read = ExecuteReader(CommandType.Text, Replace(AllStr, "{Path}", Left(sTemp, InStr(sTemp, "," & sArray(R) & ",") + Len(sArray(R)))))
            If Read.HasRows Then
                Do While Read.Read()
                    SbTemp.Append(Listtemplate)
                    For Third = 0 To Read.FieldCount - 1
                        SbTemp.Replace("{@" & LCase(Mid(Read.GetName(Third), 3)) & "@}", Read.GetValue(Third).ToString)
                    Next
                Loop
                Read.Close()
                Exit For
            Else
                Read.Close()
            End If
        Next
        ' The fallback runs only when no path level produced any output.
        If SbTemp.ToString = "" Then
            Read = ExecuteReader(CommandType.Text, Ter)
            Do While Read.Read()
                SbTemp.Append(Listtemplate)
                For Third = 0 To Read.FieldCount - 1
                    SbTemp.Replace("{@" & LCase(Mid(Read.GetName(Third), 3)) & "@}", Read.GetValue(Third).ToString)
                Next
            Loop
            Read.Close()
        End If
        sArray = Nothing
        k = SbTemp.ToString
        SbTemp = Nothing
        Return k
    End Function
    '+++++++++++++++++++++++++++++头像列表++++++++++++++++++++++++++++++
    Public Function UserFaceList(ByVal Argument As String) As String
        ' The method renders every user face ordered by F_OrderID and then F_ID. Placeholders are
        ' named without the "F_" prefix. With no rows it returns "暂无".
        Dim Read As SqlClient.SqlDataReader
        Dim Listtemplate As String
        Dim V As Integer
        If Left(Trim(Argument), 3) = "my_" Then
            Listtemplate = LoadLabel(Argument)
        Else
            Listtemplate = Argument
        End If
        If Listtemplate = "" Then
            UserFaceList = Chr(-24144) & Argument & Chr(-24143) & "标签不存在或非法!"
            Exit Function
        End If
        Dim Marrow As New StringBuilder
        ' The query has no filter or TOP, so every row in the table is rendered.
        Read = ExecuteReader(CommandType.Text, "Select F_ID,F_Name,F_Pic,F_OrderID From [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Order By F_OrderID,F_ID")
        If Read.HasRows Then
            Do While Read.Read()
                Marrow.Append(Listtemplate)

                For V = 0 To Read.FieldCount - 1
                    Marrow.Replace("{@" & LCase(Mid(Read.GetName(V), 3)) & "@}", Read.GetValue(V).ToString)
                Next
            Loop
        Else
            Marrow.Append( "暂无")
        End If
        Read.Close()
        Dim returnstr = Marrow.ToString
        Marrow = Nothing
        Return returnstr
    End Function
    '+++++++++++++++++++++++++++++网站广告++++++++++++++++++++++++++++++
    Public Function WebAd(ByVal Argument As String) As String
        ' The method shows one advertisement from the cached ad table. Its arguments are type,
        ' position (matched against A_Ads), and template. It prefers an ad for CID and falls back
        ' through the ancestors in CPath.
        Dim sArr() As String
        Dim AdType, I As Integer
        Dim RD() As DataRow
        Dim DtStr As DataTable
        Dim Str As String
        Dim PStr() As String
        Dim J As Integer
        Dim Dts As String
        Dim S As Text.StringBuilder
        Dim Cout As String = ""
        ' The code reads indexes 0 to 2 of the split result.
        sArr = SplitArgument(Argument, 2 )
        ' An empty position returns "" before the template is checked.
        If sArr(1 ) = "" Then
            sArr = Nothing
            WebAd = ""
            Exit Function
        End If
        If Trim(sArr(2 )).StartsWith("my_") Then
            Str = LoadLabel(sArr(2 ))
        Else
            Str = sArr(2 )
        End If
        If Str = "" Then
            Cout = "标签" & Chr(-24144) & sArr(2 ) & Chr(-24143) & "不存在"
            sArr = Nothing
        Else
            AdType = Strint(sArr(0 ))
            I = Strint(sArr(1 ))
            sArr = Nothing

            ' Ad.GetCache supplies a DataTable. DataTable.Select filters it in memory rather than
            ' querying the database.
            DtStr = Ad.GetCache
            ' Only ads of the given type whose A_StopDate is today or later are considered.
            Dts = "A_Type=" & AdType & " And A_StopDate>='" & DateTime.Today & "'"
            RD = DtStr.Select(Dts & " And A_Ads=" & I & " And A_CityID=" & CID)
            If RD.Length = 0 AndAlso CID > 0 Then
                PStr = Split(CPath, ",")
                ' The walk goes from the parent to the root. For CPath ",0,4,9," (CID 9, UBound
                ' 4), J tries index 2 ("4") and then index 1 ("0"). It stops at the first level
                ' that has ads.
                For J = UBound(PStr) - 2 To 1 Step -1
                    RD = DtStr.Select(Dts & " And A_Ads=" & I & " And A_CityID=" & PStr(J))
                    If RD.Length > 0 Then Exit For
                Next
                PStr = Nothing
            End If
            S = New Text.StringBuilder
            If RD.Length > 0 Then
                ' Only the first matching row is used. A type above 0 renders A_Text as a text
                ' link to Ad.aspx. Type 0 or below renders A_Text as an image source inside the
                ' same link.
                If AdType > 0 Then
                    S.Append(Replace(Str, "{@ad@}", "<a href=""Ad.aspx?ID=" & RD(0)("A_ID") & """ target=""_blank"">" & RD(0)("A_Text").ToString & "</a>"))
                Else

                    S.Append(Replace(Str, "{@ad@}", "<a href=""Ad.aspx?ID=" & RD(0)("A_ID") & """ target=""_blank""><img src="""  & RD(0)("A_Text").ToString & """  /></a>"))
                End If
                ' The template may also use {@id@}, {@text@} and {@url@} directly. Without any
                ' matching ad the result is "".
                S.Replace("{@id@}", CStr(RD(0)("A_ID"))).Replace("{@text@}", RD(0)("A_Text").ToString).Replace("{@url@}", RD(0)("A_Url").ToString)
            End If
            DtStr = Nothing
            Cout = S.ToString
            S = Nothing
        End If
        Return Cout
    End Function


    '+++++++++++++++++++++++++++++友情链接列表++++++++++++++++++++++++++++++
    Public Function WebLink(ByVal Argument As String) As String
        ' The method lists links of a type for CID. If CID has none and is above 0, it climbs
        ' CPath from the parent to the root. Its arguments are type, top count, and template.
        Dim sArr() As String
        Dim LType, S, I As Integer
        sArr = SplitArgument(Argument, 2)
        Dim WL As String
        If Trim(sArr(2)).StartsWith("my_") Then
            WL = LoadLabel(sArr(2))
        Else
            WL = sArr(2)
        End If
        If WL = "" Then
            WebLink = "标签" & Chr(-24144) & sArr(2) & Chr(-24143) & "不存在"
            sArr = Nothing
            Exit Function
        End If
        LType = Strint(sArr(0))
        S = Strint(sArr(1))
        sArr = Nothing
        ' The base query is reused for each city tried. Only the L_CityID value and the ORDER BY
        ' clause change.
        Dim Listtemplate As String = "Select Top " & S & " L_Pic,L_Name,L_Url From [" & ConfigurationManager.AppSettings("TablePrefix") & "Link] Where L_Type=" & LType
        Dim Read As SqlClient.SqlDataReader = ExecuteReader(CommandType.Text, Listtemplate & " And L_CityID=" & CID & " Order By L_CityPath,L_OrderID")
        ' For CID 0 there is no path to climb, so an empty result stays empty.
        If Not Read.HasRows And CID > 0 Then
            Dim StrArr() As String = Split(CPath, ",")
            ' Each retry closes the previous reader first, because one reader at a time is kept in
            ' Read.
            For I = UBound(StrArr) - 2 To 1 Step - 1
                Read.Close()
                Read = ExecuteReader(CommandType.Text, Listtemplate & " And L_CityID=" & StrArr(I) & " Order By L_CityPath,L_OrderID")
                If Read.HasRows Then Exit For
            Next
            StrArr = Nothing
        End If
        Dim Marrow As New StringBuilder
        Do While Read.Read()
            ' The Replace calls chained after Append act on the whole buffer. This is harmless
            ' because earlier rows have no placeholders left.
            Marrow.Append(Replace(WL, "{@pic@}", Read("L_Pic").ToString)).Replace("{@name@}", Read("L_Name").ToString).Replace("{@url@}", Read("L_Url").ToString)
        Loop
        Read.Close()
        WebLink = Marrow.ToString
        Marrow = Nothing
    End Function

    '通用标签
    Public Function Common(ByVal argument As String) As String
        ' The method lists common entries. Its arguments are type (0 for telephone entries, other
        ' values for web entries), city id, category id, count, and template. With no rows for the
        ' city, it climbs the city's path as WebLink does.
        Dim Arr() As String
        ' This local CID hides the class field. The city comes from the argument, and 0 means
        ' entries stored with C_CityID 0.
        Dim CategoryID, CID, CommonType, Num As Integer
        Arr = SplitArgument(argument, 4)
        Dim Commmon As String
        If Trim(Arr(4)).StartsWith("my_") Then
            Commmon = LoadLabel(Arr(4))
        Else
            Commmon = Arr(4)
        End If
        If Commmon = "" Then
            Common = "标签" & Chr(-24144) & Arr(4) & Chr(-24143) & "不存在"
            Arr = Nothing
            Exit Function
        End If
        CommonType = Strint(Arr(0))
        CID = Strint(Arr(1))
        CategoryID = Strint(Arr(2))
        Num = Strint(Arr(3))
        Arr = Nothing
        ' A count below 1 is raised to 1.
        If Num < 1 Then Num = 1
        Dim Marrow As New StringBuilder
        Dim PStr As String = ",0,"
        ' An unknown city is reset to 0. PStr then stays ",0," and the empty-result climb is
        ' skipped.
        If CID > 0 Then
            Dim CityNode As XmlNode
            CityNode = LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_id='" & CID & "']")
            If Not CityNode Is Nothing Then
                PStr = CityNode.Attributes("c_path").Value
                CityNode = Nothing
            Else
                CID = 0
            End If
        End If
        Dim TelArr() As String = Split(PStr, ",")
        Dim Listtemplate As String
        Dim Read As SqlClient.SqlDataReader
        Dim I As Integer
        ' Telephone entries fill {@tel@}, {@name@} and {@color@}. Rows sort by top flag
        ' descending, then C_OrderID, then C_ID.
        If CommonType = 0 Then
            Listtemplate = "Select Top " & Num & " C_Name,C_Tel,C_Color From [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonTel] Where C_CityID="
            Read = ExecuteReader(CommandType.Text, Listtemplate & CID & " Order By C_Top Desc,C_OrderID,C_ID")
            If Not Read.HasRows And CID > 0 Then
                For I = UBound(TelArr) - 2 To 1 Step - 1
                    Read.Close()
                    Read = ExecuteReader(CommandType.Text, Listtemplate & TelArr(I) & " Order By C_Top Desc,C_OrderID,C_ID")
                    If Read.HasRows Then Exit For
                Next
            End If
            Do While Read.Read()
                Marrow.Append(Replace(Commmon, "{@tel@}", Read("C_Tel").ToString)).Replace("{@name@}", Read("C_Name").ToString).Replace("{@color@}", Read("C_Color").ToString)
            Loop
            TelArr = Nothing
            Read.Close()
        Else
            ' Web entries must contain ",<category>," somewhere in C_CategoryPath. They fill
            ' {@url@}, {@name@} and {@color@}.
            Listtemplate = "Select Top " & Num & " C_Name,C_Url,C_Color From [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonWeb] Where C_CategoryPath Like '%," & CategoryID & ",%' And C_CityID="
            Read = ExecuteReader(CommandType.Text, Listtemplate & CID & " Order By C_Top Desc,C_OrderID,C_ID")
            If Not Read.HasRows And CID > 0 Then
                For I = UBound(TelArr) - 2 To 1 Step - 1
                    Read.Close()
                    Read = ExecuteReader(CommandType.Text, Listtemplate & TelArr(I) & " Order By C_Top Desc,C_OrderID,C_ID")
                    If Read.HasRows Then Exit For
                Next
            End If
            Do While Read.Read()
                Marrow.Append(Replace(Commmon, "{@url@}", Read("C_Url").ToString)).Replace("{@name@}", Read("C_Name").ToString).Replace("{@color@}", Read("C_Color").ToString)
            Loop
            TelArr = Nothing
            Read.Close()
        End If
        TelArr = Nothing
        Common = Marrow.ToString
        Marrow = Nothing
    End Function
        '+++++++++++++++++++++++++++++IP来源+++++++++++++++++++++++++++++
    Public Function IpSource(ByVal IP As String) As String
        ' The method looks up the address text for an IP. It takes the row with the highest
        ' I_Enaddr that is not above enaddr(IP), which is the start of the range containing the
        ' address.
        Dim V As String
        V = ExecuteScalar(CommandType.Text, "Select Top 1 I_Address From [" & ConfigurationManager.AppSettings("TablePrefix") & "IPData] Where I_Enaddr<=" & enaddr(IP) & " Order By I_Enaddr Desc").ToString
        ' Pipe characters in the stored address are shown as spaces.
        If V <> "" Then V = Replace(V, "|", " ")
        Return V
    End Function

    '+++++++++++++++++++++++++++++显示选项+++++++++++++++++++++++++++++
    Public Function ShowOptions(ByVal Argument As String) As String
        ' The method renders options under o_pid, up to a limit (0 means all). {@id@} is the
        ' option's o_orderid, not a node id.
        Dim sArr() As String
        Dim PID, IsIndex As Integer
        Dim Str As String
        sArr = SplitArgument(Argument, 2 )
        If Trim(sArr(2 )).StartsWith("my_") Then
            Str = LoadLabel(sArr(2 ))
        Else
            Str = sArr(2 )
        End If
        If Str = "" Then
            ShowOptions = "标签" & Chr(-24144) & sArr(2 ) & Chr(-24143) & "不存在"
            sArr = Nothing
            Exit Function
        End If
        PID = Strint(sArr(0 ))
        IsIndex = Strint(sArr(1 ))
        sArr = Nothing
        Dim I As Integer = 0
        Dim SbOption As New StringBuilder
        Dim xDoc As XmlDocument = LoadCacheList("options")
        Dim sNode As XmlNode
        For Each sNode In xDoc.DocumentElement.SelectNodes("options[@o_pid='" & PID & "']")
            I = I + 1
            SbOption.Append(Replace(Str, "{@id@}", sNode.Attributes("o_orderid").Value)).Replace("{@name@}", sNode.Attributes("o_name").Value)
            If I = IsIndex Then Exit For
        Next
        xDoc = Nothing
        Dim s = SbOption.ToString
        SbOption = Nothing
        Return s
    End Function
    '+++++++++++++++++++++++++++++获取选项+++++++++++++++++++++++++++++
    Public Function GetOptions(ByVal Argument As String) As String
        ' The method renders only the options under o_pid whose o_orderid appears in a comma list,
        ' keeping the cache's node order.
        Dim sArr() As String
        Dim Pid As Integer
        Dim Str, BStr As String
        sArr = SplitArgument(Argument, 2 )
        If Trim(sArr(2 )).StartsWith("my_") Then
            BStr = LoadLabel(sArr(2 ))
        Else
            BStr = sArr(2 )
        End If
        If BStr = "" Then
            GetOptions = "标签" & Chr(-24144) & sArr(2 ) & Chr(-24143) & "不存在"
            sArr = Nothing
            Exit Function
        End If
        Pid = Strint(sArr(0 ))
        ' Spaces are removed and the list is wrapped in commas so matches are exact. "1, 3"
        ' becomes ",1,3,", which matches 1 and 3 but not 13.
        sArr(1 ) = "," & Replace(sArr(1 ), " ", "") & ","
        Str = ""
        Dim GO As New StringBuilder
        Dim xDoc As XmlDocument = LoadCacheList("options")
        Dim sNode As XmlNode
        For Each sNode In xDoc.DocumentElement.SelectNodes("options[@o_pid='" & Pid & "']")
            ' Each option's o_orderid is tested as ",id," against the wrapped list.
            If InStr(sArr(1 ), "," & sNode.Attributes("o_orderid").Value & ",") <> 0 Then
                GO.Append(Replace(BStr, "{@id@}", sNode.Attributes("o_orderid").Value)).Replace("{@name@}", sNode.Attributes("o_name").Value)
            End If
        Next
        xDoc = Nothing
        sArr = Nothing
        Str = GO.ToString
        GO = Nothing
        Return Str
    End Function
    '+++++++++++++++++++++++++++++行业分类+++++++++++++++++++++++++++++
    Public Function ShowIndustry(ByVal Argument As String) As String
        ' The method mirrors ShowCategory for the industry cache, with arguments in the order
        ' mode, id, count or level, and template. Nodes are rendered through ReplaceShowIndustry.
        Dim sArr() As String
        Dim Str As String
        Dim Doc As XmlDocument
        Dim iI, iJ, ToIndex As Integer
        Dim sH As String
        Dim SbIndustries As New StringBuilder
        Dim Node As XmlNode
        Dim NodeList As XmlNodeList
        Dim CArray() As String
        Dim iL As Integer
        sArr = SplitArgument(Argument, 3 )
        If Trim(sArr(3 )).StartsWith("my_") Then
            sH = LoadLabel(sArr(3 ))
        Else
            sH = sArr(3 )
        End If
        If sH = "" Then
            ShowIndustry = Chr(-24144) & sArr(3 ) & Chr(-24143) & "标签不存在或非法!"
            sArr = Nothing
            Exit Function
        End If
        iI = Strint(sArr(1 ))
        Str = ""
        Doc = LoadCacheList("industry")

        ' Mode 1 lists children by i_pid (count 0 means all). Mode 2 walks the ancestors in
        ' i_path.
        Select Case sArr(0 )
            Case "1"
                ToIndex = Strint(sArr(2 )) '数量
                iJ = 0
                For Each Node In Doc.DocumentElement.SelectNodes("industry[@i_pid='" & iI & "']")
                    iJ = iJ + 1
                    SbIndustries.Append(ReplaceShowIndustry(Node, sH))
                    If iJ = ToIndex Then Exit For
                Next
            Case "2"
                Node = Doc.DocumentElement.SelectSingleNode("industry[@i_id='" & iI & "']")
                If Not Node Is Nothing Then
                    CArray = Split(Node.Attributes("i_path").Value, ",")
                    Node = Nothing
                    ToIndex = Strint(sArr(2)) '级数
                    ' A level above 0 renders one ancestor at that depth, capped at the deepest
                    ' entry, as in ShowCity.
                    If ToIndex > 0 Then
                        iL = UBound(CArray) - 2
                        If iL < ToIndex Then ToIndex = iL
                        Node = Doc.DocumentElement.SelectSingleNode("industry[@i_id='" & CArray(ToIndex + 1) & "']")
                        If Not Node Is Nothing Then
                            SbIndustries.Append(ReplaceShowIndustry(Node, sH))
                            Node = Nothing
                        End If
                    Else
                        ToIndex = 1
                        iJ = UBound(CArray) - 1
                        ' "a|b" limits the range to indexes a + 1 through b. For example,
                        ' ",0,2,7,11," with "0|2" renders ids "2" and "7".
                        If InStr(sArr(2), "|") <> 0 Then
                            Dim pp() As String = Split(sArr(2), "|")
                            ToIndex = Strint(pp(1))
                            If iJ > ToIndex Then iJ = ToIndex
                            ToIndex = Strint(pp(0)) + 1
                            If ToIndex > iJ Or ToIndex < 1 Then ToIndex = 1
                            pp = Nothing
                            If ToIndex > iJ Then iJ = ToIndex
                        End If
                        For iI = ToIndex To iJ
                            Node = Doc.DocumentElement.SelectSingleNode("industry[@i_id='" & CArray(iI) & "']")
                            If Not Node Is Nothing Then
                                SbIndustries.Append(ReplaceShowIndustry(Node, sH))
                                Node = Nothing
                            End If
                        Next
                    End If
                    CArray = Nothing
                End If
            ' Any other mode renders the industry by id when the count is 0, or its n-th child
            ' when the count is n.
            Case Else
                ToIndex = Strint(sArr(2 ))
                If ToIndex = 0 Then
                    Node = Doc.DocumentElement.SelectSingleNode("industry[@i_id='" & iI & "']")
                    If Not Node Is Nothing Then
                        SbIndustries.Append(ReplaceShowIndustry(Node, sH))
                        Node = Nothing
                    End If
                Else
                    NodeList = Doc.DocumentElement.SelectNodes("industry[@i_pid='" & iI & "']")
                    If NodeList.Count > 0 And ToIndex <= NodeList.Count Then SbIndustries.Append(ReplaceShowIndustry(NodeList.Item(ToIndex - 1), sH))
                    Node = Nothing
                End If
        End Select
        sArr = Nothing
        Doc = Nothing
        Str = SbIndustries.ToString
        SbIndustries = Nothing
        Return Str
    End Function
    '+++++++++++++++++++++++++++++分类替换++++++++++++++++++++++++++++++
    Public Function ReplaceShowIndustry(ByRef Node As XmlNode, ByVal Str As String) As String
        ' Only these five placeholders are filled. Each named attribute must exist on the node.
        Str = Replace(Str, "{@id@}", Node.Attributes("i_id").Value)
        Str = Replace(Str, "{@pid@}", Node.Attributes("i_pid").Value)
        Str = Replace(Str, "{@name@}", Node.Attributes("i_name").Value)
        Str = Replace(Str, "{@path@}", Node.Attributes("i_path").Value)
        Str = Replace(Str, "{@comments@}", Node.Attributes("i_comments").Value)
        Return Str
    End Function
    '+++++++++++++++++++++++++++================会员列表=================++++++++++++++++++++++++++++++
    Public Function ComList(ByVal Argument As String) As String
        ' The method lists users with U_ComMark 2 whose U_ComCityPath starts with CPath. Its
        ' arguments are industry id, count, order fields, fields, and template.
        Dim sArr() As String = SplitArgument(Argument, 4)
        Dim Listtemplate As String
        Dim Read As SqlClient.SqlDataReader
        If Trim(sArr(4)).StartsWith("my_") Then
            Listtemplate = LoadLabel(sArr(4))
        Else
            Listtemplate = sArr(4)
        End If
        If Listtemplate = "" Then
            ComList = Chr(-24144) & sArr(4) & Chr(-24143) & "标签不存在或非法!"
            sArr = Nothing
            Exit Function
        End If
        ' The default field list is used when none is given.
        If sArr(3) = "" Then
            sArr(3) = "id|comname|commark|comdomain|comdomainstopdate|comdomainmark"
        End If
        ' Pipe-separated names gain a "U_" prefix. "id|comname" becomes "U_id,U_comname".
        sArr(3) = "U_" & Replace(sArr(3), "|", ",U_")
        Dim SBreader As New StringBuilder
        ' A count below 1 is raised to 1, using IIf.
        SBreader.Append("Select Top ").Append(IIf(Strint(sArr(1)) < 1, 1, Strint(sArr(1)))).Append(" ").Append(sArr(3)).Append(" From [").Append(ConfigurationManager.AppSettings("TablePrefix")).Append("User] Where U_ComMark=2 And U_ComCityPath Like '" & CPath & "%'")
        ' An industry id above 0 adds an i_path prefix filter. An id not found in the cache
        ' returns an error text.
        If Strint(sArr(0)) > 0 Then
            Dim xNode As XmlNode = LoadCacheList("industry").DocumentElement.SelectSingleNode("industry[@i_id='" & sArr(0) & "']")
            If xNode Is Nothing Then
                sArr = Nothing
                Return "行业分类参数错误！"
            End If
            SBreader.Append(" And U_ComIndustryPath Like '").Append(xNode.Attributes("i_path").Value).Append("%'")
            xNode = Nothing
        End If
        ' Without an order argument, rows sort newest registration first. Otherwise each
        ' pipe-separated order item gets a "U_" prefix.
        If sArr(2) = "" Then
            SBreader.Append(" Order By U_ComRegDate Desc,U_ID Desc")
        Else
            SBreader.Append(" Order By U_").Append(sArr(2).Replace("|", ",U_"))
        End If
        sArr = Nothing
        Read = ExecuteReader(CommandType.Text, SBreader.ToString)
        SBreader.Remove(0, SBreader.Length)
        If Read.HasRows Then
            Do While Read.Read()
                SBreader.Append(Listtemplate)
                Dim V As Short = 0
                For V = 0 To Read.FieldCount - 1
                    ' Column U_comname fills {@comname@}, and so on. With no rows the output is
                    ' "暂无".
                    SBreader.Replace("{@" & LCase(Mid(Read.GetName(V), 3)) & "@}", Read.GetValue(V).ToString)
                Next
            Loop
        Else
            SBreader.Append( "暂无")
        End If
        Read.Close()
        Read = Nothing
        Dim ComListReturn = SBreader.ToString
        SBreader = Nothing
        Return ComListReturn
    End Function
'+++++++++++++++++++++++++++++执行语句+++++++++++++++++++++++++++++
    Public Function ExeSql(ByVal Argument As String) As String
        ' The argument has the form "{{select …}}" followed by a separator character and a
        ' template. Each row fills {@column@}, using the full lowercased column name with no
        ' prefix removed.
        Dim Read As SqlClient.SqlDataReader
        Dim Sql As String
        Dim Listtemplate As String
        Dim I As Short = InStr(Argument, "{{")
        Dim J As Short = InStr(Argument, "}}")
        ' Both "{{" and "}}" must be present, otherwise an error text is returned.
        If I = 0 OrElse J = 0 Then Return "语句错误！"
        Sql = Mid(Argument, I + 2, J - I - 2)
        ' Only statements starting with "select" are run. The check ignores case.
        If LCase(Sql).StartsWith("select") = False Then Return "语句错误！"
        ' J + 3 skips "}}" and the one separator character after it. With "{{select a from
        ' t}},my_row", the template is "my_row", which is then loaded through LoadLabel.
        Listtemplate = Mid(Argument, J + 3)
        If LCase(Listtemplate).StartsWith("my_") Then Listtemplate = LoadLabel(Listtemplate)
        Dim Sbuilder As New StringBuilder
        Read = ExecuteReader(CommandType.Text, Sql)
        If Read.HasRows Then
            Do While Read.Read()
                Sbuilder.Append(Listtemplate)
                For I = 0 To Read.FieldCount - 1
                    Sbuilder.Replace("{@" & LCase(Read.GetName(I)) & "@}", Read.GetValue(I).ToString)
                Next
            Loop
        End If
        Read.Close()
        Read = Nothing
        Dim Str = Sbuilder.ToString
        Sbuilder = Nothing
        Return Str
    End Function
    '+++++++++++++++++++++++++++++显示行业信息+++++++++++++++++++++++++++++
    Public Function ShowCommentsProjectStr(ByVal Argument As String) As String
        ' The method returns the comments list of an industry, taken from i_comments or from the
        ' nearest ancestor that has one, with empty items removed.
        Dim xNode As XmlNode
        Dim PathStr, Str As String
        Dim pStr() As String
        Dim Idoc As XmlDocument = LoadCacheList("industry")
        ' The argument is turned into an id through Strint. An unknown id returns an error text.
        xNode = Idoc.DocumentElement.SelectSingleNode("industry[@i_id='" & Strint(Argument) & "']")
        If xNode Is Nothing Then
            Idoc = Nothing
            Return "行业参数错误！"
        End If
        PathStr = xNode.Attributes("i_path").Value
        Str = xNode.Attributes("i_comments").Value
        xNode = Nothing
        ' An empty own list climbs i_path from UBound - 1 down to index 2. That range starts with
        ' the industry itself and ends at the top level below the root.
        If Str = "" Then
            pStr = Split(PathStr, ",")
            For I As Short = UBound(pStr) - 1 To 2 Step - 1
                Str = Idoc.DocumentElement.SelectSingleNode("industry[@i_id='" & pStr(I) & "']").Attributes("i_comments").Value
                If Str <> "" Then Exit For
            Next
            pStr = Nothing
        End If
        Idoc = Nothing
        ' Empty items are dropped. ",a,,b," becomes "a,b" after Mid removes the leading comma.
        If Str <> "" Then
            pStr = Split(Str, ",")
            Str = ""
            For I As Short = 0 To UBound(pStr)
                If pStr(I) <> "" Then Str = Str & "," & pStr(I)
            Next
            Str = Mid(Str, 2)
        End If
        Return Str
    End Function
    '+++++++++++++++++++++++++++++执行分页+++++++++++++++++++++++++++++
    Public Function ExePage(ByVal Argument As String) As String
        ' The method renders one page of rows through the YT_Page stored procedure. Its arguments
        ' are total count, page size, page, fields, table, where, order, and template. Each row
        ' fills {@column@} with the full lowercased column name.
        Dim Arr() As String = SplitArgument(Argument, 7)
        Dim Read As System.Data.Common.DbParameter()
        Dim Str As String
        Dim Readers As SqlClient.SqlDataReader
        Dim V As Short
        Dim The_Table As String
        If Trim(Arr(7)).StartsWith("my_") Then
            The_Table = LoadLabel(Arr(7))
        Else
            The_Table = Arr(7)
        End If
        If The_Table = "" Then
            Str = Chr(-24144) & Arr(7) & Chr(-24143) & "标签不存在或非法!"
            Arr = Nothing
            Return Str
        End If
        ' A table name is required.
        If Arr(4) = "" Then
            Arr = Nothing
            Return "表名不能为空"
        End If
        ' A total count below 1 returns "" without calling the procedure.
        If Val(Arr(0)) < 1 Then
            Arr = Nothing
            Return ""
        End If
        ' A page size below 1 and a page number below 1 are both set to 1.
        If Val(Arr(1)) < 1 Then
            Arr(1) = 1
        End If
        If Val(Arr(2)) < 1 Then
            Arr(2) = 1
        End If
        If Arr(3) = "" Then Arr(3) = "*"
        ' ReDim to 6 gives the seven parameters the procedure takes, and the fields default to
        ' "*".
        ReDim Read(6)
        Read(0) = New System.Data.SqlClient.SqlParameter("@Fieldstr", Arr(3))
        Read(1) = New System.Data.SqlClient.SqlParameter("@tblName", Arr(4))
        Read(2) = New System.Data.SqlClient.SqlParameter("@Where", Arr(5))
        Read(3) = New System.Data.SqlClient.SqlParameter("@Orderby", Arr(6))
        Read(4) = New System.Data.SqlClient.SqlParameter("@pageSize", Arr(1))
        Read(5) = New System.Data.SqlClient.SqlParameter("@page", Arr(2))
        Read(6) = New System.Data.SqlClient.SqlParameter("@Counts", Arr(0))
        ' The procedure receives the table, where and order texts as parameter values. How it uses
        ' them is decided inside the procedure.
        Readers = ExecuteReader(CommandType.StoredProcedure, "YT_Page", Read)
        Arr = Nothing
        Dim Sbuilder As New StringBuilder
        If Readers.HasRows Then
            Do While Readers.Read()
                Sbuilder.Append(The_Table)
                For V = 0 To Readers.FieldCount - 1
                    ' With no rows the result is "".
                    Sbuilder.Replace("{@" & LCase(Readers.GetName(V)) & "@}", Readers.GetValue(V).ToString)
                Next
            Loop
        End If
        Readers.Close()
        Return Sbuilder.ToString
    End Function
End Class
