Imports System.Web.UI
Imports VelroLor.Data
Imports VelroLor.Comm
Imports System.Data.SqlClient
Partial Class _UserCenter_ComProductList
    Inherits Page

    ''' <summary>
    ''' ShowUrl, DelUrl, EditUrl and KeyUrl are link templates with placeholders, exposed publicly
    ''' along with the filter values.
    ''' </summary>
    Public CategoryID, ComCategoryID As Integer, ComID As Integer, Key As String, ShowUrl, DelUrl, EditUrl, KeyUrl As String
    Dim CategoryPath, ComCategoryPath, Where As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ComDt As DataTable, Domain, IsDomain, DomainName As String
        Dim TPID, TRootID As Integer, TPPath As String
        CheckLogin("<script>location='" & System.Configuration.ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ComID = Strint(Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' The code reads Rows(0) without checking the row count, so it expects the user row to
        ' exist.
        ComDt = DbHelper.ExecuteDataset("Select U_ComMark,U_ComDomain,U_ComDomainStopDate,U_ComDomainMark From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID).Tables(0)
        If ComDt.Rows(0)("U_ComMark") = 0 Then
            ComDt.Clear()
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        Domain = ComDt.Rows(0)("U_ComDomain").ToString
        IsDomain = ComDt.Rows(0)("U_ComDomainStopDate").ToString
        DomainName = ComDt.Rows(0)("U_ComDomainMark").ToString
        ComDt.Clear()
        ' The delete runs before the filters are built, and Del ends the response once its ids
        ' pass validation.
        If Request.QueryString("act") IsNot Nothing AndAlso Request.QueryString("act").ToLower = "del" Then
            Del()
        End If
        CategoryID = Strint(Request.QueryString("TID"))
        TPPath = "" : TPID = 0 : TPID = 0 : TRootID = 0
        ' CategoryPath gives the prefix for the P_CategoryPath filter.
        CheckPID(CategoryID, CategoryPath, TPID, TPPath, TRootID)
        ComCategoryID = Strint(Request.QueryString("CTID"))
        ' ComCategoryPath gives the prefix for filtering by the shop's own categories.
        CheckPID(ComID, ComCategoryID, ComCategoryPath, TPID, TPPath, TRootID, 0)
        Key = ReplaceTitle(Request.QueryString("key"))
        Where = "P_ComID=" & ComID
        ' Each filter is a prefix Like on a path, so products in subcategories also match.
        If CategoryID > 0 Then Where &= " And P_CategoryPath Like '" & CategoryPath & "%'"
        If ComCategoryID > 0 Then Where &= " And P_ComCategoryPath Like '" & ComCategoryPath & "%'"
        If Key <> "" Then
            ' A key with a positive Strint value also matches by id. For example, "15" finds names
            ' containing 15 or product 15.
            If Strint(Key) > 0 Then
                Where &= " And (P_Name Like '%" & Replace(Key, "'", "''") & "%' Or P_ID=" & Strint(Key) & ")"
            Else
                Where &= " And P_Name Like '%" & Replace(Key, "'", "''") & "%'"
            End If
        End If
        ' The prompt text replaces an empty key only after Where is built, so it never filters.
        If Key = "" Then Key = "请输入ID或关键词均可搜索"
        ShowUrl = FormatComUrl(Domain & "," & IsDomain & "," & DomainName & ",0,Product.aspx?id={0}")
        ' The 0 in the generated link becomes the {0} slot that a product id fills.
        DelUrl = PageLink("ComProductList.aspx?id=0&act=del").Replace("0", "{0}")
        EditUrl = PageLink("ComProduct.aspx?id=0").Replace("0", "{0}")
        ' The placeholder digits 0 and 1 become {tid} and {ctid}, and {key} is left for the search
        ' value.
        KeyUrl = PageLink("ComProductList.aspx?Tid=0&CTid=1&Key={key}").Replace("0", "{tid}").Replace("1", "{ctid}")
        ' The count uses the same Where as bindData, so the pager total matches the rows paged.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(P_ID) From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where " & Where))
    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' YT_Page receives the same Where, the current page and the precomputed count. The reader
        ' is closed after DataBind has consumed it.
        ComProduct_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "P_ID,P_Name"), New SqlParameter("@tblName", "[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct]"), New SqlParameter("@Where", Where), New SqlParameter("@Orderby", " Order By P_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        ComProduct_Repeater.DataBind()
        CType(ComProduct_Repeater.DataSource, SqlDataReader).Close()
    End Sub

    ''' <summary>
    ''' Del returns without deleting if any id has a Strint value of 0. Valid ids are rewritten
    ''' through Strint and joined again, and P_ComID limits both the select and the delete to this
    ''' shop.
    ''' </summary>
    Sub Del()
        Dim ID, IDArr() As String, rowRan As SqlDataReader
        ID = ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If ID = "" Then Exit Sub
        IDArr = Split(ID, ",")
        For i = 0 To UBound(IDArr)
            If Strint(IDArr(i)) = 0 Then
                IDArr = Nothing
                Exit Sub
            End If
            IDArr(i) = CStr(Strint(IDArr(i)))
        Next
        ID = Join(IDArr, ",")
        IDArr = Nothing
        rowRan = DbHelper.ExecuteReader(CommandType.Text, "Select P_RanNum From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ID in (" & ID & ") And P_ComID=" & ComID)
        ' Files are removed through P_RanNum before the product rows are deleted.
        While rowRan.Read = True
            RanNumDelFile(rowRan("P_RanNum"))
        End While
        rowRan.Close()
        DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ID in (" & ID & ") And P_ComID=" & ComID)
        Response.Write("<script>alert('删除成功！');location='ComProductList.aspx';</script>")
        Response.End()
    End Sub

End Class
