' Shows one product order to the logged-in shop owner, after checking that the shop is opened. The
' order is joined with its product and limited to orders placed with this shop. Free text is
' HTML-encoded before it reaches the labels. The shipping fee is derived as the order total minus
' unit price times quantity.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm

Public Class _ComViewProductOrder
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ' The session user ID doubles as the shop ID, and the order query below filters on it.
        Dim ComID As Integer = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))

        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID)) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        Dim OrderNum As Integer = Strint(Request.QueryString("id"))
        ' Because of the O_ComID condition, an order ID belonging to another shop returns no row
        ' and shows the error instead.
        Dim dt As DataTable = DbHelper.ExecuteDataset("Select P_Name,O_Quantity,O_RealName,O_Tel,O_Mobile,O_add,O_Text,O_StartDate,O_Zip,O_Price,O_Count,O_LogisticsType From [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder],[" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where O_ComID=" & ComID & " And O_ID=" & OrderNum & " And P_ID=O_PID").Tables(0)
        If dt.Rows.Count > 0 Then
            ' The order number is zero-padded to nine digits, so 42 displays as 000000042.
            Me.orderid.Text = Format(OrderNum, "000000000")
            Me.orderdate.Text = dt.Rows(0).Item("O_StartDate")
            Me.productname.Text = HttpUtility.HtmlEncode(dt.Rows(0).Item("P_Name").ToString)
            Me.quantity.Text = dt.Rows(0).Item("O_Quantity")
            Me.realname.Text = HttpUtility.HtmlEncode(dt.Rows(0).Item("O_RealName").ToString)
            Me.tel.Text = HttpUtility.HtmlEncode(dt.Rows(0).Item("O_Tel").ToString)
            Me.mobile.Text = HttpUtility.HtmlEncode(dt.Rows(0).Item("O_Mobile").ToString)
            Me.add.Text = HttpUtility.HtmlEncode(dt.Rows(0).Item("O_add").ToString)
            Me.text.Text = HttpUtility.HtmlEncode(dt.Rows(0).Item("O_Text").ToString)
            Me.zip.Text = HttpUtility.HtmlEncode(dt.Rows(0).Item("O_Zip").ToString)
            Me.price.Text = dt.Rows(0).Item("O_Price").ToString
            Me.count.Text = dt.Rows(0).Item("O_Count").ToString
            ' The shipping fee is the total minus the goods value. For example, total 110, price
            ' 50 and quantity 2 give 10. A fee of 0 shows the text saying the seller pays
            ' shipping. Otherwise the logistics type is shown with the fee in yuan.
            Dim fy As Single = dt.Rows(0).Item("O_Count") - (dt.Rows(0).Item("O_Price") * dt.Rows(0).Item("O_Quantity"))

            If fy = 0 Then
                Me.logisticstype.Text = "卖家承担运费"
            Else
                Me.logisticstype.Text = HttpUtility.HtmlEncode(dt.Rows(0).Item("O_LogisticsType").ToString) & "：" & fy & "元"
            End If
            dt.Clear()
        Else
            dt.Clear()
            ShowErr("参数错误！")
        End If
    End Sub

End Class
