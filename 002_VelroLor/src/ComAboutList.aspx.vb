Imports System.Data
Imports System.Data.SqlClient
Imports VelroLor.Comm.Admin
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data


Partial Class Admin_ComAboutList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Company ID from the query string. It limits every query on this page to one company's
    ''' ComAbout rows and is used in the redirect after a deletion.
    ''' </summary>
    Public ComID As Integer
    ''' <summary>
    ''' Holds the script that the chosen action handler builds. Page_Load writes it as the whole
    ''' response and then ends the request.
    ''' </summary>
    Dim Errstr As String

    Dim A_ID() As String
    ''' <summary>
    ''' Del uses this to hold the result of looking up one submitted ID in Dt.
    ''' </summary>
    Dim searchRows() As DataRow
    Dim ThisID As Integer
    ''' <summary>
    ''' Holds this company's ComAbout rows, ordered by A_OrderID. It is filled before any action
    ''' runs, so Del and Edit can reject IDs that are not in it.
    ''' </summary>
    Dim Dt As DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AdminFlag As Integer = 0
        Dim AdminPopedom As String = ",0,"
        Comm.Admin.CheckLogin(AdminFlag, AdminPopedom)
        If Not CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ComID = Strint(Request.QueryString("ComID"))
        ' Looks up the company name for the header. An empty result means no user row matched
        ' ComID, and the request stops there.
        Navigation.Text = DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID)
        If Navigation.Text = "" Then
            Response.Write("参数错误！")
            Response.End()
        End If

        Dim Act As String = ReplaceTitle(Request.QueryString("Act")).ToLower
        ' Loaded before dispatching the action because Del and Edit check each submitted ID
        ' against these rows.
        Dt = DbHelper.ExecuteDataset("Select A_ID,A_Title,A_OrderID,A_RanNum From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where A_ComID=" & ComID & " Order By A_OrderID").Tables(0)
        ' When Act is set, the handler's script is the only output and the Repeater is never
        ' bound. A listing is produced only when no action is requested.
        If Act <> "" Then
            Select Case Act
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select
            Erase A_ID
            Dt.Dispose()
            Dt = Nothing
            Response.Write(Errstr)
            Response.End()
        End If

        Repeater.DataSource = Dt
        Repeater.DataBind()
        Dt.Dispose()
        Dt = Nothing
    End Sub

    Sub Del()
        ' IDs come from the query string with spaces removed and are split on commas, so "3, 7"
        ' yields "3" and "7".
        A_ID = ReplaceTitle(Request.QueryString("A_ID")).Replace(" ", "").Split(",")
        Dim RanNum As String
        For i = 0 To UBound(A_ID)
            ThisID = Strint(A_ID(i))
            searchRows = Dt.Select("A_id=" & ThisID)
            ' An ID missing from Dt stops the loop with an error. Rows deleted for earlier IDs
            ' stay deleted, so with "3,99" row 3 is removed before 99 is rejected.
            If searchRows.Length = 0 Then Erase searchRows : Errstr = "<script>alert('非法提交');history.go(-1);</script>" : Exit Sub
            ' A_RanNum is read before the DELETE because the row is gone afterwards, and
            ' RanNumDelFile needs it.
            RanNum = searchRows(0)("A_RanNum")
            Erase searchRows

            DbHelper.ExecuteNonQuery("Delete From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where A_ID=" & ThisID)
            RanNumDelFile(RanNum)
        Next
        Errstr = "<script>alert('删除成功!');location='Admin_ComAboutList.aspx?ComID=" & ComID & "';</script>"
    End Sub

    Sub Add()
        ' "&nbsp;" is stripped from the title. If the title ends up empty, the insert is skipped,
        ' but the browser is still sent back to the referrer.
        Dim A_Title As String = ReplaceTitle(Request.Form("A_Title")).Replace("&nbsp;", "")
        Dim A_OrderID As Integer = Strint(Request.Form("A_OrderID"))
        If A_Title <> "" Then
            ' GetRanNum supplies the new row's A_RanNum, the key later used by RanNumDelFile when
            ' the row is deleted.
            DbHelper.ExecuteNonQuery(ThisID, "Insert Into [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] (A_Title,A_OrderID,A_ComID,A_RanNum) values ('" & A_Title & "'," & A_OrderID & "," & ComID & ",'" & GetRanNum() & "')")
        End If
        Errstr = "<script>location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"

    End Sub

    Sub Edit()
        ' The form carries the list of IDs. Each row's values come from fields suffixed with its
        ' ID, so ID 5 reads A_Title_5 and A_OrderID_5.
        A_ID = ReplaceTitle(Request.Form("A_ID")).Replace(" ", "").Split(",")
        Dim A_Title As String, A_OrderID As Integer
        For i = 0 To UBound(A_ID)
            ThisID = Strint(A_ID(i))
            A_Title = ReplaceTitle(Request.Form("A_Title_" & ThisID)).Replace("&nbsp;", "")
            A_OrderID = Strint(Request.Form("A_OrderID_" & ThisID))
            ' A zero ID or empty title aborts the rest of the list. Rows updated earlier in the
            ' loop keep their changes.
            If ThisID = 0 OrElse A_Title = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>" : Exit Sub
            End If
            If Dt.Select("A_id=" & ThisID).Length = 0 Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>" : Exit Sub
            End If
            DbHelper.ExecuteNonQuery("UpDate [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Set A_Title='" & A_Title & "',A_OrderID=" & A_OrderID & " Where A_ID=" & ThisID)
        Next
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

End Class
