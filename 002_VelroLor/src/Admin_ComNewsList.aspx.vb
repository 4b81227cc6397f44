Imports VelroLor.Data
Imports VelroLor.Comm
Imports System.Data.SqlClient
Imports System.Configuration

Partial Class Admin_ComNewsList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Lists shop news items, optionally narrowed to one shop (ComID) and to a title or ID search
    ''' (key), and deletes selected items. Page_Load resolves the managed category path CPath,
    ''' checks access, handles act=del, then builds the Where filter and stores the total count in
    ''' YTPage.RecordCount. bindData later reuses that same Where field with the YT_Page stored
    ''' procedure to fetch one page. Listing and deletion only cover news from users whose
    ''' U_ComCityPath starts with CPath.
    ''' </summary>
    Public ComID As Integer
    Public Key As String
    Dim Where As String
    Dim CID As Integer '管理分类ID
    Dim CPath As String = "" '管理分类路径
    Dim CPID As Integer '管理分类上级
    Dim CName As String = "" '管理分类名称
    Dim CRootID As Integer '管理分类大类ID
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CID = YTGlobal.Strint(Request.QueryString("CID"))
        ' CPath as it stands after this call is passed to CheckLogin and used as the U_ComCityPath
        ' prefix in bindData and Del.
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
        Admin.CheckLogin(CID, CPath) '检查登陆
        If Not Admin.CheckPermissions("50|51") Then '检查管理权限
            Response.Write("您无权管理商铺新闻！")
            Response.End()
        End If
        ComID = Strint(Request.QueryString("ComID"))
        If ComID > 0 Then
            Navigation.Text = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID))
            If Navigation.Text = "" Then
                Response.Write("参数错误！")
                Response.End()
            End If
        End If
        If YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower() = "del" Then Call Del()
        Key = ReplaceTitle(Request.QueryString("key"))
        Where = ""
        If ComID > 0 Then
            Where &= " And N_ComID=" & ComID
        End If
        ' The search box's placeholder text stands in for an empty key, so a key equal to it adds
        ' no filter.
        If Key = "" Then Key = "请输入ID或关键词均可搜索"
        If Key <> "请输入ID或关键词均可搜索" Then
            ' A key that yields a positive integer matches either by title or by exact N_ID;
            ' example: key 12 gives N_Title Like '%12%' Or N_ID=12.
            If Strint(Key) > 0 Then
                Where &= " And (N_Title Like '%" & Key.Replace("'", "''") & "%' Or N_ID=" & Strint(Key) & ")"
            Else
                Where &= " And N_Title Like '%" & Key.Replace("'", "''") & "%'"
            End If
        End If
        ' Each clause starts with ' And ', so Mid from position 6 drops that prefix: ' And
        ' N_ComID=7' becomes 'Where N_ComID=7'.
        If Where <> "" Then Where = "Where " & Mid(Where, 6)
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(N_ID) From " & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComNews " & Where))
    End Sub
    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Reverses the earlier form: Mid from position 7 drops 'Where ', and ' And ' is prefixed
        ' so the filter can follow the join and region condition, e.g. 'Where N_ComID=7' becomes '
        ' And N_ComID=7'.
        If Where <> "" Then Where = " And " & Mid(Where, 7)
        Using Rs As SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", "N_ID,N_Title,N_ComID,U_ComName"), New SqlClient.SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews],[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlClient.SqlParameter("@Where", "U_ID=N_ComID And U_ComCityPath Like '" & CPath & "%'" & Where), New SqlClient.SqlParameter("@Orderby", " Order By N_ID Desc"), New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
            Repeater.DataSource = Rs
            Repeater.DataBind()
        End Using
    End Sub
    Sub Del()
        Dim Dr As SqlDataReader
        Dim ID As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If ID = "" Then Exit Sub
        Dim Ids() As String
        Ids = Split(ID, ",")
        ' Every comma-separated piece must give a nonzero Strint result; one bad piece, as in
        ' '3,x', leaves Del without deleting anything and the list is then shown as usual.
        For i As Integer = 0 To UBound(Ids)
            If YTGlobal.Strint(Ids(i)) = 0 Then
                Ids = Nothing
                Exit Sub
            End If
        Next
        Ids = Nothing
        Dim RegionWhere As String = " And N_ComID in (Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ComCityPath Like '" & CPath & "%')"
        ' The random numbers are read, and their files removed, before the rows are deleted, since
        ' the DELETE removes the rows they come from; the reader is closed before the DELETE runs.
        Dr = DbHelper.ExecuteReader(CommandType.Text, "Select N_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ID in (" & ID & ")" & RegionWhere)
        While Dr.Read()
            YTGlobal.RanNumDelFile(Dr("N_RanNum"))
        End While
        Dr.Close()
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ID in (" & ID & ")" & RegionWhere)
        Response.Write("<script>alert('删除成功！');location='Admin_ComNewsList.aspx?COmID=" & ComID & "';</script>")
        Response.End()
    End Sub

End Class
