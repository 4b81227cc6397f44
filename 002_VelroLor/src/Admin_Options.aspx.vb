Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports VelroLor.Data
Imports VelroLor.Comm
Imports VelroLor.Urls
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Configuration
Imports AlipayClass
Imports System.Web.UI.Page

Partial Class Admin_Options
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ErrStr collects the script that Page_Load writes after an action. It starts as Nothing,
    ''' which compares equal to "", so success messages are set only when no step has failed.
    ''' </summary>
    Dim ErrStr As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin(0, ",0,")
        If Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理自定义选项！")
            Response.End()
        End If
        Dim Act As String = YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower()
        ' With no act, the page renders normally; any act value instead ends with a script
        ' response.
        If Act = "" Then Return
        Select Case Act
            Case "add" : Add()
            Case "edit" : Edit()
            Case "del" : Del()
        End Select
        ' The Options XML cache is rebuilt after every action, ordered by O_OrderID, so the next
        ' lookup by Del or Edit sees the changes.
        YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "Options] Order By O_OrderID", "Options", "OptionsList")
        Response.Write(ErrStr)
        Response.End()
    End Sub
    Sub Del()
        Dim O_ID As String() = Split(YTGlobal.ReplaceTitle(Request.QueryString("O_ID")).Replace(" ", ""), ",")
        Dim XmlDoc As XmlDocument = YTGlobal.LoadCacheList("Options")
        For i As Integer = 0 To UBound(O_ID)
            ' An ID must be nonzero and present as an o_id attribute in the cached XML. The loop
            ' stops at the first bad ID, but deletions already done stay in place.
            If YTGlobal.Strint(O_ID(i)) = 0 OrElse XmlDoc.DocumentElement.SelectSingleNode("options[@o_id='" & O_ID(i) & "']") Is Nothing Then ErrStr = "<script>alert('非法提交');history.go(-1);</script>" : Exit For
            ' This removes the option together with the rows whose o_pid points to it.
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Options] Where o_pid=" & O_ID(i) & " Or o_id=" & O_ID(i))
        Next
        O_ID = Nothing
        XmlDoc = Nothing
        If ErrStr = "" Then ErrStr = "<script>alert('删除成功!');location='Admin_Options.aspx';</script>"
    End Sub
    Sub Add()
        Dim O_Name_0 As String = YTGlobal.ReplaceTitle(Replace(Request.Form("Name_0"), "&nbsp;", ""))
        ' Only the single Name_0 field is inserted, after &nbsp; is removed and quotes are
        ' doubled. An empty name inserts nothing but still redirects.
        If O_Name_0 <> "" Then DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "Options] (O_Name) values ('" & Replace(O_Name_0, "'", "''") & "')")
        ' After adding, the browser goes back to the referring page.
        ErrStr = "<script>location='" & HttpUtility.JavaScriptStringEncode(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
    Sub Edit()
        Dim O_ID As String() = Split(YTGlobal.ReplaceTitle(Request.Form("O_ID")).Replace(" ", ""), ",")
        Dim XmlDoc As XmlDocument = YTGlobal.LoadCacheList("Options")
        Dim O_Name As String
        For i As Integer = 0 To UBound(O_ID)
            ' Each ID's new name is read from the form field O_Name_ plus that ID. For example, ID
            ' 4 reads O_Name_4.
            O_Name = YTGlobal.ReplaceTitle(Replace(Request.Form("O_Name_" & O_ID(i)), "&nbsp;", ""))
            ' A zero ID, an empty name or an ID missing from the cache stops the loop. Updates
            ' made earlier in the loop are kept.
            If YTGlobal.Strint(O_ID(i)) = 0 OrElse O_Name = "" OrElse XmlDoc.DocumentElement.SelectSingleNode("options[@o_id='" & O_ID(i) & "']") Is Nothing Then ErrStr = "<script>alert('非法提交');history.go(-1);</script>" : Exit For
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Options] Set O_Name='" & Replace(O_Name, "'", "''") & "' Where O_ID=" & O_ID(i))
        Next
        O_ID = Nothing
        XmlDoc = Nothing
        If ErrStr = "" Then ErrStr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
End Class
