Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class _MESSAGESAVE
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A POST, a valid verification code and a logged-in user are all required before anything else
    ''' runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ChkPost()
        CheckCode()
        CheckLogin("")
        Dim uid, u_id As Integer
        Dim title, text As String
        uid = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' A missing session id becomes 1. Because recipients must be above 1, account 1 can never
        ' receive a message.
        If uid < 1 Then uid = 1
        u_id = Strint(Request.QueryString("ID"))
        If uid = u_id Then
            Response.Write("您不能给自己发送留言。")
            Exit Sub
        End If
        title = ReplaceTitle(Server.UrlDecode(Request.Form("Title")))
        ' "<br />" is removed from the text after ReplaceText.
        text = Replace(ReplaceText(Server.UrlDecode(Request.Form("Text"))), "<br />", "")
        If text = "" OrElse title = "" OrElse u_id <= 1 Then
            Response.Write("非法提交。")
            Exit Sub
        End If
        ' The recipient must exist with U_Mark=1. A missing row gives Nothing, which
        ' Convert.ToInt32 turns into 0.
        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Mark=1 And U_ID=" & u_id)) = 0 Then
            Response.Write("参数错误。")
            Exit Sub
        End If
        ' The message is stored as type 1, with the sender's id, the recipient's id and the
        ' caller's IP.
        DbHelper.ExecuteNonQuery("Insert into [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] (M_Type,M_Title,M_Text,M_IP,M_SUserID,M_RUserID) values (1,'" & Replace(title, "'", "''") & "','" & Replace(text, "'", "''") & "','" & getIP() & "'," & uid & "," & u_id & ")")

        Response.Write("发送成功！")
    End Sub
End Class
