''' <summary>
''' Serves a small login box. With act=login it checks the posted form and passes the credentials to
''' Comm.User.UserLogin, along with a script that calls parent.AlertLoginReturn(1) so the enclosing
''' page can react; otherwise it renders the "alertlogin" template. Both paths read flag 4 of the
''' cached "userreg" settings, which turns on the verification-code check and the code fragment in
''' the form.
''' </summary>
Public Class _AlertLogin
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim PostAct As String = Comm.YTGlobal.ReplaceTitle(Request.QueryString("act")), UserName As String, UserPass As String
        Dim Template As Comm.Template, HtmlArr() As String, Html As String
        If LCase(PostAct) = "login" Then
            Call Comm.YTGlobal.ChkPost() '检测post合法性
            If Comm.YTGlobal.GetCache("userreg")(4) = "1" Then Call Comm.YTGlobal.CheckCode() '检查验证码
            UserName = Comm.YTGlobal.ReplaceTitle(Request.Form("UserName")) '替换危险字符
            UserPass = Comm.YTGlobal.ReplaceTitle(Request.Form("UserPass")) '替换危险字符
            ' Blank fields end the request with nothing written back.
            If UserName = "" Or UserPass = "" Then Response.End()
            Call Comm.User.UserLogin(UserName, UserPass, "parent.AlertLoginReturn(1);", False) '执行登陆
            Response.End()
        End If
        Template = New Comm.Template()
        Response.Write(Comm.YTGlobal.Head(Template, "", "", "会员登陆"))
        Html = Template.ShowTemplate("alertlogin", "")
        If Html = "" Then Template = Nothing : Call Comm.YTGlobal.ShowErr("模板文件丢失！")
        ' The template holds two parts split by "∮": the form itself, and the fragment placed at
        ' {@html(1)@} when codes are on.
        HtmlArr = Split(Html, "∮")
        If Comm.YTGlobal.GetCache("userreg")(4) = "1" Then
            Html = Replace(HtmlArr(0), "{@html(1)@}", HtmlArr(1))
        Else
            Html = Replace(HtmlArr(0), "{@html(1)@}", "")
        End If
        HtmlArr = Nothing
        Response.Write(Template.ShowTemplate("", Html))
        Template = Nothing
    End Sub

End Class
