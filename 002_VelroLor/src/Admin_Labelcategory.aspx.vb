Imports System.Data.SqlClient
Imports System.Xml
Imports System.Configuration

Public Class Admin_LabelCategory
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' XMLDoc loads when the page instance is created and is shared by Page_Load, Add, Edit and
    ''' Del. Node is a shared scratch field. ThisID and Path hold the current parent category and
    ''' its path, and are set before any action runs.
    ''' </summary>
    Dim XMLDoc As XmlDocument = Comm.YTGlobal.LoadCacheList("LabelCategory")
    Dim Dr As SqlDataReader
    Dim ThisID As Integer
    Dim Node As xmlNode
    Dim Errstr, Path As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call Comm.Admin.CheckLogin()
        If Comm.Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理标签分类！")
            Response.End()
        End If
        ThisID = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        '取出父栏目路径
        Path = ",0,"
        If ThisID > 0 Then
            Node = XMLDoc.DocumentElement.SelectSingleNode("labelcategory[@t_id=" & ThisID & "]")
            ' An ID that is not in the cached list falls back to the root: ThisID 0 with Path
            ' ",0,".
            If Node Is Nothing Then ThisID = 0 Else Path = Node.Attributes("t_path").Value : Node = Nothing
        End If

        Dim Act As String = Comm.YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower()
        If Act <> "" Then
            Select Case Act
                Case "add" '添加
                    Call Add()
                Case "edit" '修改
                    Call Edit()
                Case "del" '删除
                    Call Del()
            End Select
            XMLDoc = Nothing
            ' After any action, the category query ordered by T_OrderID goes to DataToXml, and the
            ' action's script is written as the entire response.
            Comm.YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "LabelCategory] Order By T_OrderID", "LabelCategory", "LabelCategoryList")
            Response.Write(Errstr) : Response.End()
        End If

        Dim Navstr As String = ""
        '导航
        If ThisID > 0 Then
            ' This follows the same breadcrumb scheme as the label page: ",0,3,7," produces links
            ' for categories 3 and 7.
            Dim tmp() As String = Split(Path, ",")
            For i As Integer = 2 To UBound(tmp) - 1
                Navstr &= " &gt; <a href=""?ID=" & tmp(i) & """>"
                Navstr &= XMLDoc.DocumentElement.SelectSingleNode("labelcategory[@t_id=" & tmp(i) & "]").Attributes("t_name").Value
                Navstr &= "</a> "
            Next
            tmp = Nothing
        End If
        Navigation.Text = Navstr
        ' Only direct children of ThisID, matched by t_pid, are listed.
        L_CategoryRepeater.DataSource = XMLDoc.DocumentElement.SelectNodes("labelcategory[@t_pid=" & ThisID & "]")
        L_CategoryRepeater.DataBind()
        XMLDoc = Nothing
    End Sub

    Sub Del()
        Dim XMLDoc2 As XmlDocument = Comm.YTGlobal.LoadCacheList("Label")
        Dim LabelNode As XmlNode
        Dim NodePath As String
        Dim Array() As String = Split(Comm.YTGlobal.ReplaceTitle(Request.QueryString("T_ID")).Replace("&nbsp;", ""), ",")
        Dim LName As String
        For i As Integer = 0 To UBound(Array)
            ' An unknown id stops the loop. Categories and labels deleted in earlier iterations
            ' stay deleted, and the label list is still passed to DataToXml afterwards.
            Node = XMLDoc.DocumentElement.SelectSingleNode("labelcategory[@t_id='" & Array(i) & "']")
            If Node Is Nothing Then Errstr = "<script>alert('非法提交');history.go(-1);</script>" : Exit For
            LName = Node.Attributes("t_name").Value
            NodePath = Node.Attributes("t_path").Value
            Node = Nothing
            '删除标签
            For Each LabelNode In XMLDoc2.DocumentElement.SelectNodes("label[contains(@l_categorypath,'," & Array(i) & ",')]")
                Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Label] Where L_Name='" & LabelNode.Attributes("l_name").Value & "'")
                If IO.File.Exists(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Label/" & LabelNode.Attributes("l_name").Value & ".tpl")) Then IO.File.Delete(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Label/" & LabelNode.Attributes("l_name").Value & ".tpl"))
            Next
            ' The prefix match on T_Path removes the category itself together with all of its
            ' subcategories.
            Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "LabelCategory] Where T_Path Like '" & NodePath & "%'")
        Next
        Array = Nothing
        Comm.YTGlobal.DataToXml("Select L_ID,L_Name,L_Type,L_CategoryID,L_CategoryPath,L_Remark From [" & ConfigurationManager.AppSettings("TablePrefix") & "Label]", "Label", "LabelList")
        If Errstr = "" Then Errstr = "<script>alert('删除成功!');location='Admin_LabelCategory.aspx';</script>"
    End Sub

    Sub Add()
        Dim TName As String = Comm.YTGlobal.ReplaceTitle(Request.Form("T_Name")).Replace("&nbsp;", "")
        Dim TOrderID As Integer = Comm.YTGlobal.Strint(Request.Form("T_OrderID"))
        Dim NewID As Integer
        If TName = "" Then Errstr = "<script>alert('非法提交');history.go(-1);</script>" : Exit Sub
        ' Names must be unique only among siblings under the same parent, ThisID.
        If XMLDoc.DocumentElement.SelectSingleNode("labelcategory[@t_pid='" & ThisID & "'][@t_name='" & TName & "']") IsNot Nothing Then Errstr = "<script>alert('分类名重复!');history.go(-1);</script>" : Exit Sub
        ' The full path needs the new row's id, so the row is inserted with the parent's path and
        ' then completed using NewID from that ExecuteNonQuery call. For example, parent ",0,3,"
        ' with new id 7 gives ",0,3,7,".
        Data.DbHelper.ExecuteNonQuery(NewID, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "LabelCategory] (T_Pid,T_Path,T_Name,T_OrderID) values (" & ThisID & ",'" & Path & "','" & TName & "'," & TOrderID & ")")
        Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "LabelCategory] Set T_Path='" & Path & "" & NewID & ",' Where T_ID=" & NewID)
        ' Success returns straight to the referring page with no alert.
        Errstr = "<script>location='" + HttpUtility.JavaScriptStringEncode(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>"
    End Sub

    Sub Edit()
        Dim Array() As String = Split(Comm.YTGlobal.ReplaceTitle(Request.Form("T_ID")).Replace("&nbsp;", ""), ",")
        Dim TName As String
        Dim TOrderID, OldPID As Integer
        For i As Integer = 0 To UBound(Array)
            TName = Comm.YTGlobal.ReplaceTitle(Request.Form("T_Name_" & Array(i))).Replace("&nbsp;", "")
            TOrderID = Comm.YTGlobal.Strint(Request.Form("T_OrderID_" & Array(i)))
            ' Each id must convert to a non-zero number and come with a non-empty name. The first
            ' failure stops the loop, and rows already updated stay changed.
            If Comm.YTGlobal.Strint(Array(i)) = 0 OrElse TName = "" Then Errstr = "<script>alert('非法提交');history.go(-1);</script>" : Exit For
            Node = XMLDoc.DocumentElement.SelectSingleNode("labelcategory[@t_id='" & Array(i) & "']")
            If Node Is Nothing Then Errstr = "<script>alert('非法提交');history.go(-1);</script>" : Exit For
            OldPID = Comm.YTGlobal.Strint(Node.Attributes("t_pid").Value)
            Node = Nothing
            ' The duplicate check runs among siblings under the same original parent and excludes
            ' the row itself. This error returns to the referrer instead of going back in history.
            If XMLDoc.DocumentElement.SelectSingleNode("labelcategory[@t_pid='" & OldPID & "'][@t_id!='" & Array(i) & "'][@t_name='" & TName & "']") IsNot Nothing Then Errstr = "<script>alert('分类名" & Chr(-24144) & TName & Chr(-24143) & "重复！');location='" + HttpUtility.JavaScriptStringEncode(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>" : Exit For
            ' Only the name and sort order change. T_Pid and T_Path are untouched, so descendant
            ' paths and label category paths stay valid.
            Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "LabelCategory] Set T_Name='" & TName & "',T_OrderID=" & TOrderID & " Where T_ID=" & Comm.YTGlobal.Strint(Array(i)))
        Next
        Array = Nothing
        If Errstr = "" Then Errstr = "<script>alert('修改成功!');location='" + HttpUtility.JavaScriptStringEncode(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>"
    End Sub
End Class
