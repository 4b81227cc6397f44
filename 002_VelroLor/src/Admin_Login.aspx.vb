''' <summary>
''' Handles the act query parameter. "out" logs the admin out, while "login" verifies the check code
''' and then tries Comm.Admin.AdminLogin with the posted credentials. On success a script redirect
''' sends the browser to index.aspx. Any other act value, or a failed login, redirects back to this
''' page. Without act the page renders normally.
''' </summary>
Public Class Admin_Login
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Request.QueryString("act") IsNot Nothing Then
            If Request.QueryString("act").ToString.ToLower = "out" Then
                Comm.Admin.LoginOut()
            ElseIf Request.QueryString("act").ToString.ToLower = "login" Then
                Comm.YTGlobal.CheckCode()
                If Comm.Admin.AdminLogin(Request.Form("UserName"), Request.Form("UserPass"), 0) Then
                    Response.Write("<script>location.href=""index.aspx"";</script>")
                    Response.End()
                End If
            End If
            Response.Write("<script>location.href=""Admin_Login.aspx"";</script>")
            Response.End()
            Exit Sub
        End If
    End Sub

End Class
