Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Comm.Admin
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data

Partial Public Class Admin_EditPass
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AdminPermissions As Integer = 0 : Dim AdminPath As String = ",0,"
        ' CheckLogin runs before anything else on every request.
        Admin.CheckLogin(AdminPermissions, AdminPath)
        If Not IsPostBack Then
            ' The name is prefilled from the admin cookie only on first load, so an edited name
            ' survives the postback.
            UserName.Text = Request.Cookies(ConfigurationManager.AppSettings("CacheName") & "Admin").Values("AdminName")
        End If
    End Sub

    Protected Sub Submit1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Submit1.Click
        Dim ThisUserName As String = ReplaceTitle(UserName.Text)

        ' An empty old-password box makes the handler do nothing; the new password and the cleaned
        ' name must also be non-empty.
        If OUserPass.Text <> "" Then
            If NUserPass.Text = "" Then Exit Sub
            If ThisUserName = "" Then Exit Sub

            ' Both passwords are hashed the same way, so the old one can be compared with the
            ' stored A_UserPass value.
            Dim OldUserPass As String = MD5(OUserPass.Text, 16)
            Dim NewUserPass As String = MD5(NUserPass.Text, 16)
            ' This rejects a name held by another admin row; A_ID<> excludes the current admin, so
            ' keeping one's own name passes, and Convert.ToInt32 turns a Nothing result into 0.
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select A_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Where A_UserName='" & ThisUserName & "' And A_ID<>" & Web.HttpContext.Current.Session(ConfigurationManager.AppSettings.Item("CacheName") + "Admin_ID") & "")) > 0 Then
                Response.Write("<script>alert('该帐号名称已存在！');location.href=""Admin_EditPass.aspx"";</script>") : Response.End()
            End If
            ' The old password must match the row whose A_ID is the admin ID in Session.
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select A_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Where A_UserPass='" & OldUserPass & "' And A_ID=" & Web.HttpContext.Current.Session(ConfigurationManager.AppSettings.Item("CacheName") + "Admin_ID"))) = 0 Then
                Response.Write("<script>alert('原始密码错误！');location.href=""Admin_EditPass.aspx"";</script>") : Response.End()
            End If

            ' The name and password change together in one statement on the session admin's row.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Set A_UserPass='" & NewUserPass & "',A_UserName='" & ThisUserName & "' Where A_ID=" & Web.HttpContext.Current.Session(ConfigurationManager.AppSettings.Item("CacheName") + "Admin_ID"))
            ' AdminLogin gets the new name and the new hash, which now match the updated row.
            AdminLogin(ThisUserName, NewUserPass, 1)

            Response.Write("<script>alert('修改成功！');location='Admin_EditPass.aspx';</script>") : Response.End()
        Else
            Exit Sub
        End If
    End Sub
End Class
