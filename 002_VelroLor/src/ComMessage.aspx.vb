Imports System.Configuration.ConfigurationManager
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
Partial Class _UserCenter_ComMessage
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the session user id. It scopes the count, the listing, deletes and replies to this
    ''' shop's messages.
    ''' </summary>
    Public ComID As Integer
    ''' <summary>
    ''' Holds a link with a {0} placeholder for the message id, plus act=del, which routes back into
    ''' Del.
    ''' </summary>
    Public DelUrl As String
    ''' <summary>
    ''' Holds the filter that bindData passes to YT_Page. It is assigned only on the first,
    ''' non-postback load.
    ''' </summary>
    Dim Where As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ComID = Strint(Session(AppSettings("CacheName") & "_UserID"))
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        If IsPostBack = False Then
            ' Del ends the response after deleting, so the count below runs only when nothing was
            ' deleted.
            If Not Request.QueryString("act") Is Nothing AndAlso Request.QueryString("act").ToLower = "del" Then
                Call Del()
            End If
            Where = "M_ComID=" & ComID
            DelUrl = PageLink("ComMessage.aspx?id={0}" & "&act=del")
            ' The count uses the same Where as bindData, so the pager total matches the rows the
            ' stored procedure pages through.
            YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(M_ID) From [" & AppSettings("TablePrefix") & "ComMessage] Where " & Where))
        End If
    End Sub
    ''' <summary>
    ''' Fetches one page of this shop's messages, newest first, through the YT_Page procedure using
    ''' the pager's size, index and total. The Using block closes the reader once the repeater has
    ''' bound it.
    ''' </summary>
    Public Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Using reader As IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
            New SqlParameter("@Fieldstr", "M_ID,M_Message,M_MessageDate,M_Reply,M_ReplyDate,M_Contact"), _
            New SqlParameter("@tblName", "[" & AppSettings("TablePrefix") & "ComMessage]"), _
            New SqlParameter("@Where", Where), _
            New SqlParameter("@Orderby", " Order By M_ID Desc"), _
            New SqlParameter("@pageSize", YTPage.PageSize), _
            New SqlParameter("@page", YTPage.CurrentPageIndex), _
            New SqlParameter("@Counts", YTPage.RecordCount))
            ComMessage_Repeater.DataSource = reader
            ComMessage_Repeater.DataBind()
        End Using
    End Sub
    ''' <summary>
    ''' Deletes the comma-separated message ids in the query string. If any piece gives 0 from
    ''' Strint, nothing is deleted. The checked list goes straight into an IN clause, so "4,9"
    ''' becomes M_ID in (4,9), limited to this shop.
    ''' </summary>
    Public Sub Del()
        Dim TempStr As String = ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If TempStr = "" Then Exit Sub
        Dim ID() As String = Split(TempStr, ",")
        Dim N As Integer
        For N = 0 To UBound(ID)
            If Strint(ID(N)) = 0 Then ID = Nothing : Exit Sub
        Next
        ID = Nothing
        DbHelper.ExecuteNonQuery("Delete From [" & AppSettings("TablePrefix") & "ComMessage] Where M_ID in (" & TempStr & ") And M_ComID=" & ComID)
        Response.Write("<script>alert('删除成功！');location='ComMessage.aspx';</script>")
        Response.End()
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim TempID As Integer = Strint(M_ID.Value)
        Dim TempStr As String = ReplaceText(M_Reply.Text)
        ' Convert.ToInt32 turns a missing row, which is a Nothing scalar, into 0, so a message id
        ' from another shop fails this check.
        If TempStr = "" OrElse Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select M_ID From [" & AppSettings("TablePrefix") & "ComMessage] Where M_ID=" & TempID & " And M_ComID=" & ComID)) = 0 Then
            ShowErr("非法提交！" & TempStr & TempID)
        End If
        ' getdate() stamps the reply with the database server's current time, not the web
        ' server's.
        DbHelper.ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "ComMessage] Set M_Reply='" & SqlString(TempStr) & "',M_ReplyDate=getdate() Where M_ID=" & TempID)
        Response.Redirect(PageLink("ComMessage.aspx"))
    End Sub

    ''' <summary>
    ''' Doubles single quotes so the reply text can sit inside a quoted SQL literal, and turns
    ''' Nothing into an empty string.
    ''' </summary>
    Private Shared Function SqlString(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("'", "''")
    End Function
End Class
