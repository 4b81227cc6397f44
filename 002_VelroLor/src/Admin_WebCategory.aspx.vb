Imports VelroLor.Data
Imports VelroLor.Comm
Imports System
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Configuration
''' <summary>
''' Page that lists, adds, edits and deletes web categories under the parent given by WID, using a
''' cached XML copy of the category table for lookups and rebuilding that cache after every change.
''' </summary>
Public Class Admin_WebCategory
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Parent category ID from the query string; it is reset to 0 (root) when the ID is absent from
    ''' the cache, and it becomes T_Pid for listing, inserts and the delete redirect.
    ''' </summary>
    Public WID As Integer
    ''' <summary>
    ''' Script text set by Add, Edit or Del and written out by Page_Load once the action finishes.
    ''' </summary>
    Dim ErrStr As String
    Dim XmlDoc As XmlDocument, Node As XmlNode
    Dim Dr As SqlDataReader
    Dim WPID As Integer
    Dim WRootID As Integer
    Dim WPath As String
    Dim WName As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Action As String
        Dim ChannelID, GroupID As Integer
        Dim ManageUserName As String
        ChannelID = 0
        ManageUserName = ",0,"
        Admin.CheckLogin(ChannelID, ManageUserName)

        If admin.CheckPermissions("") = False Then
            Response.Write("您无权管理网址分类！")
            Response.End()
        End If

        ' The cached document must be loaded before any action, because Add uses WPath/WRootID
        ' resolved from it and Edit checks parents and names against it.
        XmlDoc = YTGlobal.LoadCacheList("webcategory")
        WPID = 0
        ' Root defaults: a top-level category's parent path is ",0,", and its parent and root IDs
        ' are 0.
        WPath = ",0,"
        WRootID = 0
        WName = ""
        WID = YTGlobal.Strint(Request.QueryString("WID"))

        If WID > 0 Then
            Node = XmlDoc.DocumentElement.SelectSingleNode("webcategory[@t_id='" & WID & "']")
            If Not Node Is Nothing Then
                WPath = Node.Attributes("t_path").Value
                WPID = Node.Attributes("t_pid").Value
                WName = Node.Attributes("t_name").Value
                WRootID = Node.Attributes("t_rootid").Value
                Node = Nothing
            Else
                WID = 0
            End If
        End If

        Action = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower
        ' After any action the cache is rebuilt from the table ordered by T_OrderID, so later page
        ' loads see the change; the response then ends, so no listing is rendered.
        If Action <> "" Then
            Select Case Action
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select

            XmlDoc = Nothing
            YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "WebCategory] Order By T_OrderID", "WebCategory", "WebCategoryList")
            Response.Write(ErrStr)
            Response.End()
        End If
        XmlDoc = Nothing
        Dr = DbHelper.ExecuteReader(CommandType.Text, "Select T_ID,T_Name,T_Color,T_OrderID From [" & ConfigurationManager.AppSettings("TablePrefix") & "WebCategory] Where T_Pid=" & WID & " Order By T_OrderID,T_ID")
        ' Finally closes the reader even when binding throws.
        Try
            Admin_WebCategory_Repeater.DataSource = Dr
            Admin_WebCategory_Repeater.DataBind()
        Finally
            Dr.Close()
        End Try
    End Sub

    Sub Del()
        Dim AryID() As String, i As Integer
        ' IDs arrive comma-separated in the query string, with spaces stripped before splitting.
        AryID = Split(Replace(Request.QueryString("T_ID"), " ", ""), ",")
        For i = 0 To UBound(AryID)
            ' Each T_Path holds the full ancestor chain ending with the row's own ID, so ",5,"
            ' matches category 5 (",0,5,") and every descendant (",0,5,9,"); CommonWeb rows whose
            ' category path contains it are removed the same way.
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "WebCategory] Where T_Path Like '%," & Replace(AryID(i), "'", "''") & ",%'")
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonWeb] Where C_CategoryPath Like '%," & Replace(AryID(i), "'", "''") & ",%'")
        Next i
        AryID = Nothing
        ErrStr = "<script>alert('删除成功!');location='Admin_WebCategory.aspx?WID=" & WID & "';</script>"
    End Sub

    Sub Add()
        Dim CountRecord As Integer, CName As String, OrderID As Integer, Color As String
        Dim i As Integer, Tid As Integer
        CountRecord = YTGlobal.Strint(Request.Form("CountRows"))
        ' Form rows run from 0 to CountRows inclusive; rows with a blank name are skipped.
        For i = 0 To CountRecord
            CName = YTGlobal.ReplaceTitle(Request.Form("Name_" & i)).Replace("&nbsp;", "")
            OrderID = YTGlobal.Strint(Request.Form("OrderID_" & i))
            Color = YTGlobal.ReplaceTitle(Request.Form("Color_" & i))
            If CName <> "" Then
                ' A zero result means no sibling under the same parent already has this name;
                ' duplicates are skipped without any message.
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Top 1 T_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "WebCategory] Where T_PID=" & WID & " And T_Name='" & Replace(CName, "'", "''") & "'")) = 0 Then
                    DbHelper.ExecuteNonQuery(Tid, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "WebCategory] (T_Pid,T_Path,T_Name,T_OrderID,T_Color,T_RootID) values (" & WID & ",'" & WPath & "','" & Replace(CName, "'", "''") & "'," & OrderID & ",'" & Replace(Color, "'", "''") & "'," & WRootID & ")")
                    ' The following updates rely on Tid holding the new row's ID after this call;
                    ' the path is the parent path plus that ID, e.g. ",0,5," and 12 → ",0,5,12,".
                    DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "WebCategory] Set T_Path='" & WPath & Tid & ",' Where T_ID=" & Tid)
                    ' A top-level row becomes its own root; children inherit the parent's WRootID
                    ' from the insert.
                    If WID = 0 Then DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "WebCategory] Set T_RootID=" & Tid & " Where T_ID=" & Tid)
                End If
            End If
        Next
        ' Redirects back to the referring page, escaped by ScriptString for use inside a
        ' single-quoted string.
        ErrStr = "<script>location='" & ScriptString(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    Sub Edit()
        Dim AryID() As String, i As Double, Tid As Integer, CName As String, Color As String, OrderID As Integer
        ' Each posted ID selects its own fields, e.g. ID 7 reads T_Name_7, T_OrderID_7 and
        ' T_Color_7.
        AryID = Split(Replace(Request.Form("T_ID"), " ", ""), ",")
        For i = 0 To Val(UBound(AryID))
            Tid = YTGlobal.Strint(AryID(i))
            CName = YTGlobal.ReplaceTitle(Request.Form("T_Name_" & Tid)).Replace("&nbsp;", "")
            OrderID = YTGlobal.Strint(Request.Form("T_OrderID_" & Tid))
            Color = YTGlobal.ReplaceTitle(Request.Form("T_Color_" & Tid))
            ' Any invalid row stops the loop, but rows earlier in the list have already been
            ' updated.
            If Tid = 0 Or CName = "" Then
                ErrStr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            ' The parent ID comes from the cached node rather than from WID, so each row is
            ' checked against its own siblings.
            Node = XmlDoc.DocumentElement.SelectSingleNode("webcategory[@t_id='" & Tid & "']")
            If Node Is Nothing Then
                Node = Nothing
                ErrStr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            Else
                WPID = Node.Attributes("t_pid").Value
                Node = Nothing
            End If

            ' The duplicate check reads the snapshot loaded at page start, so renames made earlier
            ' in this same loop are not seen.
            If Not XmlDoc.DocumentElement.SelectSingleNode("webcategory[@t_id!='" & Tid & "'][@t_pid='" & WPID & "'][@t_name='" & CName & "']") Is Nothing Then
                ErrStr = "<script>alert('分类名" & Chr(-24144) & ScriptString(CName) & Chr(-24143) & "重复！');location='" & ScriptString(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
                Exit Sub
            Else
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "WebCategory] Set T_Name='" & Replace(CName, "'", "''") & "',T_OrderID=" & OrderID & ",T_Color='" & Replace(Color, "'", "''") & "' Where T_ID=" & Tid)
            End If
        Next
        AryID = Nothing
        ErrStr = "<script>alert('恭喜您！修改成功!');location='" & ScriptString(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    Private Shared Function ScriptString(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In Value
            Dim code As Integer = AscW(c)
            If code < 32 OrElse code = &H2028 OrElse code = &H2029 OrElse c = "\"c OrElse c = "'"c OrElse c = """"c OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c Then
                sb.Append("\u" & code.ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function
End Class
