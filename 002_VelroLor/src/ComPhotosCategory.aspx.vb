Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data

Public Class _UserCenter_ComPhotosCategory
    Inherits System.Web.UI.Page

    Private Errstr As String, T_ID() As String, searchRows() As DataRow, ThisID As Integer, ComID As Integer, Dt As DataTable
    Public TID As Integer
    Private TPath As String = "", TPID As Integer, TName As String = "", TRootID As Integer
    ''' <summary>
    ''' Page_Load checks login and shop status, loads the shop's type-3 categories into Dt, then
    ''' either runs one action and writes only its Errstr script, or lists the direct children of
    ''' TID.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '检查合法登陆
        CheckLogin("<script>location='" & System.Configuration.ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ComID = Strint(Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' A U_ComMark of 0 means the shop has not been opened, so the page redirects to
        ' ComEdit.aspx and Response.End stops the request before anything below runs.
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        'TID,TPath，TPID，TName TRootID参数检测
        TID = Strint(Request.QueryString("TID"))
        ' The 3 matches the T_Type=3 filter used in every category query here; Add reads TPath and
        ' TPID as they stand after this call.
        CheckPID(ComID, TID, TPath, TPID, TName, TRootID, 3)
        Dim Act As String = ReplaceTitle(Request.QueryString("Act")).ToLower

        ' Dt is loaded once, ordered by T_OrderID, and Add, Edit, Del and the listing all check or
        ' filter it in memory with Dt.Select, so it must be filled before any action runs.
        Me.Dt = DbHelper.ExecuteDataset("Select T_ID,T_Name,T_PID,T_OrderID,T_Path From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_ComID=" & ComID & " And T_Type=3 Order By T_OrderID").Tables(0)
        If Act <> "" Then
            Select Case Act
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select
            T_ID = Nothing
            Dt.Dispose()
            Dt = Nothing
            Response.Write(Errstr)
            Response.End()
        End If
        ' Only direct children are listed; for example, TID=5 keeps the rows whose T_PID is 5, not
        ' deeper descendants.
        searchRows = Dt.Select("T_PID=" & TID)
        Dim datatable As New DataTable
        ' Clone copies only the schema, and ImportRow is needed because rows owned by Dt cannot be
        ' added to another table directly.
        datatable = Dt.Clone()
        Dt.Dispose()
        Dt = Nothing
        Dim row As DataRow
        For Each row In searchRows
            datatable.ImportRow(row)
        Next
        PhotosCategoryRepeater.DataSource = datatable
        PhotosCategoryRepeater.DataBind()
        datatable.Dispose()
        datatable = Nothing
    End Sub
    ''' <summary>
    ''' Each ID in the comma-separated T_ID query value must exist in Dt, so only this shop's type-3
    ''' categories can be removed; an unknown ID aborts the loop, but deletions already made for
    ''' earlier IDs remain.
    ''' </summary>
    Public Sub Del()

        '栏目删除

        T_ID = Split(ReplaceTitle(Request.QueryString("T_ID")).Replace(" ", ""), ",")
        Dim I As Integer
        For I = 0 To UBound(T_ID)
            ThisID = Strint(T_ID(I))
            searchRows = Dt.Select("t_id=" & ThisID)
            If searchRows.Length = 0 Then
                searchRows = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            TPID = searchRows(0)("t_pid")
            TPath = searchRows(0)("t_path")
            searchRows = Nothing
            ' Deleting by path prefix removes the category and all its descendants; a path "3,8,"
            ' also matches "3,8,12,".
            DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_Path Like '" & TPath & "%'")


            '删除队列图片库的判断
            Dim reader As SqlClient.SqlDataReader
            ' Photos under the same path prefix have their P_RanNum passed to RanNumDelFile while
            ' the rows can still be read, and only then are the rows deleted.
            reader = DbHelper.ExecuteReader(CommandType.Text, "Select P_RanNum From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ComCategoryPath Like '" & TPath & "%'")
            If reader.HasRows Then
                Do While reader.Read
                    RanNumDelFile(reader("P_RanNum"))
                Loop
                DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ComCategoryPath Like '" & TPath & "%'")

            End If
            reader.Close()
        Next
        ' The redirect goes to the parent of the last ID processed.
        Errstr = "<script>alert('删除成功!');location='ComPhotosCategory.aspx?TID=" & TPID & "';</script>"
    End Sub
    ''' <summary>
    ''' Add creates one category under TID, silently skipping an empty name or one that a sibling
    ''' already uses, and always redirects back to the referrer.
    ''' </summary>
    Public Sub Add()

        '栏目添加

        Dim NewName As String = ReplaceTitle(Request.Form("T_Name")).Replace("&nbsp;", "")
        Dim T_OrderID As Integer = Strint(Request.Form("T_OrderID"))
        If NewName <> "" Then
            Dim NameText As String = QuoteText(NewName)
            If Dt.Select("T_Name='" & NameText & "' And T_PID=" & TID).Length = 0 Then
                ' The row is stored with the parent's TPath, and the update below uses ThisID,
                ' passed first here, as the new row's T_ID.
                DbHelper.ExecuteNonQuery(ThisID, "Insert Into [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] (T_Pid,T_Path,T_Name,T_OrderID,T_ComID,T_Type) values (" & TID & ",'" & TPath & "','" & NameText & "'," & T_OrderID & "," & ComID & ",3)")
                ' When TPID is 0 the new ID and a comma are appended to the path, so TPath "3,"
                ' with ThisID 9 becomes "3,9,".
                If TPID = 0 Then DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Set T_Path='" & TPath & ThisID & ",' Where T_ID=" & ThisID)
            End If
        End If
        Errstr = "<script>location='" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
    ''' <summary>
    ''' For each ID in the form's T_ID list, the fields T_Name_&lt;id&gt; and T_OrderID_&lt;id&gt;
    ''' are read, so a T_ID of "4,7" reads T_Name_4 and T_Name_7.
    ''' </summary>
    Public Sub Edit()

        '栏目编辑

        T_ID = Split(ReplaceTitle(Request.Form("T_ID")).Replace(" ", ""), ",")
        Dim T_Name As String, T_OrderID As Integer, I As Integer
        For I = 0 To UBound(T_ID)
            ThisID = Strint(T_ID(I))
            T_Name = ReplaceTitle(Request.Form("T_Name_" & ThisID)).Replace("&nbsp;", "")
            T_OrderID = Strint(Request.Form("T_OrderID_" & ThisID))
            ' A zero ID or an empty name aborts the rest of the loop, while updates already made
            ' stay.
            If ThisID = 0 Or T_Name = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            searchRows = Dt.Select("t_id=" & ThisID)
            If searchRows.Length = 0 Then
                searchRows = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            TPID = searchRows(0)("t_pid")
            searchRows = Nothing

            ' Siblings are checked against Dt as loaded before any edit, so a rename made earlier
            ' in the same submit is not seen.
            searchRows = Dt.Select("t_id<>" & ThisID & " And t_pid=" & TPID & " And t_name='" & QuoteText(T_Name) & "'")
            If searchRows.Length > 0 Then
                Errstr = "<script>alert('分类名" & Chr(-24144) & T_Name & Chr(-24143) & "重复！');location='" & HttpUtility.JavaScriptStringEncode(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
                Exit Sub
            Else
                searchRows = Nothing
            End If
            DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Set T_Name='" & QuoteText(T_Name) & "',T_OrderID=" & T_OrderID & " Where T_ID=" & ThisID)
        Next
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    ''' <summary>
    ''' Apostrophes are doubled for SQL literals and DataTable.Select expressions, so "Tom's"
    ''' becomes "Tom''s"; Nothing gives "".
    ''' </summary>
    Private Shared Function QuoteText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function


End Class
