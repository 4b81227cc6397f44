''' <summary>
''' Only verifies the administrator login through Comm.Admin.CheckLogin on load; nothing else
''' happens server-side.
''' </summary>
Public Class Admin_Main
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AdminId As Integer = 0, AdminPower As String = ",0,"
        Comm.Admin.CheckLogin(AdminId, AdminPower)

    End Sub

End Class
