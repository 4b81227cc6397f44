' Lists help categories from a cached XML list and adds, edits or deletes them according to the
' Act query value. Each action sub only writes a script into ErrStr and never sends it itself.
' After any non-empty Act, Page_Load passes the ordered category query to DataToXml, writes ErrStr
' as the whole response and ends it. The repeater therefore binds only when Act is empty. Add and
' Edit check names and ids against XmlDoc, which is loaded when the page object is created, before
' any change in the request.
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Xml
Imports System.Web
Imports System.Configuration
Public Class Admin_HelpCategory
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Add and Edit compare against this snapshot of the cached list, so the rows they test are the
    ''' ones stored before this request's change.
    ''' </summary>
    Private XmlDoc As Xml.XmlDocument = YTGlobal.LoadCacheList("HelpCategory") '初始化列表则使用此方法
    Dim ErrStr As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Act As String
        Admin.CheckLogin()
        If Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理尾部导航分类！")
            Exit Sub
        End If
        ' An empty Act jumps straight to binding. Any other value, even one matching no case,
        ' still runs the DataToXml call and ends the response with an empty ErrStr.
        Act = ReplaceTitle(Request.QueryString("Act")).ToLower
        If Act = "" Then GoTo rDone
        Select Case Act
            Case "add" : Call Add()
            Case "edit" : Call Edit()
            Case "del" : Call Del()
        End Select
        XmlDoc = Nothing
        ' The Select query is handed to DataToXml after every action, ordered by T_OrderID and
        ' then T_ID.
        DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "HelpCategory] Order By T_OrderID,T_ID", "HelpCategory", "HelpCategoryList")
        Response.Write(ErrStr)
        Response.End()
rDone:
        ' Reached only when Act is empty, since Response.End stops the request before this point
        ' on every action path.
        HelpCategory_Repeater.DataSource = XmlDoc.DocumentElement.SelectNodes("helpcategory")
        HelpCategory_Repeater.DataBind()
        XmlDoc = Nothing
    End Sub

    Sub Del()
        Dim classid As String = ReplaceTitle(Request.QueryString("T_ID")).Replace(" ", "")
        ' Spaces are removed first, so a T_ID of "3, 5" splits into "3" and "5", each is rewritten
        ' as its integer text, and the delete runs with In (3,5).
        Dim arrayid() As String = Split(classid, ",")
        For i As Integer = 0 To UBound(arrayid)
            ' A single token that converts to 0 aborts the whole delete before any row is touched.
            If Strint(arrayid(i)) = 0 Then
                ErrStr = "<script>alert('参数错误!');location='Admin_HelpCategory.aspx';</script>"
                arrayid = Nothing
                Exit Sub
            End If
            arrayid(i) = CStr(Strint(arrayid(i)))
        Next
        classid = Join(arrayid, ",")
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "HelpCategory] Where T_ID in (" & classid & ")")
        ErrStr = "<script>alert('删除成功!');location='Admin_HelpCategory.aspx';</script>"
    End Sub

    Sub Add()
        Dim cName As String = ReplaceTitle(Request.Form("T_Name"))
        Dim cOrderID As Integer = Strint(Request.Form("T_OrderID"))
        If cName = "" Then ErrStr = "<script>alert('非法提交');history.go(-1);</script>" : Exit Sub
        ' The duplicate check is skipped when the cached list is empty, and it matches t_name
        ' exactly.
        If XmlDoc.InnerXml <> "" Then
            If XmlDoc.DocumentElement.SelectSingleNode("helpcategory[@t_name='" & cName & "']") IsNot Nothing Then ErrStr = "<script>alert('分类名重复!');history.go(-1);</script>" : Exit Sub
        End If
        DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "HelpCategory] (T_Name,T_OrderID) values ('" & cName.Replace("'", "''") & "'," & cOrderID & ")")
        ErrStr = "<script>location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    Sub Edit()
        ' The T_Name and T_OrderID values read here are replaced inside the loop by each row's own
        ' T_Name_<id> and T_OrderID_<id> fields.
        Dim ids() As String = Split(ReplaceTitle(Request.Form("T_ID")).Replace(" ", ""), ","), cName As String = ReplaceTitle(Request.Form("T_Name")), cOrderID As Integer = Strint(Request.Form("T_OrderID"))
        For i As Integer = 0 To UBound(ids)
            ids(i) = Strint(ids(i))
            cName = ReplaceTitle(Request.Form("T_Name_" & ids(i))) : cOrderID = Strint(Request.Form("T_OrderID_" & ids(i)))
            ' A row whose id converts to 0 or whose name is empty stops the loop.
            If ids(i) = 0 OrElse cName = "" Then ErrStr = "<script>alert('非法提交');history.go(-1);</script>" : Exit Sub
            If XmlDoc.DocumentElement.SelectSingleNode("helpcategory[@t_id='" & ids(i) & "']") Is Nothing Then ErrStr = "<script>alert('非法提交');history.go(-1);</script>" : Exit Sub
            ' A name counts as a duplicate only when a different t_id already holds it, so a row
            ' may keep its own name.
            If XmlDoc.DocumentElement.SelectSingleNode("helpcategory[@t_name='" & cName & "'][@t_id!='" & ids(i) & "']") IsNot Nothing Then ErrStr = "<script>alert('分类名" & Chr(-24144) & HttpUtility.JavaScriptStringEncode(cName) & Chr(-24143) & "重复！');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>" : Exit Sub
            ' Each row is updated as the loop reaches it. With T_ID "4,7", row 4 is already saved
            ' if row 7 then fails a check.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "HelpCategory] Set T_Name='" & cName.Replace("'", "''") & "',T_OrderID=" & cOrderID & " Where T_ID=" & ids(i))
        Next
        ErrStr = "<script>alert('修改成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

End Class
