Imports VelroLor.Comm
Imports VelroLor.Data
Imports System
Imports System.Data.SqlClient
Imports System.Configuration
''' <summary>
''' Page for applying an amount through YTGlobal.VirtualConsume, either to a comma-separated list of
''' usernames or to every user row that passes the table filter; Button1_Click does all the work.
''' </summary>
Public Class Admin_Virtual
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Response.End here stops the request before any click handler can run, so the checks for
    ''' login and permission "46" guard Button1_Click as well.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ChannelID, GroupID As Integer
        Dim ManageUserName As String
        ChannelID = 0
        ManageUserName = ",0,"
        Admin.CheckLogin(ChannelID, ManageUserName)
        If admin.CheckPermissions("46") = False Then
            Response.Write("您无权管理积分！")
            Response.End()
        End If
    End Sub

    Protected Sub Button1_Click(sender As Object, e As System.EventArgs) Handles Button1.Click
        Dim CauseText As String
        Dim dr As SqlDataReader
        Dim UserNames As String
        Dim VirtualTypeNum As Integer
        Dim VirtualNum As Integer
        Dim UserTypeNum As Integer
        UserTypeNum = YTGlobal.Strint(usertype.Text)
        VirtualTypeNum = YTGlobal.Strint(VirtualType.Text)
        UserNames = YTGlobal.ReplaceTitle(username.Text).Replace("&nbsp;", "")
        CauseText = YTGlobal.ReplaceTitle(Cause.Text)
        VirtualNum = YTGlobal.Strint(Virtual.Text)

        VirtualTypeNum = YTGlobal.Strint(VirtualType.Text)
        ' Any nonzero type collapses to 1, so VirtualConsume only ever receives 0 or 1.
        If VirtualTypeNum <> 0 Then VirtualTypeNum = 1

        ' Type 1 together with user type 0 (all users) ends the response with no output, so type 1
        ' is never applied in bulk.
        If UserTypeNum = 0 And VirtualTypeNum = 1 Then
            Response.End()
        End If
        If CauseText = "" OrElse VirtualNum < 1 OrElse (UserTypeNum = 1 AndAlso UserNames = "") Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Response.End()
        End If

        If UserTypeNum = 1 Then
            ' The name list becomes an IN list with quotes doubled first, e.g. "a,b" → in
            ' ('a','b'); U_ID 1 and rows with U_Mark 2 or more are never selected.
            dr = DbHelper.ExecuteReader(CommandType.Text, "Select U_ID,U_UserName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID<>1 And U_Mark<2 And U_UserName in ('" & Replace(Replace(UserNames, "'", "''"), ",", "','") & "')")
            ' Wrapping the list in commas lets each matched name be cut out as ",name,", e.g.
            ' ",a,b," after matching a → ",b,"; the names left over are the ones with no
            ' qualifying row.
            UserNames = "," & UserNames & ","
            Do While dr.Read
                UserNames = Replace(UserNames, "," & dr("U_UserName") & ",", ",", 1, -1, CompareMethod.Text)
                YTGlobal.VirtualConsume(CUShort(VirtualTypeNum), VirtualNum, CUInt(dr("U_ID")), CauseText)
            Loop
            dr.Close()
            ' "," alone means every name matched; otherwise Mid drops the outer commas, e.g. ",b,"
            ' → "b".
            If UserNames <> "," Then
                Response.Write("<script>alert('用户" & Chr(-24144) & Mid(UserNames, 2, Len(UserNames) - 2) & Chr(-24143) & "发送失败，其它会员发送成功！');location='Admin_Virtual.aspx';</script>")
            Else
                Response.Write("<script>alert('发送成功！');location='Admin_Virtual.aspx';</script>")
            End If
        Else
            ' Bulk mode uses the same filter as the per-user query, minus the name list.
            dr = DbHelper.ExecuteReader(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID<>1 And U_Mark<2")
            Do While dr.Read
                YTGlobal.VirtualConsume(CUShort(VirtualTypeNum), VirtualNum, CUInt(dr("U_ID")), CauseText)
            Loop
            dr.Close()
            Response.Write("<script>alert('发送成功！');location='Admin_Virtual.aspx';</script>")
        End If
        Response.End()
    End Sub
End Class
