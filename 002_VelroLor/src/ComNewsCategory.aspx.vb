Imports System
Imports System.Data
Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm

Partial Public Class _UserCenter_ComNewsCategory
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Errstr holds the script that Page_Load writes back after an add, edit or delete. An action
    ''' that sets nothing writes an empty string.
    ''' </summary>
    Private Errstr As String, T_ID() As String
    Private searchRows() As System.Data.DataRow
    ''' <summary>
    ''' Dt and DT are the same field, since VB names are case-insensitive. It holds all of this
    ''' user's type-1 categories, loaded once per request, and Add, Edit and Del search it instead
    ''' of querying again.
    ''' </summary>
    Private ThisID As Integer, ComID As Integer, Dt As DataTable
    Public TID As Integer
    ''' <summary>
    ''' These fields are passed to CheckPID with TID. Add then uses TPath and TPID from that call to
    ''' build the new row's path.
    ''' </summary>
    Private TPath As String = "", TPID As Integer, TName As String = "", TRootID As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/") & "'</script>")
        ComID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        ' TID is the parent whose children are listed or added to, and 0 means the top level.
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        YTGlobal.CheckPID(ComID, TID, TPath, TPID, TName, TRootID, 1)

        Dim Act As String
        Act = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower
        DT = DbHelper.ExecuteDataset("Select T_ID,T_Name,T_PID,T_OrderID,T_Path From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_ComID=" & ComID & " And T_Type=1 Order By T_OrderID").Tables(0)
        ' Any Act value stops the page after writing Errstr, so the listing below is built only
        ' when no Act is given. An unrecognised Act writes an empty response.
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
            DT.Dispose() : DT = Nothing
            Response.Write(Errstr)
            Response.End()
        End If

        ' Only the direct children of TID are listed. The matching rows are imported into a clone,
        ' which keeps DT's columns, and the clone is bound to the repeater.
        searchRows = DT.Select("T_PID=" & TID)
        Dim newDataTable As DataTable = New DataTable
        newDataTable = DT.Clone

        DT.Dispose() : DT = Nothing
        For Each searchRow As DataRow In searchRows
            newDataTable.ImportRow(searchRow)
        Next

        NewsCategoryRepeater.DataSource = newDataTable
        NewsCategoryRepeater.DataBind()

        newDataTable.Dispose()
        newDataTable = Nothing
    End Sub

    Sub Del()
        ' IDs come from the query string with spaces removed and are split on commas, for example
        ' "3, 7" gives "3" and "7".
        T_ID = Split(YTGlobal.ReplaceTitle(Request.QueryString("T_ID")).Replace(" ", ""), ",")
        For I As Integer = 0 To UBound(T_ID)
            ThisID = YTGlobal.Strint(T_ID(I))
            ' An ID missing from this user's categories stops the loop. Deletions already made for
            ' earlier IDs remain.
            searchRows = DT.Select("t_id=" & ThisID)
            If searchRows.Length = 0 Then
                searchRows = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            TPID = CInt(searchRows(0)("t_pid"))
            TPath = CStr(searchRows(0)("t_path"))
            searchRows = Nothing

            ' The prefix match removes the category itself and every category whose path begins
            ' with its path.
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_Path Like '" & TPath & "%'")
            Dim SDR As SqlClient.SqlDataReader
            ' The files of each news item under the removed paths are deleted through
            ' RanNumDelFile before the news rows themselves. The news DELETE runs only when the
            ' reader returned rows.
            SDR = DbHelper.ExecuteReader(1, "Select N_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ComCategoryPath Like '" & TPath & "%'")
            If SDR.HasRows Then
                While SDR.Read
                    YTGlobal.RanNumDelFile(SDR("N_RanNum"))
                End While
                DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ComCategoryPath Like '" & TPath & "%'")
            End If
            SDR.Close()
        Next
        ' The redirect goes to the parent of the last category processed.
        Errstr = "<script>alert('删除成功!');location='ComNewsCategory.aspx?TID=" & TPID & "';</script>"
    End Sub
    Sub Add()
        Dim T_Name As String = YTGlobal.ReplaceTitle(Request.Form("T_Name"))
        T_Name = T_Name.Replace("&nbsp;", "")
        Dim OrderID As Integer = YTGlobal.Strint(Request.Form("T_OrderID"))
        If T_Name <> "" Then
            ' A name that already exists under the same parent skips the insert with no message,
            ' and the page still redirects back to the referrer.
            searchRows = DT.Select("T_Name='" & T_Name & "' And T_PID=" & TID)
            If searchRows.Length = 0 Then
                ' ThisID is passed into this call and is used just after it as the new row's T_ID
                ' in the path update.
                DbHelper.ExecuteNonQuery(ThisID, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] (T_Pid,T_Path,T_Name,T_OrderID,T_ComID,T_Type) values (" & TID & ",'" & TPath & "','" & T_Name & "'," & OrderID & "," & ComID & ",1)")
                ' The path is extended with the new ID only when TPID is 0.
                If TPID = 0 Then
                    DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Set T_Path='" & TPath & ThisID & ",' Where T_ID=" & ThisID)
                End If
            End If
        End If
        Errstr = "<script>location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
    Sub Edit()
        Dim T_Name As String, OrderID As Integer
        ' Each edited row's name and order are read from fields suffixed with its ID, for example
        ' T_Name_12 and T_OrderID_12.
        T_ID = Split(YTGlobal.ReplaceTitle(Request.Form("T_ID")).Replace(" ", ""), ",")
        For I As Integer = 0 To UBound(T_ID)
            ThisID = YTGlobal.Strint(T_ID(I))
            T_Name = YTGlobal.ReplaceTitle(Request.Form("T_Name_" & ThisID))
            T_Name = T_Name.Replace("&nbsp;", "")
            OrderID = YTGlobal.Strint(Request.Form("T_OrderID_" & ThisID))
            ' An ID of 0 or a blank name stops the loop. Rows updated earlier in the loop stay
            ' saved.
            If ThisID = 0 OrElse T_Name = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If

            searchRows = DT.Select("t_id=" & ThisID)
            If searchRows.Length = 0 Then
                searchRows = (Nothing)
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            TPID = CInt(searchRows(0)("t_pid"))
            searchRows = (Nothing)

            ' Duplicates are checked among siblings other than the row itself. The check uses the
            ' names loaded at the start, not renames made earlier in the same loop.
            searchRows = DT.Select("t_id<>" & ThisID & " And t_pid=" & TPID & " And t_name='" & T_Name & "'")
            If searchRows.Length > 0 Then
                Errstr = "<script>alert('分类名" & Chr(-24144) & T_Name & Chr(-24143) & "重复！');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
                Exit Sub
            End If
            searchRows = (Nothing)
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Set T_Name='" & T_Name & "',T_OrderID=" & OrderID & " Where T_ID=" & ThisID)
        Next
        ' This success message is reached only when every listed row was updated.
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

End Class
