Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Imports VelroLor.Data
Imports VelroLor.Comm

Public Class Admin_NewsList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields are filled by CheckCID in Page_Load. Del reuses CID and CPath to keep its
    ''' update within the selected city.
    ''' </summary>
    Dim SqlStr, Url As String
    Dim CID As Integer
    Dim CPath As String
    Dim CPID As Integer
    Dim CName As String
    Dim CRootID As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim N_Tj, N_Hdp, TID, NID As Integer
        Dim Key As String = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        Dim NPath As String = ""
        Dim NPID As Integer
        Dim NName As String = ""
        CID = YTGlobal.Strint(Request.QueryString("CID"))
        NID = YTGlobal.Strint(Request.QueryString("NID"))

        ' CheckCID and CheckNID fill in the path and name values for the city and category IDs.
        ' CheckLogin is then given CID and CPath as they stand after this call.
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
        YTGlobal.CheckNID(NID, NPath, NPID, NName, 0)

        Admin.CheckLogin(CID, CPath)
        If Admin.CheckPermissions("2|3") = False Then
            Response.Write("您无权管理新闻！")
            Response.End()
        End If
        N_Tj = YTGlobal.Strint(Request.QueryString("Tj"))
        N_Hdp = YTGlobal.Strint(Request.QueryString("Hdp"))
        ' Url carries every filter back to the list, with Key encoded as GB2312.
        Url = "?Tj=" & N_Tj & "&Hdp=" & N_Hdp & "&CID=" & CID & "&NID=" & NID & "&Key=" & HttpUtility.UrlEncode(Key, System.Text.Encoding.GetEncoding("GB2312"))
        ' Del is handled before the list filter is built. Every path through Del ends the
        ' response, so no listing follows a delete.
        If YTGlobal.ReplaceTitle(Request.QueryString("act")) = "del" Then
            Del()
        End If
        PageUrl.Value = Url
        ' N_Mark=0 excludes the rows that Del has flagged with N_Mark=1.
        SqlStr = "N_Mark=0"
        If CID > 0 Then SqlStr = SqlStr & " And N_CityPath Like '" & CPath & "%'"
        ' A prefix match on N_CategoryPath takes in every news item whose path starts with the
        ' chosen category's path.
        If NID > 0 Then SqlStr = SqlStr & " And N_CategoryPath Like '" & NPath & "%'"
        ' The recommended and slide filters apply only when their query value is exactly 1, and
        ' the matching checkboxes are ticked.
        If N_Tj = 1 Then
            SqlStr = SqlStr & " And N_Tj=1"
            S_Tj.Checked = True
        End If
        If N_Hdp = 1 Then
            SqlStr = SqlStr & " And N_Hdp=1"
            S_Hdp.Checked = True
        End If
        ' Key is matched against both title and body, with quotes doubled.
        If Key <> "" Then SqlStr = SqlStr & " And (N_Title Like '%" & Replace(Key, "'", "''") & "%' Or N_Text Like '%" & Replace(Key, "'", "''") & "%')"

        S_CID.Value = CID
        S_NID.Value = NID
        S_Key.Text = Key
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar( _
        CommandType.Text, "Select Count(N_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "News] Where " & SqlStr))
    End Sub
    Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        Admin_NewsList_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "N_ID,N_Title,N_Tj,N_Hdp,N_PreviewPic,N_Pics"), _
        New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "News]"), _
        New SqlParameter("@Where", SqlStr), New SqlParameter("@Orderby", " Order By N_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), _
        New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        Admin_NewsList_Repeater.DataBind()
        ' DataSource is cast back to the reader and closed once binding ends.
        CType(Admin_NewsList_Repeater.DataSource, IDataReader).Close()
    End Sub
    ''' <summary>
    ''' Deletion only flags rows: N_Mark is set to 1 for rows still at 0. When a city is selected,
    ''' only rows within that city path are changed.
    ''' </summary>
    Sub Del()
        If Admin.CheckPermissions("3") = False Then
            Response.Write("您无权删除新闻！")
            Response.End()
        End If
        ' Spaces are removed, so "4, 9" becomes "4,9".
        Dim ID As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim IDs As String() = Split(ID, ",")
        Dim i As Integer
        For i = 0 To UBound(IDs)
            ' A token that converts to 0 shows an alert, goes back a page and ends the response
            ' before any update.
            If YTGlobal.Strint(IDs(i)) = 0 Then
                IDs = Nothing
                Response.Write("<script>alert('参数错误');history.go(-1);;</script>")
                Response.End()
            End If
            IDs(i) = CStr(YTGlobal.Strint(IDs(i)))
        Next
        ID = Join(IDs, ",")
        IDs = Nothing
        SqlStr = "UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "News] Set N_Mark=1 Where N_Mark=0 And N_ID in (" & ID & ")"
        If CID > 0 Then SqlStr = SqlStr & " And N_CityPath Like '" & CPath & "%'"
        DbHelper.ExecuteNonQuery(SqlStr)
        ' The success alert does not depend on how many rows were changed.
        Response.Write("<script>alert('删除成功！');location='" & Url & "';</script>")
        Response.End()
    End Sub
End Class
