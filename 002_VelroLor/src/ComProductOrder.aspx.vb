Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Class _ComProductOrder
    Inherits Page
    ''' <summary>
    ''' ViewUrl and KeyUrl are link templates whose {0} takes an order id.
    ''' </summary>
    Public ComID, OrderID As Integer, ViewUrl, KeyUrl As String
    Dim Where As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & System.Configuration.ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ComID = Strint(Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID)) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        ' Val keeps the leading number, and a positive result narrows the list to that single
        ' order.
        OrderID = Val(Request.QueryString("id"))
        ' Orders with O_TradeStatus '2' are excluded, and only this shop's orders are kept.
        Where = "O_TradeStatus<>'2' And O_ComID=" & ComID
        If OrderID > 0 Then Where &= " And O_ID=" & OrderID
        KeyUrl = PageLink("ComProductOrder.aspx?id=0").Replace("0", "{0}")
        ViewUrl = PageLink("ComViewProductOrder.aspx?id=0").Replace("0", "{0}")
        ' The count uses the same Where as the paged query so the pager stays consistent.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(O_ID) From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder] Where " & Where))
    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The three tables are joined through the Where clause, with P_ID=O_PID and U_ID=O_UserID,
        ' to add the product name and buyer username.
        ComProduct_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "O_ID,P_Name,O_StartDate,O_Quantity,U_UserName,U_ID,O_TradeStatus,O_trade_no"), New SqlParameter("@tblName", "[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlParameter("@Where", Where & " And P_ID=O_PID And U_ID=O_UserID"), New SqlParameter("@Orderby", " Order By O_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        ' Finally closes the reader even if binding throws.
        Try
            ComProduct_Repeater.DataBind()
        Finally
            CType(ComProduct_Repeater.DataSource, IDataReader).Close()
        End Try
    End Sub
End Class
