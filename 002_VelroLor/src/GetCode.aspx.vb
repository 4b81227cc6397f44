'验证码图片:随机4个字符存入Session("GetCode")
Public Class GetCode
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Const Chars As String = "ABCDEFGHJKLMNPQRSTUVWXY3456789"
        Dim Rand As New Random, Code As String = ""
        For I As Integer = 1 To 4
            Code &= Chars(Rand.Next(Chars.Length))
        Next
        Session("GetCode") = Code
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        CreatePhoneImage.DrawImage(Code)
    End Sub
End Class
