' Adds the ad given by ID to the logged-in member's favorites. It answers "1" when a row was
' inserted or "2" when that member already had it. The member ID comes from the session key built
' from the CacheName setting plus "_UserID".
Imports System.Data.SqlClient
Public Class _Ajax_InfoFavorites
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Call Comm.YTGlobal.CheckLogin("0") '检查登陆
        Dim dr As SqlDataReader
        Dim AdId As Integer = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        Dim query As String
        Dim UserId As Integer = Comm.YTGlobal.Strint(System.Web.HttpContext.Current.Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' Shared by the lookup, so it tests the same ad and member pair that the insert would
        ' write.
        query = "From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Favorites] Where F_ADID=" & AdId & " And F_UserID=" & UserId
        dr = Data.DbHelper.ExecuteReader(CommandType.Text, "Select F_ADID,F_UserID " & query)
        If dr.HasRows = False Then
            Data.DbHelper.ExecuteNonQuery("Insert into [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Favorites] (F_ADID,F_UserID) values (" & AdId & "," & UserId & ")")
            Response.Write("1")
        Else
            Response.Write("2")
        End If
        dr.Close()
    End Sub

End Class
