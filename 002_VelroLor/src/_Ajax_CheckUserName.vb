Imports System.Configuration

Public Class _Ajax_CheckUserName
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim UserName As String = Comm.YTGlobal.ReplaceTitle(Server.UrlDecode(Request.QueryString("UserName")))
        ' Length is counted in bytes of the system default encoding, not characters, so a CJK
        ' character can weigh more than a Latin one.
        Dim UserNameLen As UShort = System.Text.Encoding.Default.GetByteCount(UserName)
        Dim css As String
        Dim rsf As Boolean
        If Comm.YTGlobal.GetCache("userreg")(13) = "1" Then
            css = "^[\u4e00-\u9fa5\w]+$"
        Else
            css = "^\w+$"
        End If

        rsf = Comm.YTGlobal.ReTest(UserName, css)

        If rsf = True Then
            ' Setting 14 at "0" rejects names made only of digits.
            If Comm.YTGlobal.GetCache("userreg")(14) = "0" Then rsf = Not Comm.YTGlobal.ReTest(UserName, "^\d+$")
        End If
        If rsf = True Then
            ' The byte length must lie within settings 7 and 8 inclusive; with 4 and 16, "abc" (3
            ' bytes) fails.
            If Not (UserNameLen >= Comm.YTGlobal.Strint(Comm.YTGlobal.GetCache("userreg")(7)) AndAlso UserNameLen <= Comm.YTGlobal.Strint(Comm.YTGlobal.GetCache("userreg")(8))) Then rsf = False
        End If
        If rsf = True Then
            ' The uniqueness lookup runs last, only after every local rule has passed.
            Dim dRead As System.Data.SqlClient.SqlDataReader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_UserName=@UserName", _
            New System.Data.SqlClient.SqlParameter("@UserName", UserName))
            If dRead.Read AndAlso Convert.ToInt32(dRead(0)) > 0 Then rsf = False
            dRead.Close()
        End If
        Response.Write(LCase(rsf.ToString))
    End Sub
End Class
