' Lists the logged-in user's own info entries with category, status and keyword filters, and
' handles bulk delete and repost of selected entries. Page_Load first cleans the ID list, then
' runs a requested delete or repost and redirects. Otherwise it builds the Where field, the row
' URL templates and the pager's record count. bindData passes that same Where to the YT_Page
' stored procedure, so the count and the page rows share one filter.
Imports VelroLor.Comm
Imports VelroLor.Data
Imports Wuqi.Webdiyer
Imports System.Configuration

Partial Class _UserCenter_UserInfo
    Inherits System.Web.UI.Page
    Public TF As New Template
    Public Key As String
    Public KeyUrl As String, EditUrl As String, UpDateUrl As String, ChargesUrl As String
    Public ShowUrl As String, DelUrl As String
    Public T As Integer
    Dim Where As String
    Public TID As Integer, TPID As Integer, TRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=UserCenter/UserInfo.aspx'</script>")
        Dim UserID As Integer = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Key = ReplaceTitle(Request.QueryString("Key"))
        T = Strint(Request.QueryString("T"))
        Dim Id As String = ReplaceTitle(Replace(Request.QueryString("ID"), " ", "")), a() As String, act As String = LCase(ReplaceTitle(Request.QueryString("act")))
        Dim Rs As SqlClient.SqlDataReader
        Dim BM As String = "", arrChildID As String = ""
        TID = Strint(Request.QueryString("TID"))
        ' BM, filled here for the given TID, is used as the I_CategoryPath prefix when TID is
        ' positive.
        CheckTID(TID, BM, TPID, arrChildID, TRootID)
        If Id <> "" Then
            a = Split(Id, ",")
            Dim CleanID As String = ""
            For i As Integer = 0 To UBound(a)
                ' Any entry that Strint maps to 0 ends the response, so one bad token cancels the
                ' whole action. For "7, 8" the result is Id "7,8".
                If Strint(a(i)) = 0 Then
                    a = Nothing
                    Response.End()
                End If
                CleanID &= "," & Strint(a(i))
            Next
            a = Nothing
            Id = Mid(CleanID, 2)
            If act = "del" Then
                ' The ids are re-read with an I_UserID condition, so the later deletes on Info,
                ' Comments and InfoReport only touch entries this user owns. Each owned entry's
                ' files are removed through its I_RanNum first.
                Rs = DbHelper.ExecuteReader(CommandType.Text, "Select I_ID,I_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID in (" & Id & ") And I_UserID=" & UserID)
                Id = ""
                While Rs.Read
                    RanNumDelFile(Rs("I_RanNum"))
                    Id &= "," & Rs("I_ID")
                End While
                Rs.Close()
                If Id <> "" Then
                    Id = Mid(Id, 2)
                    DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID in (" & Id & ")")
                    DbHelper.ExecuteNonQuery("Delete [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_ADID in (" & Id & ")")
                    DbHelper.ExecuteNonQuery("Delete [" & ConfigurationManager.AppSettings("TablePrefix") & "InfoReport] Where R_ADID in (" & Id & ")")
                    ' The user's U_Infos is recounted from Info rather than decremented, so it
                    ' matches the rows that remain.
                    DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_Infos=(Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_UserID=U_ID) Where U_ID=" & UserID)
                End If
                Response.Write("<script>alert('删除成功！');location='" & PageLink("UserInfo.aspx?t=" & T & "&TID=" & TID) & "';</script>")
                Response.End()
            ElseIf act = "update" Then
                ' A repost resets I_StartDate to the database server's time, for owned entries
                ' only.
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Set I_StartDate=GetDate() Where I_ID in (" & Id & ") And I_UserID=" & UserID)
                Response.Write("<script>alert('重发成功！');location='" & PageLink("UserInfo.aspx?t=" & T & "&TID=" & TID) & "';</script>")
                Response.End()
            End If
        End If
        ' I_Mark<2 is the base filter. T 1 keeps entries with I_Bidding above 0 whose bidding stop
        ' date is today or later, T 2 keeps entries whose stop date has passed, and T 3 narrows to
        ' I_Mark=0. Any other T adds nothing.
        Where = "I_Mark<2 And I_UserID=" & UserID
        If TID > 0 Then Where &= " And I_CategoryPath Like '" & BM & "%'"
        Select Case T
            Case 1
                Where &= " And I_Bidding>0 And I_BiddingStopDate>='" & Date.Today & "'"
            Case 2
                Where &= " And I_StopDate<'" & Date.Today & "'"
            Case 3
                Where &= " And I_Mark=0"
        End Select
        If Key <> "" Then
            ' Single quotes are doubled for the Like text. A key that Strint reads as positive,
            ' such as "42", also matches I_ID, giving I_Title Like '%42%' Or I_ID=42.
            Dim SafeKey As String = Replace(Key, "'", "''")
            If Strint(Key) > 0 Then
                Where &= " And (I_Title Like '%" & SafeKey & "%' Or I_ID=" & Strint(Key) & ")"
            Else
                Where &= " And I_Title Like '%" & SafeKey & "%'"
            End If
        End If
        ShowUrl = PageLink(ConfigurationManager.AppSettings("WebPath") & "info.aspx?id=0")
        Dim IdPos As Integer = ShowUrl.LastIndexOf("0")
        ' Only the last "0" is swapped for {0}, so ".../info.aspx?id=0" becomes
        ' ".../info.aspx?id={0}" while any earlier zeros in the link stay.
        If IdPos >= 0 Then ShowUrl = ShowUrl.Substring(0, IdPos) & "{0}" & ShowUrl.Substring(IdPos + 1)
        DelUrl = PageLink("userinfo.aspx") & "?t=" & T & "&id={0}&act=del"
        EditUrl = PageLink("UserInfoEdit.aspx") & "?id={0}"
        UpDateUrl = PageLink("userinfo.aspx") & "?t=" & T & "&id={0}&act=update"
        ChargesUrl = PageLink("UserInfoCharges.aspx") & "?id={0}"
        KeyUrl = PageLink("UserInfo.aspx") & "?t=" & T & "&Tid={tid}&Key={key}"
        ' The prompt text is set after Where is built, so it only changes what the page shows and
        ' never filters.
        If Key = "" Then Key = "请输入ID或关键词均可搜索"
        ' RecordCount uses the same Where as bindData and is passed to YT_Page as @Counts.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where " & Where))
    End Sub

    Public Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        Dim PageRs As SqlClient.SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", "I_ID,I_Title,I_CategoryID,I_CityID,I_StartDate,I_Color,I_Pics,I_bidding,I_Top"), _
                                           New SqlClient.SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Info]"), _
                                           New SqlClient.SqlParameter("@Where", Where), _
                                           New SqlClient.SqlParameter("@Orderby", " Order By I_ID Desc"), _
                                           New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), _
                                           New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), _
                                           New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
        Try
            UserInfo_Repeater.DataSource = PageRs
            UserInfo_Repeater.DataBind()
        Finally
            ' Finally closes the reader even if DataBind throws.
            PageRs.Close()
        End Try
    End Sub
End Class
