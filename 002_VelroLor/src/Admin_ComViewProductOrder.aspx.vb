' Shows one product order to an administrator. Page_Load checks login and permissions, then reads
' the order with its company and product using the ID query value. It fills the page labels, or
' reports an error when no order matches.
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Comm.Admin
Imports VelroLor.Data.DbHelper
Imports System.Configuration

Partial Class Admin_ComViewProductOrder
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Comm.Admin.CheckLogin()
        ' A failed check writes a message and ends the response, so no order data is read.
        If CheckPermissions("50|51") = False Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        Dim rdt As DataTable
        Dim ID As Integer = Strint(Request.QueryString("ID"))
        ' Table names take the TablePrefix app setting. The joins match O_ComID to a user and
        ' O_PID to a product, so an order lacking either returns no row.
        rdt = ExecuteDataset("SELECT U_ID,U_ComName,P_ID,P_Name,O_StartDate,O_Quantity,O_RealName,O_Tel,O_Mobile,O_add,O_Text,O_Zip,O_Price,O_Count,O_LogisticsType FROM [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder] INNER JOIN [" & ConfigurationManager.AppSettings("TablePrefix") & "User] ON O_ComID = U_ID INNER JOIN [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] ON O_PID = P_ID Where O_ID=" & ID).Tables(0)
        If rdt.Rows.Count > 0 Then
            Navigation.Text = "<a href=""Admin_ComProductOrder.aspx?ComID=" & Server.UrlEncode(rdt.Rows(0)("U_ID").ToString) & """>" & Server.HtmlEncode(rdt.Rows(0)("U_ComName").ToString) & "</a> &gt; <a href=""Admin_ComProductOrder.aspx?PID=" & Server.UrlEncode(rdt.Rows(0)("P_ID").ToString) & """>" & Server.HtmlEncode(rdt.Rows(0)("P_Name").ToString) & "</a>"
            ' Pads the ID to nine digits, so 42 becomes 000000042.
            orderid.Text = Format(ID, "000000000")
            orderdate.Text = rdt.Rows(0)("O_StartDate")
            productname.Text = Server.HtmlEncode(rdt.Rows(0)("P_Name"))
            quantity.Text = rdt.Rows(0)("O_Quantity")
            realname.Text = Server.HtmlEncode(rdt.Rows(0)("O_RealName"))
            tel.Text = Server.HtmlEncode(rdt.Rows(0)("O_Tel"))
            mobile.Text = Server.HtmlEncode(rdt.Rows(0)("O_Mobile"))
            add.Text = Server.HtmlEncode(rdt.Rows(0)("O_add"))
            text.Text = Server.HtmlEncode(rdt.Rows(0)("O_Text").ToString)
            zip.Text = Server.HtmlEncode(rdt.Rows(0)("O_Zip").ToString)
            price.Text = rdt.Rows(0)("O_Price").ToString
            count.Text = rdt.Rows(0)("O_Count").ToString
            ' Freight is the total minus unit price times quantity. A total of 65 with price 20
            ' and quantity 3 gives 5, which is shown after the logistics type; a total of 60 gives
            ' 0 and the seller-pays message.
            Dim logistics As Single = rdt.Rows(0)("O_Count") - rdt.Rows(0)("O_Price") * rdt.Rows(0)("O_Quantity")
            If logistics = 0 Then
                logisticstype.Text = "卖家承担运费"
            Else
                logisticstype.Text = Server.HtmlEncode(rdt.Rows(0)("O_LogisticsType").ToString) & "：" & logistics & "元"
            End If
            rdt.Clear()
        Else
            rdt.Clear()
            ShowErr("参数错误！")
        End If
    End Sub

End Class
