Imports System.Data.SqlClient
Imports System.Xml
Imports System.Configuration

Public Class Admin_Label
    Inherits System.Web.UI.Page

    Dim SqlStr, ErrStr As String
    Dim Dr As SqlDataReader

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call Comm.Admin.CheckLogin()
        ' The login check runs before the permission check. Response.End stops the page there, so
        ' no listing is rendered for a user without permission.
        If Comm.Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理标签！")
            Response.End()
        End If
        SqlStr = "" : ErrStr = ""

        Dim Act As String = Comm.YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower()
        '执行操作
        If Act <> "" Then
            ' An Act value outside these three cases runs nothing and leaves ErrStr empty, so the
            ' page falls through to the normal listing.
            Select Case Act
                Case "edit" '修改
                    Call Edit()
                Case "del" '删除
                    Call Del()
                Case "add"
                    Call Add()
            End Select
            ' Edit, Del and Add each leave ErrStr non-empty on every path, success or error. So a
            ' recognised action always ends here: the label query goes to DataToXml, and the alert
            ' script is the only output.
            If ErrStr <> "" Then
                Comm.YTGlobal.DataToXml("Select L_ID,L_Name,L_Type,L_CategoryID,L_CategoryPath,L_Remark From [" & ConfigurationManager.AppSettings("TablePrefix") & "Label]", "Label", "LabelList")
                Response.Write(ErrStr)
                Response.End()
            End If
        End If

        Dim Navstr As String = ""
        Dim Doc As XmlDocument = Comm.YTGlobal.LoadCacheList("LabelCategory")
        Dim LCategoryID As Integer = Comm.YTGlobal.Strint(Request.QueryString("LCategoryID"))
        Dim LType As Integer = Comm.YTGlobal.Strint(Request.QueryString("LType"))
        Dim Key As String = Comm.YTGlobal.ReplaceTitle(Convert.ToString(Request.QueryString("Key")))
        ' ",0," is the root path. Category paths are comma-delimited id chains from the root, such
        ' as ",0,3,7,", built that way by the category page's Add.
        Dim LCategoryPath As String = ",0,"
        '导航样式
        If LCategoryID > 0 Then
            Dim Node As xmlNode = Doc.DocumentElement.SelectSingleNode("labelcategory[@t_id='" & LCategoryID & "']")
            If Node IsNot Nothing Then
                LCategoryPath = Node.Attributes("t_path").Value
                Node = Nothing
                ' Splitting ",0,3,7," gives "", "0", "3", "7", "" with UBound 4. The loop from 2
                ' to 3 therefore skips the leading empty entry, the root 0 and the trailing empty
                ' entry, and adds one breadcrumb link per ancestor, showing that category's
                ' t_name.
                Dim tmp() As String = Split(LCategoryPath, ",")
                For i As Integer = 2 To UBound(tmp) - 1
                    Navstr &= " &gt; <a href=""?LCategoryID=" & tmp(i) & """>" & Doc.DocumentElement.SelectSingleNode("labelcategory[@t_id='" & tmp(i) & "']").Attributes("t_name").Value & "</a> "
                Next
                tmp = Nothing
            End If
        End If
        Navigation.Text = Navstr

        S_LCategoryID.Value = LCategoryID : S_key.Text = Key : S_LType.SelectedValue = LType
        If LCategoryID > 0 Then
            ' A prefix match selects the category and all its descendants. For example ",0,3,%"
            ' matches ",0,3," and ",0,3,7,", but the trailing comma keeps ",0,33," out.
            SqlStr = "l_categorypath Like '" & LCategoryPath & "%'"
        End If
        If Key <> "" Then
            SqlStr &= " And l_name Like '%" + Key + "%'"
        End If
        '标签类型
        If LType = 1 Then : SqlStr &= " And l_type=0"
        ElseIf LType = 2 Then : SqlStr &= " And l_type=1"
        End If
        If SqlStr <> "" Then
            ' With no category condition, the first clause added begins with " And". The five
            ' characters " And " are cut off, so " And l_type=0" becomes "l_type=0".
            If SqlStr.Substring(0, 4) = " And" Then SqlStr = SqlStr.Substring(5)
        End If
        If SqlStr <> "" Then SqlStr = " Where " & SqlStr
        ' RecordCount is filled from the same condition that bindData pages through, so the
        ' pager's total matches the rows returned.
        YTPage.RecordCount = Convert.ToInt32(Data.DbHelper.ExecuteScalar(CommandType.Text, "Select Count(L_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") + "label] " & SqlStr))
        ' Substring(6) removes " Where" from " Where cond" and leaves " cond". bindData then
        ' passes the bare condition to YT_Page.
        If SqlStr <> "" Then SqlStr = SqlStr.Substring(6)
    End Sub

    ''' <summary>
    ''' bindData depends on SqlStr and RecordCount already being set by Page_Load. The reader is
    ''' closed only after DataBind, because binding reads from it.
    ''' </summary>
    Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        Admin_Label_Repeater.DataSource = Data.DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New System.Data.Common.DbParameter() {New SqlParameter("@Fieldstr", "L_ID,l_remark,l_Name"), _
                                              New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "label]"), _
                                              New SqlParameter("@Where", SqlStr), _
                                              New SqlParameter("@Orderby", " Order By L_ID Desc"), _
                                              New SqlParameter("@pageSize", YTPage.PageSize), _
                                              New SqlParameter("@page", YTPage.CurrentPageIndex), _
                                              New SqlParameter("@Counts", YTPage.RecordCount)})
        Admin_Label_Repeater.DataBind()
        CType(Admin_Label_Repeater.DataSource, IDataReader).Close()
    End Sub

    Sub Edit()
        ' Spaces are removed before splitting on commas, so "1, 2" yields "1" and "2".
        Dim Array() As String = Split(Replace(Request.Form("L_ID"), " ", ""), ",")
        Dim Doc As XmlDocument = Comm.YTGlobal.LoadCacheList("label")
        Dim Node As xmlNode
        Dim LName, OldName, LRemark As String
        For i As Integer = 0 To UBound(Array)
            Node = Doc.DocumentElement.SelectSingleNode("label[@l_id='" & Array(i) & "']")
            ' Every id must exist in the cached label list. The first unknown id stops the loop,
            ' but rows updated in earlier iterations stay changed.
            If Node Is Nothing Then ErrStr = "<script>alert('非法提交！');history.go(-1);</script>" : Exit For
            OldName = Node.Attributes("l_name").Value
            Node = Nothing
            ' Names are stored lowercased with the "my_" prefix. A blank submitted name leaves
            ' exactly "my_", which the next check rejects.
            LName = "my_" & Comm.YTGlobal.ReplaceTitle(Request.Form("L_Name_" & Array(i))).Replace("&nbsp;", "").ToLower
            LRemark = Comm.YTGlobal.ReplaceTitle(Request.Form("L_Remark_" & Array(i)))
            If LName = "my_" Then ErrStr = "<script>alert('标签名不能为空！');history.go(-1);</script>" : Exit For
            ' Only when the name changes: the duplicate check excludes this label's own id, then
            ' the .tpl file is renamed before the row is updated. File.Move throws if the source
            ' file is missing or the target already exists.
            If LName <> OldName Then
                If Doc.DocumentElement.SelectSingleNode("label[@l_id!='" & Array(i) & "' and @l_name='" & LName & "']") IsNot Nothing Then ErrStr = "<script>alert('标签名重复！');history.go(-1);</script>" : Exit For
                IO.File.Move(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Label/" & OldName & ".tpl"), Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Label/" & LName & ".tpl"))
            End If
            Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Label] Set L_Name='" & LName & "',L_Remark='" & LRemark & "' Where L_ID=" & Comm.YTGlobal.Strint(Array(i)))
        Next
        Doc = Nothing : Array = Nothing
        ' On success the script returns to the referring page. JavaScriptStringEncode escapes the
        ' referrer so it fits inside the JavaScript string literal.
        If ErrStr = "" Then ErrStr = "<script>alert('修改成功!');location='" + HttpUtility.JavaScriptStringEncode(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>"
    End Sub

    Sub Del()
        Dim Array() As String = Split(Replace(Request.QueryString("L_ID"), " ", ""), ",")
        Dim Doc As XmlDocument = Comm.YTGlobal.LoadCacheList("label")
        Dim Node As xmlNode
        For i As Integer = 0 To UBound(Array)
            Node = Doc.DocumentElement.SelectSingleNode("label[@l_id='" & Array(i) & "']")
            ' An unknown id exits the whole Sub with the error already set. Labels deleted before
            ' it stay deleted.
            If Node Is Nothing Then ErrStr = "<script>alert('非法提交！');history.go(-1);</script>" : Exit Sub
            Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Label] Where L_ID=" & Comm.YTGlobal.Strint(Array(i)))
            ' The template file name comes from the cached node, so it is read before Node is
            ' cleared. The file is deleted only if it exists.
            If IO.File.Exists(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Label/" & Node.Attributes("l_name").Value & ".tpl")) Then IO.File.Delete(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Label/" & Node.Attributes("l_name").Value & ".tpl"))
            Node = Nothing
        Next
        Doc = Nothing : Array = Nothing
        If ErrStr = "" Then ErrStr = "<script>alert('删除成功!');location='Admin_Label.aspx';</script>"
    End Sub

    Sub Add()
        Dim LCategoryID As String = Comm.YTGlobal.Strint(Request.Form("Add_LCategoryID"))
        Dim LName As String = "my_" & Comm.YTGlobal.ReplaceTitle(Request.Form("L_Name")).Replace("&nbsp;", "").ToLower
        Dim LText, LCategoryPath, LRemark As String
        Dim LType As Integer
        Dim Node As XmlNode
        ' Labels without a category keep the root path. Otherwise they copy the category's t_path,
        ' which is what the category filter in Page_Load matches against.
        LCategoryPath = ",0,"
        LRemark = Comm.YTGlobal.ReplaceText(Request.Form("L_Remark"))
        LType = Comm.YTGlobal.Strint(Request.Form("L_Type"))
        LText = ""
        If LCategoryID > 0 Then
            Node = Comm.YTGlobal.LoadCacheList("LabelCategory").DocumentElement.SelectSingleNode("labelcategory[@t_id='" & LCategoryID & "']")
            If Node Is Nothing Then ErrStr = "<script>alert('参数错误！');history.go(-1);</script>" : Exit Sub
            LCategoryPath = Node.Attributes("t_path").Value
            Node = Nothing
        End If
        If LName = "my_" Then ErrStr = "<script>alert('标签名不能为空！');history.go(-1);</script>" : Exit Sub
        ' The duplicate check covers all labels, not only those in the chosen category.
        If Comm.YTGlobal.LoadCacheList("label").DocumentElement.SelectSingleNode("label[@l_name='" & LName & "']") IsNot Nothing Then ErrStr = "<script>alert('标签名重复！');history.go(-1);</script>" : Exit Sub
        '标签内容处理
        If LType = 0 Then '普通标签
            LText = Comm.YTGlobal.AdminReplace(Request.Form("L_Text"))
        Else '自定义标签
            For j As Integer = 0 To 7
                LText &= "∮" & Comm.YTGlobal.AdminReplace(Request.Form("L_Text_" & j))
            Next
            LText = Mid(LText, 2)
        End If
        Data.DbHelper.ExecuteNonQuery("Insert into [" & ConfigurationManager.AppSettings("TablePrefix") + "Label] (L_Text,L_Name,L_Remark,L_CategoryID,L_CategoryPath,L_Type) values ('" & LText & "','" & LName & "','" & LRemark & "'," & LCategoryID & ",'" & LCategoryPath & "'," & LType & ")")
        ' The file content has each doubled single quote collapsed back to one, so it differs from
        ' the quoted text used in the INSERT.
        Comm.YTGlobal.WriteFile("Resource/Label/" & LName & ".tpl", LText.Replace("''", "'"))
        ErrStr = "<script>alert('添加成功！');location='Admin_Label.aspx';</script>"
    End Sub
End Class
