'验证码图片:随机4位数字存入Session("GetCode")
Public Class GetCode
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Rand As New Random, Code As String = ""
        For I As Integer = 1 To 4
            ' Next(10) gives 0 to 9, so each pass adds one digit: the code is always four
            ' characters and may start with 0, e.g. "0472".
            Code &= Rand.Next(10)
        Next
        Session("GetCode") = Code
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        '图片宽度按字符数计,末尾加空格留出边距
        CreatePhoneImage.DrawImage(Code & " ")
    End Sub
End Class
