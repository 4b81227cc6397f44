' Manages companies moved to the recycle bin, found by U_ComMark above 2, with optional name
' search, permanent deletion and restoring. Page_Load checks the caller, keeps the search key in
' PageUrl so each action can return to the same view, and dispatches Del or Restore. Both actions
' end the response. Otherwise it builds SqlStr and the total count, and bindData pages through
' YT_Page with that same filter.
Imports System.Data
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class Admin_ComRecycler
    Inherits System.Web.UI.Page
    Dim SqlStr As String
    ''' <summary>
    ''' Query string that returns to the current search after an action; the key is URL-encoded as
    ''' GB2312.
    ''' </summary>
    Public PageUrl As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin(0, ",0,")
        If Not Admin.CheckPermissions("52|53") Then
            Response.Write("您无权管理会员回收站！")
            Response.End()
        End If
        Dim Keyt As String = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        PageUrl = "?Key=" & HttpUtility.UrlEncode(Keyt, System.Text.Encoding.GetEncoding("GB2312"))
        If YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower = "del" Then Del()
        If YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower = "restore" Then Restore()
        ' U_ID>1 keeps user 1 out of the bin list in every case.
        SqlStr = "U_ID>1 And U_ComMark>2"
        If Keyt <> "" Then SqlStr &= " And U_ComName Like '%" & Replace(Keyt, "'", "''") & "%'"
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(U_ID) From " & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User Where " & SqlStr))
    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Admin_ComRecycler_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "U_ID,U_UserName,U_ComName,U_ComRegDate"), New SqlParameter("@tblName", "[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlParameter("@Where", SqlStr), New SqlParameter("@Orderby", " Order By U_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        Admin_ComRecycler_Repeater.DataBind()
        CType(Admin_ComRecycler_Repeater.DataSource, IDataReader).Close()
    End Sub

    Sub Del()
        ' Deletion needs permission 53 in addition to the page's 52 or 53 check.
        If Not Admin.CheckPermissions("53") Then
            Response.Write("您无权删除会员！")
            Response.End()
        End If
        Dim UserIDstr As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID").ToString, " ", ""))
        Dim i As Integer
        Dim id() As String
        id = Split(UserIDstr, ",")
        For i = 0 To UBound(id)
            ' One zero or non-numeric ID ends the request with nothing deleted.
            If YTGlobal.Strint(id(i)) = 0 Then
                id = Nothing
                Response.End()
            End If
            id(i) = CStr(YTGlobal.Strint(id(i)))
        Next
        UserIDstr = Join(id, ",")
        id = Nothing
        Admin.DelCom(UserIDstr, True)
        Response.Write("<script>location='" & PageUrl & "';</script>")
        Response.End()
    End Sub

    Sub Restore()
        ' Restoring needs permission 37, which is separate from the codes checked at page entry.
        If Not Admin.CheckPermissions("37") Then
            Response.Write("您无权还原会员！")
            Response.End()
        End If
        Dim UserIDstr As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim i As Integer
        Dim id() As String
        id = Split(UserIDstr, ",")
        For i = 0 To UBound(id)
            If YTGlobal.Strint(id(i)) = 0 Then
                id = Nothing
                Response.End()
            End If
            id(i) = CStr(YTGlobal.Strint(id(i)))
        Next
        UserIDstr = Join(id, ",")
        id = Nothing
        ' Subtracting 2 takes a mark of 3 or 4 back to 1 or 2, which drops the company out of the
        ' U_ComMark>2 bin list; the U_ComMark>2 guard stops repeated restores from lowering it
        ' further.
        DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComMark=U_ComMark-2 Where U_ComMark>2 And U_ID in (" & UserIDstr & ")")
        Response.Write("<script>location='" & PageUrl & "';</script>")
        Response.End()
    End Sub
End Class
