Imports System.Configuration

Public Class _Ajax_CheckVerify
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim VerifyA As String = Server.UrlDecode(Request.QueryString("VerifyA")).ToLower
        ' The session key is the CacheName setting plus "_VerifyA". Appending "" turns a missing
        ' session value into an empty string, so an empty stored code fails even when VerifyA is
        ' empty too.
        If VerifyA <> LCase(System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "_" & "VerifyA") & "") OrElse System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "_" & "VerifyA") & "" = "" Then
            Response.Write("false")
            ' Clearing on failure makes later checks fail until a new code is stored.
            System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "_" & "VerifyA") = ""
        Else
            Response.Write("true")
        End If
    End Sub

End Class
