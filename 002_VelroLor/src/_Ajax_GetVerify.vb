''' <summary>
''' Writes whatever Comm.YTGlobal.GetVerify returns as the whole response body.
''' </summary>
Public Class _Ajax_GetVerify
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.Write(Comm.YTGlobal.GetVerify())
    End Sub
End Class
