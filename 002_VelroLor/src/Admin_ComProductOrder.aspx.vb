' Lists product orders within the admin's city path, excluding orders whose O_TradeStatus is '2',
' and can purge orders more than six months old. Page_Load checks login and permissions and may
' stop at the purge. Otherwise it resolves a product, order or shop from the query string into a
' breadcrumb, builds the Where filter and stores the total count. bindData reuses that Where text
' to page through the YT_Page procedure.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class Admin_ComProductOrder
    Inherits System.Web.UI.Page
    Public ComID As Integer, OrderID As Integer, PID As Integer
    ''' <summary>
    ''' Where always starts with "Where O_TradeStatus&lt;&gt;'2'", so the Mid calls below can strip
    ''' the 6-character prefix.
    ''' </summary>
    Dim CID As Integer, CPath As String = "", CPID As Integer, CName As String = "", CRootID As Integer, Where As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CID = YTGlobal.Strint(Request.QueryString("CID"))
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
        Admin.CheckLogin(CID, CPath)
        If Not Admin.CheckPermissions("50|51") Then
            Response.Write("您无权管理产品订单！")
            Response.End()
        End If
        If YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower = "del" Then
            ' DateDiff(Month…) counts month boundaries crossed, not elapsed days, so an order
            ' started on Jan 31 is purged from Aug 1 onward.
            DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder] Where DateDiff(Month,O_StartDate,GetDate())>6")
            Response.Write("<script>alert('删除成功！');location='Admin_ComProductOrder.aspx';</script>")
            ' The purge path returns before Where and RecordCount are set.
            Exit Sub
        End If
        ' Val reads the leading numeric part, so "12abc" gives 12 and text gives 0.
        OrderID = CInt(Val(Request.QueryString("OrderID")))
        ComID = YTGlobal.Strint(Request.QueryString("ComID"))
        PID = YTGlobal.Strint(Request.QueryString("PID"))
        Dim dtNav As DataTable, strNav As String
        strNav = ""
        ' Only one lookup runs, chosen by precedence PID, then OrderID, then ComID; all three IDs
        ' still filter the list below.
        If PID > 0 Then
            strNav = "Select U_ID,U_ComName,P_ID,P_Name From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where U_ID=P_ComID And P_ID=" & PID
        ElseIf OrderID > 0 Then
            strNav = "Select U_ID,U_ComName From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder] Where U_ID=O_ComID And O_ID=" & OrderID
        ElseIf ComID > 0 Then
            strNav = "Select U_ID,U_ComName From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID
        End If
        If strNav <> "" Then
            dtNav = DbHelper.ExecuteDataset(strNav).Tables(0)
            If dtNav.Rows.Count > 0 Then
                If PID > 0 Then
                    ' The product breadcrumb links back to the whole shop and to the product's own
                    ' order list.
                    Navigation.Text = "<a href=""?ComID=" & dtNav.Rows(0)("U_ID") & """>" & HttpUtility.HtmlEncode(Convert.ToString(dtNav.Rows(0)("U_ComName"))) & "</a> &gt; <a href=""?PID=" & dtNav.Rows(0)("P_ID") & """>" & HttpUtility.HtmlEncode(Convert.ToString(dtNav.Rows(0)("P_Name"))) & "</a>"
                Else
                    Navigation.Text = "<a href=""?ComID=" & dtNav.Rows(0)("U_ID") & """>" & HttpUtility.HtmlEncode(Convert.ToString(dtNav.Rows(0)("U_ComName"))) & "</a>"
                End If
            Else
                ' An ID that matches no row drops all three filters, so the page falls back to
                ' every order in the city path.
                ComID = 0
                OrderID = 0
                PID = 0
            End If
            dtNav.Clear()
        End If
        Where = "Where O_TradeStatus<>'2'"
        If ComID > 0 Then Where &= " And O_ComID=" & ComID
        If OrderID > 0 Then Where &= " And O_ID=" & OrderID
        If PID > 0 Then Where &= " And O_PID=" & PID
        ' The count joins orders to products and products to shops so the city-path check applies
        ' through the product's owner.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(O_ID) From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where P_ID=O_PID And P_ComID=U_ID And U_ComCityPath Like '" & CPath & "%' And " & Mid(Where, 7)))
    End Sub


    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' "Where O_TradeStatus<>'2' And O_ComID=5" becomes " And O_TradeStatus<>'2' And O_ComID=5"
        ' for @Where.
        If Where <> "" Then Where = " And " & Mid(Where, 7)
        Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "O_ID,P_Name,O_StartDate,O_Quantity,O_PID,P_ID,O_TradeStatus"), New SqlParameter("@tblName", "[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlParameter("@Where", "P_ID=O_PID And P_ComID=U_ID And U_ComCityPath Like '" & CPath & "%'" & Where), New SqlParameter("@Orderby", " Order By O_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        Repeater.DataBind()
        CType(Repeater.DataSource, IDataReader).Close()
    End Sub
End Class
