Imports System.Data
Imports System.Data.SqlClient
Imports VelroLor.Comm.Admin
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data


Partial Class Admin_ComAdList
    Inherits System.Web.UI.Page
    Public ComID As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AdminFlag As Integer = 0
        Dim AdminPopedom As String = ",0,"
        Comm.Admin.CheckLogin(AdminFlag, AdminPopedom)
        If Not CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ' Same company check as the other list pages: an unknown ComID leaves the name empty and
        ' stops the request.
        ComID = Strint(Request.QueryString("ComID"))
        Navigation.Text = DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID)
        If Navigation.Text = "" Then
            Response.Write("参数错误！")
            Response.End()
        End If

        ' "del" is the only action. A successful Del ends the response, so the Repeater is bound
        ' only when nothing was deleted.
        Select Case ReplaceTitle(Request.QueryString("act")).ToLower
            Case "del"
                Del()
        End Select

        With Repeater
            ' Ads are listed newest first, by A_ID descending.
            .DataSource = DbHelper.ExecuteDataset("Select A_ID,A_Title,A_OrderID From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ComID=" & ComID & " Order By A_ID Desc").Tables(0)
            .DataBind()
        End With
    End Sub

    Sub Del()
        Dim str As String = ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If str = "" Then Exit Sub
        Dim Arr As String() = Split(str, ",")
        Dim k As Integer
        For k = 0 To UBound(Arr)
            ' Any entry that Strint turns into 0 aborts the whole delete before anything is
            ' removed, and the page then lists normally. Every other entry is rewritten as its
            ' integer form, so "4,09" becomes "4,9".
            If Strint(Arr(k)) = 0 Then Erase Arr : Exit Sub
            Arr(k) = CStr(Strint(Arr(k)))
        Next
        str = Join(Arr, ",")
        Erase Arr

        Dim dr As SqlClient.SqlDataReader
        ' Files are removed before the rows are deleted because A_RanNum is read from those rows.
        dr = DbHelper.ExecuteReader(CommandType.Text, "Select A_RanNum From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ID in (" & str & ")")
        While dr.Read
            RanNumDelFile(dr("A_RanNum"))
        End While
        dr.Close()

        DbHelper.ExecuteNonQuery("Delete From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ID in (" & str & ")")

        Response.Write("<script>alert('删除成功！');location='Admin_ComAdList.aspx?ComID=" & ComID & "';</script>")
        Response.End()
    End Sub

End Class
