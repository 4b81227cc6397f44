' Lists the signed-in user's received messages one page at a time, and deletes selected ones when
' act=del is passed. Page_Load checks the login, handles deletion, then stores the row count in
' YTPage.RecordCount. bindData passes that count and the pager's size and index to the YT_Page
' stored procedure and binds the reader it returns.
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
Partial Class _UserCenter_UserMessageInBox
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set in Page_Load and used in bindData's filter.
    ''' </summary>
    Public UserID As Integer
    Public ShowUrl As String
    Public DelUrl As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/UserMessageInBox.aspx") & "'</script>")
        UserID = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dim intCounts As Integer
        Dim UserStatus As String = ""
        If LCase(Request.QueryString("act")) = "del" Then
            ' Example: ID="3, 0,7" loses its spaces and splits to 3, 0 and 7. Only values that
            ' Strint turns into a positive number are kept, giving ",3,7", and Mid then drops the
            ' leading comma to leave "3,7".
            Dim boaIDs() As String = Split(Replace(Request.QueryString("ID"), " ", ""), ",")
            For intCounts = 0 To UBound(boaIDs)
                If Strint(boaIDs(intCounts)) > 0 Then UserStatus &= "," & Strint(boaIDs(intCounts))
            Next
            Erase boaIDs
            If UserStatus <> "" Then
                ' The M_RUserID check limits deletion to the user's own messages, so rows with
                ' recipient 1, which this page also lists, are not removed.
                DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Where M_RUserID=" & UserID & " And M_ID in (" & Mid(UserStatus, 2) & ")")
            End If
            Response.Write("<script>location='" & PageLink("UserMessageInBox.aspx") & "';</script>")
            ' Ends the response after the redirect script, so the listing is not built.
            Response.End()
        End If

        ' {0} is a String.Format placeholder for the message ID.
        ShowUrl = PageLink("UserMessageShow.aspx?id={0}")
        DelUrl = PageLink("UserMessageInbox.aspx?id={0}&act=del")
        ' Uses the same join and filter as bindData, so the pager total matches the rows it pages
        ' through.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(M_ID) From [" + ConfigurationManager.AppSettings("TablePrefix") + "Message],[" + ConfigurationManager.AppSettings("TablePrefix") + "User] Where M_SUserID=U_ID And (M_RUserID=" & UserID & " Or M_RUserID=1)"))
    End Sub
    Public Sub bindData(ByVal Sender As Object, ByVal e As EventArgs)
        Using rdr As System.Data.IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "M_ID,M_Title,M_Type,U_UserName,M_Date,M_Mark,M_RUserID"), New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Message],[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlParameter("@Where", "M_SUserID=U_ID And (M_RUserID=" & UserID & " Or M_RUserID=1)"), New SqlParameter("@Orderby", " Order By M_Type asc,M_RUserID asc,M_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
            UserMessageInBox_Repeater.DataSource = rdr
            UserMessageInBox_Repeater.DataBind()
        End Using
    End Sub
End Class
