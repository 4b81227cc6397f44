' Pages through the messages the signed-in user has sent. Page_Load stores their count in
' YTPage.RecordCount, and bindData passes it to the YT_Page stored procedure. Because messages are
' joined to users on the recipient, U_UserName is the recipient's name.
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
Partial Class _UserCenter_UserMessageOutBox
    Inherits System.Web.UI.Page
    Dim UserID As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=UserCenter/UserMessageOutBox.aspx'</script>")
        UserID = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' The filter matches bindData's @Where, so the count and the paged rows agree.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(M_ID) From [" + ConfigurationManager.AppSettings("TablePrefix") + "Message],[" + ConfigurationManager.AppSettings("TablePrefix") + "User] Where M_SUserID=" & UserID & " And M_RUserID=U_ID"))
    End Sub
    Public Sub bindData(ByVal Sender As Object, ByVal e As EventArgs)
        Dim dr As IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", " M_ID,M_Title,M_Text,U_UserName,M_Date,M_Type"), New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Message],[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlParameter("@Where", "M_SUserID=" & UserID & " And M_RUserID=U_ID"), New SqlParameter("@Orderby", " Order By M_Type asc,M_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        ' The Finally block closes the reader even if DataBind throws.
        Try
            UserMessageOutBox_Repeater.DataSource = dr
            UserMessageOutBox_Repeater.DataBind()
        Finally
            dr.Close()
        End Try
    End Sub
End Class
