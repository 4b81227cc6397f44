Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Public Class Admin_ComMessage
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ComID limits counting, paging, deleting and replying to one shop's messages.
    ''' </summary>
    Public ComID As Integer
    Dim Where As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin()
        If Not Admin.CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ComID = YTGlobal.Strint(Request.QueryString("ComID"))
        Navigation.Text = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID))
        If Navigation.Text = "" Then
            Response.Write("参数错误！")
            Response.End()
        End If
        If Not IsPostBack Then
            ' Del ends the response after a successful delete, so in that case the record count
            ' below is not run.
            If Request.QueryString("act") IsNot Nothing AndAlso Request.QueryString("act").ToLower = "del" Then Del()
            Where = "M_ComID=" & ComID
            ' RecordCount is set here so the @Counts argument in bindData can use it.
            YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(M_ID) From " & ConfigurationManager.AppSettings("TablePrefix") & "ComMessage Where " & Where))
        End If
    End Sub
    Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        ' The YT_Page procedure receives the field list, table, filter, order, page size, current
        ' page index and total count, and returns one page of rows as a reader.
        Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "M_ID,M_Message,M_MessageDate,M_Reply,M_ReplyDate,M_Contact"), New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "ComMessage]"), New SqlParameter("@Where", Where), New SqlParameter("@Orderby", " Order By M_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        Repeater.DataBind()
        ' The reader is closed after DataBind has read its rows.
        CType(Repeater.DataSource, IDataReader).Close()
    End Sub
    Sub Del()
        Dim i As Integer, ID As String, Arr_ID() As String
        ID = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If ID = "" Then Exit Sub
        Arr_ID = Split(ID, ",")
        For i = 0 To UBound(Arr_ID)
            ' If any entry gives 0 from Strint, the whole delete is dropped without a message. For
            ' example, "5,x" deletes nothing.
            If YTGlobal.Strint(Arr_ID(i)) = 0 Then
                Arr_ID = Nothing
                Exit Sub
            End If
            ' Each entry is rewritten as the text of its Strint result before the list is rejoined
            ' into the IN clause.
            Arr_ID(i) = CStr(YTGlobal.Strint(Arr_ID(i)))
        Next
        ID = Join(Arr_ID, ",")
        Arr_ID = Nothing
        ' The M_ComID condition keeps the delete to this shop's messages.
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComMessage] Where M_ID in (" & ID & ") And M_ComID=" & ComID)
        Response.Write("<script>alert('删除成功！');location='Admin_ComMessage.aspx?ComID=" & ComID & "';</script>")
        Response.End()
    End Sub
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim M_ID As Integer, M_Reply As String
        M_ID = YTGlobal.Strint(Me.M_ID.Value)
        M_Reply = YTGlobal.ReplaceText(Me.M_Reply.Text)
        ' The reply must be non-empty and M_ID must name a message of this shop; otherwise ShowErr
        ' is called with the reply and ID.
        If M_Reply <> "" AndAlso Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select M_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComMessage] Where M_ID=" & M_ID & " And M_ComID=" & ComID)) <> 0 Then
        Else
            YTGlobal.ShowErr("非法提交！" & M_Reply & M_ID)
        End If
        ' The reply is stored as a parameter, and its date is taken from the database server's
        ' getdate().
        ExecuteText("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComMessage] Set M_Reply=@M_Reply,M_ReplyDate=getdate() Where M_ID=" & M_ID, New SqlParameter("@M_Reply", M_Reply))
        Response.Redirect("Admin_ComMessage.aspx?ComID=" & ComID)
    End Sub
    Private Shared Sub ExecuteText(ByVal Sql As String, ByVal ParamArray Parms() As SqlParameter)
        Dim Reader As IDataReader = DbHelper.ExecuteReader(CommandType.Text, Sql, Parms)
        Reader.Close()
    End Sub

End Class
