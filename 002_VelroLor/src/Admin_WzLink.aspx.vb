Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Xml
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Partial Class Admin_WzLink
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filter built in Page_Load and read again by bindData, so the record count and the paged
    ''' query use the same condition.
    ''' </summary>
    Dim SqlStr As String
    ''' <summary>
    ''' City ID from the query string; it scopes the listing, breadcrumb, new links and deletions to
    ''' one city.
    ''' </summary>
    Public CID As Integer
    Dim CPath As String
    Dim CPID As Integer
    Dim CName As String
    Dim CRootID As Integer

    ''' <summary>
    ''' Each request passes the city check, the login check and the combined permission test before
    ''' act picks an action. After an empty, del, save or edit action the breadcrumb and record
    ''' count are still built. An unknown act ends the response empty, and a failed delete or edit
    ''' permission exits before listing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CID = YTGlobal.Strint(Request.QueryString("CID"))
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
        Call Admin.CheckLogin(CID, CPath)
        If Not Admin.CheckPermissions("9|10|11") Then
            Response.Write("您无权管理友情链接！")
            Response.End()
        End If
        ' Each action checks its own permission code: 11 for delete and 10 for edit, while Save
        ' picks 10 or 9 depending on whether an ID was posted.
        Select Case YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower()
            Case ""
            Case "del"
                If Not Admin.CheckPermissions("11") Then
                    Response.Write("您无权删除友情链接！")
                    Exit Sub
                End If
                Call Del()
            Case "save"
                Call Save()
            Case "edit"
                If Not Admin.CheckPermissions("10") Then
                    Response.Write("您无权编辑友情链接！")
                    Exit Sub
                End If
                Call Edit()
            Case Else
                Response.End()
        End Select
        Dim xmlDoc As XmlDocument = YTGlobal.LoadCacheList("City")
        Dim Temp() As String
        Dim Cstring As String = ""
        Dim I As Integer
        If CID > 0 Then
            Temp = Split(CPath, ",")
            For I = 2 To UBound(Temp) - 1
                Cstring = Cstring & " &gt; <a href=""?CID=" & Temp(I) & """>"
                Cstring = Cstring & xmlDoc.DocumentElement.SelectSingleNode("city[@c_id=" & Temp(I) & "]").Attributes("c_name").Value
                Cstring = Cstring & "</a> "
            Next
            Erase Temp
        End If
        Navigation.Text = Cstring
        ' Only type 1 links whose city is exactly CID are listed; links of child cities are not
        ' included.
        SqlStr = "L_Type=1 And L_CityID=" & CID
        ' The total is stored on the pager before binding, and bindData passes it back to the
        ' paging procedure as @Counts.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(L_ID) From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Link] Where " & SqlStr))
    End Sub

    ''' <summary>
    ''' Fills the repeater with one page of links through the YT_Page procedure, sending the column
    ''' list, prefixed table name, the SqlStr filter, sort by L_OrderID then L_ID, and the pager's
    ''' size, index and count.
    ''' </summary>
    Public Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        Using dr As IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "L_ID,L_Url,L_Name,L_CityID,L_Type,L_OrderID"), _
                                          New SqlParameter("@tblName", System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Link"), _
                                          New SqlParameter("@Where", SqlStr), New SqlParameter("@Orderby", "Order By L_OrderID asc,L_ID asc"), New SqlParameter("@PageSize", YTPage.PageSize), _
                                          New SqlParameter("@Page", YTPage.CurrentPageIndex), _
                                          New SqlParameter("@Counts", YTPage.RecordCount))
            Me.WzLink_Repeater.DataSource = dr
            Me.WzLink_Repeater.DataBind()
        End Using
    End Sub

    '添加
    Sub Save()
        ' A posted ID above zero updates that link, otherwise a new link is inserted; each branch
        ' needs its own permission code.
        Dim L_ID As Integer = YTGlobal.Strint(Request.Form("L_ID"))
        If L_ID > 0 Then
            If Not Admin.CheckPermissions("10") Then
                Response.Write("您无权编辑友情链接！")
                Exit Sub
            End If
        Else
            If Not Admin.CheckPermissions("9") Then
                Response.Write("您无权添加友情链接！")
                Exit Sub
            End If
        End If
        ' The current city path must contain the admin's session path, or the save stops silently;
        ' with admin path ',0,5,' a CPath of ',0,5,12,' passes and ',0,7,' does not.
        If InStr(CPath, HttpContext.Current.Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")) = 0 Then Exit Sub
        Dim L_Url As String = YTGlobal.ReplaceTitle(Request.Form("L_Url"))
        Dim L_Name As String = YTGlobal.ReplaceTitle(Request.Form("L_Name"))
        Dim L_OrderID As Integer = YTGlobal.Strint(Request.Form("L_OrderID"))
        ' Address and name are both required after ReplaceTitle; an empty one alerts and goes back
        ' without saving.
        If L_Url = "" OrElse L_Name = "" Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Exit Sub
        End If
        Dim strSql As String
        If L_ID > 0 Then
            ' The update also moves the link into the current city; the type and Like conditions
            ' make a link outside type 1 or outside the admin's branch match no row.
            strSql = "UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Link] Set L_CityID=" & CID & ",L_CityPath=@L_CityPath,L_Url=@L_Url,L_Name=@L_Name,L_OrderID=" & L_OrderID & " Where L_Type=1 And L_ID=" & L_ID & " And L_CityPath Like @AdminPath"
            ExecuteLinkCommand(strSql, New SqlParameter("@L_CityPath", CPath), New SqlParameter("@L_Url", L_Url), New SqlParameter("@L_Name", L_Name), New SqlParameter("@AdminPath", "%" & HttpContext.Current.Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%"))
            ' JavaScriptStringEncode keeps the referrer inside the quoted script string used for
            ' the redirect.
            Response.Write("<script>alert('修改成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>")
        Else
            strSql = "Insert Into [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Link] (L_CityID,L_CityPath,L_Url,L_Name,L_Type,L_OrderID) values (" & CID & ",@L_CityPath,@L_Url,@L_Name,1," & L_OrderID & ")"
            ExecuteLinkCommand(strSql, New SqlParameter("@L_CityPath", CPath), New SqlParameter("@L_Url", L_Url), New SqlParameter("@L_Name", L_Name))
            Response.Write("<script>alert('添加成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>")
        End If
    End Sub

    '修改
    Sub Edit()
        Dim L_Name As String
        Dim L_OrderID As Integer
        Dim L_CityID As Integer
        Dim L_CityPath As String
        Dim L_Url As String
        Dim xmlDoc As XmlDocument = YTGlobal.LoadCacheList("city")
        Dim xmlNode As XmlNode
        Dim isOk As Boolean = True
        ' L_ID holds a comma list of IDs with spaces removed, and each ID's fields carry it as a
        ' suffix; '3, 8' makes the loop read L_Url_3, L_Name_3 and so on, then L_Url_8.
        Dim temp() As String = Split(YTGlobal.ReplaceTitle(Request.Form("L_ID")).Replace(" ", ""), ",")
        Dim Id As Integer
        For i As Integer = 0 To UBound(temp)
            Id = YTGlobal.Strint(temp(i))
            L_Url = YTGlobal.ReplaceTitle(Request.Form("L_Url_" & Id))
            L_Name = YTGlobal.ReplaceTitle(Request.Form("L_Name_" & Id))
            L_OrderID = YTGlobal.Strint(Request.Form("L_OrderID_" & Id))
            L_CityID = YTGlobal.Strint(Request.Form("L_CityID_" & Id))
            ' City ID 0 keeps the root path ',0,'; a positive ID takes c_path from the cached city
            ' node, and an unknown ID stops the loop.
            L_CityPath = ",0,"
            If L_CityID > 0 Then
                xmlNode = xmlDoc.DocumentElement.SelectSingleNode("city[@c_id='" & L_CityID & "']")
                If xmlNode Is Nothing Then
                    Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                    isOk = False : Exit For
                End If
                L_CityPath = xmlNode.Attributes("c_path").Value
                xmlNode = Nothing
            End If
            If InStr(L_CityPath, HttpContext.Current.Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")) = 0 Then
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                isOk = False : Exit For
            End If
            ' Rows updated in earlier passes stay saved when a later row stops the loop; isOk only
            ' suppresses the success message.
            If L_Url = "" OrElse L_Name = "" Then
                isOk = False
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Exit For
            End If
            Dim strSql As String
            ' Each row is updated separately, and the admin-path condition makes an out-of-branch
            ' ID match no row.
            strSql = "UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Link] Set L_CityID=" & L_CityID & ",L_CityPath=@L_CityPath,L_Url=@L_Url,L_Name=@L_Name,L_OrderID=" & L_OrderID & " Where L_Type=1 And L_ID=" & Id & " And L_CityPath Like @AdminPath"
            ExecuteLinkCommand(strSql, New SqlParameter("@L_CityPath", L_CityPath), New SqlParameter("@L_Url", L_Url), New SqlParameter("@L_Name", L_Name), New SqlParameter("@AdminPath", "%" & HttpContext.Current.Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%"))
        Next
        xmlDoc = Nothing
        If isOk Then Response.Write("<script>alert('修改成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>")
    End Sub

    ''' <summary>
    ''' Runs a parameterised statement through ExecuteReader and disposes the reader at once,
    ''' ignoring any rows, so inserts and updates can pass parameters.
    ''' </summary>
    Private Sub ExecuteLinkCommand(ByVal strSql As String, ByVal ParamArray parms() As SqlParameter)
        Using dr As IDataReader = DbHelper.ExecuteReader(CommandType.Text, strSql, parms)
        End Using
    End Sub

    '删除
    Sub Del()
        ' Any entry that Strint turns into 0 aborts the whole delete before SQL runs; the list is
        ' rebuilt from the integer values.
        Dim temp() As String = Split(YTGlobal.ReplaceTitle(Request.QueryString("L_ID")), ",")
        Dim i As Double
        Dim IdList As String = ""
        For i = 0 To Val(UBound(temp))
            If YTGlobal.Strint(temp(i)) = 0 Then
                temp = Nothing
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Exit Sub
            End If
            If IdList <> "" Then IdList = IdList & ","
            IdList = IdList & YTGlobal.Strint(temp(i))
        Next
        Dim strSql As String
        ' Only type 1 links of the current city are deleted; IDs of another city are left in
        ' place.
        strSql = "Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Link] Where L_Type=1 And L_CityID=" & CID & " And L_ID in (" & IdList & ")"
        DbHelper.ExecuteNonQuery(strSql)
        ' Unlike Save and Edit, this returns to the listing for the same city instead of the
        ' referrer.
        Response.Write("<script>alert('删除成功!');location='Admin_WzLink.aspx?CID=" & CID & "';</script>")
    End Sub

End Class
