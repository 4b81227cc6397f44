Imports System.Web
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class Admin_UserList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Rebuilt on each load from the normalized filter values so that Del can redirect back to the
    ''' same filtered list; the keyword is URL-encoded as GB2312.
    ''' </summary>
    Public PageUrl As String
    ''' <summary>
    ''' SqlStr and OrderStr are set in Page_Load and read by bindData, so binding must come after
    ''' Page_Load.
    ''' </summary>
    Dim SqlStr, OrderStr As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim MarkValue As Integer, KeyWord As String, O As Integer, AuthValue As Integer

        Call Admin.CheckLogin(0, ",0,")
        If Admin.CheckPermissions("4|5") = False Then
            Response.Write("您无权管理会员！")
            Response.End()
        End If

        ' Val turns a missing or non-numeric value into 0, which selects the default filter and
        ' order.
        MarkValue = Val(Request.QueryString("Mark"))
        KeyWord = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        O = Val(Server.UrlDecode(Request.QueryString("o")))
        AuthValue = Val(Request.QueryString("AuthRealName"))
        PageUrl = "?Mark=" & MarkValue & "&O=" & O & "&AuthRealName=" & AuthValue & "&Key=" & HttpUtility.UrlEncode(KeyWord, System.Text.Encoding.GetEncoding("GB2312"))

        Dim Act As String
        Act = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower()

        ' Del runs after PageUrl is built because its redirect uses it; Del also checks permission
        ' "5" on top of the "4|5" check above.
        If Act = "del" Then Call Del()      '删除
        Mark.SelectedValue = MarkValue
        AuthRealName.SelectedValue = AuthValue
        Key.Text = KeyWord
        OrderStr = " Order By U_ID Desc"
        If O = 1 Then
            OrderId.Checked = True
            OrderStr = " Order By U_Infos Desc,U_ID Desc"
        End If


        ' U_ID>1 keeps rows with U_ID 0 and 1 out of the list. Mark 1 shows U_Mark 0, Mark 2 shows
        ' U_Mark 1, and any other value shows both; deleted users have a U_Mark of 2 or more and
        ' never match.
        SqlStr = "U_ID>1"
        If MarkValue = 1 Then
            SqlStr += " And U_Mark=0"
        ElseIf MarkValue = 2 Then
            SqlStr += " And U_Mark=1"
        Else
            SqlStr += " And U_Mark<2"
        End If

        If AuthValue > 0 Then
            SqlStr += " And U_AuthRealName=" & AuthValue
        End If

        If KeyWord <> "" Then SqlStr += " And U_UserName Like '%" & Replace(KeyWord, "'", "''") & "%'"

        ' The count uses the same SqlStr that bindData passes to YT_Page, where this value goes in
        ' as @Counts.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(U_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where " & SqlStr))
    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Using Reader As System.Data.IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", "U_ID,U_UserName,U_Virtual,U_LoginDate,U_LoginIP,U_Mark,U_RegDate,U_RealName,U_AuthRealName,U_Infos"), New SqlClient.SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlClient.SqlParameter("@Where", SqlStr), New SqlClient.SqlParameter("@Orderby", OrderStr), New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
            Admin_UserList_Repeater.DataSource = Reader
            Admin_UserList_Repeater.DataBind()
        End Using
    End Sub

    Sub Del()
        Dim ID As String, I As Double
        ' Without delete permission the message is written and Page_Load goes on to list the
        ' users.
        If Admin.CheckPermissions("5") = False Then Response.Write("您无权删除会员！") : Exit Sub
        ID = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim arr() As String
        arr = Split(ID, ",")
        For I = 0 To Val(UBound(arr))
            If YTGlobal.Strint(arr(I)) = 0 Then
                arr = Nothing
                Response.End()
            End If
            arr(I) = CStr(YTGlobal.Strint(arr(I)))
        Next
        ID = Join(arr, ",")

        ' Users are not removed. U_Mark rises by 2, so 1 becomes 3, which drops them from every
        ' Mark filter; U_ComMark gets the same shift only where it is above 0.
        Call DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_Mark=U_Mark+2 Where U_ID in (" & ID & ")")
        Call DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComMark=U_ComMark+2 Where U_ComMark>0 And U_ID in (" & ID & ")")
        Response.Write("<script>location='" & PageUrl & "';</script>")
        Response.End()
    End Sub

   
End Class
