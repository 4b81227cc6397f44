Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Text
Imports VelroLor.Data
Imports VelroLor.Comm
Imports VelroLor.Urls
Imports System.Data.SqlClient
Imports System.Configuration
Imports AlipayClass
Imports System.Web.UI.Page

Partial Class Admin_NewsRecycler
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' SqlStr holds the Where clause that Page_Load builds and bindData reuses; Del and Restore
    ''' overwrite it with their own statements. Url carries the current filters, so every redirect
    ''' returns to the same filtered list.
    ''' </summary>
    Dim SqlStr, Url As String
    Dim CID, CPID, CRootID As Integer
    Dim CPath, CName As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CPath = ""
        CName = ""
        CID = YTGlobal.Strint(Request.QueryString("CID"))
        ' CheckCID fills CPath, CPID, CName and CRootID by reference from CID; CPath later limits
        ' queries to rows whose N_CityPath starts with it.
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
        Dim CategoryPath As String = "", CategoryName As String = ""
        Dim C_ID As Integer = YTGlobal.Strint(Request.QueryString("NID"))
        Dim C_FatherID, C_RootID As Integer
        ' CheckNID fills CategoryPath and the other variables by reference in the same way, from
        ' the NID query value.
        YTGlobal.CheckNID(C_ID, CategoryPath, C_FatherID, CategoryName, C_RootID)
        Admin.CheckLogin(CID, CPath)
        If Admin.CheckPermissions("35|36") = False Then
            Response.Write("您无权管理新闻回收站！")
            Response.End()
        End If
        Dim Key, F_Tj, F_Hdp As String
        Key = YTGlobal.ReplaceTitle(Convert.ToString(Request.QueryString("Key")))
        F_Tj = YTGlobal.Strint(Request.QueryString("Tj"))
        F_Hdp = YTGlobal.Strint(Request.QueryString("Hdp"))
        ' For example, Tj=1, Hdp=0, CID=3, NID=0 and an empty Key give
        ' "?Tj=1&Hdp=0&CID=3&NID=0&Key=". Key is URL-encoded as GB2312.
        Url = "?Tj=" & F_Tj & "&Hdp=" & F_Hdp & "&CID=" & CID & "&NID=" & C_ID & "&Key=" & HttpUtility.UrlEncode(Key, System.Text.Encoding.GetEncoding("GB2312"))

        ' The actions return before the list filter and record count are built, because Del and
        ' Restore write their own response and end it.
        If YTGlobal.ReplaceTitle(Request.QueryString("act")) = "del" Then Del() : Return
        If YTGlobal.ReplaceTitle(Request.QueryString("act")) = "restore" Then Restore() : Return

        PageUrl.Value = Url
        ' N_Mark=1 marks a recycled item; Restore sets it back to 0. Listing, deleting and
        ' restoring all require N_Mark=1.
        SqlStr = "N_Mark=1"
        If CID > 0 Then SqlStr = SqlStr & " And N_CityPath Like '" & CPath & "%'"
        If C_ID > 0 Then SqlStr = SqlStr & " And N_CategoryPath Like '" & CategoryPath & "%'"

        If F_Tj = 1 Then SqlStr = SqlStr & " And N_Tj=1"  : S_Tj.Checked = True
        If F_Hdp = 1 Then SqlStr = SqlStr & " And N_Hdp=1" : S_Hdp.Checked = True

        ' Single quotes are doubled so the key stays inside the SQL literal. For example, O'Brien
        ' becomes '%O''Brien%' for both the title and the text.
        If Key <> "" Then SqlStr = SqlStr & " And (N_Title Like '%" & Replace(Key, "'", "''") & "%' Or N_Text Like '%" & Replace(Key, "'", "''") & "%')"

        S_CID.Value = CID
        S_NID.Value = C_ID
        S_Key.Text = Key

        ' The count is stored in YTPage.RecordCount, which bindData later passes to YT_Page as
        ' @Counts.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(N_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "News] Where " & SqlStr))
    End Sub
    ''' <summary>
    ''' Pages through the recycled news with the YT_Page stored procedure. It relies on SqlStr and
    ''' YTPage.RecordCount from Page_Load, so it must run after Page_Load on the same request.
    ''' </summary>
    Public Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Admin_NewsRecycler_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
            New System.Data.Common.DbParameter() _
                {New SqlParameter("@Fieldstr", "N_ID,N_Title,N_Tj,N_Hdp,N_PreviewPic,N_Pics"), _
                     New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "News]"), _
                     New SqlParameter("@Where", SqlStr), _
                     New SqlParameter("@Orderby", " Order By N_ID Desc"), _
                     New SqlParameter("@pageSize", YTPage.PageSize), _
                     New SqlParameter("@page", YTPage.CurrentPageIndex), _
                     New SqlParameter("@Counts", YTPage.RecordCount)})
        Admin_NewsRecycler_Repeater.DataBind()
        ' The reader is closed only after DataBind has consumed every row.
        CType(Admin_NewsRecycler_Repeater.DataSource, IDataReader).Close()
    End Sub
    Sub Del()
        If Admin.CheckPermissions("36") = False Then
            Response.Write("您无权删除新闻！")
            Response.End()
        End If
        ' Spaces are stripped and the list is split on commas. For example, "3, 5,7" becomes
        ' "3","5","7", and each token is rewritten through Strint and rejoined as "3,5,7" for the
        ' In clause.
        Dim ID As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim Arr As String() = Split(ID, ",")
        For i As Integer = 0 To UBound(Arr)
            ' Any token for which Strint gives 0, such as the empty token in "3,,5", stops the
            ' whole request before anything is deleted.
            If YTGlobal.Strint(Arr(i)) = 0 Then Arr = Nothing : Response.Write("<script>alert('参数错误');history.go(-1);;</script>") : Response.End()
            Arr(i) = CStr(YTGlobal.Strint(Arr(i)))
        Next
        ID = Join(Arr, ",")
        Arr = Nothing
        ' Only recycled rows are affected. A CID filter also confines deletion to the current city
        ' path.
        SqlStr = "N_Mark=1 And N_ID in (" & ID & ")"
        If CID > 0 Then SqlStr = SqlStr & " And N_CityPath Like '" & CPath & "%'"
        Dim Reader As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, "Select N_RanNum,N_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "News] Where " & SqlStr)
        ' Each row's files (found through N_RanNum) and its comments with C_Type=1 are removed
        ' before the news rows themselves, while the IDs can still be read.
        While Reader.Read()
            YTGlobal.RanNumDelFile(Reader.Item("N_RanNum"))
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_Type=1 And C_Adid=" & Reader.Item("N_ID"))
        End While
        Reader.Close()
        ' This reuses the same SqlStr, so it deletes exactly the rows just read.
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "News] Where " & SqlStr)
        Response.Write("<script>alert('删除成功！');location='" & Url & "';</script>")
        Response.End()
    End Sub
    Sub Restore()
        If Admin.CheckPermissions("35") = False Then
            Response.Write("您无权还原新闻！")
            Response.End()
        End If
        Dim ID As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim Arr As String() = Split(ID, ",")
        For i As Integer = 0 To UBound(Arr)
            ' The same ID validation as in Del applies: one bad token rejects the entire list.
            If YTGlobal.Strint(Arr(i)) = 0 Then Arr = Nothing : Response.Write("<script>alert('参数错误');history.go(-1);;</script>") : Response.End()
            Arr(i) = CStr(YTGlobal.Strint(Arr(i)))
        Next
        ID = Join(Arr, ",")
        Arr = Nothing
        ' Restoring clears N_Mark, which takes the rows out of every query on this page.
        SqlStr = "UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "News] Set N_Mark=0 Where N_Mark=1 And N_ID in (" & ID & ")"
        If CID > 0 Then SqlStr = SqlStr & " And N_CityPath Like '" & CPath & "%'"
        DbHelper.ExecuteNonQuery(SqlStr)
        Response.Write("<script>location='" & Url & "';</script>")
        Response.End()
    End Sub

End Class
