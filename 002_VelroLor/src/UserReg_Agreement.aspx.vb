' Renders the registration agreement page by splitting the "UserRegAgreement" template on "∮" and
' writing the header sections, then the footer.
Imports VelroLor.Comm
Public Class _UserCenter_UserRegAgreement
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strHeadTop As String = ""
        Dim strHeadMiddle As String = ""
        Dim strHeadBottom As String = ""
        Dim strFoot As String = ""
        Dim objTemp As New Comm.Template
        Dim ArrTemp() As String = Split(objTemp.LoadTemplate("UserRegAgreement"), "∮")

        ' With fewer than four sections, an error is shown and the response ends before the
        ' indexing below can fail; any sections after the fourth are ignored.
        If UBound(ArrTemp) < 3 Then
            ArrTemp = Nothing
            objTemp = Nothing
            YTGlobal.ShowErr("模板文件错误！")
            Response.End()
        End If
        strHeadTop = ArrTemp(0)
        strHeadMiddle = ArrTemp(1)
        strHeadBottom = ArrTemp(2)
        strFoot = ArrTemp(3)
        ArrTemp = Nothing
        ' The header goes out before the footer.
        Response.Write(objTemp.ShowTemplate("", YTGlobal.Head(objTemp, strHeadTop, strHeadMiddle, strHeadBottom)))
        Response.Write(objTemp.ShowTemplate("", strFoot))
        objTemp = Nothing
    End Sub

End Class
