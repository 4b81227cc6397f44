Imports System.Web
Imports System.Web.Mail
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration

Partial Public Class _UserCenter_UserEditPass
    Inherits System.Web.UI.Page


    '修改密码
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The login check runs first and sends the browser to login with this page as the return
        ' target.
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/UserEditPass.aspx") & "'</script>")
        Dim UserID As Integer
        Dim Pass, NPass As String
        UserID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' Only act=ok changes the password. Any other request skips this block.
        If LCase(Request.QueryString("act")) = "ok" Then
            Pass = YTGlobal.ReplaceTitle(Request.Form("UserPass"))
            NPass = YTGlobal.ReplaceTitle(Request.Form("NUserPass"))
            ' If either field is empty, the response ends without any message.
            If (NPass = "") OrElse (Pass = "") Then
                Response.End()
            End If
            ' The current password is hashed with MD5(…, 16), the same call used for the new one,
            ' and compared with the stored U_UserPass. A mismatch alerts the user and goes back.
            Pass = YTGlobal.MD5(Pass, 16)
            If Pass <> DbHelper.ExecuteScalar(CommandType.Text, "Select U_UserPass From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).ToString Then
                Response.Write("<script>alert('当前密码错误！');history.go(-1);</script>")
                Response.End()
            End If
            ' The new password is stored as its MD5(…, 16) hash, which keeps the next comparison
            ' consistent.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_UserPass='" & YTGlobal.MD5(NPass, 16) & "' Where U_ID=" & UserID)
            Response.Write("<script>alert('修改成功！');location='Index.aspx';</script>")
            Response.End()
        End If
    End Sub
End Class
