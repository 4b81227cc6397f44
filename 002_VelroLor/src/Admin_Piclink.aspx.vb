Option Explicit On
Imports System.Data.SqlClient
Imports System.Data
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Xml
Imports System.Web.HttpContext
Imports System.Configuration.ConfigurationManager
Imports System.Web.UI

Partial Public Class Admin_Piclink
    Inherits System.Web.UI.Page

    Dim SqlStr As String
    Public CID As Integer
    Dim CPath As String = "", CPID As Integer, CName As String = "", CRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' CID comes from the query string and selects the category whose links this page lists and
        ' changes; 0 is treated as the root category, whose path is ",0,".
        CID = Strint(Request.QueryString("CID"))
        CheckCID(CID, CPath, CPID, CName, CRootID)
        Admin.CheckLogin(CID, CPath)
        ' The three codes match the ones checked one by one below, where the messages tie 9 to
        ' adding, 10 to editing and 11 to deleting. Response.End stops the request here, so
        ' nothing below runs without one of them.
        If Admin.CheckPermissions("9|10|11") = False Then Response.Write("您无权管理友情链接！"): Response.End() : Exit Sub

        ' Any non-empty act ends the response after the Select, so the navigation and the record
        ' count are never built for an action request. An unknown act returns an empty page.
        ' "save" has no check here because Save picks the add or edit permission from L_ID.
        Dim act As String = ReplaceTitle(Request.QueryString("act")).ToLower()
        If act <> "" Then
            Select Case act
                Case "del"
                    If Admin.CheckPermissions("11") = False Then Response.Write("您无权删除友情链接！") : Exit Sub
                    Del()
                Case "save"
                    Save()
                Case "edit"
                    If Admin.CheckPermissions("10") = False Then Response.Write("您无权编辑友情链接！") : Exit Sub
                    Edit()
            End Select
            Response.End()
        End If

        Dim CityXML As XmlDocument = LoadCacheList("City"), CPath_Arr() As String
        Dim Navigation_Str As String = ""
        If CID > 0 Then
            CPath_Arr = Split(CPath, ",")
            ' CPath has leading and trailing commas. For example, ",0,5,12," splits into "", "0",
            ' "5", "12" and "". UBound is 4, so i runs from 2 to 3 and only 5 and 12 become links.
            ' The empty ends and the root 0 are skipped.
            For i As Integer = 2 To UBound(CPath_Arr) - 1
                Navigation_Str &= " &gt; <a href=""?CID=" & CPath_Arr(i) & """>" & CityXML.DocumentElement.SelectSingleNode("city[@c_id=" & CPath_Arr(i) & "]").Attributes("c_name").Value & "</a> "
            Next
            Erase CPath_Arr
        End If
        Navigation.Text = Navigation_Str
        ' SqlStr is shared with bindData. The count is stored in YTPage before binding, because
        ' bindData passes both SqlStr and RecordCount to the paging procedure.
        SqlStr = "L_Type=0 And L_CityID=" & CID
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(L_ID) From [" & AppSettings("TablePrefix") & "Link] Where " & SqlStr))
    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' YT_Page receives the column list, table, filter, order, page size, page index and total
        ' count. The order ends on L_ID, so links with equal L_OrderID keep a stable order across
        ' pages.
        PicLink_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "L_ID,L_Pic,L_Url,L_Name,L_CityID,L_RanNum,L_Type,L_OrderID"), New SqlParameter("@tblName", AppSettings("TablePrefix") & "Link"), New SqlParameter("@Where", SqlStr), New SqlParameter("@Orderby", "Order By L_OrderID asc,L_ID asc"), New SqlParameter("@PageSize", YTPage.PageSize), New SqlParameter("@Page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        PicLink_Repeater.DataBind()
        ' The reader is closed only after DataBind has read all its rows.
        CType(PicLink_Repeater.DataSource, IDataReader).Close()
    End Sub

    Sub Save()
        ' A positive L_ID means an update of an existing link, and 0 means an insert.
        Dim L_ID As Integer = Strint(Request.Form("L_ID"))
        If L_ID > 0 Then
            If Admin.CheckPermissions("10") = False Then Response.Write("您无权编辑友情链接！") : Exit Sub
        Else
            If Admin.CheckPermissions("9") = False Then Response.Write("您无权添加友情链接！") : Exit Sub
        End If
        ' The administrator's city path from the session must appear inside the current category's
        ' path. Otherwise Save returns with no message. Because InStr returns 1 for an empty
        ' search string, an empty session path passes.
        If InStr(CPath, HttpContext.Current.Session(AppSettings("CacheName") & "Admin_CityPath")) = 0 Then Exit Sub
        Dim L_RanNum As String = ReplaceTitle(Request.Form("L_RanNum")), L_Pic As String = ReplaceTitle(Request.Form("L_Pic")), L_Url As String = ReplaceTitle(Request.Form("L_Url")), L_Name As String = ReplaceTitle(Request.Form("L_Name"))
        Dim L_OrderID As Integer = Strint(Request.Form("L_OrderID"))
        ' The random code must be 14 to 18 characters long. Its first eight characters must read
        ' as yyyyMMdd, and they are rearranged into yyyy-MM-dd before IsDate checks them.
        If L_RanNum.Length < 14 OrElse L_RanNum.Length > 18 Then
            Response.Write("<script>alert('随机码错误!');history.go(-1);</script>")
            Exit Sub
        End If
        If Not IsDate(Left(L_RanNum, 4) & "-" & Mid(L_RanNum, 5, 2) & "-" & Mid(L_RanNum, 7, 2)) Then
            Response.Write("<script>alert('随机码错误!');history.go(-1);</script>")
            Exit Sub
        End If
        ' L_Pic is replaced by the result of ExtractionPic. The emptiness check below therefore
        ' applies to that result, not to the posted value.
        L_Pic = ExtractionPic(L_RanNum, L_Pic)
        If L_Pic = "" OrElse L_Url = "" OrElse L_RanNum = "" OrElse L_Name = "" Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Exit Sub
        End If

        If L_ID > 0 Then
            ' The F_DY reset for this random code's uploads happens before UpDateFile, and both
            ' run before the link row changes.
            DbHelper.ExecuteReader(CommandType.Text, "UpDate [" & AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum = @RanNum", New SqlParameter("@RanNum", L_RanNum)).Close()
            '更新该记录
            UpDateFile(L_Pic, "")
            ' The WHERE clause also requires L_CityID=@CityID. An ID belonging to another category
            ' updates nothing, yet the success message still appears.
            DbHelper.ExecuteReader(CommandType.Text, "UpDate [" & AppSettings("TablePrefix") & "Link] Set L_CityID=@CityID,L_CityPath=@CityPath,L_Pic=@Pic,L_Url=@Url,L_Name=@Name,L_OrderID=@OrderID Where L_Type=0 And L_ID=@ID And L_CityID=@CityID", New SqlParameter("@CityID", CID), New SqlParameter("@CityPath", CPath), New SqlParameter("@Pic", L_Pic), New SqlParameter("@Url", L_Url), New SqlParameter("@Name", L_Name), New SqlParameter("@OrderID", L_OrderID), New SqlParameter("@ID", L_ID)).Close()
            Response.Write("<script>alert('修改成功!');location='" & HttpUtility.JavaScriptStringEncode(current.Request.ServerVariables("HTTP_REFERER")) & "';</script>")
        Else
            '添加
            UpDateFile(L_Pic, "")
            ' L_Type is written as 0 here, the same type that every query on this page filters on.
            DbHelper.ExecuteReader(CommandType.Text, "Insert Into [" & AppSettings("TablePrefix") & "Link] (L_CityID,L_CityPath,L_Pic,L_Url,L_Name,L_RanNum,L_Type,L_OrderID) values (@CityID,@CityPath,@Pic,@Url,@Name,@RanNum,0,@OrderID)", New SqlParameter("@CityID", CID), New SqlParameter("@CityPath", CPath), New SqlParameter("@Pic", L_Pic), New SqlParameter("@Url", L_Url), New SqlParameter("@Name", L_Name), New SqlParameter("@RanNum", L_RanNum), New SqlParameter("@OrderID", L_OrderID)).Close()
            Response.Write("<script>alert('添加成功!');location='" & HttpUtility.JavaScriptStringEncode(current.Request.ServerVariables("HTTP_REFERER")) & "';</script>")
        End If
    End Sub

    Sub Edit()
        Dim L_CityID As Integer, L_ID() As String, L_CityPath As String, L_OrderID As Integer, L_RanNum As String, L_Pic As String, L_Url As String, L_Name As String
        Dim CityXML As XmlDocument = LoadCacheList("city"), CityNode As XmlNode, Is_ID As Integer, bol As Boolean = True
        ' L_ID holds a comma list of the records being edited, with spaces removed. Each record's
        ' fields are posted under names suffixed with its ID, such as L_Name_7.
        L_ID = Split(ReplaceTitle(Request.Form("L_ID")).Replace(" ", ""), ",")
        For i As Integer = 0 To UBound(L_ID)
            Is_ID = Strint(L_ID(i))
            L_RanNum = ReplaceTitle(Request.Form("L_RanNum_" & Is_ID))
            L_Pic = ReplaceTitle(Request.Form("L_Pic_" & Is_ID))
            L_Url = ReplaceTitle(Request.Form("L_Url_" & Is_ID))
            L_Name = ReplaceTitle(Request.Form("L_Name_" & Is_ID))
            L_OrderID = Strint(Request.Form("L_OrderID_" & Is_ID))

            ' The category may be changed per row. A positive ID must exist in the cached city
            ' list, whose c_path becomes the new path, while 0 keeps the root path ",0,".
            L_CityID = Strint(Request.Form("L_CityID_" & Is_ID))
            L_CityPath = ",0,"
            If L_CityID > 0 Then
                CityNode = CityXML.DocumentElement.SelectSingleNode("city[@c_id='" & L_CityID & "']")
                If CityNode Is Nothing Then
                    Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                    bol = False
                    Exit For
                End If
                L_CityPath = CityNode.Attributes("c_path").Value : CityNode = Nothing
            End If
            ' This checks the new path against the administrator's path. The UPDATE below checks
            ' the stored L_CityPath, so both the old and the new location must lie within the
            ' administrator's scope.
            If InStr(L_CityPath, HttpContext.Current.Session(AppSettings("CacheName") & "Admin_CityPath")) = 0 Then
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                bol = False
                Exit For
            End If
            ' Exit For stops at the first bad row. Rows already updated earlier in the loop stay
            ' changed, and bol only suppresses the success message.
            If L_Pic = "" OrElse L_Url = "" OrElse L_RanNum = "" OrElse L_Name = "" Then
                bol = False
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Exit For
            End If
            DbHelper.ExecuteReader(CommandType.Text, "UpDate [" & AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum = @RanNum", New SqlParameter("@RanNum", L_RanNum)).Close()
            UpDateFile(L_Pic, "")
            '更新该记录
            DbHelper.ExecuteReader(CommandType.Text, "UpDate [" & AppSettings("TablePrefix") & "Link] Set L_CityID=@CityID,L_CityPath=@CityPath,L_Pic=@Pic,L_Url=@Url,L_Name=@Name,L_OrderID=@OrderID Where L_Type=0 And L_ID=@ID And (@AdminPath = '' Or CharIndex(@AdminPath, L_CityPath) > 0)", New SqlParameter("@CityID", L_CityID), New SqlParameter("@CityPath", L_CityPath), New SqlParameter("@Pic", L_Pic), New SqlParameter("@Url", L_Url), New SqlParameter("@Name", L_Name), New SqlParameter("@OrderID", L_OrderID), New SqlParameter("@ID", Is_ID), New SqlParameter("@AdminPath", CStr(HttpContext.Current.Session(AppSettings("CacheName") & "Admin_CityPath")) & "")).Close()
        Next
        CityXML = Nothing
        If bol = True Then
            Response.Write("<script>alert('修改成功!');location='" & HttpUtility.JavaScriptStringEncode(current.Request.ServerVariables("HTTP_REFERER")) & "';</script>")
        End If
    End Sub

    Sub Del()
        Dim L_ID() As String, ID_Str As String = ""
        ' IDs arrive in the query string as a comma list, such as "3,7".
        L_ID = Split(ReplaceTitle(Request.QueryString("L_ID")), ",")
        For i As Double = 0D To Val(UBound(L_ID))
            ' A single element that Strint turns into 0 rejects the whole request before anything
            ' is deleted.
            If Strint(L_ID(i)) = 0 Then
                Erase L_ID
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Exit Sub
            End If
            If ID_Str <> "" Then ID_Str &= ","
            ' ID_Str is rebuilt from the Strint values, so only integers reach the IN list.
            ID_Str &= Strint(L_ID(i))
        Next
        '删除相关文件代码开始
        Dim Rs As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, "Select L_RanNum From [" & AppSettings("TablePrefix") & "Link] Where L_Type=0 And L_CityID=" & CID & " And L_ID in (" & ID_Str & ")")
        While Rs.Read
            RanNumDelFile(CStr(Rs("L_RanNum")))
        End While
        Rs.Close()
        '删除相关文件代码结束
        DbHelper.ExecuteNonQuery("Delete From [" & AppSettings("TablePrefix") & "Link] Where L_Type=0 And L_CityID=" & CID & " And L_ID in (" & ID_Str & ")")
        ' The page redirects to the category's own listing rather than to the referring page.
        Response.Write("<script>alert('删除成功!');location='Admin_Piclink.aspx?CID=" & CID & "';</script>")
    End Sub
End Class
