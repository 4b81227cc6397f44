' Lists the signed-in user's product orders, optionally narrowed to one order by the id query
' value. Page_Load builds the shared filter in Where, builds the link patterns and stores the
' count. bindData reuses Where, so Page_Load must run before it.
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
Partial Class _UserProductOrder
    Inherits System.Web.UI.Page
    Public UserID As Integer
    Public OrderID As Integer
    Public ViewUrl As String
    Public KeyUrl As String
    ''' <summary>
    ''' Holds the filter built in Page_Load and reused by bindData.
    ''' </summary>
    Dim Where As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        UserID = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' Val reads the leading number, so "12abc" becomes 12, and text with no leading number
        ' becomes 0, which adds no order filter.
        OrderID = CInt(Val(Request.QueryString("id")))
        ' Orders whose O_TradeStatus is '2' are always excluded.
        Where = "O_TradeStatus<>'2' And O_UserID=" & UserID
        If OrderID > 0 Then
            Where &= " And O_ID=" & OrderID
        End If
        ' Replace swaps every "0" in the returned link. The placeholder therefore lands where id=0
        ' was only if the link has no other zero.
        ViewUrl = PageLink("UserViewProductOrder.aspx?id=0").Replace("0", "{0}")
        KeyUrl = PageLink("UserProductOrder.aspx?id=0").Replace("0", "{0}")
        ' Like bindData, this counts only orders with a matching ComProduct row through
        ' P_ID=O_PID.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(O_ID) From [" + ConfigurationManager.AppSettings("TablePrefix") + "ProductOrder],[" + ConfigurationManager.AppSettings("TablePrefix") + "ComProduct] Where " & Where & " And P_ID=O_PID"))
    End Sub
    Public Sub bindData(ByVal Sender As Object, ByVal e As EventArgs)
        UserProduct_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "O_ID,P_Name,O_StartDate,O_Quantity,O_TradeStatus,O_trade_no"), New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder],[" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct]"), New SqlParameter("@Where", Where & " And P_ID=O_PID"), New SqlParameter("@Orderby", " Order By O_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        UserProduct_Repeater.DataBind()
        ' Closes the data reader once binding is done.
        CType(UserProduct_Repeater.DataSource, IDataReader).Close()
    End Sub
End Class
