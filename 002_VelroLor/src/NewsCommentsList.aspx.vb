Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports VelroLor.Data
Imports VelroLor.Comm
Imports System.Configuration

Public Class Admin_NewsCommentsList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ErrStr holds the text written back when an Act is handled. SqlStr is shared: Page_Load
    ''' leaves a WHERE clause in it for bindData, while Del and Save overwrite it with their own
    ''' SELECT. Url keeps the current filters for redirects and the pager.
    ''' </summary>
    Dim ErrStr, SqlStr, Url As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim N_ID As Integer = 0
        Dim CPath As String = ",0,"
        Admin.CheckLogin(N_ID, CPath)
        ' Login is checked first. If the permission check fails, the response ends before any
        ' action or list code runs.
        If Admin.CheckPermissions("27|40") = False Then
            Response.Write("您无权管理帮助中心！")
            Response.End()
        End If
        Dim Key As String = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        Dim UserID As Integer = YTGlobal.Strint(Request.QueryString("UserID"))
        Dim N_ID0 As Integer = YTGlobal.Strint(Request.QueryString("N_ID"))
        ' Key is URL-encoded as GB2312 so the search text survives the redirect and paging links.
        ' For example, UserID=5 with no key and no news gives "?UserID=5&Key=&N_ID=0".
        Url = "?UserID=" & UserID & "&Key=" & HttpUtility.UrlEncode(Key, System.Text.Encoding.GetEncoding("GB2312")) & "&N_ID=" & N_ID0
        Dim Act As String = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower
        ' Any non-empty Act makes this an action request. Only ErrStr is written, and the list is
        ' never built. When Del or Save write their own permission message, or Act is
        ' unrecognised, ErrStr stays unset and nothing more is added.
        If Act <> "" Then
            Select Case Act
                Case "save"
                Save()
                Case "del"
                Del()
            End Select
            Response.Write(ErrStr)
            Response.End()
        End If
        S_Key.Text = Key
        ' The base filter joins the three tables in the WHERE clause. Each comment is linked to
        ' its user (C_UserID=U_ID) and to its news row (C_Adid=N_ID), keeping C_Type=1 comments on
        ' news with N_Mark=0.
        SqlStr = "N_Mark=0 And C_Type=1 And C_UserID=U_ID And C_Adid=N_ID"
        ' A positive session city ID limits results to news whose N_CityPath starts with the
        ' session's city path. Both session keys are prefixed with the CacheName app setting.
        If YTGlobal.Strint(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
            SqlStr = SqlStr & " And N_CityPath Like '" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%'"
        End If
        If Key <> "" Then
            ' Single quotes in Key are doubled so the LIKE literal stays intact. For example,
            ' O'Brien becomes '%O''Brien%'.
            SqlStr = SqlStr & " And C_Text Like '%" & Replace(Key, "'", "''") & "%'"
        End If
        If UserID > 0 Then
            SqlStr = SqlStr & " And C_UserID=" & UserID
        End If
        If N_ID0 > 0 Then
            SqlStr = SqlStr & " And N_ID=" & N_ID0
        End If
        PageUrl.Value = Url
        ' bindData reads both SqlStr and this RecordCount, passing the count as @Counts. It
        ' therefore relies on Page_Load having set them first.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar( _
        CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "News] Where " & SqlStr))
    End Sub
    Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        ' One page is fetched through the YT_Page procedure, using the same tables and filter as
        ' the count, newest comment first.
        Dim dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "C_ID,C_UserID,C_Text,C_Date,C_IP,U_UserName,N_ID,N_Title,C_Mark"), _
        New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "News]"), _
        New SqlParameter("@Where", SqlStr), New SqlParameter("@Orderby", " Order By C_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), _
        New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        Try
            NewsCommentsList_Repeater.DataSource = dr
            NewsCommentsList_Repeater.DataBind()
        Finally
            dr.Close()
        End Try
    End Sub
    Sub Del()
        If Admin.CheckPermissions("32") = False Then
            Response.Write("您无权删除信息评论！")
            Exit Sub
        End If
        ' Spaces are removed before splitting, so "3, 7" becomes "3,7".
        Dim ID As String = YTGlobal.ReplaceTitle(Request.QueryString("ID")).Replace(" ", "")
        Dim IDs As String() = Split(ID, ",")
        Dim i As Integer
        For i = 0 To UBound(IDs)
            ' Any token that converts to 0 rejects the whole request, and nothing is deleted. For
            ' example, "3,,7" fails on its empty token, and an empty ID fails too.
            If YTGlobal.Strint(IDs(i)) = 0 Then
                ErrStr = "参数错误"
                IDs = Nothing
                Exit Sub
            End If
            IDs(i) = CStr(YTGlobal.Strint(IDs(i)))
        Next
        ID = Join(IDs, ",")
        ' The requested IDs are re-selected so that only news comments on live news, within the
        ' admin's city path, can be deleted.
        SqlStr = "Select C_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "News] Where N_Mark=0 And C_Adid=N_ID And C_Type=1 And C_ID in (" & ID & ")"
        If YTGlobal.Strint(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
            SqlStr = SqlStr & " And N_CityPath Like '" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%'"
        End If
        ' ID is reused to collect the permitted C_IDs with a leading comma, which Substring(1)
        ' drops. For example, rows 3 and 7 give ",3,7" and then "3,7". With no rows, no delete
        ' runs.
        ID = ""
        Dim dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, SqlStr)
        While dr.Read
            ID = ID & "," & dr("C_ID")
        End While
        dr.Close()
        If ID <> "" Then
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_ID in (" & ID.Substring(1) & ")")
        End If
        ErrStr = "<script>location='" & Url & "';</script>"
    End Sub
    Sub Save()
        If Admin.CheckPermissions("39") = False Then
            Response.Write("您无权审核信息评论！")
            Exit Sub
        End If
        ' Save reads the IDs from the posted form rather than the query string, but validates them
        ' the same way as Del.
        Dim ID As String = YTGlobal.ReplaceTitle(Request.Form("ID")).Replace(" ", "")
        Dim IDs As String() = Split(ID, ",")
        Dim i As Integer
        For i = 0 To UBound(IDs)
            If YTGlobal.Strint(IDs(i)) = 0 Then
                ErrStr = "参数错误"
                IDs = Nothing
                Exit Sub
            End If
            IDs(i) = CStr(YTGlobal.Strint(IDs(i)))
        Next
        ID = Join(IDs, ",")
        SqlStr = "Select C_ID,C_Mark From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "News] Where N_Mark=0 And C_Adid=N_ID And C_Type=1 And C_ID in (" & ID & ")"
        If YTGlobal.Strint(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
            SqlStr = SqlStr & " And N_CityPath Like '" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%'"
        End If
        Dim dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, SqlStr)
        Dim N_Mark As Integer
        While dr.Read
            ' Each matching comment takes its flag from the form field Mark_<C_ID>. Any nonzero
            ' value is stored as 1. For example, Mark_12=5 sets C_Mark=1 for comment 12, while a
            ' value converting to 0 stores 0.
            N_Mark = YTGlobal.Strint(Request.Form("Mark_" & dr("C_ID")))
            If N_Mark <> 0 Then
                N_Mark = 1
            End If
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Set C_Mark=" & N_Mark & " Where C_ID=" & dr("C_ID"))
        End While
        dr.Close()
        ' After all updates, the client is sent back to the filtered list.
        ErrStr = "<script>location='" & Url & "';</script>"
    End Sub
End Class
