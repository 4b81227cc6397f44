' Lists the logged-in user's favorites, joined to their info entries, and deletes the favorites
' the user picks. Page_Load handles a delete request and redirects. Otherwise it builds the shared
' TblName and Where fields, the row URL templates and the pager's record count. bindData then
' reuses those fields to fetch one page of rows through the YT_Page stored procedure into the
' repeater.
Imports VelroLor.Comm
Imports VelroLor.Data
Imports Wuqi.Webdiyer
Imports System.Configuration

Partial Class _UserCenter_UserFavorites
    Inherits System.Web.UI.Page
    Dim Where As String, TblName As String
    Public ShowUrl As String, DelUrl As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=UserCenter/UserFavorites.aspx'</script>")
        ' The user id comes from a session key made of the CacheName setting plus "_UserID", and
        ' it limits every query below to this user.
        Dim UserID As Integer = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dim Id() As String, DelID As String
        DelID = ""
        If LCase(ReplaceTitle(Request.QueryString("act"))) = "del" Then
            ' For ID "3, 5,x" the spaces are stripped and the split gives 3, 5 and x. Only entries
            ' that Strint turns positive are kept, so DelID becomes ",3,5" and the delete uses
            ' "3,5".
            Id = Split(Replace(Request.QueryString("ID"), " ", ""), ",")
            For i As Integer = 0 To UBound(Id)
                If Strint(Id(i)) > 0 Then DelID &= "," & Strint(Id(i))
            Next
            Id = Nothing
            If DelID <> "" Then
                ' F_UserID is part of the condition, so a listed id that belongs to another user
                ' deletes nothing.
                DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Favorites] Where F_UserID=" & UserID & " And F_ID in (" & Mid(DelID, 2) & ")")
            End If
            Response.Write("<script>location='" & PageLink("UserFavorites.aspx") & " ';</script>")
            ' Ending the response here stops the list from being built after the redirect script.
            Response.End()
        End If
        ' The dummy id 0000 goes through PageLink and is then swapped for {0}. This gives a format
        ' template whose placeholder survives whatever link PageLink returns.
        ShowUrl = PageLink(ConfigurationManager.AppSettings("WebPath") & "info.aspx?id=0000").Replace("0000", "{0}")
        DelUrl = PageLink("UserFavorites.aspx?id={0}&act=del")
        TblName = "[" & ConfigurationManager.AppSettings("TablePrefix") & "Favorites],[" & ConfigurationManager.AppSettings("TablePrefix") & "Info]"
        Where = "I_Mark=1 And F_ADID=I_ID And F_UserID=" & UserID
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(F_ID) From " & TblName & " Where " & Where))
    End Sub

    Public Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        UserFavorites_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", "F_ID,I_Title,F_Date,I_ID"), _
                                           New SqlClient.SqlParameter("@tblName", TblName), _
                                           New SqlClient.SqlParameter("@Where", Where), _
                                           New SqlClient.SqlParameter("@Orderby", " Order By F_ID Desc"), _
                                           New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), _
                                           New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), _
                                           New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
        UserFavorites_Repeater.DataBind()
        CType(UserFavorites_Repeater.DataSource, IDataReader).Close()
    End Sub


End Class
