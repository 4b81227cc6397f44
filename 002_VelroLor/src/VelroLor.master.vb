Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml
Imports VelroLor.Comm
Imports VelroLor.Data

Partial Public Class Admin_Template
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' T_DefaultID holds the t_id of the default type-0 template in the cached list. ThisID is the
    ''' template this request targets, after Page_Load has checked it or replaced it with the
    ''' default.
    ''' </summary>
    Public T_DefaultID, ThisID As Integer
    ''' <summary>
    ''' Each action handler sets ErrStr to a script snippet that shows an alert and/or redirects. A
    ''' non-empty value after dispatch makes Page_Load write it and end the response instead of
    ''' rendering the page.
    ''' </summary>
    Dim ErrStr As String
    ''' <summary>
    ''' Loaded when the page object is built, before Page_Load runs. The handlers query it with
    ''' XPath, so it reflects the template list as it stood before any change made in this request.
    ''' </summary>
    Dim XmlDoc As XmlDocument = YTGlobal.LoadCacheList("template")
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Action As String
        Admin.CheckLogin()
        If Admin.CheckPermissions() = False Then
            Response.Write("您无权管理模板！")
            Response.End()
        End If
        ' The action is lower-cased, so matching ignores case. A missing or unknown act runs no
        ' handler and leaves ErrStr empty.
        Action = YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        Select Case Action
            Case "default"
                SetDefault()
            Case "add"
                Add()
            Case "del"
                Del()
            Case "edit"
                Edit()
            Case "update"
                Update()
        End Select

        ' Update can return with ErrStr still empty when its folder holds no .html files. That
        ' case falls through to normal rendering.
        If ErrStr <> "" Then
            XmlDoc = Nothing
            ' The cached list is released and YTGlobal.DataToXml is called with a select of the
            ' whole prefixed Template table. This happens after every handler that set ErrStr,
            ' including those that only reported an error.
            YTGlobal.DataToXml("Select * From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Template]", "Template", "TemplateList")
            Response.Write(ErrStr)
            Response.End()
        End If
        ' This needs a default type-0 template node to exist, or the attribute access fails. If
        ' several match, SelectSingleNode returns the first in document order.
        T_DefaultID = CInt(XmlDoc.DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='0']").Attributes("t_id").Value)
        ' A positive ID must name an existing type-0 template. Zero or less falls back to the
        ' default, so a request with no ID shows the default template.
        If ThisID > 0 Then
            If XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & ThisID & "' and @t_type='0']") Is Nothing Then
                Response.Write("参数错误!")
                Response.End()
            End If
        Else
            ThisID = T_DefaultID
        End If
        XmlDoc = Nothing
    End Sub
    ''' <summary>
    ''' Renames ThisID after checking three things: the normalized name is non-empty, the template
    ''' exists, and no type-0 template already has that name. Renaming a template to its current
    ''' name matches itself and takes the duplicate branch.
    ''' </summary>
    Sub Edit()
        Dim TName As String
        TName = YTGlobal.ReplaceTitle(Request.Form("Edit_T_Name")).Replace("&nbsp;", "").ToLower
        If TName = "" Then
            ErrStr = "<script>alert('模板名不能为空！');history.go(-1);</script>"
            Exit Sub
        End If
        If XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & ThisID & "' and @t_type='0']") Is Nothing Then
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
            Exit Sub
        End If
        If XmlDoc.DocumentElement.SelectSingleNode("template[@t_name='" & TName & "' and @t_type='0']") Is Nothing Then
            ' Single quotes are doubled to keep the name inside the SQL literal. On success the
            ' page reloads on the same template.
            DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Template] Set T_Name='" & TName.Replace("'", "''") & "' Where T_Type=0 and T_ID=" & ThisID)
            ErrStr = "<script>location='Admin_Template.aspx?ID=" & ThisID & "';</script>"
        Else
            ErrStr = "<script>alert('模板名重复！');history.go(-1);</script>"
        End If
    End Sub
    ''' <summary>
    ''' This acts only when ThisID is a type-0 template that is not already the default. The old
    ''' default is cleared before the new one is set, so at most one type-0 row keeps T_Default=1
    ''' once both statements finish.
    ''' </summary>
    Sub SetDefault()
        If XmlDoc.DocumentElement.SelectSingleNode("template[@t_default='0' and @t_id='" & ThisID & "' and @t_type='0']") IsNot Nothing Then
            DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Template] Set T_Default=0 Where T_Type=0 and T_Default=1")
            DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Template] Set T_Default=1 Where T_Type=0 and T_ID=" & ThisID)
            ErrStr = "<script>location='Admin_Template.aspx';</script>"
        Else
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
        End If
    End Sub
    ''' <summary>
    ''' The folder is validated by TemplateFolderPath, so it must resolve inside the template base
    ''' directory. The name and folder are then checked together: a match on either one rejects the
    ''' add.
    ''' </summary>
    Sub Add()
        Dim Folder, TName As String
        Dim TDefaultNode As XmlNode
        Folder = YTGlobal.ReplaceTitle(Request.Form("T_Folder")).Replace("&nbsp;", "").ToLower
        TName = LCase(YTGlobal.ReplaceTitle(Request.Form("T_Name")))
        If (Folder = "") OrElse (TName = "") Then
            ErrStr = "<script>alert('模板名或目录为空！');history.go(-1);</script>"
            Exit Sub
        End If
        If TemplateFolderPath(Folder) = "" Then
            ErrStr = "<script>alert('模板目录错误！');history.go(-1);</script>"
            Exit Sub
        End If
        If XmlDoc.DocumentElement.SelectSingleNode("template[(@t_name='" & TName & "' or @t_folder='" & Folder & "')  and @t_type='0']") Is Nothing Then
            ' Directory.CreateDirectory does nothing if the folder already exists. The directory
            ' is made before the row is inserted.
            Directory.CreateDirectory(TemplateFolderPath(Folder))
            TDefaultNode = XmlDoc.DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='0']")
            ' The new row copies the three ad-size attributes from the current default template.
            ' Like Page_Load, this depends on a default node being present.
            DbHelper.ExecuteNonQuery("Insert Into [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Template] (T_Name,T_Folder,T_PicAdSize,T_WzAdSize,T_DmAdSize) values ('" & TName.Replace("'", "''") & "','" & Folder.Replace("'", "''") & "','" & TDefaultNode.Attributes("t_picadsize").Value & "','" & TDefaultNode.Attributes("t_wzadsize").Value & "','" & TDefaultNode.Attributes("t_dmadsize").Value & "')")
            TDefaultNode = Nothing
            ErrStr = "<script>alert('添加成功!');location='Admin_Template.aspx';</script>"
        Else
            ErrStr = "<script>alert('模板名或目录重复！');history.go(-1);</script>"
        End If
    End Sub
    ''' <summary>
    ''' The XPath requires t_default='0', so the default template can never be deleted. Its
    ''' TemplateData rows, matched by D_TID, go with it.
    ''' </summary>
    Sub Del()
        Dim DelPath As String
        Dim delnode As XmlNode = XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & ThisID & "' and @t_default='0' and @t_type='0']")
        If delnode Is Nothing Then
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
            Exit Sub
        Else
            DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Template] Where T_Type=0 and T_ID=" & ThisID)
            DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=0 and D_TID=" & ThisID)
            ' The folder goes through TemplateFolderPath, so a stored folder that resolves outside
            ' the base gives an empty path and no directory is removed. A valid one is deleted
            ' recursively.
            DelPath = TemplateFolderPath(delnode.Attributes("t_folder").Value)
            delnode = Nothing
            If DelPath <> "" AndAlso Directory.Exists(DelPath) Then Directory.Delete(DelPath, True)
            ErrStr = "<script>alert('删除成功!');location='Admin_Template.aspx';</script>"
        End If
    End Sub
    ''' <summary>
    ''' Reads every top-level .html file in the template's folder into TemplateData, one row per
    ''' page name and category. A row is inserted when none exists and updated otherwise.
    ''' </summary>
    Sub Update()
        Dim UPath, TempStr, TStr, Folder As String
        Dim TID, NameID, TLevel, ScriptID As Integer
        Dim TNode As XmlNode
        Dim CateXML, newsCateXML As XmlDocument
        Dim FolderInfo As DirectoryInfo
        Dim fc As FileInfo()
        Dim fd As FileInfo
        Dim NameArr() As String

        TStr = ""
        '检查@T_id
        TNode = XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & ThisID & "' and @t_type='0']")
        If TNode Is Nothing Then
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
            Exit Sub
        Else
            Folder = TNode.Attributes("t_folder").Value
        End If
        TNode = Nothing
        UPath = TemplateFolderPath(Folder)
        '检查目录
        If UPath = "" OrElse Directory.Exists(UPath) = False Then
            ErrStr = "<script>alert('文件夹不存在！');history.go(-1);</script>"
            Exit Sub
        End If
        '获取所有html文件
        FolderInfo = New DirectoryInfo(UPath)
        fc = FolderInfo.GetFiles("*.html", SearchOption.TopDirectoryOnly)
        For Each fd In fc
            ' The last five characters (".html") are dropped and each name gets a leading comma.
            ' For files index.html and info_12.html, TStr becomes ",index,info_12". Mid(...,2)
            ' later strips the first comma, giving {"index","info_12"}.
            TStr = TStr & "," & Left(fd.Name, Len(fd.Name) - 5)
        Next
        If TStr = "" Then Exit Sub
        NameArr = Split(Mid(LCase(TStr), 2), ",")
        '读入分类和资讯分类
        CateXML = YTGlobal.LoadCacheList("category")
        newsCateXML = YTGlobal.LoadCacheList("newscategory")

        For NameID = 0 To UBound(NameArr)

            TID = 0
            UPath = ""
            TempStr = ""
            TLevel = 0
            ScriptID = 0
            ' A recognized prefix splits the name into a base page name and a category ID. For
            ' "newslist_7": TID=7, the name becomes "newslist", UPath "_7", and ScriptID 2 selects
            ' the news-category lookup. Names without a prefix keep TID 0 and ScriptID 0.
            If Left(NameArr(NameID), 9) = "infolist_" Then
                TID = ParseTemplateID(Mid(NameArr(NameID), 10))
                UPath = "_" & TID
                NameArr(NameID) = "infolist"
                ScriptID = 1
            ElseIf Left(NameArr(NameID), 5) = "info_" Then
                TID = ParseTemplateID(Mid(NameArr(NameID), 6))
                UPath = "_" & TID
                NameArr(NameID) = "info"
                ScriptID = 1
            ElseIf Left(NameArr(NameID), 9) = "newslist_" Then
                TID = ParseTemplateID(Mid(NameArr(NameID), 10))
                UPath = "_" & TID
                NameArr(NameID) = "newslist"
                ScriptID = 2
            ElseIf Left(NameArr(NameID), 8) = "infoadd_" Then
                TID = ParseTemplateID(Mid(NameArr(NameID), 9))
                UPath = "_" & TID
                NameArr(NameID) = "infoadd"
                ScriptID = 1
            ElseIf Left(NameArr(NameID), 13) = "userinfoedit_" Then
                TID = ParseTemplateID(Mid(NameArr(NameID), 14))
                UPath = "_" & TID
                NameArr(NameID) = "userinfoedit"
                ScriptID = 1
            ElseIf Left(NameArr(NameID), 15) = "admin_infoedit_" Then
                TID = ParseTemplateID(Mid(NameArr(NameID), 16))
                UPath = "_" & TID
                NameArr(NameID) = "admin_infoedit"
                ScriptID = 1
            End If

            ' If the category is found, its path and parent ID are kept and ScriptID 0 marks the
            ' page to be saved. If it is missing, ScriptID 1 skips it. A negative TID from a
            ' non-numeric suffix such as "info_abc" leaves ScriptID at 1 and is skipped as well.
            If TID > 0 Then
                If ScriptID = 1 Then
                    ScriptID = 0
                    TNode = CateXML.DocumentElement.SelectSingleNode("category[@t_id='" & TID & "']")
                    If Not (TNode Is Nothing) Then
                        TempStr = TNode.Attributes("t_path").Value
                        TLevel = CInt(TNode.Attributes("t_pid").Value)
                        TNode = Nothing
                    Else
                        ScriptID = 1
                    End If
                ElseIf ScriptID = 2 Then
                    ScriptID = 0
                    TNode = newsCateXML.DocumentElement.SelectSingleNode("newscategory[@t_id='" & TID & "']")
                    If Not (TNode Is Nothing) Then
                        TempStr = TNode.Attributes("t_path").Value
                        TLevel = CInt(TNode.Attributes("t_pid").Value)
                        TNode = Nothing
                    Else
                        ScriptID = 1
                    End If
                End If
            ElseIf TID = 0 Then
                ' Pages with no category, such as "index" or "info_0", are stored under category 0
                ' with path ",0,".
                TempStr = ",0,"
                TLevel = 0
                ScriptID = 0
            End If
            '处理分类ID自定页面
            '处理非分类ID自定页面
            If ScriptID = 0 Then
                ' The query selects D_TID, which equals the validated, positive ThisID whenever a
                ' row matches. A zero result is therefore taken as no row and leads to an insert.
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select D_TID From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=0 And D_CategoryID=" & TID & " And D_TID=" & ThisID & " And D_PageName='" & NameArr(NameID) & "'")) = 0 Then
                    ' The file path is rebuilt from the base name plus UPath. For example, "info"
                    ' and "_12" give info_12.html. A row is keyed by type 0, category, template
                    ' and page name.
                    DbHelper.ExecuteNonQuery("Insert Into [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] (D_CategoryID,D_TID,D_PageName,D_CategoryPID,D_CategoryPath,D_DataUpDate,D_Text) values (" & TID & "," & ThisID & ",'" & NameArr(NameID) & "'," & TLevel & ",'" & TempStr & "',Getdate(),'" & YTGlobal.ReadFile("Resource/Template/" & Folder & "/" & NameArr(NameID) & UPath & ".html").Replace("'", "''") & "')")
                Else
                    DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Set D_CategoryPID=" & TLevel & ",D_CategoryPath='" & TempStr & "',D_DataUpDate=getDate(),D_Text='" & YTGlobal.ReadFile("Resource/Template/" & Folder & "/" & NameArr(NameID) & UPath & ".html").Replace("'", "''") & "' Where D_Type=0 And D_CategoryID=" & TID & " And D_TID=" & ThisID & " And D_PageName='" & NameArr(NameID) & "'")
                End If
            End If
        Next
        NameArr = Nothing
        CateXML = Nothing
        newsCateXML = Nothing
        ErrStr = "<script>alert('更新成功!');location='Admin_Template.aspx?id=" & ThisID & "';</script>"
    End Sub
    ''' <summary>
    ''' Text that CInt cannot convert, or a value beyond Integer range, gives -1. Update then treats
    ''' the file as unusable.
    ''' </summary>
    Private Function ParseTemplateID(ByVal Str As String) As Integer
        Try
            Return CInt(Str)
        Catch ex As InvalidCastException
            Return -1
        Catch ex As OverflowException
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Resolves Folder under WebPath + "Resource/Template/" and returns the full path only when it
    ''' stays inside that base. The prefix comparison ignores case. A folder such as "..\x", a
    ''' rooted path (Path.Combine returns it unchanged), or an empty Folder (the base without its
    ''' trailing separator) fails the prefix test and returns "".
    ''' </summary>
    Private Function TemplateFolderPath(ByVal Folder As String) As String
        Dim BasePath As String = Path.GetFullPath(Server.MapPath(System.Configuration.ConfigurationManager.AppSettings("WebPath") & "Resource/Template/")).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim FullPath As String = Path.GetFullPath(Path.Combine(BasePath, Folder)).TrimEnd(Path.DirectorySeparatorChar)
        If FullPath.StartsWith(BasePath, StringComparison.OrdinalIgnoreCase) Then Return FullPath
        Return ""
    End Function
End Class
