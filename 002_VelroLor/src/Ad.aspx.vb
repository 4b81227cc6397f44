Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Data.SqlClient
Imports System.Configuration

'广告点击:转到广告的链接地址
Public Class _Ad
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The ad's A_Url is looked up by the query-string ID in the Ad table, whose name starts
        ' with the TablePrefix app setting; Convert.ToString turns a null result into an empty
        ' string.
        Dim Url As String = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select A_Url From [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Where A_ID=@ID", New SqlParameter("@ID", YTGlobal.Strint(Request.QueryString("ID")))))
        If Url = "" Then YTGlobal.ShowErr("参数错误！")
        Response.Redirect(Url)
    End Sub
End Class
