Imports System.Web
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class Admin_UserPointsRecord
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' SqlStr stays Nothing when no filter applies; each added condition starts with " And" so it
    ''' can follow the fixed join condition C_UserID=U_ID.
    ''' </summary>
    Dim SqlStr As String
    Public PageUrl As String
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim KeyWord As String, WayValue As Integer

        Call Admin.CheckLogin(0, ",0,")
        ' When the permission check returns False, the page writes the message and returns before
        ' SqlStr and the record count are set.
        If Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理消费记录！")
            Exit Sub
        End If
        KeyWord = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        WayValue = YTGlobal.Strint(Request.QueryString("Way"))

        ' PageUrl is built before Del runs, because Del redirects to it to keep the Way and Key
        ' filters.
        PageUrl = "?Way=" & WayValue & "&Key=" & HttpUtility.UrlEncode(KeyWord, System.Text.Encoding.GetEncoding("GB2312"))
        If YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower() = "del" Then Call Del()      '删除


        Way.SelectedValue = WayValue
        ' Way 1 shows C_Type 0, Way 2 shows C_Type 1, and any other value shows both.
        If WayValue = 1 Then
            SqlStr += " And C_Type=0"
        ElseIf WayValue = 2 Then
            SqlStr += " And C_Type=1"
        End If

        If KeyWord <> "" Then SqlStr += " And U_UserName Like '%" & Replace(KeyWord, "'", "''") & "%'"

        ' Consume and User are joined through C_UserID=U_ID. The same table list and condition go
        ' to YT_Page in bindData, so the count and the page match.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Consume],[" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where C_UserID=U_ID" & SqlStr))
    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Pointslist.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", "C_Cause,C_Virtual,C_Date,C_ID,U_UserName,C_Type"), New SqlClient.SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Consume],[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlClient.SqlParameter("@Where", "C_UserID=U_ID" & SqlStr), New SqlClient.SqlParameter("@Orderby", " Order By C_ID Desc"), New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
        Pointslist.DataBind()
        ' The reader is closed through DataSource once binding ends, since only DataBind reads
        ' from it.
        CType(Pointslist.DataSource, IDataReader).Close()
    End Sub

    Sub Del()
        Dim ID As String, I As Double

        ID = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim arr() As String
        arr = Split(ID, ",")
        For I = 0 To Val(UBound(arr))
            ' Any entry whose Strint value is 0 ends the response before the delete, so no part of
            ' the list is removed.
            If YTGlobal.Strint(arr(I)) = 0 Then
                arr = Nothing
                Response.End()
            End If
            arr(I) = CStr(YTGlobal.Strint(arr(I)))
        Next
        ID = Join(arr, ",")

        ' Unlike users, consume records are deleted outright, and no permission beyond the
        ' page-level check is required.
        Call DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Consume] Where C_ID in (" & ID & ")")
        Response.Write("<script>location='" & PageUrl & "';</script>")
        Response.End()
    End Sub
End Class
