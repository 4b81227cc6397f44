Imports System.Configuration

Public Class _Ajax_CheckEmail
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim UserEmail As String = Comm.YTGlobal.ReplaceTitle(Request.QueryString("Email"))
        Dim newt As String = Comm.YTGlobal.ReplaceTitle(Request.QueryString("T"))
        Dim rsf As Boolean = False

        ' When T matches the submitted email, the reply is "true" with no format or database
        ' check.
        If newt <> "" AndAlso newt = UserEmail Then
            Response.Write("true")
            Exit Sub
        End If

        ' The format test runs first, and the database lookup runs only when it passes.
        rsf = Comm.YTGlobal.ReTest(UserEmail, "email")
        If rsf = True Then
            Dim dRead As System.Data.SqlClient.SqlDataReader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Email=@Email", _
            New System.Data.SqlClient.SqlParameter("@Email", UserEmail))
            ' An existing user row with a positive U_ID for this email makes the address
            ' unavailable; the email goes in as a parameter, and the table name comes from the
            ' TablePrefix setting.
            If dRead.Read AndAlso Convert.ToInt32(dRead(0)) > 0 Then rsf = False
            dRead.Close()
        End If
        Response.Write(LCase(rsf.ToString))
    End Sub
End Class
