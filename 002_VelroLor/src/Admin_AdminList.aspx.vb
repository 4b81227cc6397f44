Imports System.Configuration
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Comm.Admin
Imports VelroLor.Data
Partial Class Admin_AdminList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The WHERE clause built in Page_Load is reused by bindData, so bindData depends on Page_Load
    ''' having run first in the same request.
    ''' </summary>
    Dim SqlStr As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim CityPath As String = "" : Dim CityPID As String = ""
        Dim CityID As Integer = Strint(Request.QueryString("CID"))
        ' The city path from CID drives both the login check and the list filter below.
        CheckCID(CityID, CityPath, Nothing, CityPID, Nothing)
        Comm.Admin.CheckLogin(CityID, CityPath)
        If CheckPermissions("7|8") = False Then
            Response.Write("您无权管理管理员！") : Response.End()
        End If
        ' Del ends the response after it deletes; if the ID list is empty or invalid it returns
        ' early, and the list renders as usual.
        If Request.QueryString("act") IsNot Nothing Then
            If Request.QueryString("act").ToLower = "del" Then
                Del()
            End If
        End If
        Permissions.Value = HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions")
        AdminCityPath.Value = HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")
        Me.CityID.Value = CityID
        Dim Key As String = ReplaceTitle(Request.QueryString("Key"))
        ' The signed-in admin is always left out of the list; the city filter is a prefix match on
        ' A_CityPath, and quotes in Key are doubled.
        SqlStr = "A_ID<>" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID")
        If CityID > 0 Then
            SqlStr &= " And A_CityPath Like '" & CityPath & "%'"
        End If
        If Key <> "" Then
            SqlStr &= " And A_UserName Like '%" & Key.Replace("'", "''") & "%'"
        End If
        ' The total is counted with the same SqlStr before binding, so the pager and the YT_Page
        ' call agree on the record count.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(A_ID) From " & ConfigurationManager.AppSettings("TablePrefix") & "Admin Where " & SqlStr))
    End Sub

    Public Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The YT_Page procedure receives the field list, table, WHERE clause, order, page size,
        ' page index and total count; Using disposes the reader once it is bound.
        Using ListReader As SqlClient.SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", "A_ID,A_UserName"), New SqlClient.SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "Admin"), New SqlClient.SqlParameter("@Where", SqlStr), New SqlClient.SqlParameter("@Orderby", " Order By A_ID Desc"), New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
            Admin_List_Repeater.DataSource = ListReader
            Admin_List_Repeater.DataBind()
        End Using
    End Sub
    Sub Del()
        If CheckPermissions("8") = False Then
            Response.Write("您无权删除管理员！") : Response.End()
        End If
        ' The ID list is comma-separated, and if Strint returns 0 for any element, the whole
        ' delete is abandoned; "3,4" passes, while "3,,4" stops at the empty element.
        Dim ThisID As String = ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If ThisID = "" Then Exit Sub
        Dim MyStr As String() = Split(ThisID, ",") : For i = 0 To UBound(MyStr) : If Strint(MyStr(i)) = 0 Then MyStr = Nothing : Exit Sub
        Next : MyStr = Nothing
        ' Only IDs under the current admin's city path prefix and inside their A_Path subtree are
        ' selected, and their Message rows are deleted first.
        Dim SqlObj As SqlClient.SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, "Select A_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Where A_ID in (" & ThisID & ") And A_CityPath Like '" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%' And A_Path Like '%," & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID") & ",%'")
        While SqlObj.Read
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Where M_AdminID=" & SqlObj("A_ID"))
        End While : SqlObj.Close()
        ' The admin rows are deleted with the same filters, after the reader has been closed.
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Where A_ID in (" & ThisID & ") And A_CityPath Like '" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%' And A_Path Like '%," & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID") & ",%'")
        Response.Write("<script>alert('删除成功！');location='Admin_AdminList.aspx';</script>")
        Response.End()
    End Sub
End Class
