' Lists the logged-in user's comments and deletes the ones selected. Page_Load first requires a
' login. For Act=del, it deletes the user's comments whose IDs appear in the ID query value and
' redirects back to the list. Otherwise, the T query value decides whether comments are joined
' with the Info or the News table; Page_Load stores the field list, table list and filter in
' fields and sets YTPage.RecordCount. bindData reuses those fields to fetch one page through the
' YT_Page stored procedure, so Page_Load must run first.
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class _UserCenter_UserComments
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filter clause without the Where keyword, shared by the count query and the YT_Page call.
    ''' </summary>
    Private SqlStr As String
    Private tblName, ReturnField As String
    ''' <summary>
    ''' URL templates holding a {0} placeholder for an ID.
    ''' </summary>
    Public ShowUrl, DelUrl As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/UserComments.aspx") & "'</script>")
        ' T is reduced to two list types: 0 for Info comments, and any non-zero value becomes 1
        ' for News comments.
        Dim UserID As Integer = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID")), AdType As Integer = YTGlobal.Strint(Request.QueryString("T"))
        If AdType <> 0 Then AdType = 1
        If LCase(YTGlobal.ReplaceTitle(Request.QueryString("Act"))) = "del" Then     '删除对应的数据
            Dim ArrID() As String, DelStr As New System.Text.StringBuilder
            ' Spaces are stripped before splitting, and entries that Strint does not turn into a
            ' value above zero are dropped; for example, "3, 5,0" builds ",3,5".
            ArrID = Split(Replace(Request.QueryString("ID"), " ", ""), ",")
            For i As Integer = 0 To UBound(ArrID)
                If YTGlobal.Strint(ArrID(i)) > 0 Then DelStr.Append(",").Append(YTGlobal.Strint(ArrID(i)))
            Next
            ArrID = Nothing

            If DelStr.ToString() <> "" Then
                ' Remove(0, 1) drops the leading comma, and the C_UserID condition limits deletion
                ' to the current user's own comments.
                DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_UserID=" & UserID & " And C_ID in (" & DelStr.Remove(0, 1).ToString() & ")")
            End If
            DelStr = Nothing
            Response.Write("<script>location='" + YTGlobal.PageLink("UserComments.aspx?t=" + CStr(AdType)) + "';</script>")
            ' Ends the request so that no list is built on a delete call.
            Response.End()
        End If
        If AdType = 0 Then
            ' Replace turns each 0 in the built link into the {0} placeholder, which gives a
            ' format template for item IDs.
            ShowUrl = YTGlobal.PageLink(ConfigurationManager.AppSettings("WebPath") & "info.aspx?id=0").Replace("0", "{0}")
            ReturnField = "C_ID,I_Title,C_Date,I_ID,C_Text"
            tblName = "[" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "Info]"
            SqlStr = "I_Mark=1 And C_Type=0 And C_ADID=I_ID And C_UserID=" & UserID
        Else
            ShowUrl = YTGlobal.PageLink(ConfigurationManager.AppSettings("WebPath") & "news.aspx?id=0").Replace("0", "{0}")
            ' The News columns are aliased to I_Title and I_ID so that both branches give the
            ' repeater the same column names.
            ReturnField = "C_ID,N_Title as I_Title,C_Date,N_ID as I_ID,C_Text"
            tblName = "[" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "News]"
            SqlStr = "N_Mark=0 And C_Type=1 And C_ADID=N_ID And C_UserID=" & UserID
        End If
        DelUrl = YTGlobal.PageLink("UserComments.aspx?t=" & CStr(AdType) & "&id={0}&act=del")
        ' The count uses the same tables and filter as the paged query, so the pager total agrees
        ' with the rows listed.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From " & tblName & " Where " & SqlStr))
    End Sub
    Public Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        ' Page size and page index come from YTPage, and @Counts passes the total that Page_Load
        ' computed.
        Dim Reader As IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", ReturnField), New SqlClient.SqlParameter("@tblName", tblName), New SqlClient.SqlParameter("@Where", SqlStr), New SqlClient.SqlParameter("@Orderby", " Order By C_ID Desc"), New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
        Try
            UserComments_Repeater.DataSource = Reader
            UserComments_Repeater.DataBind()
        Finally
            ' The Finally block closes the reader even if DataBind throws.
            Reader.Close()
        End Try
    End Sub
End Class
