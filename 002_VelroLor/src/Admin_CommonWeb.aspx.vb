' Admin page that adds, edits in bulk, deletes and pages through web links in the CommonWeb table
' for one sub-site. Links are optionally narrowed to one category by the WID query value.
' Page_Load validates CID through YTGlobal.CheckCID and checks login, then dispatches on "act" to
' Add, Save or Del. Each action checks its own permission code and ends the whole request when
' that check fails. Page_Load then builds SqlStr, adds the category filter and stores the count in
' YTPage.RecordCount for bindData to page with. Add also requires the category to exist in the
' cached WebCategory list and copies that category's path into the new row.
Imports System.Web
Imports VelroLor.Data
Imports System.Data.Common
Imports VelroLor.Comm
Imports System.Configuration
Public Class Admin_CommonWeb
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Category filter for the listing only; Add reads its own WID from the posted form.
    ''' </summary>
    Dim WID As Integer '网站分类ID
    Dim SqlStr As String
    Public CID, CPID, CRootID As Integer
    Dim CPath, CName As String
#Region " Web 窗体设计器生成的代码 "
    Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CPath = ""
        CName = ""
        CID = YTGlobal.Strint(Request.QueryString("CID")) '获取子站ID
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID) '检查子站ID合法性
        Admin.CheckLogin(CID, CPath) '检查登陆

        ' Unlike the phone page, no permission is checked here, so simply listing needs only a
        ' valid login.
        Select Case YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower
            Case ""
            Case "add"
                Add()
            Case "del"
                Del()
            Case "save"
                Save()
            Case Else
                Response.End()
        End Select

        '循环本子站ID
        SqlStr = "C_CityID=" + Convert.ToString(CID)
        WID = YTGlobal.Strint(Request.QueryString("WID"))
        ' With CID 12 and WID 4 the filter becomes "C_CityID=12 And C_CategoryID=4"; a WID of 0 or
        ' less lists every category.
        If WID > 0 Then SqlStr = SqlStr + " And C_CategoryID=" + Convert.ToString(WID)
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From " + ConfigurationManager.AppSettings("TablePrefix") + "CommonWeb Where " + SqlStr))
    End Sub

    '通过DataReader填充Repeater数据
    Sub bindData(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The Using block closes the reader after binding, even when DataBind throws.
        Using dr As System.Data.IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New DbParameter() { _
                                    New System.Data.SqlClient.SqlParameter("@Fieldstr", "C_ID,C_Name,C_Url,C_OrderID,C_Color,C_Top"), _
                                    New System.Data.SqlClient.SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") + "CommonWeb"), _
                                    New System.Data.SqlClient.SqlParameter("@Where", SqlStr), _
                                    New System.Data.SqlClient.SqlParameter("@Orderby", "Order By C_Top Desc,C_OrderID Asc,C_ID Asc"), _
                                    New System.Data.SqlClient.SqlParameter("@PageSize", YTPage.PageSize), _
                                    New System.Data.SqlClient.SqlParameter("@Page", YTPage.CurrentPageIndex), _
             New System.Data.SqlClient.SqlParameter("@Counts", YTPage.RecordCount)})
            CommonWeb_Repeater.DataSource = dr
            CommonWeb_Repeater.DataBind()
        End Using
    End Sub

#End Region

    '添加常用网址
    Sub Add()
        ' Response.End stops the whole request, so neither the insert nor the count in Page_Load
        ' runs after a refusal.
        If Not Admin.CheckPermissions("47") Then
            Response.Write("您无权添加常用网址！")
            Response.End()
        End If

        Dim WID As UInteger = YTGlobal.Strint(Request.Form("WID")) '网站分类ID
        Dim C_Name As String = YTGlobal.ReplaceTitle(Request.Form("C_Name")) '公司（医院,列车）名称
        Dim C_Url As String = YTGlobal.ReplaceTitle(Request.Form("C_Url")) '链接
        Dim C_Color As String = YTGlobal.ReplaceTitle(Request.Form("C_Color")) '颜色
        Dim C_Top As UInteger = YTGlobal.Strint(Request.Form("C_Top")) '置顶
        Dim C_OrderID As UInteger = YTGlobal.Strint(Request.Form("C_OrderID")) '排序数字

        ' Requires name, link and category, and also requires the admin's session city path to be
        ' found inside this sub-site's CPath.
        If C_Name = "" OrElse C_Url = "" OrElse WID = 0 OrElse InStr(CPath, HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") + "Admin_CityPath")) = 0 Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Exit Sub
        End If

        '检查分类是否存在
        Dim xn As System.Xml.XmlNode = YTGlobal.LoadCacheList("WebCategory").DocumentElement.SelectSingleNode("webcategory[@t_id='" & WID & "']")
        If xn Is Nothing Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Exit Sub
        End If
        ' The category path is stored with the row as C_CategoryPath.
        Dim WebPath As String = xn.Attributes("t_path").Value
        xn = Nothing

        '检查名称重复
        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select C_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonWeb] Where C_Name='" & C_Name.Replace("'", "''") & "' And C_CityID=" & CID)) > 0 Then
            Response.Write("<script>alert('网站名称重复!');history.go(-1);</script>")
            Exit Sub
        End If
        DbHelper.ExecuteNonQuery("Insert Into [" + ConfigurationManager.AppSettings("TablePrefix") + "CommonWeb] (C_CityID,C_CityPath,C_CategoryID,C_CategoryPath,C_Name,C_Url,C_Color,C_Top,C_OrderID) values (" & CID & ",'" & CPath & "'," & WID & ",'" & WebPath & "','" & C_Name.Replace("'", "''") & "','" & C_Url.Replace("'", "''") & "','" & C_Color.Replace("'", "''") & "'," & C_Top & "," & C_OrderID & ")")
        Response.Write("<script>alert('添加成功!');location='" + HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>")

    End Sub

    '批量修改常用网址
    Sub Save()
        If Not Admin.CheckPermissions("48") Then
            Response.Write("您无权编辑常用网址！")
            Response.End()
        End If

        Dim C_Name, C_Url, C_Color As String
        Dim C_ID() As String = Split(YTGlobal.ReplaceTitle(Request.Form("C_ID")).Replace(" ", ""), ",")
        Dim i, ID, C_Top, C_OrderID As UInteger

        For i = 0 To UBound(C_ID)
            ID = YTGlobal.Strint(C_ID(i))
            C_Name = YTGlobal.ReplaceTitle(Request.Form("C_Name_" & ID))
            C_Url = YTGlobal.ReplaceTitle(Request.Form("C_Url_" & ID))
            C_Color = YTGlobal.ReplaceTitle(Request.Form("C_Color_" & ID))
            C_Top = YTGlobal.Strint(Request.Form("C_Top_" & ID))
            C_OrderID = YTGlobal.Strint(Request.Form("C_OrderID_" & ID))

            If C_Name = "" OrElse C_Url = "" OrElse ID = 0 Then
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Exit Sub
            End If

            '检查名称重复
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select C_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonWeb] Where C_ID<>" & ID & " And C_Name='" & C_Name.Replace("'", "''") & "' And C_CityID=" & CID)) > 0 Then
                Response.Write("<script>alert('网站名称" & Chr(-24144) & HttpUtility.JavaScriptStringEncode(C_Name) & Chr(-24143) & "重复!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>")
                Exit Sub
            End If

            ' The C_CityID condition keeps ids from other sub-sites untouched.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonWeb] Set C_Name='" & C_Name.Replace("'", "''") & "',C_Url='" & C_Url.Replace("'", "''") & "',C_Color='" & C_Color.Replace("'", "''") & "',C_Top=" & C_Top & " ,C_OrderID=" & C_OrderID & " Where C_ID=" & ID & " And C_CityID=" & CID)
        Next
        Response.Write("<script>alert('修改成功!');location='" + HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>")
    End Sub

    '批量删除常用网址
    Sub Del()
        If Not Admin.CheckPermissions("49") Then
            Response.Write("您无权删除常用网址！")
            Response.End()
        End If


        Dim C_ID As String = YTGlobal.ReplaceTitle(Request.QueryString("C_ID")).Replace(" ", "")
        Dim ID() As String = Split(C_ID, ",")
        Dim i As Integer

        ' Each entry is replaced by its integer string, e.g. " 3,5" becomes "3,5", and any zero
        ' entry aborts before the delete runs.
        For i = 0 To UBound(ID)
            If YTGlobal.Strint(ID(i)) = 0 Then
                ID = Nothing
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Exit Sub
            End If
            ID(i) = CStr(YTGlobal.Strint(ID(i)))
        Next
        C_ID = Join(ID, ",")
        ID = Nothing
        '执行删除
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "CommonWeb] Where C_CityID=" & CID & " And C_ID in (" & C_ID & ")")

        ' Goes back to this sub-site's listing without the WID filter.
        Response.Write("<script>alert('删除成功!');location='Admin_CommonWeb.aspx?CID=" & CID & "';</script>")
    End Sub
End Class
