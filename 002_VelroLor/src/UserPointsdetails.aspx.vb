' Pages through the signed-in user's Consume records of one kind, selected by the T query value.
' Page_Load sets T and stores the matching count, and bindData passes both to the YT_Page stored
' procedure.
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
Partial Class _UserCenter_UserPointsdetails
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Public, so the markup can read which kind is shown.
    ''' </summary>
    Public T As Integer
    Dim UserID As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=UserCenter/UserPointsDetails.aspx'</script>")
        UserID = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        T = Strint(Request.QueryString("T"))
        ' Collapses T to 0 or 1: T=5 becomes 1, while a missing value stays 0.
        If T <> 0 Then T = 1
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" + ConfigurationManager.AppSettings("TablePrefix") + "Consume] Where C_UserID=" & UserID & " And C_Type=" & T))
    End Sub
    Public Sub bindData(ByVal Sender As Object, ByVal e As EventArgs)
        UserPointsdetails_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "C_Cause,C_Virtual,C_Date,C_ID"), New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Consume]"), New SqlParameter("@Where", "C_UserID=" & UserID & " And C_Type=" & T), New SqlParameter("@Orderby", " Order By C_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        UserPointsdetails_Repeater.DataBind()
        ' Closes the reader after binding by casting DataSource back.
        CType(UserPointsdetails_Repeater.DataSource, IDataReader).Close()
    End Sub
End Class
