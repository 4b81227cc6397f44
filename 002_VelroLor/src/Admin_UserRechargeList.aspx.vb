' Lists recharge records joined to their users, filtered by recharge way and a user-name
' substring, and deletes selected records by ID. Page_Load first checks access and handles a
' delete request. It then builds the shared SqlStr filter and the record count. bindData reuses
' both for the paged YT_Page query, so the count and the page rows use the same conditions.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System.Web
Imports System.Web.UI.WebControls
Imports VelroLor.Comm
Imports VelroLor.Data

Partial Class Admin_UserRechargeList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Query string with the current Way and Key, used to return to the same filtered list after a
    ''' delete.
    ''' </summary>
    Public PageUrl As String
    Dim SqlStr As String
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Admin.CheckLogin()
        If Not Admin.CheckPermissions() Then
            Response.Write("您无权管理充值记录！")
            Return
        End If
        Dim Key As String = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        Dim Way As Int32 = YTGlobal.Strint(Request.QueryString("Way"))
        PageUrl = "?Way=" & Way & "&Key=" & HttpUtility.UrlEncode(Key, System.Text.Encoding.GetEncoding("GB2312"))

        ' Del runs before any filter is built and always ends the response itself, so a delete
        ' request never reaches the count query.
        If YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower() = "del" Then
            Del()
        End If
        ' Only Way values 1 and 2 add a condition; any other value lists records of every way.
        If Way = 1 Then
            SqlStr = SqlStr & " And R_Way=1"
        ElseIf Way = 2 Then
            SqlStr = SqlStr & " And R_Way=2"
        End If

        If Key <> "" Then SqlStr = SqlStr & " And U_UserName Like '%" & Replace(Key, "'", "''") & "%'"
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(R_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge],[" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where R_UserID=U_ID And R_Mark=1" & SqlStr))
    End Sub
    Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        RepeaterList.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "R_ID,R_Amount,R_Virtual,R_RechargeDate,R_Way,U_UserName"), New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge],[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlParameter("@Where", "R_Mark=1 And R_UserID=U_ID" & SqlStr), New SqlParameter("@Orderby", " Order By R_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        RepeaterList.DataBind()
        ' DataBind has already consumed the reader, so it is closed here once binding is done.
        CType(RepeaterList.DataSource, IDataReader).Close()
    End Sub
    Sub Del()
        ' Every comma-separated token must give a nonzero Strint result, or the response ends with
        ' nothing deleted; for example, ID=4,0 stops at the second token.
        Dim tempstr As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim arr() As String = Split(tempstr, ",")
        For i = 0 To Val(UBound(arr))
            If YTGlobal.Strint(arr(i)) = 0 Then
                arr = Nothing
                Response.End()
            End If
        Next
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Where R_ID in (" & tempstr & ")")
        Response.Write("<script>location='" & PageUrl & "';</script>")
        Response.End()
    End Sub
End Class
