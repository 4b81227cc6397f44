' An admin list of short messages. Page_Load checks the login and permission, reads the filters
' from the query string, runs a delete when asked, then builds the table list, where clause and
' column list into page fields and sets the total on YTPage. bindData later passes those same
' fields to the YT_Page procedure, so Page_Load must run first in each request.
Imports VelroLor.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VelroLor.Comm
Imports System.Configuration
Partial Class Admin_MessageList

    Inherits Page
    ''' <summary>
    ''' Shared between Page_Load and bindData, so the count query and the paged query use the same
    ''' tables and filter and their totals agree.
    ''' </summary>
    Private SqlStr As String
    Private ReturnStr As String
    Private SqlTable As String
    Private Url As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '判断有无权限
        Dim Admin_ID As Integer = 0
        Dim ClassID_List As String = ",0,"
        VelroLor.Comm.Admin.CheckLogin(Admin_ID, ClassID_List)
        ' Response.End stops the request here, so nothing below runs without the permission.
        If Not VelroLor.Comm.Admin.CheckPermissions("43|44") Then
            Response.Write("您无权管理短信！")
            Response.End()
        End If
        Dim S_Type As Integer, S_Key As String, R_ID As Integer, S_ID As Integer, Admin_ID2 As Integer
        S_Key = VelroLor.Comm.YTGlobal.ReplaceTitle(Convert.ToString(Request.QueryString("Key")))
        S_Type = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("T"))
        R_ID = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("R"))
        S_ID = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("S"))
        Admin_ID2 = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("A"))
        Me.S_Type.SelectedValue = S_Type
        Me.S_Key.Text = S_Key
        ' Keeps every filter so the redirect after a delete returns to the same filtered list. The
        ' key is encoded as GB2312.
        Url = "?R=" & R_ID & "&S=" & S_ID & "&A=" & Admin_ID2 & "&T=" & S_Type & "&Key=" & HttpUtility.UrlEncode(S_Key, Text.Encoding.GetEncoding("GB2312"))
        PageUrl.Value = Url
        ' The delete runs before any query is built. Del ends the response itself, so no listing
        ' is built after a delete.
        Select Case VelroLor.Comm.YTGlobal.ReplaceTitle(Request.QueryString("act"))
            Case "del"
                Del()
        End Select
        ' Type 0 joins the admin table as the sender. Other types join the user table twice, as R
        ' and S. Both branches alias their columns to SUserID, SUserName, RUserID and RUserName,
        ' so the repeater sees the same names either way.
        If S_Type = 0 Then
            SqlTable = "[" & ConfigurationManager.AppSettings("TablePrefix") & "Message],[" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "Admin]"
            SqlStr = "M_Type=0 And M_RUserID=U_ID And M_AdminID=A_ID And U_Mark<2"
            ' The A filter applies only to type 0 and the S filter only to other types, while R
            ' applies to both.
            If Admin_ID2 > 0 Then : SqlStr &= " And M_AdminID=" & Admin_ID2 : End If
            ReturnStr = "M_ID,A_ID as SUserID,A_UserName as SUserName,U_ID as RUserID,U_UserName as RUserName,M_Title,M_Date,M_IP,M_Mark"
        Else
            SqlTable = "[" & ConfigurationManager.AppSettings("TablePrefix") & "Message],[" & ConfigurationManager.AppSettings("TablePrefix") & "User] As R,[" & ConfigurationManager.AppSettings("TablePrefix") & "User] As S"
            SqlStr = "M_Type=1 And M_SUserID=R.U_ID And M_RUserID=S.U_ID And S.U_Mark<2 And R.U_Mark<2"
            If S_ID > 0 Then : SqlStr &= " And M_SUserID=" & S_ID : End If
            ReturnStr = "M_ID,R.U_ID as SUserID,R.U_UserName as SUserName,S.U_ID as RUserID,S.U_UserName as RUserName,M_Title,M_Date,M_IP,M_Mark"
        End If
        If R_ID > 0 Then : SqlStr &= " And M_RUserID=" & R_ID : End If
        ' Quotes are doubled inside the LIKE literal, so a key of O'Neil becomes '%O''Neil%'.
        If S_Key <> "" Then : SqlStr &= " And M_Title Like '%" & Replace(S_Key, "'", "''") & "%'" : End If
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(M_ID) From " & SqlTable & " Where " & SqlStr))
    End Sub
    Public Sub bindData(sender As Object, e As EventArgs)
        ' The Using block closes the reader once DataBind has read every row.
        Using reader As IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", ReturnStr), New SqlParameter("@tblName", SqlTable), New SqlParameter("@Where", SqlStr), New SqlParameter("@Orderby", " Order By M_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
            Admin_MessageList_Repeater.DataSource = reader
            Admin_MessageList_Repeater.DataBind()
        End Using
    End Sub

    Public Sub Del()
        If Not VelroLor.Comm.Admin.CheckPermissions("44") Then
            Response.Write("您无权删除短信！")
            Response.End()
        End If
        ' Spaces are removed before splitting, so "3, 7" becomes "3,7" and is used as the IN list.
        Dim YT_ID As String = VelroLor.Comm.YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim YT_Arr As String()
        YT_Arr = Split(YT_ID, ",")
        Dim YT_I As Integer
        ' One bad item aborts the whole delete. For example, "3,0" fails on 0 and deletes nothing.
        For YT_I = 0 To UBound(YT_Arr)
            If VelroLor.Comm.YTGlobal.Strint(YT_Arr(YT_I)) = 0 Then
                YT_Arr = Nothing
                Response.Write("<script>alert('参数错误');history.go(-1);;</script>")
                Response.End()
            End If
        Next
        YT_Arr = Nothing
        VelroLor.Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Where M_ID in (" & YT_ID & ")")
        Response.Write("<script>location='" & PageUrl.Value & "';</script>")
        Response.End()
    End Sub
End Class
