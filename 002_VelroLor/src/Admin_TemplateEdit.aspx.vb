Imports System.Configuration
Imports System.Data.SqlClient
Imports VelroLor.Data
Imports YTComm = VelroLor.Comm

Public Class Admin_TemplateEdit
    Inherits System.Web.UI.Page
    Dim Dr As SqlDataReader
    ''' <summary>
    ''' Shared by the save and display branches to hold one query result at a time; each branch
    ''' clears or disposes it and sets it back to Nothing once the row values have been copied into
    ''' locals.
    ''' </summary>
    Dim Dt As DataTable

    ''' <summary>
    ''' Handles every request to the page in one of three ways. A Default query value toggles the
    ''' sibling default. A posted Submit saves, deletes or restores the template. Otherwise the
    ''' editor form is rendered. The first two end with a script redirect back to this page, so a
    ''' reload does not repeat the action.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AdminID As Integer = 0
        Dim P As String = ",0,"
        ' AdminID and P are handed to the login check and are not read again in this method.
        YTComm.Admin.CheckLogin(AdminID, P)
        ' The permission check runs before any query value is read, so a refused request gets only
        ' the message and touches neither files nor database.
        If YTComm.Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理模板！")
            Exit Sub
        End If
        '==================================判断ID有效
        Dim CategoryPath As String = ""
        Dim FName As String = ""
        ' TID is the info category being edited. CategoryPath and CategoryPID, passed with it to
        ' CheckTID, are what the Default and insert statements filter on or write for info pages.
        Dim CategoryID As Integer = YTComm.YTGlobal.Strint(Request.QueryString("TID"))
        Dim CategoryPID As Integer = 0
        Dim FDepth As Integer = 0
        YTComm.YTGlobal.CheckTID(CategoryID, CategoryPath, CategoryPID, FName, FDepth)
        Dim NCName As String = ""
        Dim NCPath As String = ""
        ' NID is the news category; its path and parent id replace the info ones only when the
        ' page is newslist.
        Dim NID As Integer = YTComm.YTGlobal.Strint(Request.QueryString("NID"))
        Dim NCPID As Integer = 0
        Dim NCDepth As Integer = 0
        YTComm.YTGlobal.CheckNID(NID, NCPath, NCPID, NCName, NCDepth)
        Dim NewsID As String = ""
        Dim PreName As String = ""
        Dim FileName As String = ""
        Dim TemplateHtmlNow As String = ""
        Dim TemplateDataUpDate As String = ""
        ' Default carries the sibling-default toggle: 1 clears, 2 (or any larger value) sets, and
        ' 0 or missing does nothing; see the block below the Select Case.
        Dim Default1 As Integer = YTComm.YTGlobal.Strint(Request.QueryString("Default"))
        Dim ID As Integer = YTComm.YTGlobal.Strint(Request.QueryString("ID"))
        ' P names the page template being edited and becomes both the D_PageName value and the
        ' start of the file name. It is lower-cased so the Select Case and the stored names match
        ' whatever case the link used.
        Dim P_ As String = LCase(YTComm.YTGlobal.ReplaceTitle(Request.QueryString("P")))
        ' Looks up template ID among the cached templates with t_type 0; when none matches, the
        ' whole body below is skipped and the response stays empty.
        Dim Xml As System.Xml.XmlNode = YTComm.YTGlobal.LoadCacheList("template").DocumentElement.SelectSingleNode("template[@t_id='" & ID & "' and @t_type='0']")
        If Xml Is Nothing = False Then
            ' t_folder is the folder under Resource/Template that holds this template's page
            ' files; t_name is only shown in the breadcrumb.
            Dim Temp As String = Xml.Attributes("t_folder").Value
            Dim TemplateName As String = Xml.Attributes("t_name").Value
            Xml = Nothing
            Dim Name As String
            Dim Text As String
            Dim PName As String
            ' Text and Name are parallel lists split on ∮. Entry i of Text labels form field
            ' Template_i, and entry i of Name is the hint shown beside it, so any label added here
            ' needs a matching hint slot, which may be empty, in Name.
            Text = "网站标题∮网站关键词∮网站描述∮模板内容" '备注和模板内容以后可增加更多标志信息
            Name = "∮∮∮"
            ' Each case sets the label and hint lists for one page and decides whether it is kept
            ' per category. Cases that set PreName store one file per category. Cases that zero
            ' CategoryID share one file and row for the whole template. Cases doing neither keep
            ' the incoming TID in the database row but still share one file.
            Select Case P_
                Case "city"
                    CategoryID = 0
                    PName = "地区页"
                Case "headiframe"
                    CategoryID = 0
                    PName = "头部框架"
                Case "category"
                    CategoryID = 0
                    PName = "分类页"
                Case "infolist"
                    PName = "信息列表页"
                    ' With CategoryID 12 the file becomes infolist_12.html, so each category can
                    ' have its own list layout beside the template's other pages.
                    PreName = "_" & CategoryID
                    Text = Text & "∮查询条件∮排序∮返回字段∮默认返回记录数"
                    Name = Name & "∮查询条件格式 接受参数名:数据类型:查询条件表达式（接受值用{@value@}表示）<br />（每个查询条件以回车分隔）" & _
                    "<br />∮排序条件格式 参数:值:排序方式（以回车分隔）<br />∮∮"
                Case "infosearch"
                    PName = "信息搜索页"
                    Text = Text & "∮排序∮返回字段∮默认返回记录数"
                    Name = Name & "∮排序条件格式 参数:值:排序方式（以回车分隔）<br />∮∮"
                Case "info"
                    PName = "信息显示页"
                    PreName = "_" & CategoryID
                Case "newslist"
                    ' For news lists the news category id takes the place of CategoryID. NewsID =
                    ' "news" switches the cache rebuild from the Category table and CategoryList
                    ' cache to newsCategory and newsCategoryList.
                    CategoryID = NID
                    NewsID = "news"
                    CategoryPID = NCPID
                    CategoryPath = NCPath
                    PName = "新闻列表页"
                    PreName = "_" & CategoryID
                    ' Only one label is added while Name stays at four entries; the extra ∮
                    ' appended to Name before splitting gives the fifth, empty, hint slot.
                    Text = Text & "∮默认返回记录数"
                Case "newssearch"
                    PName = "新闻搜索页"
                    Text = Text & "∮默认返回记录数"
                    Name = Name & "∮"
                Case "news"
                    CategoryID = 0
                    PName = "新闻显示页"
                Case "infoadd1"
                    CategoryID = 0
                    Text = "网站标题∮网站关键词∮网站描述∮分类选择∮地区选择"
                    Name = "∮∮∮∮"
                    PName = "信息发布地区类别选择页"
                Case "infoadd"
                    PName = "信息发布页"
                    ' Each html(n) entry is a separate field; the five added labels are matched by
                    ' five added hint slots in Name, the fourth of which is {@verifyqa@}.
                    Text = Text & "∮标题上色<br />html(1)∮预览图片上传<br />html(2)∮图片上传<br />html(3)∮验证问答<br />html(4)∮验证码<br />html(5)"
                    Name = Name & "∮∮∮∮{@verifyqa@}∮"
                    PreName = "_" & CategoryID
                Case "userreg"
                    CategoryID = 0
                    PName = "会员注册页"
                    Text = Text & "∮激活邮件∮关闭注册∮{@html(1)@}∮{@html(2)@}∮{@html(3)@}∮{@html(4)@}∮{@html(5)@}∮{@html(6)@}∮{@html(7)@}"
                    Name = Name & "∮激活邮件发送的内容。{$url$}(会员激活链接)∮∮验证问答:{$getverifyqa$}∮验证码"
                    Name = Name & "∮Email<br />{$getcache(userset,0)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮电话(tel)<br />{$getcache(userset,3)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮QQ(qq)<br />{$getcache(userset,6)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮头像(userface)<br />{$getcache(userset,9)$}:0.隐藏,1.显示"
                    Name = Name & "∮联系人(realname)<br />{$getcache(userset,12)$}:0.隐藏,1.显示,2.必填"
                Case "userregagreement"
                    CategoryID = 0
                    PName = "会员注册协议页"
                Case "login"
                    CategoryID = 0
                    PName = "会员登陆页"
                    Text = Text & "∮验证码<br />html(1)"
                    Name = Name & "∮"
                Case "forgetpwd"
                    CategoryID = 0
                    PName = "忘记密码页"
                    Text = Text & "∮验证邮件∮密码重设页"
                    Name = Name & "∮{$url$}(会员密码重设链接)∮"
                Case "alertlogin"
                    CategoryID = 0
                    PName = "弹出式会员登陆框"
                    ' Replaces rather than extends the default lists, so this page has only a
                    ' content field and a captcha field, without the title, keyword and
                    ' description fields.
                    Text = "模板内容∮验证码<br />html(1)"
                    Name = "∮{@code@}"
                Case "embedlogin"
                    CategoryID = 0
                    PName = "嵌入式会员登陆框"
                    Text = "未登录∮验证码<br />html(1)∮已登录"
                    Name = "∮{@code@}∮"
                Case "help"
                    PName = "帮助中心信息显示页"
                Case "web"
                    PName = "网址导航"
                Case "weblist"
                    PName = "网址导航列表"
                Case "showerr"
                    CategoryID = 0
                    PName = "显示错误"
                Case "useredit"
                    CategoryID = 0
                    PName = "用户资料修改页"
                    ' Here Text has nine entries, two of them empty labels, while Name builds
                    ' eight hints; the trailing ∮ added before splitting supplies the ninth.
                    Text = "模板内容∮{@html(1)@}∮∮{@html(2)@}∮∮{@html(3)@}∮{@html(4)@}∮{@html(5)@}∮{@html(6)@}"
                    Name = "∮Email<br />{$getcache(userset,1)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮Email已认证时显示(注不能修改)"
                    Name = Name & "∮电话(tel)<br />{$getcache(userset,4)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮电话已认证时显示(注不能修改)"
                    Name = Name & "∮QQ(qq)<br />{$getcache(userset,7)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮头像(userface)<br />{$getcache(userset,10)$}:0.隐藏,1.显示"
                    Name = Name & "∮联系人(realname)<br />{$getcache(userset,13)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮实名已认证时显示(注不能修改)"
                Case "userinfoedit"
                    PName = "信息编辑页"
                    Text = "模板内容∮标题上色<br />html(1)∮预览图片上传<br />html(2)∮图片上传<br />html(3)"
                    Name = "∮∮∮"
                    PreName = "_" & CategoryID
                Case "comedit"
                    CategoryID = 0
                    PName = "商铺开通/编辑"
                    Text = "模板内容"
                Case "admin_comedit"
                    CategoryID = 0
                    PName = "商铺编辑"
                    Text = "模板内容"
                Case "admin_useredit"
                    CategoryID = 0
                    PName = "后台会员编辑页"
                    Text = "模板内容∮{@html(1)@}∮{@html(2)@}∮{@html(3)@}∮{@html(4)@}∮{@html(5)@}"
                    Name = "∮Email<br />{$getcache(userset,2)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮电话(tel)<br />{$getcache(userset,5)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮QQ(qq)<br />{$getcache(userset,8)$}:0.隐藏,1.显示,2.必填"
                    Name = Name & "∮头像(userface)<br />{$getcache(userset,11)$}:0.隐藏,1.显示"
                    Name = Name & "∮联系人(realname)<br />{$getcache(userset,14)$}:0.隐藏,1.显示,2.必填"
                Case "admin_infoedit"
                    PName = "后台信息编辑页"
                    Text = "模板内容∮标题上色<br />html(1)∮预览图片上传<br />html(2)∮图片上传<br />html(3)"
                    Name = "∮∮∮"
                    PreName = "_" & CategoryID
                ' Any unknown or missing P falls back to the home page. P_ becomes index, so later
                ' file names, row filters and redirects all use index.
                Case Else
                    CategoryID = 0
                    P_ = "index"
                    PName = "首页"
            End Select
            ' Only per-category rows take part here; pages that zeroed CategoryID ignore the
            ' Default parameter and go on to the save or display branch.
            If Default1 > 0 And CategoryID > 0 Then
                ' Maps the query value onto the flag: Default=1 gives 0 (clear) and Default=2
                ' gives 1 (set); a value of 3 or more also becomes 1.
                Default1 = Default1 - 1
                If Default1 <> 0 Then Default1 = 1
                ' Clears the flag on every row of this template and page under the same parent
                ' category. Setting it below then leaves only this category's row flagged among
                ' its siblings.
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & _
                "TemplateData] Set D_Default=0 Where D_Type=0 And D_CategoryPID=" & _
                CategoryPID & " And D_TID=" & ID & " And D_PageName='" & P_ & "'")
                If Default1 = 1 Then
                    DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & _
                    "TemplateData] Set D_Default=1 Where D_Type=0 And D_CategoryID=" & _
                    CategoryID & " And D_TID=" & ID & " And D_PageName='" & P_ & "'")
                End If
                ' Rebuilds the category and template-data caches from the tables so pages reading
                ' them see the new default; the same pair runs after a save.
                YTComm.YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & NewsID & "Category] Order By T_OrderID", NewsID & "Category", NewsID & "CategoryList")
                YTComm.YTGlobal.DataToXml("Select D_ID,D_TID,D_CategoryID,D_CategoryPID,D_PageName,D_Default,D_Type From [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData]", "TemplateData", "TemplateDataList")
                If NewsID <> "" Then
                    ' Redirects without the Default parameter, so the toggle is not repeated on
                    ' reload; news lists come back by NID, other pages by TID.
                    Response.Write("<script>location='Admin_TemplateEdit.aspx?NID=" & NID & "&ID=" & ID & "&P=" & P_ & "';</script>")
                Else
                    Response.Write("<script>location='Admin_TemplateEdit.aspx?TID=" & CategoryID & "&ID=" & ID & "&P=" & P_ & "';</script>")
                End If
                Exit Sub
            ElseIf Request.Form("Submit") <> "" Then
                Dim text2 As String = ""
                ' Collects every posted field whose name contains template_ in any case, i.e. the
                ' Template_i inputs. They are joined by ∮ into the same layout the file and D_Text
                ' hold.
                For Each Key As String In Request.Form
                    If InStr(LCase(Key), "template_") Then
                        text2 = text2 & YTComm.YTGlobal.AdminReplace(Request.Form(Key)) & "∮"
                    End If
                Next
                Dim Update As Integer = YTComm.YTGlobal.Strint(Request.Form("UP"))
                ' Drops the ∮ left after the last value by the loop.
                text2 = Left(text2, text2.Length - 1)
                ' When the joined text begins with del, this page is removed: the file under the
                ' template folder and its TemplateData row are both deleted.
                If Left(text2, 3) = "del" Then
                    If IO.File.Exists(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Template/" & Temp & "/" & P_ & PreName & ".html")) Then _
                    IO.File.Delete(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Template/" & Temp & "/" & P_ & PreName & ".html"))
                    DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=0 And D_CategoryID=" & _
                    CategoryID & " And D_TID=" & ID & " And D_PageName='" & P_ & "'")
                Else
                    ' Reads the existing row first. Whether one exists decides update versus
                    ' insert, and its D_Text and D_DataUpDate are what the restore choice writes
                    ' back.
                    Dt = DbHelper.ExecuteDataset("Select D_Text,D_DataUpDate From [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=0 And D_CategoryID=" & _
                    CategoryID & " And D_TID=" & ID & " And D_PageName='" & P_ & "'").Tables(0)
                    If Dt.Rows.Count > 0 Then
                        TemplateHtmlNow = Dt.Rows(0)("D_Text").ToString
                        TemplateDataUpDate = Dt.Rows(0)("D_DataUpDate").ToString
                        Dt.Clear() : Dt = Nothing
                        ' UP comes from the form's update-type radios. 0 (cache) writes the posted
                        ' text to the file. 1 (database) stores it only in D_Text. Anything else
                        ' (restore) ignores it and copies D_Text back into the file.
                        Select Case Update
                            Case 0
                                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & _
                                "TemplateData] Set D_HtmlUpDate=getdate() Where D_Type=0 And D_CategoryID=" & _
                                CategoryID & " And D_TID=" & ID & " And D_PageName='" & P_ & "'")
                                ' Any '' pairs in the posted text are collapsed to a single quote
                                ' in the file, while the database branch keeps text2 as is inside
                                ' its SQL literal.
                                YTComm.YTGlobal.WriteFile("Resource/Template/" & Temp & "/" & P_ & PreName & ".html", text2.Replace("''", "'"))
                            Case 1
                                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & _
                                "TemplateData] Set D_DataUpDate=getdate(),D_Text='" & _
                                text2 & "' Where D_Type=0 And D_CategoryID=" & _
                                CategoryID & " And D_TID=" & ID & " And D_PageName='" & P_ & "'")
                            Case Else
                                ' Setting D_HtmlUpDate to the stored D_DataUpDate makes both
                                ' timestamps on the form equal after a restore.
                                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & _
                                "TemplateData] Set D_HtmlUpDate='" & TemplateDataUpDate & "' Where D_Type=0 And D_CategoryID=" & _
                                CategoryID & " And D_TID=" & ID & " And D_PageName='" & P_ & "'")
                                YTComm.YTGlobal.WriteFile("Resource/Template/" & Temp & "/" & P_ & PreName & ".html", TemplateHtmlNow)
                        End Select
                    Else
                        ' No row exists yet for this template, page and category, so one is
                        ' inserted. D_Text always gets the posted text, and FileName is reused to
                        ' build the column list.
                        Dt.Clear() : Dt = Nothing
                        FileName = "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & _
                        "TemplateData] (D_CategoryID,D_CategoryPID,D_CategoryPath,D_TID,D_PageName,D_Text"
                        Dim Values As String = "(" & CategoryID & "," & CategoryPID & ",'" & CategoryPath & "'," & ID & ",'" & P_ & "','" & text2 & "'"
                        ' UP=1 stamps only the data time and leaves the file alone. UP=0 or 2
                        ' stamps the file time and writes the file, since with no stored row there
                        ' is nothing to restore from.
                        If Update = 1 Then
                            FileName = FileName & ",D_DataUpDate"
                            Values = Values & ",getdate()"
                        Else
                            FileName = FileName & ",D_HtmlUpDate"
                            Values = Values & ",getdate()"
                            ' Same quote collapsing as the update branch.
                            YTComm.YTGlobal.WriteFile("Resource/Template/" & Temp & "/" & P_ & PreName & ".html", text2.Replace("''", "'"))
                        End If
                        FileName = FileName & ") values " & Values & ")"
                        DbHelper.ExecuteNonQuery(FileName)
                    End If
                End If
                ' Refreshes both caches after any save or delete so the new row or removal shows
                ' in the lists.
                YTComm.YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & NewsID & "Category] Order By T_OrderID", NewsID & "Category", NewsID & "CategoryList")
                YTComm.YTGlobal.DataToXml("Select D_ID,D_TID,D_CategoryID,D_CategoryPID,D_PageName,D_Default,D_Type From [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData]", "TemplateData", "TemplateDataList")
                ' Same redirect as after a default toggle, so a reload does not resubmit the form.
                If P_ = "newslist" Then
                    Response.Write("<script>location='Admin_TemplateEdit.aspx?NID=" & NID & "&ID=" & ID & "&P=" & P_ & "';</script>")
                Else
                    Response.Write("<script>location='Admin_TemplateEdit.aspx?TID=" & CategoryID & "&ID=" & ID & "&P=" & P_ & "';</script>")
                End If
                Exit Sub
            End If
            ' -1 means no TemplateData row was found; it keeps the set and clear default buttons
            ' hidden.
            Default1 = -1
            ' The file, not the database row, is what the editor shows. An empty read leaves both
            ' times as placeholders and skips the row lookup entirely.
            TemplateHtmlNow = YTComm.YTGlobal.ReadFile("Resource/Template/" & Temp & "/" & P_ & PreName & ".html")
            If TemplateHtmlNow = "" Then
                ' FileName is reused from here on to hold the file update time shown beside the
                ' radios.
                FileName = "暂无"
                TemplateDataUpDate = "暂无"
            Else
                Dt = DbHelper.ExecuteDataset("Select D_HtmlUpDate,D_DataUpDate,D_Default From [" & ConfigurationManager.AppSettings("TablePrefix") & _
                "TemplateData] Where D_Type=0 And D_CategoryID=" & _
                CategoryID & " And D_TID=" & ID & " And D_PageName='" & P_ & "'").Tables(0)
                If Dt.Rows.Count > 0 Then
                    FileName = Dt.Rows(0)("D_HtmlUpDate").ToString
                    TemplateDataUpDate = Dt.Rows(0)("D_DataUpDate").ToString
                    Default1 = CInt(Dt.Rows(0)("D_Default"))
                End If
                Dt.Dispose() : Dt = Nothing
            End If
            '到这里开始写程序
            Dim Tp As String() = Split(TemplateHtmlNow & (Replace(Space(UBound(Split(Text, "∮")) + 1) & "∮∮∮", " ", "∮")), "∮")
            For i As Integer = 0 To UBound(Tp)
                ' Encoding lets the stored markup show as text inside the textarea and value
                ' attributes instead of ending them early.
                Tp(i) = Server.HtmlEncode(Tp(i))
            Next
            Response.Write("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCr)
            Response.Write("<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCr)
            Response.Write("<head>" & vbCr)
            Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"" />" & vbCr)
            Response.Write("<script language=""javascript"" src=""../js/jquery.js""></script>" & vbCr)
            Response.Write("<script language=""javascript"" src=""../js/CreateSelect.js""></script>" & vbCr)
            Response.Write("<LINK rel=""stylesheet"" type=""text/css"" href=""Css/style.css""> " & vbCr)
            Response.Write("</head>" & vbCr)
            Response.Write("<body>" & vbCr)
            Response.Write(vbTab & "<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"" class=""M_B8"">" & vbCr)
            Response.Write(vbTab & "  <tr>" & vbCr)
            Response.Write(vbTab & vbTab & "<td height=""31"" background=""Images/Li_1.gif"" class=""Li_Top"">" & vbCr)
            Response.Write(vbTab & vbTab & "当前位置：首页 &gt; <a href=""Admin_Template.aspx"">模板风格</a>" & vbCr)
            Response.Write(vbTab & vbTab & "&gt; <a href=""Admin_Template.aspx?id=" & ID & """>" & TemplateName & "</a>" & vbCr)
            Response.Write(vbTab & vbTab & "&gt; 编 辑 (<font color=red>" & PName & "</font>) 模 板</td>" & vbCr)
            Response.Write(vbTab & "  </tr>" & vbCr)
            Response.Write(vbTab & "</table>" & vbCr)
            ' These info pages keep one file per category, so they get a category picker that
            ' reloads the editor for the chosen TID.
            If P_ = "infolist" OrElse P_ = "infoadd" OrElse P_ = "admin_infoedit" OrElse P_ = "userinfoedit" OrElse P_ = "info" Then
                Response.Write(vbTab & "<div class=""Li_Lm"">" & vbCr)
                Response.Write(vbTab & vbTab & "<ul>" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & "<li>" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & vbTab & " 分类模板：" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & vbTab & " <span id=""CategoryList""><input name=""TID"" id=""TID"" type=""hidden"" value=""0""></span>" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & vbTab & " <input type=""button"" onClick=""location='?p=" & P_ & "&id=" & ID & "&TID='+$('#TID').val();"" value=""确认"">" & vbCr)
                ' The default button appears only for a saved row on a real category. Its link
                ' sends Default=2 to set and Default=1 to clear, matching the mapping done near
                ' the top.
                If Default1 <> -1 And CategoryID > 0 Then
                    If Default1 = 0 Then
                        Response.Write("<input name=""Default"" id=""Default"" type=""button"" value=""设置同级默认此模板"" onClick=""location='?p=" & P_ & "&id=" & ID & "&TID=" & CategoryID & "&Default=2';"" />" & vbCr)
                    Else
                        Response.Write("<input name=""Default"" id=""Default"" type=""button"" value=""取消同级默认此模板"" onClick=""location='?p=" & P_ & "&id=" & ID & "&TID=" & CategoryID & "&Default=1';"" />" & vbCr)
                    End If
                End If
                Response.Write(vbTab & vbTab & vbTab & "</li>" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & "<div class=""clr""></div>" & vbCr)
                Response.Write(vbTab & vbTab & "</ul>" & vbCr)
                Response.Write(vbTab & vbTab & "<div class=""clr""></div>" & vbCr)
                Response.Write(vbTab & "</div>" & vbCr)
                Response.Write(vbTab & "<script language=""javascript"">" & vbCr)
                Response.Write(vbTab & "$(function(){" & vbCr)
                ' CreateSelect is given the span, the hidden TID input, the current id and
                ' ../ajax/Category. The callback passed to it hides the default button whenever
                ' TID no longer equals the loaded category, since that button's link targets the
                ' loaded one.
                Response.Write(vbTab & vbTab & vbTab & "CreateSelect(""CategoryList"",""TID""," & CategoryID & ",0,'选择分类',function(){$('#TID').val()!=" & CategoryID & "?$('#Default').hide():$('#Default').show();},""../ajax/Category"");" & vbCr)
                Response.Write(vbTab & "});" & vbCr)
                Response.Write(vbTab & "</script>" & vbCr)
            End If
            ' News lists use the same picker bound to NID and the news category feed.
            If P_ = "newslist" Then
                Response.Write(vbTab & "<div class=""Li_Lm"">" & vbCr)
                Response.Write(vbTab & vbTab & "<ul>" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & "<li>" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & vbTab & " 分类模板：" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & vbTab & " <span id=""CategoryList""><input name=""NID"" id=""NID"" type=""hidden"" value=""0""></span>" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & vbTab & " <input type=""button"" onClick=""location='?p=" & P_ & "&id=" & ID & "&NID='+$('#NID').val();"" value=""确认"">" & vbCr)
                ' Same rule as the info picker, keyed by NID, which for news lists equals
                ' CategoryID.
                If Default1 <> -1 And NID > 0 Then
                    If Default1 = 0 Then
                        Response.Write("<input name=""Default"" id=""Default"" type=""button"" value=""设置同级默认此模板"" onClick=""location='?p=" & P_ & "&id=" & ID & "&NID=" & NID & "&Default=2';"" />" & vbCr)
                    Else
                        Response.Write("<input name=""Default"" id=""Default"" type=""button"" value=""取消同级默认此模板"" onClick=""location='?p=" & P_ & "&id=" & ID & "&NID=" & NID & "&Default=1';"" />" & vbCr)
                    End If
                End If
                Response.Write(vbTab & vbTab & vbTab & "</li>" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & "<div class=""clr""></div>" & vbCr)
                Response.Write(vbTab & vbTab & "</ul>" & vbCr)
                Response.Write(vbTab & vbTab & "<div class=""clr""></div>" & vbCr)
                Response.Write(vbTab & "</div>" & vbCr)
                Response.Write(vbTab & "<script language=""javascript"">" & vbCr)
                Response.Write(vbTab & "$(function(){" & vbCr)
                Response.Write(vbTab & vbTab & vbTab & "CreateSelect(""CategoryList"",""NID""," & NID & ",0,""选择分类"",function(){$(""#NID"").val()!=" & NID & "?$('#Default').hide():$('#Default').show();},""../ajax/NewsCategory"");" & vbCr)
                Response.Write(vbTab & "});" & vbCr)
                Response.Write(vbTab & "</script>" & vbCr)
            End If
            Response.Write(vbTab & "<form name=""form1"" method=""post"">" & vbCr)
            Response.Write(vbTab & vbTab & "<table width=""99%"" border=""0"" align=""center"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#BCCFE6"">" & vbCr)
            ' The trailing ∮ added to Name gives tp_ one entry more than Name alone, covering
            ' pages whose hint list is one short of the labels.
            Dim tpl As String() = Split(Text, "∮")
            Dim tp_ As String() = Split(Name & "∮", "∮")
            If IsArray(tpl) Then
                ' Field i is named Template_i and filled from Tp(i); those names are what the save
                ' loop's template_ match picks up.
                For i As Double = 0 To Val(UBound(tpl))
                    ' The return-field and default-count labels get one-line inputs. Every other
                    ' label, including empty ones, gets a resizable textarea with its hint in the
                    ' third column.
                    If tpl(i) = "返回字段" Then
                        Response.Write("<tr><td class=""Li_LB1"">返回字段：</td><td class=""Li_LB2""><input name=""Template_" & i & """  id=""Template_" & i & """ type=""text"" size=""60"" value=""" & Tp(i) & """ /></td><td valign=""top"" class=""Li_LB2"">用" & Chr(-24144) & "," & Chr(-24143) & "分割</td></tr>")
                    ElseIf tpl(i) = "默认返回记录数" Then
                        Response.Write("<tr><td class=""Li_LB1"">默认返回记录数：</td><td class=""Li_LB2""><input name=""Template_" & i & """  id=""Template_" & i & """ type=""text"" size=""6"" value=""" & Tp(i) & """ /></td><td valign=""top"" class=""Li_LB2""></td></tr>")
                    Else
                        Response.Write("<tr><td width=""150"" class=""Li_LB1"">" & tpl(i) & "：</td><td class=""Li_LB2""><textarea name=""Template_" & i & """ rows=""5"" id=""Template_" & i & """>" & Tp(i) & "</textarea><img src=""../images/minus.gif"" style=""cursor:pointer"" onclick=""Minus(this);""/><img src=""../images/plus.gif"" style=""cursor:pointer"" onclick=""Plus(this);""/></td><td valign=""top"" class=""Li_LB2"" width=""300"">" & tp_(i) & "</td></tr>")
                    End If
                Next
            End If
            Tp = Nothing
            tpl = Nothing
            tp_ = Nothing
            Response.Write(vbTab & vbTab & " <tr>" & vbCr)
            Response.Write(vbTab & vbTab & "   <td class=""Li_LB1"">更新类型：</td>" & vbCr)
            ' The radio values are the UP codes the save branch switches on; cache (0) is
            ' preselected.
            Response.Write(vbTab & vbTab & "   <td class=""Li_LB2""><input name=""UP"" type=""radio"" value=""0"" checked=""checked"" />" & vbCr)
            Response.Write(vbTab & vbTab & "     缓存" & vbCr)
            Response.Write(vbTab & "           <input type=""radio"" name=""UP"" value=""1"" />" & vbCr)
            Response.Write(vbTab & "           数据库" & vbCr)
            Response.Write(vbTab & "           <input type=""radio"" name=""UP"" value=""2"" />" & vbCr)
            Response.Write("           还原</td>" & vbCr)
            Response.Write(vbTab & vbTab & "   <td class=""Li_LB2"">缓存更新时间：")
            ' Shows the file update time, or the placeholder when the file was empty.
            Response.Write(FileName)
            Response.Write("<br />" & vbCr)
            Response.Write(vbTab & vbTab & "     数据库更新时间：")
            Response.Write(TemplateDataUpDate)
            Response.Write("</td>" & vbCr)
            Response.Write(vbTab & vbTab & " </tr>" & vbCr)
            Response.Write(vbTab & vbTab & " <tr>" & vbCr)
            Response.Write(vbTab & vbTab & "   <td colspan=""3"" align=""center"" class=""Li_LB4"">" & vbCr)
            Response.Write(vbTab & "  " & vbTab & "   <input name=""Submit"" type=""submit"" class=""Ok_Input"" value=""提交"">" & vbCr)
            Response.Write(vbTab & vbTab & "   </td>" & vbCr)
            Response.Write(vbTab & vbTab & " </tr>" & vbCr)
            Response.Write(vbTab & vbTab & "</table>" & vbCr)
            Response.Write(vbTab & "</form>" & vbCr)
            Response.Write(vbTab & "<script language=""javascript"">" & vbCr)
            Response.Write(vbTab & "<!--//" & vbCr)
            Response.Write(vbTab & vbTab & "$(function(){" & vbCr)
            ' On load, each textarea is stretched to its cell's height less 6 pixels when the cell
            ' is taller. Its width is set to the cell's less 50 pixels, leaving room for the two
            ' size buttons.
            Response.Write(vbTab & vbTab & vbTab & "$.each($('textarea'), function(i, n){" & vbCr)
            Response.Write(vbTab & vbTab & vbTab & vbTab & "if($(n).parent().height()>$(n).height()+6){$(n).height($(n).parent().height()-6);}" & vbCr)
            Response.Write(vbTab & vbTab & vbTab & vbTab & "$(n).width($(n).parent().width()-50);" & vbCr)
            Response.Write(vbTab & vbTab & vbTab & "}); " & vbCr)
            Response.Write(vbTab & vbTab & "});" & vbCr)
            ' Minus shrinks only while the textarea is over 200 pixels, so a click never takes it
            ' to zero or below; Plus grows by the same step with no upper limit.
            Response.Write(vbTab & vbTab & "function Minus(T){if($(T).prevAll('textarea').height()>200)$(T).prevAll('textarea').height($(T).prevAll('textarea').height()-200);}" & vbCr)
            Response.Write(vbTab & vbTab & "function Plus(T){$(T).prevAll('textarea').height($(T).prevAll('textarea').height()+200);}" & vbCr)
            Response.Write(vbTab & "//-->" & vbCr)
            Response.Write(vbTab & "</script>" & vbCr)
            Response.Write("</body>" & vbCr)
            Response.Write("</html>" & vbCr)
        End If
    End Sub
End Class
