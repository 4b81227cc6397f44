''' <summary>
''' Compares the URL-decoded, lowercased Proof query value with Session("GetCode")
''' case-insensitively and writes "true" on a match. A mismatch or an empty stored code writes
''' "false" and clears the stored code, so later checks fail until a new code is stored.
''' </summary>
Public Class _Ajax_CheckCode
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim VerifyA As String = LCase(Server.UrlDecode(Request.QueryString("Proof")))
        If VerifyA <> LCase(System.Web.HttpContext.Current.Session("GetCode")) Or System.Web.HttpContext.Current.Session("GetCode") = "" Then
            Response.Write("false")
            System.Web.HttpContext.Current.Session("GetCode") = ""
        Else
            Response.Write("true")
        End If
    End Sub

End Class
