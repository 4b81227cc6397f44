' Admin page that adds, edits in bulk, deletes and pages through phone entries in the CommonTel
' table for the one sub-site chosen by the CID query value. Page_Load resolves CID through
' YTGlobal.CheckCID, which also fills CPath, CPID, CName and CRootID, then checks login and the
' overall permission set before dispatching on the "act" value to Add, Del or Save. Each action
' answers with a script that alerts and navigates away. After the dispatch, Page_Load builds the
' SqlStr filter and stores the row count in YTPage.RecordCount. bindData reads both values, so it
' depends on Page_Load having run first.
Imports System.Web
Imports VelroLor.Data
Imports System.Data.Common
Imports VelroLor.Comm
Imports System.Configuration
Public Class Admin_CommonTel
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Row filter shared by the count query in Page_Load and the paging call in bindData, e.g.
    ''' "C_CityID=12" for CID 12.
    ''' </summary>
    Dim SqlStr As String
    Public CID, CPID, CRootID As Integer
    Dim CName, CPath As String

#Region " Web 窗体设计器生成的代码 "
    Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CName = ""
        CPath = ""
        CID = YTGlobal.Strint(Request.QueryString("CID")) '获取子站ID
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID) '检查子站ID合法性
        Admin.CheckLogin(CID, CPath) '检查登陆
        ' Passing this check needs any one of the three codes; each action below then demands its
        ' own single code.
        If Not Admin.CheckPermissions("24|25|26") Then
            Response.Write("您无权管理友情链接！")
            Exit Sub
        End If


        ' An empty act only lists rows, and any unknown act ends the response at once. A failed
        ' permission check leaves Page_Load before SqlStr and the count are set.
        Select Case YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower
            Case ""
            Case "add"
                If Not Admin.CheckPermissions("24") Then
                    Response.Write("您无权添加常用电话！")
                    Exit Sub
                End If
                Add()
            Case "del"
                If Not Admin.CheckPermissions("26") Then
                    Response.Write("您无权删除常用电话！")
                    Exit Sub
                End If
                Del()
            Case "save"
                If Not Admin.CheckPermissions("25") Then
                    Response.Write("您无权编辑常用电话！")
                    Exit Sub
                End If
                Save()
            Case Else
                Response.End()
        End Select

        '循环本子站ID
        SqlStr = "C_CityID=" & CID
        ' Runs after Add, Save or Del too, since those only leave their own method.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From " + ConfigurationManager.AppSettings("TablePrefix") + "CommonTel Where " + SqlStr))
    End Sub
    ''' <summary>
    ''' Pages through the same filtered rows as the count, pinned rows first, then by order number
    ''' and id, handing YT_Page the page size, current page and the total counted in Page_Load.
    ''' </summary>
    Sub bindData(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CommonTel_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New DbParameter() { _
                                    New System.Data.SqlClient.SqlParameter("@Fieldstr", "C_ID,C_Name,C_Tel,C_OrderID,C_CityID,C_Color,C_Top"), _
                                    New System.Data.SqlClient.SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") + "CommonTel"), _
                                    New System.Data.SqlClient.SqlParameter("@Where", SqlStr), _
                                    New System.Data.SqlClient.SqlParameter("@Orderby", " Order By C_Top Desc,C_OrderID asc,C_ID asc"), _
                                    New System.Data.SqlClient.SqlParameter("@PageSize", YTPage.PageSize), _
                                    New System.Data.SqlClient.SqlParameter("@Page", YTPage.CurrentPageIndex), _
             New System.Data.SqlClient.SqlParameter("@Counts", YTPage.RecordCount)})
        ' The Finally closes the reader even when DataBind throws.
        Try
            CommonTel_Repeater.DataBind()
        Finally
            CType(CommonTel_Repeater.DataSource, IDisposable).Dispose()
        End Try
    End Sub
