' Sends a private message when the form is posted with act=save. The fields are cleaned and
' checked, and the recipient is looked up by user name. Sending to oneself is refused. The row is
' then inserted with M_Type 1, the sender, the recipient and the client IP.
Imports System.Configuration
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
Partial Class _UserCenter_UserMessageSend
    Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>alert('请先登陆！');location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=UserCenter/UserMessageSend.aspx'</script>")
        Dim UserID As Integer = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        If LCase(ReplaceTitle(Request.QueryString("act"))) = "save" Then
            ' Spaces are stripped from the name, so "a b" is looked up as "ab".
            Dim UserName As String = Replace(ReplaceTitle(Request.Form("UserName")), " ", "")
            Dim Title As String = ReplaceTitle(Request.Form("Title"))
            ' "<br />" tags are removed before the empty check, so a body made only of those tags
            ' is rejected.
            Dim Text As String = Replace(ReplaceText(Request.Form("Text")), "<br />", "")
            If Text = "" Or Title = "" Or UserName = "" Then
                ShowErr("非法提交！")
                ' Response.End stops the request here, so the code below never runs with missing
                ' fields or an empty lookup result.
                Response.End()
            End If
            ' Single quotes are doubled for the SQL literal.
            Dim rdoUser As DataTable = DbHelper.ExecuteDataset("Select U_ID From [" + ConfigurationManager.AppSettings("TablePrefix") + "User] Where U_UserName='" & Replace(UserName, "'", "''") & "'").Tables(0)
            If rdoUser.Rows.Count = 0 Then
                rdoUser.Dispose()
                ShowErr("用户不存在！")
                Response.End()
            End If
            Dim UserID2 As Integer = CInt(rdoUser.Rows(0)("U_ID"))
            rdoUser.Dispose()
            If UserID2 = UserID Then
                ShowErr("您不能给自己发送短信！")
                Response.End()
            End If
            ' M_Type 1 is the type UserMessageShow treats as a user message and shows with the
            ' sender's name.
            DbHelper.ExecuteNonQuery("Insert into [" + ConfigurationManager.AppSettings("TablePrefix") + "Message] (M_Type,M_Title,M_Text,M_IP,M_SUserID,M_RUserID) values (1,'" & Replace(Title, "'", "''") & "','" & Replace(Text, "'", "''") & "','" & Replace(getIP(), "'", "''") & "'," & UserID & "," & UserID2 & ")")
            Response.Write("<script>alert('发送成功！');location='UserMessageSend.aspx';</script>")
            Response.End()
        End If
    End Sub
End Class
