Imports System.Data.SqlClient
Imports System.Data
Imports System.Configuration
Imports VelroLor.Data
Imports System.Web.UI.WebControls
Imports VelroLor.Comm
Imports System.Drawing

Partial Class _UserCenter_ComAboutList
    Inherits System.Web.UI.Page
#Region " Web 窗体设计器生成的代码 "
    ''' <summary>
    ''' Lists, adds, edits and deletes the "about" entries of the logged-in user's shop. Page_Load
    ''' checks the login and the shop flag, then loads this user's entries into Dt. If the query
    ''' string carries an Act, it runs Add, Edit or Del; that handler puts its reply script into
    ''' Errstr, and the response ends. With no Act, Dt is bound to the repeater instead. Del and
    ''' Edit look up each submitted ID in Dt, so only rows whose A_ComID is this user can be
    ''' changed.
    ''' </summary>
    Private Errstr As String
    Private A_ID() As String
    Private searchRows() As DataRow
    Private ThisID, ComID As Integer
    '关于列表
    Private Dt As DataTable
    Sub Page_Load(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/") + "'</script>")
        ComID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        Dim Act As String = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower
        ' Dt is filled before the dispatch because Del and Edit check IDs against it. Its rows are
        ' ordered by A_OrderID for the repeater.
        Dt = DbHelper.ExecuteDataset("Select A_ID,A_Title,A_OrderID,A_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where A_ComID=" & ComID & " Order By A_OrderID").Tables(0)
        If Act <> "" Then
            Select Case Act
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select
            ' Every action request ends here. An Act that matches no case leaves Errstr unset, so
            ' the reply is empty.
            A_ID = Nothing
            Dt.Dispose()
            Dt = Nothing
            Response.Write(Errstr)
            Response.End()
        End If
        AboutRepeater.DataSource = Dt
        AboutRepeater.DataBind()
        Dt.Dispose()
        Dt = Nothing
    End Sub
    Sub Del()
        Dim A_RanNum As String
        Dim I As Integer
        ' The IDs arrive comma-separated and spaces are stripped, so "3, 7" gives {"3","7"}.
        A_ID = YTGlobal.ReplaceTitle(Request.QueryString("A_ID")).Replace(" ", "").Split(","c)
        For I = 0 To UBound(A_ID)
            ThisID = YTGlobal.Strint(A_ID(I))
            ' An ID not found in Dt stops the loop. With "3,99", row 3 is already deleted when 99
            ' triggers the alert.
            searchRows = Dt.Select("A_id=" & ThisID)
            If searchRows.Length = 0 Then
                searchRows = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Return
            End If
            ' A_RanNum is read before the row is deleted so that the files tied to it can still be
            ' removed afterwards.
            A_RanNum = searchRows(0)("A_RanNum")
            searchRows = Nothing
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where A_ID=" & ThisID)
            YTGlobal.RanNumDelFile(A_RanNum)
        Next
        Errstr = "<script>alert('删除成功!');location='ComAboutList.aspx';</script>"
    End Sub
    Sub Add()
        Dim A_Title As String = YTGlobal.ReplaceTitle(Request.Form("A_Title")).Replace("&nbsp;", "")
        Dim A_OrderID As Integer = YTGlobal.Strint(Request.Form("A_OrderID"))
        ' An empty title skips the insert, but the request still redirects back.
        If A_Title <> "" Then
            ' Each new entry gets a fresh random number from GetRanNum. Single quotes in the title
            ' are doubled.
            DbHelper.ExecuteNonQuery(ThisID, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] (A_Title,A_OrderID,A_ComID,A_RanNum) values ('" & A_Title.Replace("'", "''") & "'," & A_OrderID & "," & ComID & ",'" & YTGlobal.GetRanNum & "')")
        End If
        Errstr = "<script>location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    Sub Edit()
        Dim A_Title As String
        Dim A_OrderID As Integer
        Dim i As Integer

        ' The per-row fields are named after each ID. For A_ID "5,8" the loop reads A_Title_5 and
        ' A_OrderID_5, then A_Title_8 and A_OrderID_8.
        A_ID = YTGlobal.ReplaceTitle(Request.Form("A_ID")).Replace(" ", "").Split(","c)
        For i = 0 To UBound(A_ID)
            ThisID = YTGlobal.Strint(A_ID(i))
            A_Title = YTGlobal.ReplaceTitle(Request.Form("A_Title_" & ThisID)).Replace("&nbsp;", "")
            A_OrderID = YTGlobal.Strint(Request.Form("A_OrderID_" & ThisID))
            ' A non-numeric ID becomes 0 through Strint and is rejected here, as is an empty
            ' title. Rows updated earlier in the loop stay updated.
            If ThisID = 0 OrElse A_Title = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Return
            End If
            If Dt.Select("A_id=" & ThisID).Length = 0 Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Return
            End If
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Set A_Title='" & A_Title.Replace("'", "''") & "',A_OrderID=" & A_OrderID & " Where A_ID=" & ThisID)
        Next
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
#End Region

End Class
