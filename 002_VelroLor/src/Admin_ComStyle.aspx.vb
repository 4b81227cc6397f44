' Code-behind for an admin page that manages type-1 style templates. Page_Load checks login and
' permission, then dispatches the "act" query value to one of five actions: set default, add,
' delete, rename or update. The "template" XML list is loaded once per page instance, and each
' action checks it before writing to the Template and TemplateData tables or to folders under
' Resource/ComStyle. An action reports back by storing a script in ErrStr. Page_Load writes that
' script and ends the response; otherwise it resolves T_DefaultID and ThisID.
Imports System.Xml
Imports System.IO
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Partial Public Class Admin_ComStyle
    Inherits System.Web.UI.Page

    Public T_DefaultID As Integer, ThisID As Integer
    Dim ErrStr As String
    ''' <summary>
    ''' Loaded when the page instance is built, so every action below checks the template list as it
    ''' was before this request's changes.
    ''' </summary>
    Dim XmlDoc As System.Xml.XmlDocument = YTGlobal.LoadCacheList("template")
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call Admin.CheckLogin(0, ",0,")
        If Not Admin.CheckPermissions("") Then
            Response.Write("您无权管理模板！")
            Response.End()
        End If

        ' The action name is lowercased, so the Case labels match whatever casing is used in the
        ' query string.
        Dim AdminAct As String = YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower()
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        Select Case AdminAct
            Case "default"
                Call SetDefault()
            Case "add"
                Call Add()
            Case "del"
                Call Del()
            Case "edit"
                Call Edit()
            Case "update"
                Call Update()
        End Select
        ' Every action sets ErrStr except Update when the folder has no .html files, so only in
        ' that case does the page go on to render normally.
        If ErrStr <> "" Then
            XmlDoc = Nothing
            ' After a change, DataToXml is called with a select over the whole Template table,
            ' tagged "Template"/"TemplateList".
            YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "Template]", "Template", "TemplateList")
            Response.Write(ErrStr)
            Response.End()
        End If
        ' This requires exactly-matching default type-1 template to exist; if SelectSingleNode
        ' finds none, reading its attributes fails.
        T_DefaultID = CInt(XmlDoc.DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='1']").Attributes("t_id").Value)
        ' A positive ID must name an existing type-1 template; any other value falls back to the
        ' default template.
        If ThisID > 0 Then
            If XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & ThisID & "' and @t_type='1']") Is Nothing Then
                Response.Write("参数错误!")
                Response.End()
            End If
        Else
            ThisID = T_DefaultID
        End If
        XmlDoc = Nothing
    End Sub
    Public Sub Edit()
        ' The new name is passed through ReplaceTitle, stripped of "&nbsp;" and lowercased before
        ' validation, so the duplicate check compares normalized names.
        Dim F_Name As String = YTGlobal.ReplaceTitle(Request.Form("Edit_T_Name")).Replace("&nbsp;", "").ToLower()
        If F_Name = "" Then
            ErrStr = "<script>alert('模板名不能为空！');history.go(-1);</script>"
            Exit Sub
        End If
        If XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & ThisID & "' and @t_type='1']") Is Nothing Then
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
            Exit Sub
        End If
        ' The check covers every type-1 template, including the one being edited, so renaming a
        ' template to its current name is reported as a duplicate.
        If XmlDoc.DocumentElement.SelectSingleNode("template[@t_name='" & F_Name & "' and @t_type='1']") Is Nothing Then
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Template] Set T_Name='" & F_Name.Replace("'", "''") & "' Where T_ID=" & ThisID)
            ErrStr = "<script>location='Admin_ComStyle.aspx?ID=" & ThisID & "';</script>"
        Else
            ErrStr = "<script>alert('模板名重复！');history.go(-1);</script>"
        End If
    End Sub
    Public Sub SetDefault()
        ' Only a type-1 template that is not already the default qualifies; "Is Nothing = False"
        ' means the node was found.
        If XmlDoc.DocumentElement.SelectSingleNode("template[@t_default='0' and @t_id='" & ThisID & "' and @t_type='1']") Is Nothing = False Then
            ' The old default is cleared before the new one is set. This order keeps a single
            ' T_Default=1 row among type-1 templates.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Template] Set T_Default=0 Where T_Type=1 And T_Default=1")
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Template] Set T_Default=1 Where T_Type=1 And T_ID=" & ThisID)
            ErrStr = "<script>location='Admin_ComStyle.aspx';</script>"
        Else
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
        End If
    End Sub
    Public Sub Add()
        ' F_Name holds the posted T_Folder value and becomes the directory name. F_FolderName
        ' holds the posted T_Name and is stored as T_Name.
        Dim F_Name As String = YTGlobal.ReplaceTitle(Request.Form("T_Folder")).Replace("&nbsp;", "").ToLower()
        Dim F_FolderName As String = LCase(YTGlobal.ReplaceTitle(Request.Form("T_Name")))
        If F_Name = "" OrElse F_FolderName = "" Then
            ErrStr = "<script>alert('模板名或目录为空！');history.go(-1);</script>"
            Exit Sub
        End If
        ' Both the name and the folder must be unused among type-1 templates.
        If XmlDoc.DocumentElement.SelectSingleNode("template[(@t_name='" & F_FolderName & "' or @t_folder='" & F_Name & "')  and @t_type='1']") IsNot Nothing Then
            ErrStr = "<script>alert('模板名或目录重复！');history.go(-1);</script>"
            Exit Sub
        End If
        Dim Path As String = Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/ComStyle/" & F_Name) '定义目录的路径
        ' This rejects folder values that resolve outside Resource/ComStyle, or to
        ' Resource/ComStyle itself, before anything is created.
        If Not IsInStyleFolder(Path) Then
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
            Exit Sub
        End If
        ' The directory is created before the row is inserted, so a failed insert can leave a
        ' folder with no Template row.
        Directory.CreateDirectory(Path) '创建目录
        DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "Template] (T_Name,T_Folder,T_Type) values ('" & F_FolderName.Replace("'", "''") & "','" & F_Name.Replace("'", "''") & "',1)")
        ErrStr = "<script>alert('添加成功!');location='Admin_ComStyle.aspx';</script>"

    End Sub
    Public Sub Del()
        ' The t_default='0' condition means the default template can never be deleted.
        Dim TemplateNode As XmlNode = XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & ThisID & "' and @t_default='0' and @t_type='1']")
        If TemplateNode Is Nothing = False Then
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Template] Where T_ID=" & ThisID)
            ' Removes the template's stored page texts, which Update keyed by D_TID.
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=1 And D_TID=" & ThisID)
            ' The folder name is read from the node before the node reference is cleared.
            Dim Path As String = Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/ComStyle/" & TemplateNode.Attributes("t_folder").Value) '定义目录的路径
            TemplateNode = Nothing
            If IsInStyleFolder(Path) AndAlso Directory.Exists(Path) Then
                Directory.Delete(Path, True)     '删除目录
            End If
            ErrStr = "<script>alert('删除成功!');location='Admin_ComStyle.aspx';</script>"
        Else
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
        End If


    End Sub
    ''' <summary>
    ''' Update rebuilds the stored page texts from the template folder. Each top-level .html file
    ''' becomes one TemplateData row, keyed by page name and category ID and inserted or
    ''' overwritten.
    ''' </summary>
    Public Sub Update()
        Dim UpdateFilelist As String = ""
        Dim TemplateNode As XmlNode = XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & ThisID & "' and @t_type='1']")
        If TemplateNode Is Nothing Then
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
            Exit Sub
        End If
        Dim P_Folder As String = TemplateNode.Attributes("t_folder").Value
        TemplateNode = Nothing
        Dim Path As String = Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/ComStyle/" & P_Folder)  '定义目录的路径
        If Not IsInStyleFolder(Path) Then
            ErrStr = "<script>alert('参数错误！');history.go(-1);</script>"
            Exit Sub
        End If
        If IO.Directory.Exists(Path) = False Then
            ErrStr = "<script>alert('文件夹不存在！');history.go(-1);</script>"
            Exit Sub
        End If
        Dim TempDirectoryInfo As DirectoryInfo = New DirectoryInfo(Path)
        Dim TempFileInfo() As FileInfo = TempDirectoryInfo.GetFiles("*.html", SearchOption.TopDirectoryOnly)
        For Each TempFi As FileInfo In TempFileInfo
            ' Len-5 strips the ".html" extension, so "infolist_12.html" adds ",infolist_12" to the
            ' list.
            UpdateFilelist &= "," & Left(TempFi.Name, Len(TempFi.Name) - 5)
        Next
        If UpdateFilelist = "" Then
            Exit Sub
        End If

        ' Mid(…, 2) drops the leading comma, and names are lowercased so the prefix tests below
        ' are case-insensitive.
        Dim FileArr As String() = Split(Mid(LCase(UpdateFilelist), 2), ",")
        Dim CateXML As XmlDocument = YTGlobal.LoadCacheList("category")
        Dim NewsCateXML As XmlDocument = YTGlobal.LoadCacheList("newscategory")

        For i As Integer = 0 To UBound(FileArr)
            Dim Tempkey As String = "", Temp_Path As String = "", Temp_pid As Integer = 0
            Dim P_Num As Integer = 0, UpdateType As Integer = 0
            ' A numbered file is split into a base page name and a category number. For
            ' "infolist_12", P_Num is 12, Tempkey is "_12" and the page name becomes "infolist".
            ' CInt raises an exception if the suffix is not numeric.
            If Left(FileArr(i), 9) = "infolist_" Then
                P_Num = CInt(Mid(FileArr(i), 10))
                Tempkey = "_" & P_Num
                FileArr(i) = "infolist"
                UpdateType = 1
            ElseIf Left(FileArr(i), 5) = "info_" Then
                P_Num = CInt(Mid(FileArr(i), 6))
                Tempkey = "_" & P_Num
                FileArr(i) = "info"
                UpdateType = 1
            ElseIf Left(FileArr(i), 9) = "newslist_" Then
                P_Num = CInt(Mid(FileArr(i), 10))
                Tempkey = "_" & P_Num
                FileArr(i) = "newslist"
                UpdateType = 2
            ElseIf Left(FileArr(i), 8) = "infoadd_" Then
                P_Num = CInt(Mid(FileArr(i), 9))
                Tempkey = "_" & P_Num
                FileArr(i) = "infoadd"
                UpdateType = 1
            ElseIf Left(FileArr(i), 13) = "userinfoedit_" Then
                P_Num = CInt(Mid(FileArr(i), 14))
                Tempkey = "_" & P_Num
                FileArr(i) = "userinfoedit"
                UpdateType = 1
            ElseIf Left(FileArr(i), 15) = "admin_infoedit_" Then
                P_Num = CInt(Mid(FileArr(i), 16))
                Tempkey = "_" & P_Num
                FileArr(i) = "admin_infoedit"
                UpdateType = 1
            End If

            ' Suffixed pages must refer to an existing category: UpdateType 1 looks in "category"
            ' and UpdateType 2 in "newscategory". A missing category leaves UpdateType at 1, so
            ' that file is skipped.
            If P_Num > 0 Then
                If UpdateType = 1 Then
                    UpdateType = 0
                    TemplateNode = CateXML.DocumentElement.SelectSingleNode("category[@t_id='" & P_Num & "']")
                    If TemplateNode Is Nothing Then
                        UpdateType = 1
                    Else
                        Temp_Path = TemplateNode.Attributes("t_path").Value
                        Temp_pid = CInt(TemplateNode.Attributes("t_pid").Value)
                        TemplateNode = Nothing
                    End If
                ElseIf UpdateType = 2 Then
                    UpdateType = 0
                    TemplateNode = NewsCateXML.DocumentElement.SelectSingleNode("newscategory[@t_id='" & P_Num & "']")
                    If TemplateNode Is Nothing Then
                        UpdateType = 1
                    Else
                        Temp_Path = TemplateNode.Attributes("t_path").Value
                        Temp_pid = CInt(TemplateNode.Attributes("t_pid").Value)
                        TemplateNode = Nothing
                    End If
                End If
            Else
                ' Files without a number suffix, or with suffix 0, are stored under category 0
                ' with path ",0,".
                Temp_Path = ",0,"
                Temp_pid = 0
                UpdateType = 0
            End If
            If UpdateType = 0 Then
                ' A zero result means no row exists yet for this page, category and template, so
                ' one is inserted. Otherwise the existing row's text, parent, path and timestamp
                ' are overwritten.
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select D_TID From [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=1 And D_CategoryID=" & P_Num & " And D_TID=" & ThisID & " And D_PageName='" & FileArr(i).Replace("'", "''") & "'")) = 0 Then
                    ' Tempkey restores the original file name, so "infolist" with "_12" reads
                    ' infolist_12.html from the template's folder.
                    DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] (D_CategoryID,D_CategoryPID,D_CategoryPath,D_TID,D_PageName,D_DataUpDate,D_Text,D_Type) values (" & P_Num & "," & Temp_pid & ",'" & Temp_Path & "'," & ThisID & ",'" & FileArr(i).Replace("'", "''") & "',Getdate(),'" & YTGlobal.ReadFile("Resource/ComStyle/" & P_Folder & "/" & FileArr(i) & Tempkey & ".html").Replace("'", "''") & "',1)")
                Else
                    DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Set D_CategoryPID=" & Temp_pid & ",D_CategoryPath='" & Temp_Path & "',D_DataUpDate=getDate(),D_Text='" & YTGlobal.ReadFile("Resource/ComStyle/" & P_Folder & "/" & FileArr(i) & Tempkey & ".html").Replace("'", "''") & "' Where D_Type=1 And D_CategoryID=" & P_Num & " And D_TID=" & ThisID & " And D_PageName='" & FileArr(i).Replace("'", "''") & "'")
                End If
            End If
        Next
        FileArr = Nothing
        CateXML = Nothing
        NewsCateXML = Nothing
        ErrStr = "<script>alert('更新成功!');location='Admin_ComStyle.aspx?id=" & ThisID & "';</script>"
    End Sub

    Private Function IsInStyleFolder(ByVal FolderPath As String) As Boolean
        ' Both paths are normalized with GetFullPath and given exactly one trailing separator, so
        ' "..\" segments and trailing slashes cannot slip past the prefix test.
        Dim BasePath As String = IO.Path.GetFullPath(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/ComStyle/")).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim FullPath As String = IO.Path.GetFullPath(FolderPath).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        ' The path must be strictly longer than the base and start with it, ignoring case.
        ' "ComStyle\blue\" passes; "ComStyle\" itself fails the length test; "ComStyleX\" fails
        ' because the base ends with a separator.
        Return FullPath.Length > BasePath.Length AndAlso FullPath.StartsWith(BasePath, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
