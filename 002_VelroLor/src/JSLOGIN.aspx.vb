Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class _JSLOGIN
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' With act=out, the cookie value and the session user id are cleared, and the cookie is
        ' scoped to the current host name.
        Dim act As String = LCase(ReplaceTitle(Request.QueryString("act")))
        If act = "out" Then
            Response.Cookies(ConfigurationManager.AppSettings("CacheName")).Value = ""
            Session(ConfigurationManager.AppSettings("CacheName") & "_UserID") = ""
            Response.Cookies(ConfigurationManager.AppSettings("CacheName")).Domain = LCase(Request.ServerVariables("SERVER_NAME"))
        Else
            Dim rs As DataTable
            Dim un, up, u As String
            un = ReplaceTitle(Request.QueryString("UN"))
            up = ReplaceTitle(Request.QueryString("UP"))
            u = ReplaceTitle(Request.QueryString("U"))
            ' UN and UP are both required, and U must equal the 32-character MD5 of UN, UP and the
            ' CacheName setting joined together. Any other request ends with no output.
            If un <> "" AndAlso up <> "" Then
                If MD5(un & up & ConfigurationManager.AppSettings("CacheName"), 32) = u Then

                Else
                    Response.End()
                End If
            Else
                Response.End()
            End If

            ' The user is looked up by name and password, with single quotes doubled in both
            ' values.
            rs = DbHelper.ExecuteDataset("Select U_LoginIp,U_LoginDate,U_ID,U_Mark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_UserName='" & Replace(un, "'", "''") & "' And U_UserPass='" & Replace(up, "'", "''") & "'").Tables(0)
            If rs.Rows.Count > 0 Then
                ' Only accounts with U_Mark = 1 are signed in. The session gets U_ID, and the
                ' host-scoped cookie gets the stored login IP, login date, name and password.
                If rs.Rows(0)("U_Mark") = 1 Then
                    Session(ConfigurationManager.AppSettings("CacheName") & "_UserID") = rs.Rows(0)("U_ID")
                    Response.Cookies(ConfigurationManager.AppSettings("CacheName"))("LoginIp") = rs.Rows(0)("U_LoginIp")
                    Response.Cookies(ConfigurationManager.AppSettings("CacheName"))("LoginDate") = rs.Rows(0)("U_LoginDate")
                    Response.Cookies(ConfigurationManager.AppSettings("CacheName"))("UserName") = un
                    Response.Cookies(ConfigurationManager.AppSettings("CacheName"))("UserPass") = up
                    Response.Cookies(ConfigurationManager.AppSettings("CacheName")).Domain = LCase(Request.ServerVariables("SERVER_NAME"))
                End If
            End If
            rs.Dispose()
            rs = Nothing
        End If
    End Sub
End Class
