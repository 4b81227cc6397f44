' Lists the shop products visible to the signed-in admin, optionally narrowed to one shop, a
' category, recommended items or a search key, and deletes selected products. Page_Load validates
' the caller, runs Del when act=del, builds the shared Where filter and stores the total row count
' in YTPage. bindData then reuses that Where text to fetch one page through the YT_Page stored
' procedure. Every query joins products to their owning shop and keeps only shops whose
' U_ComCityPath begins with the admin's city path CPath.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class Admin_ComProductList
    Inherits System.Web.UI.Page
    Public ComID As Integer
    ''' <summary>
    ''' Filter text built in Page_Load as "Where cond1 And cond2…" and reshaped by bindData into "
    ''' And cond1 And cond2…", so the two must run in that order.
    ''' </summary>
    Dim Where As String
    Dim TID, TPID As Integer, TPath As String = "", TName As String = "", TRootID As Integer
    Dim CID, CPID As Integer, CPath As String = "", CName As String = "", CRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CID = YTGlobal.Strint(Request.QueryString("CID"))
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
        Admin.CheckLogin(CID, CPath)
        If Not Admin.CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺产品！")
            Response.End()
        End If
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        ComID = YTGlobal.Strint(Request.QueryString("ComID"))
        ' A ComID with no matching shop name leaves Navigation empty and stops the request.
        If ComID > 0 Then
            Navigation.Text = HttpUtility.HtmlEncode(Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID)))
            If Navigation.Text = "" Then
                Response.Write("参数错误！")
                Response.End()
            End If
        End If
        ' Deletion runs before the list filter is built; on success Del ends the response, so the
        ' listing below only runs when nothing was deleted.
        If YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower = "del" Then Del()
        YTGlobal.CheckPID(TID, TPath, TPID, TName, 0)
        Key.Text = YTGlobal.ReplaceTitle(Request.QueryString("key"))
        CategoryID.Value = CStr(TID)
        Where = ""
        If ComID > 0 Then Where += " And P_ComID=" & ComID
        If YTGlobal.Strint(Request.QueryString("Tj")) = 1 Then
            Where &= " And P_TJ=1"
            Tj.Checked = True
        End If
        If TID > 0 Then Where &= " And P_CategoryPath Like '" & TPath & "%'"
        ' The placeholder prompt is treated as an empty key and is put back into the box when no
        ' real key was entered.
        If Key.Text <> "" And Key.Text <> "请输入ID或关键词均可搜索" Then
            ' A numeric key also matches by ID, e.g. "25" matches names containing 25 or P_ID=25.
            If YTGlobal.Strint(Key.Text) > 0 Then
                Where &= " And (P_Name Like '%" & Replace(Key.Text, "'", "''") & "%' Or P_ID=" & YTGlobal.Strint(Key.Text) & ")"
            Else
                Where &= " And P_Name Like '%" & Replace(Key.Text, "'", "''") & "%'"
            End If
        Else
            Key.Text = "请输入ID或关键词均可搜索"
        End If
        ' Each condition starts with " And " (5 characters), so Mid(Where, 6) drops the first one:
        ' " And P_ComID=5 And P_TJ=1" becomes "Where P_ComID=5 And P_TJ=1".
        If Where <> "" Then Where = "Where " & Mid(Where, 6)
        ' Mid(Where, 7) strips the 6-character "Where " prefix so the filter can be appended after
        ' the join and city-path conditions.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(P_ID) From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=P_ComID And U_ComCityPath Like '" & CPath & "%'" & If(Where <> "", " And " & Mid(Where, 7), "")))
    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Turns "Where P_ComID=5" into " And P_ComID=5" for the procedure's @Where; running this a
        ' second time would cut into the condition text.
        If Where <> "" Then Where = " And " & Mid(Where, 7)
        Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "P_ID,P_Name,U_ComName,P_ComID"), New SqlParameter("@tblName", "[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlParameter("@Where", "U_ID=P_ComID And U_ComCityPath Like '" & CPath & "%'" & Where), New SqlParameter("@Orderby", " Order By P_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        Repeater.DataBind()
        ' The reader is closed right after binding because the repeater does not keep it open.
        CType(Repeater.DataSource, IDataReader).Close()
    End Sub

    Sub Del()
        Dim i As Integer
        Dim rdr As SqlDataReader
        ' IDs arrive as a comma list such as "3, 7,9"; spaces are removed before splitting.
        Dim ProductIDstr As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If ProductIDstr = "" Then Exit Sub
        i = 0
        Dim id() As String
        id = Split(ProductIDstr, ",")
        For i = 0 To UBound(id)
            ' A single non-numeric or zero entry cancels the whole delete, and the page goes on to
            ' show the list.
            If YTGlobal.Strint(id(i)) = 0 Then
                id = Nothing
                Exit Sub
            End If
            id(i) = CStr(YTGlobal.Strint(id(i)))
        Next
        ProductIDstr = Join(id, ",")
        id = Nothing
        rdr = CType(DbHelper.ExecuteReader(CommandType.Text, "Select P_RanNum From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ID in (" & ProductIDstr & ")"), SqlDataReader)
        ' Each product's P_RanNum is passed to RanNumDelFile before its row is removed, because
        ' the value cannot be read once the row is gone.
        Do While rdr.Read()
            YTGlobal.RanNumDelFile(CStr(rdr("P_RanNum")))
        Loop
        rdr.Close()
        DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ID in (" & ProductIDstr & ")")
        Response.Write("<script>alert('删除成功！');location='Admin_ComProductList.aspx?ComID=" & ComID & "';</script>")
        Response.End()
    End Sub
End Class
