' Lists the signed-in user's recharge records one page at a time. Page_Load checks the login,
' sending anyone not logged in to the login page with this page as the return path. It then reads
' the user ID from session and gives the pager its total record count. bindData, which has an
' event-handler signature, fills the repeater from the YT_Page stored procedure using the same
' filter and the pager's size, index and count.
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.HttpContext

Partial Class _UserCenter_UserRechargeList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set in Page_Load and read by bindData, so bindData depends on Page_Load having run earlier
    ''' in the same request.
    ''' </summary>
    Dim UserID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=UserCenter/UserRechargeList.aspx'</script>")
        UserID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' The Where filter here matches the one passed to YT_Page, so the pager's total agrees
        ' with the rows it pages through.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(R_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Where R_Mark=1 And R_UserID=" & UserID))
    End Sub

    Public Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Rows come back newest first by R_ID, and the Using block disposes the reader once
        ' DataBind has consumed it.
        Using reader As IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "R_ID,R_Amount,R_Virtual,R_RechargeDate"), New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge]"), New SqlParameter("@Where", "R_Mark=1 And R_UserID=" & UserID), New SqlParameter("@Orderby", " Order By R_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
            UserRechargeList_Repeater.DataSource = reader
            UserRechargeList_Repeater.DataBind()
        End Using
    End Sub

End Class
