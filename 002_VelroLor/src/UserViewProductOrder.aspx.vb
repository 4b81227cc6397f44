' Shows one product order to the logged-in user. The order id comes from the query string and the
' user id from session, and both go into a single query that joins the order table with the
' product table. The first matching row fills the page's table cells. When nothing matches, either
' because the order does not exist or because it belongs to another user, an error message is
' shown instead.
Imports System
Imports System.Data
Imports System.Configuration
Imports VelroLor.Comm

Public Class _UserViewProductOrder : Inherits System.Web.UI.Page

    Protected WithEvents Table1 As Global.System.Web.UI.WebControls.Table
    Protected WithEvents orderid As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents orderdate As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents productname As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents price As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents quantity As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents logisticstype As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents count As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents realname As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents tel As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents mobile As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents zip As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents add As Global.System.Web.UI.WebControls.TableCell
    Protected WithEvents text As Global.System.Web.UI.WebControls.TableCell

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs before any data is read; the script passed in points the browser at login.aspx,
        ' with a Page value built from "UserCenter/".
        Call YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/") & "'</script>")
        Dim UserID, OID As Integer
        UserID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        OID = YTGlobal.Strint(Request.QueryString("id"))
        Dim strSql As String
        ' Table names carry the TablePrefix setting. The O_UserID filter limits results to the
        ' session user's own orders, and P_ID=O_PID pairs each order with its product row.
        strSql = "Select P_Name,O_Quantity,O_RealName,O_Tel,O_Mobile,O_add,O_Text,O_StartDate,O_Zip,O_Price,O_Count,O_LogisticsType From [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder],[" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where O_UserID=" & UserID & " And O_ID=" & OID & " And P_ID=O_PID"
        Dim DT As DataTable = VelroLor.Data.DbHelper.ExecuteDataset(strSql).Tables(0)
        If DT.Rows.Count > 0 Then
            ' Pads the id to nine digits, so 42 shows as 000000042.
            orderid.Text = Format(OID, "000000000")
            orderdate.Text = CStr(DT.Rows(0).Item("O_StartDate"))
            productname.Text = CStr(DT.Rows(0).Item("P_Name"))
            quantity.Text = CStr(DT.Rows(0).Item("O_Quantity"))
            realname.Text = CStr(DT.Rows(0).Item("O_RealName"))
            tel.Text = CStr(DT.Rows(0).Item("O_Tel"))
            mobile.Text = CStr(DT.Rows(0).Item("O_Mobile"))
            add.Text = CStr(DT.Rows(0).Item("O_add"))
            ' The fields below use ToString, which turns a database null into an empty string;
            ' CStr, used above, throws on a null instead.
            text.Text = DT.Rows(0).Item("O_Text").ToString()
            zip.Text = DT.Rows(0).Item("O_Zip").ToString()
            price.Text = DT.Rows(0).Item("O_Price").ToString()
            count.Text = DT.Rows(0).Item("O_Count").ToString()
            Dim ctotal As Single
            ' Shipping is what remains of the stored total after the goods cost. For example,
            ' count 110, price 50 and quantity 2 give 110 - 100 = 10, shown as the logistics type
            ' followed by 10. A result of exactly 0 shows the fixed text instead.
            ctotal = CSng(DT.Rows(0).Item("O_Count") - (DT.Rows(0).Item("O_Price") * DT.Rows(0).Item("O_Quantity")))
            If ctotal = 0 Then
                logisticstype.Text = "卖家承担运费"
            Else
                logisticstype.Text = DT.Rows(0).Item("O_LogisticsType").ToString() & "：" & ctotal & "元"
            End If
            DT.Clear()
        Else
            DT.Clear()
            YTGlobal.ShowErr("参数错误！")
        End If
    End Sub
End Class
