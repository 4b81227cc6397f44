Imports System.Web
Imports System.Web.UI
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Class _UserCenter_ComProductCategory
    Inherits Page

    ''' <summary>
    ''' Errstr holds the script that Add, Edit or Del builds. Page_Load writes it and ends the
    ''' response once the handler returns.
    ''' </summary>
    Dim Errstr As String
    Dim T_ID() As String
    ''' <summary>
    ''' Every Select on Dt reuses this array, and each handler clears it between lookups.
    ''' </summary>
    Dim searchRows() As DataRow
    ''' <summary>
    ''' In Del and Edit it holds the id being processed. In Add it is passed to the insert call, and
    ''' the statement after that call treats it as the inserted row's T_ID.
    ''' </summary>
    Dim ThisID As Integer
    Dim ComID As Integer
    ''' <summary>
    ''' Dt holds this shop's T_Type 0 categories, ordered by T_OrderID. The action handlers check
    ''' ids and sibling names against it instead of querying again.
    ''' </summary>
    Dim Dt As DataTable
    Public TID, TPID, TRootID As Integer
    Dim TName, TPath As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AAdd As String
        CheckLogin("<script>location='" & System.Configuration.ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ComID = Strint(Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' A U_ComMark of 0 means the user has not opened a shop, so the page shows an alert, sends
        ' the user to ComEdit.aspx and ends the response.
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        TName = "" : TPath = ""
        TID = Strint(Request.QueryString("TID"))
        ' Add later uses TPath and TPID with whatever values they hold after this call.
        CheckPID(ComID, TID, TPath, TPID, TName, TRootID, 0)
        AAdd = ReplaceTitle(Request.QueryString("Act")).ToLower
        ' Dt is loaded before the action dispatch because Add, Edit and Del all look up rows in
        ' it.
        Dt = DbHelper.ExecuteDataset("Select T_ID,T_Name,T_PID,T_OrderID,T_Path From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_ComID=" & ComID & " And T_Type=0 Order By T_OrderID").Tables(0)
        ' Any non-empty Act ends the response after Errstr is written, so the list below is not
        ' bound. An unrecognised Act writes an empty Errstr.
        If AAdd <> "" Then
            Select Case AAdd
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
        ' Only the direct children of TID are listed. A TID of 0 selects the rows whose T_PID is
        ' 0.
        searchRows = Dt.Select("T_PID=" & TID)
        Dim newDt As New DataTable
        Dim Rows As DataRow
        ' Clone copies only the schema, and ImportRow then copies the matching rows, so the
        ' repeater binds to the children alone.
        newDt = Dt.Clone
        Dt.Dispose()
        Dt = Nothing
        For Each Rows In searchRows
            newDt.ImportRow(Rows)
        Next
        ProductCategoryRepeater.DataSource = newDt
        ProductCategoryRepeater.DataBind()
        newDt.Dispose()
        newDt = Nothing
    End Sub

    ''' <summary>
    ''' Del takes a comma list of ids from the query string with spaces removed. If an id is not in
    ''' Dt, the loop stops with an alert, but the ids before it stay deleted.
    ''' </summary>
    Sub Del()
        Dim rowRan As SqlDataReader
        T_ID = Split(ReplaceTitle(Request.QueryString("T_ID")).Replace(" ", ""), ",")
        For i = 0 To UBound(T_ID)
            ThisID = Strint(T_ID(i))
            searchRows = Dt.Select("t_id=" & ThisID)
            If searchRows.Length = 0 Then
                searchRows = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            TPID = searchRows(0)("t_pid")
            TPath = searchRows(0)("t_path")
            searchRows = Nothing
            ' This deletes every category whose T_Path starts with this one's path, which includes
            ' the category itself.
            DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_Path Like '" & TPath & "%'")
            ' The P_RanNum values are read and passed to RanNumDelFile before the product rows
            ' that hold them are deleted.
            rowRan = DbHelper.ExecuteReader(CommandType.Text, "Select P_RanNum From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ComCategoryPath Like '" & TPath & "%'")
            If rowRan.HasRows Then
                While rowRan.Read = True
                    RanNumDelFile(rowRan("P_RanNum"))
                End While
                DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ComCategoryPath Like '" & TPath & "%'")
            End If
            rowRan.Close()
        Next
        ' The redirect goes to the TPID of the last id processed.
        Errstr = "<script>alert('删除成功!');location='ComProductCategory.aspx?TID=" & TPID & "';</script>"
    End Sub

    Sub Add()
        Dim T_Name As String
        Dim T_OrderID As Integer
        T_Name = ReplaceTitle(Request.Form("T_Name")).Replace("&nbsp;", "")
        T_OrderID = Strint(Request.Form("T_OrderID"))
        If T_Name <> "" Then
            ' Quotes are doubled so the name fits DataTable.Select filter syntax. An empty name or
            ' a sibling with the same name skips the insert without a message.
            searchRows = Dt.Select("T_Name='" & Replace(T_Name, "'", "''") & "' And T_PID=" & TID)
            If searchRows.Length = 0 Then
                DbHelper.ExecuteNonQuery(ThisID, "Insert Into [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] (T_Pid,T_Path,T_Name,T_OrderID,T_ComID) values (" & TID & ",'" & TPath & "','" & Replace(T_Name, "'", "''") & "'," & T_OrderID & "," & ComID & ")")
                ' When TPID is 0, the new path becomes TPath plus the new id and a comma. For
                ' example, TPath "3," and ThisID 7 give "3,7,". For other TPID values the inserted
                ' TPath stays as it is.
                If TPID = 0 Then DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Set T_Path='" & TPath & ThisID & ",' Where T_ID=" & ThisID)
            End If
        End If
        ' The referrer is JavaScript-encoded so it can sit inside the quoted location literal.
        Errstr = "<script>location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    ''' <summary>
    ''' Edit takes a comma list of ids from the T_ID form field and reads T_Name_&lt;id&gt; and
    ''' T_OrderID_&lt;id&gt; for each one. The first invalid entry stops the loop, and earlier
    ''' updates remain saved.
    ''' </summary>
    Sub Edit()
        Dim T_Name As String
        Dim T_OrderID As Integer
        T_ID = Split(ReplaceTitle(Request.Form("T_ID")).Replace(" ", ""), ",")
        For i = 0 To UBound(T_ID)
            ThisID = Strint(T_ID(i))
            T_Name = ReplaceTitle(Request.Form("T_Name_" & ThisID)).Replace("&nbsp;", "")
            T_OrderID = Strint(Request.Form("T_OrderID_" & ThisID))
            If ThisID = 0 OrElse T_Name = "" Then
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
            ' The current row is excluded, so keeping the same name passes. Only siblings under
            ' the same parent count as duplicates.
            searchRows = Dt.Select("t_id<>" & ThisID & " And t_pid=" & TPID & " And t_name='" & Replace(T_Name, "'", "''") & "'")
            If searchRows.Length > 0 Then
                Errstr = "<script>alert('分类名" & Chr(-24144) & HttpUtility.JavaScriptStringEncode(T_Name) & Chr(-24143) & "重复！');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
                Exit Sub
            End If
            searchRows = Nothing
            DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Set T_Name='" & Replace(T_Name, "'", "''") & "',T_OrderID=" & T_OrderID & " Where T_ID=" & ThisID)
        Next
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
End Class