#End Region

    Sub Add()
        Dim C_Name As String = YTGlobal.ReplaceTitle(Request.Form("C_Name")) '企业名称
        Dim C_Tel As String = YTGlobal.ReplaceTitle(Request.Form("C_Tel")) '联系电话
        Dim C_Color As String = YTGlobal.ReplaceTitle(Request.Form("C_Color")) '颜色
        Dim C_Top As Integer = YTGlobal.Strint(Request.Form("C_Top")) '置顶
        Dim C_OrderID As Integer = YTGlobal.Strint(Request.Form("C_OrderID")) '排序数字

        ' Rejects empty name or phone, and rejects the post when the admin's session city path is
        ' not found inside this sub-site's CPath, because InStr returns 0 on no match.
        If C_Name = "" OrElse C_Tel = "" OrElse InStr(CPath, HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") + "Admin_CityPath")) = 0 Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Exit Sub
        End If

        '检查名称重复
        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select C_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonTel] Where C_Name='" & C_Name.Replace("'", "''") & "' And C_CityID=" & CID)) > 0 Then
            Response.Write("<script>alert('名称重复!');history.go(-1);</script>")
            Exit Sub
        End If

        ' Stores the sub-site path next to its id, and single quotes in text values are doubled so
        ' they stay inside their SQL literals.
        DbHelper.ExecuteNonQuery("Insert Into [" + ConfigurationManager.AppSettings("TablePrefix") + "CommonTel] (C_CityID,C_CityPath,C_Name,C_Tel,C_Color,C_Top,C_OrderID) values (" & CID & ",'" & CPath & "','" & C_Name.Replace("'", "''") & "','" & C_Tel.Replace("'", "''") & "','" & C_Color.Replace("'", "''") & "'," & C_Top & "," & C_OrderID & ")")
        Response.Write("<script>alert('添加成功!');location='" + HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>")

    End Sub
    ''' <summary>
    ''' C_ID carries a comma list of row ids, and each row's fields come from names suffixed with
    ''' its id, e.g. id 7 reads C_Name_7 and C_Tel_7. Rows are checked and updated one at a time, so
    ''' a bad row stops the loop after earlier rows are already saved.
    ''' </summary>
    Sub Save()
        Dim C_Name, C_Tel, C_Color As String
        Dim C_ID() As String = Split(YTGlobal.ReplaceTitle(Request.Form("C_ID")).Replace(" ", ""), ",")
        Dim i, ID, C_Top, C_OrderID As Integer

        For i = 0 To UBound(C_ID)
            ID = YTGlobal.Strint(C_ID(i))
            C_Name = YTGlobal.ReplaceTitle(Request.Form("C_Name_" & ID))
            C_Tel = YTGlobal.ReplaceTitle(Request.Form("C_Tel_" & ID))
            C_Color = YTGlobal.ReplaceTitle(Request.Form("C_Color_" & ID))
            C_Top = YTGlobal.Strint(Request.Form("C_Top_" & ID))
            C_OrderID = YTGlobal.Strint(Request.Form("C_OrderID_" & ID))

            If C_Name = "" OrElse C_Tel = "" OrElse ID = 0 Then
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Exit Sub
            End If

            '检查名称重复
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select C_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonTel] Where C_ID<>" & ID & " And C_Name='" & C_Name.Replace("'", "''") & "' And C_CityID=" & CID)) > 0 Then
                Response.Write("<script>alert('名称" & Chr(-24144) & HttpUtility.JavaScriptStringEncode(C_Name) & Chr(-24143) & "重复!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>")
                Exit Sub
            End If

            ' Matching on C_CityID as well means an id from another sub-site changes nothing.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonTel] Set C_Name='" & C_Name.Replace("'", "''") & "',C_Tel='" & C_Tel.Replace("'", "''") & "',C_Color='" & C_Color.Replace("'", "''") & "',C_Top=" & C_Top & ",C_OrderID=" & C_OrderID & " Where C_ID=" & ID & " And C_CityID=" & CID)
        Next

        Response.Write("<script>alert('修改成功!');location='" + HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>")
    End Sub
    Sub Del()
        ' Spaces are removed first, so "3, 5" splits into "3" and "5".
        Dim C_ID As String = YTGlobal.ReplaceTitle(Request.QueryString("C_ID")).Replace(" ", "")
        Dim ID() As String = Split(C_ID, ",")
        Dim i As Integer

        ' A single entry whose value is 0 aborts the whole delete before any row is removed.
        For i = 0 To UBound(ID)
            If YTGlobal.Strint(ID(i)) = 0 Then
                ID = Nothing
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Exit Sub
            End If
            ' Each entry is rewritten as its integer string, so the IN list holds only numbers.
            ID(i) = CStr(YTGlobal.Strint(ID(i)))
        Next
        C_ID = Join(ID, ",")
        ID = Nothing

        ' Limited to this sub-site, so listed ids belonging elsewhere are left alone.
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonTel] Where C_CityID=" & CID & " And C_ID in (" & C_ID & ")")

        ' Returns to the listing for this CID rather than to the referring page.
        Response.Write("<script>alert('删除成功!');location='Admin_CommonTel.aspx?CID=" & CID & "';</script>")
    End Sub
End Class
